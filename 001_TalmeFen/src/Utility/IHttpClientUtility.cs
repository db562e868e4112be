/*
 * Subset of HttpClient members: shared default request headers, GET by URI, and PUT or POST of a
 * typed value serialized as JSON.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace TalmeFen.Utility
{
    public interface IHttpClientUtility
    {
        HttpRequestHeaders DefaultRequestHeaders { get; }
        Task<HttpResponseMessage> GetAsync(string requestUri);
        Task<HttpResponseMessage> PutAsJsonAsync<T>(string requestUri, T value);
        Task<HttpResponseMessage> PostAsJsonAsync<T>(string requestUri, T value);
    }
}
