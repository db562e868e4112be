/*
 * Library exception that carries only a message and adds nothing to CALVOVIOException.
 */
namespace calvovio.library
{
    public class CALVOVIOWebServerException : CALVOVIOException
    {
        public CALVOVIOWebServerException(string message) : base(message)
        { 

        }

    }
}
