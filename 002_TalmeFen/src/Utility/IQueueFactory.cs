namespace TalmeFen.Utility
{
    /// <summary>
    /// An abstraction representing the creation of new queues.
    /// </summary>
    public interface IQueueFactory
    {
        /// <summary>
        /// Creates a new queue.
        /// </summary>
        IQueue Create();
    }
}
