/*
 * Sends free-text messages to the client-logs endpoint through the injected base API, stamping
 * each with local time, the agent's WcmsId and this assembly's file version. The constructor sets
 * that endpoint on the base API, so its later requests go there. Send failures are logged as
 * warnings and never reach the caller.
 */
using TalmeFen.Config;
using TalmeFen.Models;
using Newtonsoft.Json;
using System.Diagnostics;

namespace TalmeFen.Api
{
    public class ClientLogsApi : IClientLogsApi
    {
        private readonly IEvvovelBaseApi baseApi;
        private readonly int? wcmsId;
        private readonly string agentVersion;

        public ClientLogsApi(IAgent agent, IEvvovelBaseApi _baseApi)
        {
            wcmsId = agent?.WcmsId;
            baseApi = _baseApi;
            agentVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileVersion ?? "unknown";
            baseApi.Endpoint = "client-logs";
        }

        /// <summary>
        /// Non-success status codes throw through EnsureSuccessStatusCode and are handled like
        /// network errors: logged as a warning, and the method still returns true.
        /// </summary>
        private async Task<bool> Post(ClientLogModel clientLog)
        {
            Facade.Log.LogDebug("Request Data {data}", JsonConvert.SerializeObject(clientLog));
            var postTask = baseApi.Post(clientLog);
            try
            {
                var response = await postTask;
                response.EnsureSuccessStatusCode();
            } catch (Exception ex)
            {
                Facade.Log.LogWarning("Failed to post client error {ex}", ex);
            }
            
            return true;
        }

        public async Task<bool> Post(string message)
        {
            ClientLogModel clientLog = new() { datetime = DateTime.Now, wcms_id = wcmsId, agent_version = agentVersion, error = message, method = "generic" };
            bool res = await Post(clientLog);
            return res;
        }
    }
}
