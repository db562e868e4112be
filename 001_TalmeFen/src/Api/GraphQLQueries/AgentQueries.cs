namespace TalmeFen.Api.GraphQLQueries
{
    public static class AgentQueries
    {
        /// <summary>
        /// The selected fields must keep matching the properties of Agent for deserialisation.
        /// </summary>
        public const string CreateAgentDetails = @"
            mutation createAgentDetails($name: String!, $odsCode: String!) {
                createAgentDetails(name: $name, odsCode: $odsCode) {
                    guid
                    password
                    wcmsId
                }
            }
        ";

        /// <summary>
        /// Takes no variables; the server identifies the agent from the request's credentials.
        /// </summary>
        public const string GetAgentSettings = @"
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
        ";
    }
}
