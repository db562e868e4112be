using System.IO;
using System.Net;

namespace TalmeFen.Utility
{
    /// <summary>
    /// An HttpClient (which has the plain calls), with the JSON calls of System.Net.Http.Formatting
    /// and the GET calls that retry.
    /// </summary>
    public class HttpClientUtility : HttpClient, IHttpClientUtility
    {
        public Task<HttpResponseMessage> PutAsJsonAsync<T>(string requestUri, T value)
        {
            return HttpClientExtensions.PutAsJsonAsync(this, requestUri, value);
        }

        public Task<HttpResponseMessage> PostAsJsonAsync<T>(string requestUri, T value)
        {
            return HttpClientExtensions.PostAsJsonAsync(this, requestUri, value);
        }

        public async Task<string> GetStringAsyncWithRetry(string requestUri, int maxAttempts = 5)
        {
            using (HttpResponseMessage response = await GetWithRetry(requestUri, maxAttempts))
            {
                return await response.Content.ReadAsStringAsync();
            }
        }

        public async Task<Stream> GetStreamAsyncWithRetry(string requestUri, int maxAttempts = 5)
        {
            HttpResponseMessage response = await GetWithRetry(requestUri, maxAttempts);
            return await response.Content.ReadAsStreamAsync();
        }

        /// <summary>
        /// A status other than 200 is tried again; the last attempt's non-success status throws.
        /// </summary>
        private async Task<HttpResponseMessage> GetWithRetry(string requestUri, int maxAttempts)
        {
            for (int attempt = 1; ; attempt++)
            {
                HttpResponseMessage response = await GetAsync(requestUri);
                if (response.StatusCode == HttpStatusCode.OK || attempt >= maxAttempts)
                {
                    return response.EnsureSuccessStatusCode();
                }
                response.Dispose();
            }
        }
    }
}
