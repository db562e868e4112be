/*
 * A thin pass-through that forwards queries and mutations to the GraphQL client utility. It
 * returns that utility's task without awaiting it, so results and errors come straight from the
 * utility.
 */
using TalmeFen.Utility;
using GraphQL;

namespace TalmeFen.Api
{
    public class BaseGraphQL : IBaseGraphQL
    {
        private IGraphQLClientUtility graphQLClient;

        public BaseGraphQL(IGraphQLClientUtility graphQLClient)
        {
            this.graphQLClient = graphQLClient;
        }

        public Task<GraphQLResponse<T>> SendQueryAsync<T>(GraphQLRequest query)
        {
            return graphQLClient.SendQueryAsync<T>(query);
        }

        public Task<GraphQLResponse<T>> SendMutationAsync<T>(GraphQLRequest query)
        {
            return graphQLClient.SendMutationAsync<T>(query);
        }
    }
}
