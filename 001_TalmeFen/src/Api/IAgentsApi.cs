using System.Threading.Tasks;
using TalmeFen.Api.GraphQLModels;
using GraphQL;

namespace TalmeFen.Api
{
    /// <summary>
    /// GraphQL calls that get the agent's pairing code, register it for a practice, report its
    /// connection, read its settings and step it down.
    /// </summary>
    public interface IAgentsApi
    {
        Task<GraphQLResponse<GetAgentCodeResponse>> GetAgentCode();
        Task<GraphQLResponse<CreateAgentDetailsResponse>> SaveAgentDetails(string odsCode);
        Task<GraphQLResponse<UpdateAgentLastSeenResponse>> UpdateLastSeen(bool connected);
        Task<GraphQLResponse<GetAgentSettingsResponse>> GetAgentSettings();
        Task StepDown();
    }
}
