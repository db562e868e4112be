/*
 * Turns a raw response string into a typed AbstractResponse, choosing the subclass from the
 * request it answers. Make first checks for an error payload and then switches on the request's
 * function name. The chosen constructor parses the text through the AbstractResponse base, so
 * malformed XML or a missing Response element comes out of Make as an exception, not as a null
 * result.
 */
using System;
using System.Linq;
using calvovio.library.class42.request;

namespace calvovio.library.class42.response
{
    /// <summary>
    /// Factory to create specific objects of type AbstractResponse from xml
    /// </summary>
    class Factory
    {
        public Factory() { }
        public static AbstractResponse Make(calvovio.library.class42.request.Request inResponseTo, string input)
        {
            if (inResponseTo == null) { throw new ArgumentNullException("inResponseTo"); }
            if (string.IsNullOrEmpty(input)) { throw new ArgumentNullException("input"); }
            AbstractResponse response;
            // This is a plain substring test. Error is chosen only when the ErrorMessage start tag
            // directly follows the Response start tag, whatever function was called.
            if (input.Contains("<Response><ErrorMessage>"))
            {
                response = new Error(input);
            }
            else
            {
                // Names must match exactly, case included, so each new response type needs its own
                // case here.
                switch (inResponseTo.Function.Name)
                {
                    case ("GetAppointmentSlots"):
                        response = new GetAppointmentSlots(input);
                        break;
                    case ("GetCurrentActivity"):
                        response = new GetCurrentActivity(input);
                        break;
                    case ("GetDiary"):
                        response = new GetDiary(input);
                        break;
                    case ("GetDocument"):
                        response = new GetDocument(input);
                        break;
                    case ("GetOrganisationMetaData"):
                        response = new GetOrganisationMetaData(input);
                        break;
                    case ("GetPatientRecord"):
                        response = new GetPatientRecord(input);
                        break;
                    case ("IsPatientRetrieved"):
                        response = new IsPatientRetrieved(input);
                        break;
                    case ("PatientSearch"):
                        response = new PatientSearch(input);
                        break;
                    case ("UpdatePatientRecord"):
                        response = new UpdatePatientRecord(input);
                        break;
                    // Any other name throws, so Make either returns a typed response or raises an
                    // exception.
                    default:
                        throw new InvalidOperationException("Unknown TPP Function Name in inResponseTo.Function.Name");
                }
            }
            return response;
        }
    }
}
