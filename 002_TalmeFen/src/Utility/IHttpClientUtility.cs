using System.IO;
using System.Net.Http;
using System.Threading.Tasks;

namespace TalmeFen.Utility
{
    /// <summary>
    /// A thin wrapper around an HttpClient
    /// </summary>
    public interface IHttpClientUtility
    {
        /// <summary>
        /// Gets the headers which should be sent with each request.
        /// </summary>
        System.Net.Http.Headers.HttpRequestHeaders DefaultRequestHeaders { get; }
        /// <summary>
        /// Sends a GET request to the specified Uri as an asynchronous operation.
        /// </summary>
        Task<HttpResponseMessage> GetAsync(string requestUri);
        /// <summary>
        /// Sends a PUT request with a value serialized with a media type formatter to the specified Uri as an asynchronous operation.
        /// </summary>
        Task<HttpResponseMessage> PutAsJsonAsync<T>(string requestUri, T value);
        /// <summary>
        /// Sends a POST request with a value serialized with a media type formatter to the specified Uri as an asynchronous operation.
        /// </summary>
        Task<HttpResponseMessage> PostAsJsonAsync<T>(string requestUri, T value);
        /// <summary>
        /// Sends a GET request to the specified Uri and returns the response body as a string in an asynchronous operation.
        /// </summary>
        Task<string> GetStringAsync(string requestUri);
        /// <summary>
        /// Sends a GET request to the specified Uri and returns the response body as a stream in an asynchronous operation.
        /// </summary>
        Task<Stream> GetStreamAsync(string requestUri);
        /// <summary>
        /// Sends a GET request to the specified Uri and returns the response body as a string in an asynchronous operation.
        /// If the response status code is anything other than 200 (Ok), it will retry the request up to the specified number of times.
        /// </summary>
        Task<string> GetStringAsyncWithRetry(string requestUri, int maxAttempts = 5);
        /// <summary>
        /// Sends a GET request to the specified Uri and returns the response body as a stream in an asynchronous operation.
        /// If the response status code is anything other than 200 (Ok), it will retry the request up to the specified number of times.
        /// </summary>
        Task<Stream> GetStreamAsyncWithRetry(string requestUri, int maxAttempts = 5);
    }
}
