/*
 * Wraps an HTTP client utility for the JSON REST API. The constructor sets default headers once: a
 * product user agent with the assembly version, JSON accept, and a bearer token. Get, Put and Post
 * build the URL from the configured base address plus the settable Endpoint, and return the
 * request task unawaited, so callers await it and handle its errors.
 */
using TalmeFen.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.Reflection;
using System.Threading.Tasks;

namespace TalmeFen.Api
{
    public class EvvovelBaseApi : IEvvovelBaseApi
    {
        private readonly IHttpClientUtility client;
        private readonly string baseAddress;

        public string Endpoint { get; set; }

        public EvvovelBaseApi(Config.AppSettings config, Config.IAgent agent, IHttpClientUtility _client)
        {
            client = _client;
            var assemblyVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            // Joined with no separator, so ApiPath must carry its own leading slash.
            baseAddress = config.Url + config.ApiPath;
            client.DefaultRequestHeaders.UserAgent.Add(new ProductInfoHeaderValue("TalmeFen", assemblyVersion));
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            // The token is read once, so later changes to agent.Token do not reach these headers.
            client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", agent.Token);
        }

        public Task<HttpResponseMessage> Get(Dictionary<string, string> urlParams)
        {
            // Pairs are joined as key=value with '&'; {wcms_id: 12} gives "?wcms_id=12", and an
            // empty dictionary adds no '?' at all.
            var urlParamsText = string.Join("&", urlParams.Select(x => $"{x.Key}={x.Value}"));
            if (!string.IsNullOrEmpty(urlParamsText))
            {
                urlParamsText = $"?{urlParamsText}";
            }
            var uri = $"{baseAddress}/{Endpoint}{urlParamsText}";
            Program.TalmeFenTrace.TraceInformation("Calling GET " + uri);
            return client.GetAsync(uri);
        }

        public Task<HttpResponseMessage> Put(string id, dynamic values)
        {
            var uri = $"{baseAddress}/{Endpoint}/{id}";
            Program.TalmeFenTrace.TraceInformation($"Calling PUT " + uri);
            // The cast to object lets the generic JSON extension serialize the value by its
            // runtime type.
            return client.PutAsJsonAsync<object>(uri, (object)values);
        }

        public Task<HttpResponseMessage> Post(dynamic values)
        {
            var uri = $"{baseAddress}/{Endpoint}";
            Program.TalmeFenTrace.TraceInformation($"Calling POST " + uri);
            return client.PostAsJsonAsync<object>(uri, (object)values);
        }
    }
}
