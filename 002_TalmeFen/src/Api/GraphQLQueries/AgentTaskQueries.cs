/*
 * Holds the GraphQL mutation texts for task work, each paired with its operation name so the
 * sender can pass both in one request.
 */
namespace TalmeFen.Api.GraphQLQueries
{
    /// <summary>
    /// (operation name, query text) of the task operations.
    /// </summary>
    public static class AgentTaskQueries
    {
        /// <summary>
        /// NhsNumber is the only optional variable; the three variables typed String! must be
        /// supplied or the request fails validation. The mutation selects no fields, so its result
        /// is the bare boolean read into CallPatientFromClinicalResponse.
        /// </summary>
        public static readonly (string name, string query) CallPatientFromClinical = ("callPatientFromClinical", @"
            mutation callPatientFromClinical($CallingPatientExt: String!, $CallingPatientInt: String!, $NhsNumber: String, $siteId: String!) {
                callPatientFromClinical(CallingPatientExt: $CallingPatientExt, CallingPatientInt: $CallingPatientInt, NhsNumber: $NhsNumber, siteId: $siteId)
            }
        ");

        /// <summary>
        /// The selected field must keep matching UpdateAgentTaskResponse.
        /// </summary>
        public static readonly (string name, string query) UpdateAgentTask = ("updateAgentTask", @"
            mutation updateAgentTask($updateAgentTaskId: ID!, $input: UpdateAgentTaskInput!) {
                updateAgentTask(id: $updateAgentTaskId, input: $input) {
                    id
                }
            }
        ");
    }
}
