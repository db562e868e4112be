/*
 * Talks to the backend GraphQL service about agent records. One mutation registers this machine's
 * name under an ODS code and returns a guid, password and wcmsId. One query reads the agent's own
 * settings using its token. Both go through the shared GraphQL client utility, and the query also
 * puts the bearer header on that client's HttpClient.
 */
using TalmeFen.Api.GraphQLModels;
using TalmeFen.Config;
using TalmeFen.Utility;
using Facade;
using GraphQL;
using System.Net.Http.Headers;
using System.Text.Json;

namespace TalmeFen.Api
{
    public class AgentsApi : IAgentsApi
    {
        private readonly IGraphQLClientUtility graphQLClient;
        private readonly IAgent agent;

        public AgentsApi(IGraphQLClientUtility _graphQLClient, IAgent _agent)
        {
            this.graphQLClient = _graphQLClient;
            this.agent = _agent;
        }
        public async Task<GraphQLResponse<CreateAgentDetailsResponse>> SaveAgentDetails(string odsCode)
        {
            // No Authorization header is set here, so this mutation goes out with whatever default
            // headers the shared HttpClient already holds.
            var request = new GraphQLRequest
            {
                Query = @"
            mutation createAgentDetails($name: String!, $odsCode: String!) {
                createAgentDetails(name: $name, odsCode: $odsCode) {
                    guid
                    password
                    wcmsId
                }
            }
        ",
                Variables = new
                {
                    name = Facade.Environment.MachineName,
                    odsCode = odsCode
                }
            };

            return await graphQLClient.SendMutationAsync<CreateAgentDetailsResponse>(request);
        }

        public async Task<GraphQLResponse<GetAgentSettingsResponse>> GetAgentSettings()
        {
            // The query takes no variables; the agent's settings come back under selfAgentDetails.
            var request = new GraphQLRequest()
            {
                Query = @"
            query agentDetails {
                selfAgentDetails {
                    approveConnection
                    organisationSettings {
                        clinicalSystem
                    }
                    touchSite {
                        install {
                            mobileEnabled
                        }
                    }
                    agentSettings {
                        ipAddress
                        databaseName
                        siteCode
                        port
                        username
                        password
                    }
                }
            }
        ",
            };

            // set bearer for backend
            this.graphQLClient.HttpClient.DefaultRequestHeaders.Authorization =
                new AuthenticationHeaderValue("Bearer", this.agent.Token);

            // DefaultRequestHeaders belong to the shared HttpClient, so the token set above stays
            // on every later request through it, SaveAgentDetails included; agent.Token must
            // already be filled in before this call.
            return await graphQLClient.SendQueryAsync<GetAgentSettingsResponse>(request);
        }
    }
}
