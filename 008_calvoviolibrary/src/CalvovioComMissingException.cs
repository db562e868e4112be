using System;

namespace calvovio.library
{
	/// <summary>
	/// Raised when a required COM component cannot be used. It adds nothing beyond
	/// CALVOVIOException.
	/// </summary>
	public class CalvovioComMissingException : CALVOVIOException

	{
        public CalvovioComMissingException(string message)
            : base(message)
        {
        }

        public CalvovioComMissingException(string message, Exception innerException):
            base (message, innerException)
	    {
        }
	}
}
