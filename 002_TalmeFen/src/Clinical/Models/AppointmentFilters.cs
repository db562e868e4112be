/*
 * Holds slot type names from the JSON key slotTypes and copies them into the library's
 * AppointmentFilters.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace TalmeFen.Clinical.Models
{
	public class AppointmentFilters
	{
		[JsonProperty("slotTypes")]
		public List<string> SlotTypes { get; set; }

		public calvovio.library.AppointmentFilters ToCalvovio() 
		{
			return new calvovio.library.AppointmentFilters()
			{
				SlotTypes = SlotTypes,
			};
		}
	}
}
