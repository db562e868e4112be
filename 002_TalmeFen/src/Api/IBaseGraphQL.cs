using GraphQL;

namespace TalmeFen.Api;

/// <summary>
/// Sends GraphQL operations; GraphQL errors come back in the response.
/// </summary>
public interface IBaseGraphQL
{
	Task<GraphQLResponse<T>> SendQueryAsync<T>(GraphQLRequest query);

	Task<GraphQLResponse<T>> SendMutationAsync<T>(GraphQLRequest query);
}
