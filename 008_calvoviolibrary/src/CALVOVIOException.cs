/*
 * Base exception for the library, whose two constructors pass message and inner exception straight
 * to Exception.
 */
using System;

namespace calvovio.library
{
	public class CALVOVIOException : Exception
	{
        public CALVOVIOException(string message)
            : base(message)
        {
        }

        public CALVOVIOException(string message, Exception innerException) :
            base(message, innerException)
        {
        }
    }
}
