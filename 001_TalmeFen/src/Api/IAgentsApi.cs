using System.Threading.Tasks;
using TalmeFen.Api.GraphQLModels;
using GraphQL;

namespace TalmeFen.Api
{
    /// <summary>
    /// GraphQL calls that register the agent by ODS code and read its settings.
    /// </summary>
    public interface IAgentsApi
    {
        Task<GraphQLResponse<CreateAgentDetailsResponse>> SaveAgentDetails(string odsCode);
        Task<GraphQLResponse<GetAgentSettingsResponse>> GetAgentSettings();
    }
}
