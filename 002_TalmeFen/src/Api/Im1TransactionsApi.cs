/*
 * Records each Im1 transaction as a GraphQL mutation built from a shared query and operation name.
 * The agent's WcmsId, clinical system id and this assembly's file version are captured once at
 * construction. A transaction counts as successful when no exception is passed, and
 * ConvertErrorMessage cuts a short error text from the exception's string form.
 */
using TalmeFen.Config;
using GraphQL;
using Newtonsoft.Json;
using System.Diagnostics;
using System.Reflection;

namespace TalmeFen.Api
{
    public class Im1TransactionsApi(IBaseGraphQL baseGraphQL, IAgent agent) : IIm1TransactionsApi
    {
        private readonly IBaseGraphQL baseGraphQL = baseGraphQL;
        private readonly int? wcmsId = agent?.WcmsId;
        private readonly ClinicalSystemId? apiId = agent?.AgentSettings?.ClinicalSystem;
        private readonly string agentVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion ?? "unknown";

        /// <summary>
        /// Takes the text after the last "---&gt;" (the innermost exception), then the text after
        /// the first "Exception:" up to the line end, trimmed; e.g. "System.Exception: outer
        /// ---&gt; System.IO.IOException: disk full\r\n at ..." gives "disk full". Null gives ""
        /// and a non-string gives a fixed message.
        /// </summary>
        private static string ConvertErrorMessage(object? error)
        {
            if (error == null) { return ""; }

            if (error is string stringError)
            {
                string[] innerException = stringError.Split(["--->"], StringSplitOptions.None);
                string lastSplit = innerException[^1];
                string[] split = lastSplit.Split(["Exception:"], StringSplitOptions.None);
                if (split.Length > 1)
                {
                    string exceptionMessage = split[1].Split(["\r\n", "\n"], StringSplitOptions.None)[0];
                    return exceptionMessage.Trim();
                }
                return lastSplit.Trim();
            }

            return "Unknown error from Clinical System";
        }

        /// <summary>
        /// A null request is recorded as "", and with no exception errorText is "" because the
        /// empty string passes through ConvertErrorMessage unchanged.
        /// </summary>
        public async Task LogTransaction(int responseTimeMilliseconds, string method, object? request, Exception? exception = null, int? numAttachments = 0)
        {
            GraphQLRequest graphQLRequest = new()
            {
                Query = GraphQLQueries.Im1TransactionQueries.RecordIm1Transaction.Item2,
                OperationName = GraphQLQueries.Im1TransactionQueries.RecordIm1Transaction.Item1,
                Variables = new { insert = new { wcmsId, method, request = request != null ? JsonConvert.SerializeObject(request) : "", exception = exception?.ToString(), success = exception == null, responseTime = responseTimeMilliseconds, errorText = ConvertErrorMessage(exception?.ToString() ?? ""), api_id = (int?)apiId, agent_version = agentVersion, num_of_attachments = numAttachments } }
            };

            await baseGraphQL.SendMutationAsync<object>(graphQLRequest);
        }

    }
}
