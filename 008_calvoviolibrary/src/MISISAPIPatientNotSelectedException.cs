/*
 * MISISAPIException variant for the case where no patient is selected; it only forwards the
 * message and description constructors.
 */
namespace calvovio.library
{
	public class MISISAPIPatientNotSelectedException : MISISAPIException

	{
        public MISISAPIPatientNotSelectedException(string Message)
            : base(Message)
        {
        }

        public MISISAPIPatientNotSelectedException(string description, string message)
            : base(description, message)
        {
        }
	}
}
