/*
 * Builds a mock coded-data list for one patient from the hash of the patient's ID: the hash sets a
 * start month and how many catalogue entries to take, each dated a day later than the last.
 */
using System;

namespace calvovio.library.domain.mock
{
	public class coded_data_list
	{
    public static calvovio.library.domain.coded_data_list ForPatient(calvovio.library.domain.patient patient)
    {
      int hash = Math.Abs(patient.ID.GetHashCode());
      // For example, hash 100 gives year 1980 + 32 and month 4 + 1, so 1 May 2012.
      DateTime startDate = new DateTime(1980 + hash % 34, hash % 12 + 1, 1);

      // generate random number of coded data
      calvovio.library.domain.coded_data[] data_array = coded_data.All;
      int count = hash % data_array.Length;

      calvovio.library.domain.coded_data_list l = new calvovio.library.domain.coded_data_list();
      // Starting at 1 with count below Length keeps i within the array.
      for (int i = 1; i <= count; i++)
      {
        calvovio.library.domain.coded_data item = data_array[i];
        item.AssignedDate = startDate.AddDays(i);
        l.Add(item);
      }
      return l;
    }
	}
}
