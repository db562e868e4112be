// Stand-in for the GraphQL.Client library (not served by any registry): the request and response
// types of the `GraphQL` namespace that the agent uses.
namespace GraphQL
{
    /// <summary>
    /// One operation: its text, the name of the operation to run, and its variables.
    /// </summary>
    public class GraphQLRequest
    {
        public string Query { get; set; }

        public string OperationName { get; set; }

        public object Variables { get; set; }
    }

    /// <summary>
    /// The server's answer: the data of type T and the errors it reported (null when there were
    /// none).
    /// </summary>
    public class GraphQLResponse<T>
    {
        public T Data { get; set; }

        public GraphQLError[] Errors { get; set; }
    }

    /// <summary>
    /// One entry of the response's "errors" list.
    /// </summary>
    public class GraphQLError
    {
        public string Message { get; set; }
    }
}
