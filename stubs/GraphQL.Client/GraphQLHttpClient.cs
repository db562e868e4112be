// Stand-in for the GraphQL.Client library (not served by any registry): the client interface and an
// HTTP client that posts each operation as JSON ({query, operationName, variables}) with
// Newtonsoft.Json and reads back {data, errors}; GraphQL errors come back in the response.
using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using GraphQL.Client.Http;
using Newtonsoft.Json;

namespace GraphQL.Client.Abstractions
{
    public interface IGraphQLClient
    {
        Task<GraphQLResponse<TResponse>> SendQueryAsync<TResponse>(GraphQLRequest request, CancellationToken cancellationToken = default);

        Task<GraphQLResponse<TResponse>> SendMutationAsync<TResponse>(GraphQLRequest request, CancellationToken cancellationToken = default);
    }
}

namespace GraphQL.Client.Http
{
    public class GraphQLHttpClientOptions
    {
        /// <summary>
        /// The address every operation is posted to.
        /// </summary>
        public Uri EndPoint { get; set; }
    }

    public class GraphQLHttpClient : Abstractions.IGraphQLClient
    {
        public GraphQLHttpClientOptions Options { get; }

        public HttpClient HttpClient { get; }

        public GraphQLHttpClient(GraphQLHttpClientOptions options, HttpClient httpClient)
        {
            Options = options;
            HttpClient = httpClient;
        }

        public Task<GraphQLResponse<TResponse>> SendQueryAsync<TResponse>(GraphQLRequest request, CancellationToken cancellationToken = default)
        {
            return SendAsync<TResponse>(request, cancellationToken);
        }

        public Task<GraphQLResponse<TResponse>> SendMutationAsync<TResponse>(GraphQLRequest request, CancellationToken cancellationToken = default)
        {
            return SendAsync<TResponse>(request, cancellationToken);
        }

        /// <summary>
        /// Queries and mutations travel the same way over HTTP. A body that carries GraphQL errors
        /// is returned with them, whatever the status; any other non-success status throws.
        /// </summary>
        private async Task<GraphQLResponse<TResponse>> SendAsync<TResponse>(GraphQLRequest request, CancellationToken cancellationToken)
        {
            string body = JsonConvert.SerializeObject(new
            {
                query = request.Query,
                operationName = request.OperationName,
                variables = request.Variables
            });

            using (var content = new StringContent(body, Encoding.UTF8, "application/json"))
            using (var response = await HttpClient.PostAsync(Options.EndPoint, content, cancellationToken).ConfigureAwait(false))
            {
                string text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                GraphQLResponse<TResponse> result = null;
                try
                {
                    result = JsonConvert.DeserializeObject<GraphQLResponse<TResponse>>(text);
                }
                catch (JsonException) when (!response.IsSuccessStatusCode)
                {
                }

                if (!response.IsSuccessStatusCode && (result?.Errors == null || result.Errors.Length == 0))
                {
                    response.EnsureSuccessStatusCode();
                }

                return result;
            }
        }
    }
}
