/*
 * Clinical response carrying staff under StaffList, not Result.
 */
using calvovio.library.domain;

namespace TalmeFen.Clinical.Models
{
    public class StaffListResponse : AbstractClinicalResponse
    {
        public List<staff> StaffList { get; set; }
    }
}
