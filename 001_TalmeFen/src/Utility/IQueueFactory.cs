/*
 * Factory contract whose Create returns an IQueue.
 */
namespace TalmeFen.Utility
{
    public interface IQueueFactory
    {
        IQueue Create();
    }
}
