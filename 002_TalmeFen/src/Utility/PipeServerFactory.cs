/*
 * Builds a new, not yet started pipe server for the given name on each call.
 */
namespace TalmeFen.Utility
{
    public class PipeServerFactory : IPipeServerFactory
    {
        public IPipeServerUtility<T> Create<T>(string pipeName)
        {
            return new PipeServerUtility<T>(pipeName);
        }
    }
}
