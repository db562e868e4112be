using GraphQL.Client.Http;
using Microsoft.Extensions.Options;
using TalmeFen.Config;

namespace TalmeFen.Utility
{
    /// <summary>
    /// The GraphQL client, posting to the settings' ApiUrl + GraphQLPath over its own HttpClient.
    /// </summary>
    public class GraphQLClientUtility : GraphQLHttpClient, IGraphQLClientUtility
    {
        public GraphQLClientUtility(IOptions<AppSettings> options)
            : base(new GraphQLHttpClientOptions { EndPoint = new Uri(options.Value.ApiUrl + options.Value.GraphQLPath) }, new HttpClient())
        {
        }
    }
}
