/*
 * Clinical response whose Result is one patient.
 */
using calvovio.library.domain;

namespace TalmeFen.Clinical.Models;

public class GetPatientDetailsResponse : AbstractClinicalResponse
{
    public patient Result { get; set; }
}
