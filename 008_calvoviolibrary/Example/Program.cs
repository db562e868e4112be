using System;
using System.Collections.Specialized;
using System.Linq;
using calvovio.library;
using calvovio.library.ClinicalAPI;

namespace calvovio.library.Example
{
    /// <summary>
    /// Does what the library's callers (010's ClinicalUIInteractionManager, the agent's ClinicalSystem) do:
    /// chooses the clinical system by its identifier, sets it up with its connection parameters, and asks it
    /// for the practice, the user, a patient search and today's booked appointments.
    /// Usage: calvovio.library.Example.exe [identifier [name=value ...]], e.g. TPP_SystmOne host=127.0.0.1 port=5070 api_key=x
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            var id = args.Length > 0 ? (identifiers)Enum.Parse(typeof(identifiers), args[0]) : identifiers.Mock;
            var parameters = new StringDictionary();
            foreach (var pair in args.Skip(1).Select(a => a.Split(new[] { '=' }, 2)))
            {
                parameters[pair[0]] = pair[1];
            }

            IClinicalAPI api = ClinicalAPIModule.FromId(id);
            api.Setup(null, parameters);

            var organisation = api.primary_organisation();
            Console.WriteLine("organisation: {0} {1}", organisation.ID, organisation.NationalCode);
            var staff = api.staff_getcurrent();
            Console.WriteLine("current staff: {0} {1}", staff.ID, staff.Fullname);
            var found = api.patient_search(new domain.patient_search_criteria { Surname = "a" });
            Console.WriteLine("patients with 'a' in the surname: {0} ({1})", found.matches.Count, found.outcome);
            var booked = api.get_booked_appointments_by_date(DateTime.Today, DateTime.Today.AddDays(1));
            Console.WriteLine("booked today: {0}", booked.Count());
            api.Teardown();
        }
    }
}
