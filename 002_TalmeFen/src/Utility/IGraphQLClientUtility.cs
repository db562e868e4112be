using GraphQL;
using GraphQL.Client.Abstractions;
using GraphQL.Client.Http;
using System.Net.Http;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Low cost wrapper around the GraphQL.Client library.
    /// </summary>
    public interface IGraphQLClientUtility : IGraphQLClient
    {
        /// <summary>
        /// Options for the http client wrapped by this client.
        /// </summary>
        GraphQLHttpClientOptions Options { get; }

        /// <summary>
        /// The underlying http client wrapped by this client
        /// </summary>
        HttpClient HttpClient { get; }
    }
}
