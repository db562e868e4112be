namespace TalmeFen.Utility
{
    /// <summary>
    /// Abstraction over the initilzation of pipe server utility objects.
    /// </summary>
    public interface IPipeServerFactory
    {
        /// <summary>
        /// Full access to the server utility, in this case the generic type.
        /// </summary>
        IPipeServerUtility<T> Create<T>(string pipeName);
    }
}
