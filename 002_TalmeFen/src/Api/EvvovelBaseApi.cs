/*
 * Builds request URLs as the base address, a slash and Endpoint, where the base address is
 * LegacyUrl followed by ApiPath from the settings. The constructor adds a user agent carrying the
 * assembly version, a JSON Accept header and a bearer token from the agent to the client's default
 * headers, so every request carries them. Callers set Endpoint before calling Get, Put or Post.
 */
using TalmeFen.Config;
using TalmeFen.Utility;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using System.Net.Http.Headers;
using System.Reflection;

namespace TalmeFen.Api
{
    public class EvvovelBaseApi : IEvvovelBaseApi
    {
        public string Endpoint { get; set; } = "";
        private readonly IHttpClientUtility client;
        private readonly string baseAddress;

        public EvvovelBaseApi(IOptions<AppSettings> options, IAgent agent, IHttpClientUtility _client)
        {
            AppSettings settings = options.Value;
            client = _client;
            string version = Assembly.GetExecutingAssembly().GetName().Version?.ToString() ?? "unknown";
            baseAddress = settings.LegacyUrl + settings.ApiPath;
            client.DefaultRequestHeaders.UserAgent.Add(new ProductInfoHeaderValue("TalmeFen", version));
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", agent.Token);
        }

        public Task<HttpResponseMessage> Get(Dictionary<string, string> urlParams)
        {
            // Pairs are joined as given, e.g. {a: 1, b: 2} gives "?a=1&b=2"; a null or empty
            // dictionary gives no "?" at all.
            string paramValue = urlParams == null ? "" : String.Join("&", urlParams.Select(x => x.Key + "=" + x.Value));
            if (!string.IsNullOrEmpty(paramValue))
            {
                paramValue = "?" + paramValue;
            }

            var url = baseAddress + "/" + Endpoint + paramValue;
            Facade.Log.LogInformation("Calling GET {url}", url);
            return client.GetAsync(url);
        }

        public Task<HttpResponseMessage> Put(string id, object values)
        {
            // The id becomes a path segment, e.g. Endpoint "items" and id "5" give baseAddress +
            // "/items/5".
            var url = $"{baseAddress}/{Endpoint}/{id}";
            Facade.Log.LogInformation("Calling PUT {url}", url);
            return client.PutAsJsonAsync<object>(url, values);
        }

        public Task<HttpResponseMessage> Post(object values)
        {
            // The values object is sent as the JSON body to the bare endpoint URL, with no id or
            // query string.
            var url = baseAddress + "/" + Endpoint;
            Facade.Log.LogInformation("Calling POST {url}", url);
            return client.PostAsJsonAsync<object>(url, values);
        }
    }
}
