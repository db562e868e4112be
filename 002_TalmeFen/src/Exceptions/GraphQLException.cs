/*
 * Joins the GraphQL errors' messages with "; " into the exception message and keeps the array in
 * Errors.
 */
using GraphQL;

namespace TalmeFen.Exceptions;

public class GraphQLException : Exception
{
    public GraphQLException(GraphQLError[] errors) : base(string.Join("; ", errors.Select(e => e.Message)))
    {
        Errors = errors;
    }

    public GraphQLError[] Errors { get; private set; } = null!;
}
