/*
 * Clinical response whose Result lists sites.
 */
using calvovio.library.domain;

namespace TalmeFen.Clinical.Models
{
    public class GetLocationsResponse : AbstractClinicalResponse
    {
        public IEnumerable<site> Result { get; set; }
    }
}
