/*
 * Throttling variant of MISISAPIException that only forwards its message and description
 * constructors.
 */
namespace calvovio.library
{
	public class MISISAPIThrottleException : MISISAPIException

	{
        public MISISAPIThrottleException(string Message)
            : base(Message)
        {
        }

        public MISISAPIThrottleException(string description, string message)
            : base(description, message)
        {
        }
	}
}
