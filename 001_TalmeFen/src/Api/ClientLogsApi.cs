/*
 * Sends error reports to the "client-logs" endpoint, tagged with the agent's wcms id, clinical
 * system, assembly version and a local timestamp. Failures are written to the trace and are not
 * thrown to the caller.
 */
using System;
using System.Threading.Tasks;
using TalmeFen.Models;
using Newtonsoft.Json;
namespace TalmeFen.Api
{
    public class ClientLogsApi : IClientLogsApi
    {
        private readonly IEvvovelBaseApi baseApi;
        private readonly int wcmsId;
        private readonly Config.ClinicalSystemId apiId;
        private readonly string agentVersion;

        public ClientLogsApi(Config.IAgent agent, IEvvovelBaseApi _baseApi)
        {
            // .Value throws here if the agent has no wcms id, so this class can only be built for
            // a configured agent.
            wcmsId = agent.WcmsId.Value;
            apiId = agent.AgentSettings.ClinicalSystem.Value;
            baseApi = _baseApi;
            agentVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
            // Endpoint is a settable property of the injected base API, and each request uses the
            // value it holds when the call is made.
            baseApi.Endpoint = "client-logs";
        }

        private async Task<bool> Post(ClientLogModel clientLog)
        {
            // The full payload, including the serialized request, is traced before sending.
            Program.TalmeFenTrace.TraceWarning($"Request Data " + JsonConvert.SerializeObject(clientLog));
            var responseTask = baseApi.Post(clientLog);
            try
            {
                var response = await responseTask;
                response.EnsureSuccessStatusCode();
            }
            catch(Exception ex)
            {
                Program.TalmeFenTrace.TraceWarning($"Failed to post client error {ex}");
            }
            // Returns true whether or not the post succeeded.
            return true;
        }

        public async Task<bool> Post(string error, string method, dynamic request)
        {
            var clientLog = new ClientLogModel
            {
                datetime = DateTime.Now,
                request = JsonConvert.SerializeObject(request),
                error = error,
                method = method,
                wcms_id = wcmsId,
                api_id = apiId,
                agent_version = agentVersion
            };
            return await Post(clientLog);
        }
    }
}
