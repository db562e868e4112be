/*
 * Attach result holding the string returned by base_attach.
 */
namespace TalmeFen.Clinical.Models
{
	public class AttachResponse : AbstractClinicalResponse
	{
		public string? Result { get; set; }
	}
}
