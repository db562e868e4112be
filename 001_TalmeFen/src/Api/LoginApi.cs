/*
 * Posts the username and password to "agent-login", records success or failure on the status
 * service, and returns the access token from the JSON reply. Transport and HTTP errors are
 * reported and then rethrown, so the caller sees the original exception.
 */
using TalmeFen.Api.RestModels;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Net.Http;
using System.Security.Authentication;
using System.Threading.Tasks;

namespace TalmeFen.Api
{
    public class LoginApi : ILoginApi
    {
        private readonly IEvvovelBaseApi baseApi;
        private readonly IStatusService statusService;

        public LoginApi(IEvvovelBaseApi _baseApi, IStatusService _statusService)
        {
            statusService = _statusService;
            baseApi = _baseApi;
            baseApi.Endpoint = "agent-login";
        }

        public async Task<string> Login(string username, string password)
        {
            Task<HttpResponseMessage> responseTask = baseApi.Post(new { username = username, password = password});
            HttpResponseMessage response;
            try
            {
                response = await responseTask;
                response.EnsureSuccessStatusCode();
                statusService.EvvovelSuccessStatus();
            }
            catch (Exception e)
            {
                // Passes true as the second status flag; the task API passes false for the same
                // message.
                statusService.EvvovelFailStatus("Failed to contact servers: " + e.Message, true);
                throw;
            }

            var respContent = await response.Content.ReadAsStringAsync();

            Program.TalmeFenTrace.TraceVerbose("Login response received");

            // Throws if the reply lacks access_token, because SessionModel marks it as required.
            return JObject.Parse(respContent).ToObject<SessionModel>().AccessToken;
        }
    }
}
