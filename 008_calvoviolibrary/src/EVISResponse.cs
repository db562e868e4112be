/*
 * Holds a response text, an error message and an optional request id.
 */
namespace calvovio.library
{
    public class EVISResponse
    {
        public string ErrorMessage;
        public string Response;
        public int? RequestId;
    }
}
