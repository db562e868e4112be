/*
 * Logon failure variant of MISISAPIException that only forwards its message and description
 * constructors.
 */
namespace calvovio.library
{
	public class MISISAPILogonException : MISISAPIException

	{
	    public MISISAPILogonException(string Message)
            : base(Message)
        {
        }

        public MISISAPILogonException(string description, string message)
            : base(description, message)
        {
        }
	}
}
