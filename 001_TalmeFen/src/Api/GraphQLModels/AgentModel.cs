/*
 * Plain models that GraphQL responses fill; each response class has one property named after its
 * query's root field, so CreateAgentDetails matches createAgentDetails and SelfAgentDetails
 * matches selfAgentDetails.
 */
using Newtonsoft.Json.Linq;
using TalmeFen.Clinical.Models;
using TalmeFen.Models;
using TalmeFen.Utility;

namespace TalmeFen.Api.GraphQLModels
{
    public class Agent
    {
        public string Guid { get; set; }
        public string Password { get; set; }
        public int WcmsId { get; set; }
    }

    public class CreateAgentDetailsResponse
    {
        public Agent CreateAgentDetails { get; set; }
    }

    public class GetAgentSettingsResponse
    {
        public AgentDataModel SelfAgentDetails { get; set; }
    }
}
