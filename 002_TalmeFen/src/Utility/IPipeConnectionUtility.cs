namespace TalmeFen.Utility
{
    /// <summary>
    /// A small abstraction over a pipe connection, allowing minimal information to be seen.
    /// </summary>
    public interface IPipeConnectionUtility<T>
    {
        /// <summary>
        /// The pipe name, used to establish the connection.
        /// </summary>
        string PipeName { get; }
    }
}
