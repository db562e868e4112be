/*
 * Builds GraphQL requests for agent operations from the query text and operation name in
 * AgentQueries, and sends them through IBaseGraphQL. GetAgentSettings goes out on the query path;
 * every other call uses the mutation path. The machine name from Facade.Environment identifies
 * this agent in GetAgentCode and SaveAgentDetails. Responses come back unchanged to the caller,
 * except for StepDown, which throws its result away.
 */
using TalmeFen.Api.GraphQLModels;
using TalmeFen.Api.GraphQLQueries;
using GraphQL;

namespace TalmeFen.Api
{
    public class AgentsApi : IAgentsApi
    {
        /// <summary>
        /// This is the only transport used here, and every request in this class goes through it.
        /// </summary>
        IBaseGraphQL baseGraphQL;

        public AgentsApi(IBaseGraphQL baseGraphQL)
        {
            this.baseGraphQL = baseGraphQL;
        }

        /// <summary>
        /// This call is sent as a mutation even though its name reads as a lookup. The machine name
        /// is its only variable.
        /// </summary>
        public async Task<GraphQLResponse<GetAgentCodeResponse>> GetAgentCode()
        {
            var request = new GraphQLRequest
            {
                Query = AgentQueries.GetAgentCode.query,
                OperationName = AgentQueries.GetAgentCode.name,
                Variables = new { name = Facade.Environment.MachineName },
            };

            var response = await baseGraphQL.SendMutationAsync<GetAgentCodeResponse>(request);
            return response;
        }

        /// <summary>
        /// Registers this machine by its name against the given ODS code and returns the new guid,
        /// password and wcmsId.
        /// </summary>
        public async Task<GraphQLResponse<CreateAgentDetailsResponse>> SaveAgentDetails(string odsCode)
        {
            var request = new GraphQLRequest
            {
                Query = AgentQueries.CreateAgentDetails.query,
                OperationName = AgentQueries.CreateAgentDetails.name,
                Variables = new
                {
                    name = Facade.Environment.MachineName,
                    odsCode = odsCode
                }
            };

            return await baseGraphQL.SendMutationAsync<CreateAgentDetailsResponse>(request);
        }

        /// <summary>
        /// The connected flag is the only variable, so one mutation covers both the online and the
        /// offline update.
        /// </summary>
        public async Task<GraphQLResponse<UpdateAgentLastSeenResponse>> UpdateLastSeen(bool connected)
        {
            var request = new GraphQLRequest
            {
                Query = AgentQueries.UpdateLastSeen.query,
                OperationName = AgentQueries.UpdateLastSeen.name,
                Variables = new { connected = connected }
            };

            var response = await baseGraphQL.SendMutationAsync<UpdateAgentLastSeenResponse>(request);
            return response;
        }

        /// <summary>
        /// It sends no variables, so the server has to tell which agent is asking from the
        /// connection itself.
        /// </summary>
        public async Task<GraphQLResponse<GetAgentSettingsResponse>> GetAgentSettings()
        {
            var request = new GraphQLRequest
            {
                Query = AgentQueries.GetAgentSettings.query,
                OperationName = AgentQueries.GetAgentSettings.name,
                Variables = null
            };

            var response = await baseGraphQL.SendQueryAsync<GetAgentSettingsResponse>(request);
            return response;
        }

        /// <summary>
        /// The response is typed as object and discarded, so the caller gets no data back from this
        /// call.
        /// </summary>
        public async Task StepDown()
        {
            var request = new GraphQLRequest
            {
                Query = AgentQueries.StepDownAgent.query,
                OperationName = AgentQueries.StepDownAgent.name,
                Variables = null
            };

            await baseGraphQL.SendMutationAsync<object>(request);
        }
    }
}
