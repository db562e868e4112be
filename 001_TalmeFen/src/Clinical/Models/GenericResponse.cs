/*
 * An untyped, overridable Result with a success flag and an error message.
 */
namespace TalmeFen.Clinical.Models
{
    public class GenericResponse
    {
        public virtual object Result { get; set; }
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }

    }
}
