/*
 * Holds the GraphQL text of each agent call, paired with its operation name. Callers supply the
 * declared variables, and a trailing ! marks one as required. The fields each query selects decide
 * which properties of the response models get values; a field left out stays at its default.
 */
namespace TalmeFen.Api.GraphQLQueries
{
    /// <summary>
    /// (operation name, query text) of the agent operations.
    /// </summary>
    public static class AgentQueries
    {
        /// <summary>
        /// Both name and odsCode are required strings; the selected guid, password and wcmsId
        /// correspond to the Agent model's properties of the same names.
        /// </summary>
        public static readonly (string name, string query) CreateAgentDetails = ("createAgentDetails", @"
            mutation createAgentDetails($name: String!, $odsCode: String!) {
                createAgentDetails(name: $name, odsCode: $odsCode) {
                    guid
                    password
                    wcmsId
                }
            }
        ");

        /// <summary>
        /// The operation is named agentDetails, but the root field is selfAgentDetails, which is
        /// the name the response property must carry; it takes no variables and selects nested
        /// settings, including connection credentials.
        /// </summary>
        public static readonly (string name, string query) GetAgentSettings = ("agentDetails", @"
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
        ");

        /// <summary>
        /// The selected fields must keep matching the properties of AgentCode.
        /// </summary>
        public static readonly (string name, string query) GetAgentCode = ("getAgentCode", @"
            mutation getAgentCode($name: String!) {
                getAgentCode(name: $name) {
                    code
                    guid
                }
            }
        ");

        /// <summary>
        /// Takes one required Boolean; updateAgentLastSeen has no selection set, so the result is a
        /// single scalar rather than an object.
        /// </summary>
        public static readonly (string name, string query) UpdateLastSeen = ("updateAgentLastSeen", @"
            mutation updateAgentLastSeen($connected: Boolean!) {
                updateAgentLastSeen(connected: $connected)
            }
        ");

        /// <summary>
        /// Neither takes variables nor selects subfields, so the response holds only a scalar
        /// value.
        /// </summary>
        public static readonly (string name, string query) StepDownAgent = ("stepDownAgent", @"
            mutation stepDownAgent {
                stepDownAgent
            }
        ");
    }
}
