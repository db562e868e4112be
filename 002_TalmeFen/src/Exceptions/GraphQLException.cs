using GraphQL;

namespace TalmeFen.Exceptions;

public class GraphQLException : Exception
{
    public GraphQLError[] Errors { get; private set; } = null!;
}
