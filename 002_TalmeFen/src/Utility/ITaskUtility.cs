using System.Threading.Tasks;

namespace TalmeFen.Utility
{
    /// <summary>
    /// A small abstraction over some operation in the Task util object.
    /// </summary>
    public interface ITaskUtility
    {
        /// <summary>
        /// Creates a task that will complete after a time delay.
        /// </summary>
        Task Delay(int millisecondsDelay);
    }
}
