/*
 * GraphQL client contract that also exposes its HTTP client options and an HttpClient.
 */
using GraphQL.Client.Abstractions;
using GraphQL.Client.Http;
using System.Net.Http;

namespace TalmeFen.Utility
{
    public interface IGraphQLClientUtility : IGraphQLClient
    {
        GraphQLHttpClientOptions Options { get; }
        HttpClient HttpClient { get; }
    }
}
