/*
 * Reads and updates touch clinical task records at "touch-clinical-tasks" for the agent's wcms id.
 * Get fetches the list and unwraps it from the _embedded envelope. The two public Put overloads
 * build a partial task, either with a serialized response or with the fetched flag, and share one
 * private Put that sends it by id. Each call reports success or failure to the status service with
 * the false flag. Errors are rethrown, except a 409 Conflict on Put, which returns false.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace TalmeFen.Api
{
    public class TouchClinicalTasksApi : ITouchClinicalTasksApi
    {
        private readonly IEvvovelBaseApi baseApi;
        /// <summary>
        /// Nullable; a null id becomes an empty string, giving "?wcms_id=".
        /// </summary>
        private readonly int? wcmsId;
        private readonly IStatusService statusService;

        public TouchClinicalTasksApi(Config.IAgent agent, IEvvovelBaseApi _baseApi, IStatusService _statusService)
        {
            statusService = _statusService;
            wcmsId = agent.WcmsId;
            baseApi = _baseApi;
            baseApi.Endpoint = "touch-clinical-tasks";
        }

        public async Task<TouchClinicalTaskModel[]> Get()
        {
            var urlParams = new Dictionary<string, string>
            {
                { "wcms_id", wcmsId.ToString()}
            };
            var responseTask = baseApi.Get(urlParams);
            HttpResponseMessage response;
            try
            {
                response = await responseTask;
                response.EnsureSuccessStatusCode();
                statusService.EvvovelSuccessStatus();
            }
            catch (Exception e)
            {
                statusService.EvvovelFailStatus("Failed to contact servers: " + e.Message, false);
                throw;
            }

            var respContent = await response.Content.ReadAsStringAsync();

            Program.TalmeFenTrace.TraceVerbose(respContent);

            // Throws a NullReferenceException if _embedded or touch_clinical_tasks is missing,
            // since the JObject indexer returns null.
            return JObject.Parse(respContent)["_embedded"]["touch_clinical_tasks"].ToObject<TouchClinicalTaskModel[]>();
        }

        /// <summary>
        /// A 409 returns false yet still counts as contact success; any other non-success status
        /// throws from EnsureSuccessStatusCode, is reported, and is rethrown.
        /// </summary>
        private async Task<bool> Put(TouchClinicalTaskModel task)
        {
            var responseTask = baseApi.Put(task.id, task);
            bool success = true;
            try
            {
                var response = await responseTask;
                if (response.StatusCode == HttpStatusCode.Conflict)
                {
                    success = false;
                }
                else
                {
                    response.EnsureSuccessStatusCode();
                }
                statusService.EvvovelSuccessStatus();
            }
            catch (Exception e)
            {
                statusService.EvvovelFailStatus("Failed to contact servers: " + e.Message, false);
                throw;
            }
            return success;
        }

        public async Task<bool> Put(dynamic response, string id)
        {
            // The response is stored as a JSON string, so the server receives nested JSON text in
            // this field.
            var task = new TouchClinicalTaskModel
            {
                response = JsonConvert.SerializeObject(response),
                wcms_id = wcmsId,
                id = id
            };
            return await Put(task);
        }

        public async Task<bool> PutFetched(string id)
        {
            // Sent as the string "true", not as a boolean.
            var task = new TouchClinicalTaskModel
            {
                fetched = "true",
                wcms_id = wcmsId,
                id = id
            };
            return await Put(task);
        }
    }
}
