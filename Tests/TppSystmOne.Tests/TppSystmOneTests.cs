/*
 * Runs the TPP SystmOne implementation of IClinicalAPI against an in-process Server on a loopback
 * port, with one server and one connected API per test instance. The constructor picks a free
 * port, starts the server there and connects through Connect. Connect follows a caller's order:
 * resolve by identifier, attach the device-id setting handlers, then Setup. Dispose tears down the
 * API before disposing the server. Tests call interface members and compare results with the
 * practice data the server seeds, listed in the class summary. A few go through Tpp for members of
 * the concrete class.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using calvovio.library;
using calvovio.library.ClinicalAPI;
using calvovio.library.domain;
using SystmOneServer;
using Xunit;

namespace TppSystmOne.Tests
{
    /// <summary>
    /// Each test runs the SystmOne jobs of the TPP class against a fresh stand-in server (stubs/SystmOneServer) on a
    /// free loopback port. Its practice: patients 9990000018 (Jane Doe), 9990000026 (John Smith), 9990000034 (Amy
    /// Patel); staff drsmith, nursejones, reception1; today's slots: drsmith GP Clinic 8 x Routine from 09:00,
    /// drsmith Telephone Clinic 4 x Telephone from 14:00, nursejones Nurse Clinic 6 x Nurse Appointment from 10:00;
    /// booked: Jane 09:00 (drsmith), John 10:20 (nursejones), Amy 10:00 (nursejones, finished).
    /// </summary>
    public class TppSystmOneTests : IDisposable
    {
        private const string Jane = "9990000018", John = "9990000026", Amy = "9990000034";
        /// <summary>
        /// Evaluated once at type initialisation; every Today..Tomorrow range covers the whole
        /// current day, when all seeded slots fall.
        /// </summary>
        private static readonly DateTime Today = DateTime.Today, Tomorrow = DateTime.Today.AddDays(1);

        private readonly int _port;
        private readonly Server _server;
        private readonly IClinicalAPI _api;

        public TppSystmOneTests()
        {
            // Binding to port 0 lets the OS choose a free port, which is read from LocalEndpoint
            // before the probe releases it for Server.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            _port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _server = new Server(_port);
            // The shared connection gets no handlers, so no device id is supplied or persisted.
            _api = Connect(null, null);
        }

        public void Dispose()
        {
            // The API is torn down first, while the server it talks to is still listening.
            _api.Teardown();
            _server.Dispose();
        }

        /// <summary>What a caller does: FromId, the device id handlers, then Setup.</summary>
        private IClinicalAPI Connect(Func<string> storedDeviceId, Action<string> persistDeviceId)
        {
            IClinicalAPI api = ClinicalAPIModule.FromId(identifiers.TPP_SystmOne);
            // Cast to the settings interface so the test can answer GetSetting and observe
            // PersistSetting as a host would.
            var settings = (IClinicalAPIPersistentSettings)api;
            if (storedDeviceId != null)
                settings.GetSetting += (s, e) => { if (e.key == "device_id") e.value = storedDeviceId(); };
            if (persistDeviceId != null)
                settings.PersistSetting += (s, e) => { if (e.key == "device_id") persistDeviceId(e.value); };
            // The response timeout is 10000 ms, and the port is the one the constructor gave
            // Server.
            api.Setup(null, new StringDictionary { { "host", "127.0.0.1" }, { "port", _port.ToString() }, { "api_key", "test-key" }, { "msecs_to_wait_for_response", "10000" } });
            return api;
        }

        /// <summary>
        /// The concrete type exposes get_patient_consent and get_changed_patients, which the
        /// interface doesn't.
        /// </summary>
        private TPP_SystmOne_GPSOC_Desktop_API Tpp => (TPP_SystmOne_GPSOC_Desktop_API)_api;

        [Fact]
        public void ActiveWhileTheClientRuns()
        {
            Assert.True(_api.is_active());
            // Disposing the server mid-test makes is_active report false on the next call.
            _server.Dispose();
            Assert.False(_api.is_active());
        }

        [Fact]
        public void DeviceIdRoundTripsThroughTheCallersHandlers()
        {
            string stored = null;
            // With no stored id, the first request makes the client persist a new device id. The
            // second connection supplies that id and gets all 3 staff without persisting another.
            Connect(null, v => stored = v).staff_list();
            Assert.False(string.IsNullOrEmpty(stored));

            bool askedForNewId = false;
            Assert.Equal(3, Connect(() => stored, v => askedForNewId = true).staff_list().Count);
            Assert.False(askedForNewId);
        }

        [Fact]
        public void PatientSearch()
        {
            // The lowercase prefix "sm" matches one surname only, so the match ignores case.
            var bySurname = _api.patient_search(new patient_search_criteria { Surname = "sm" }).matches.Single();
            Assert.Equal(John, bySurname.ID);
            Assert.Equal("TE1 2BB", bySurname.Addresses[0].PostCode);

            // NHS number and forename must both match. A wrong forename or an unknown NHS number
            // gives an empty list, not an exception.
            Assert.Equal(Jane, _api.patient_search(new patient_search_criteria { NHS = Jane, Forename = "ja" }).matches.Single().ID);
            Assert.Empty(_api.patient_search(new patient_search_criteria { NHS = Jane, Forename = "Amy" }).matches);
            Assert.Empty(_api.patient_search(new patient_search_criteria { NHS = "9990009999" }).matches);

            // A culture with another calendar (Buddhist years) still sends and reads ISO dates.
            var culture = CultureInfo.CurrentCulture;
            // th-TH uses the Thai Buddhist calendar, where 1980 is 2523, so a culture-formatted
            // date would not match the seeded birth date.
            CultureInfo.CurrentCulture = new CultureInfo("th-TH");
            try
            {
                var byBirth = _api.patient_search(new patient_search_criteria { DateOfBirth = new DateTime(1980, 4, 12) }).matches.Single();
                Assert.Equal((Jane, new DateTime(1980, 4, 12)), (byBirth.ID, byBirth.DOB.Value));
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void NationalIdToLocalId()
        {
            // In this practice the local id is the NHS number itself.
            Assert.Equal(Amy, _api.patient_nationalId_to_localId(Amy));
        }

        [Fact]
        public void Demographics()
        {
            patient p = _api.patient_demographic(Jane);
            Assert.Equal(new[] { "Mrs", "Jane", "Anne", "Doe", "F" }, new[] { p.Title, p.Forename, p.Middlenames, p.Surname, p.Sex });
            Assert.Equal(new DateTime(1980, 4, 12), p.DOB);
            Assert.Equal("12 High Street", p.Addresses[0].Address1);
            Assert.Equal("TE1 1AA", p.Addresses[0].PostCode);
            // Single with Title "Work" expects exactly one work telephone, and its extension is
            // returned as "12".
            Assert.Equal("12", p.Contacts.OfType<telephoneContact>().Single(c => c.Title == "Work").Extn);
            Assert.True(p.Consent.SmsConsent);
        }

        [Fact]
        public void ErrorReplyBecomesTheCallersException()
        {
            // Both the server's error text and the name of the failing request are carried into
            // the exception.
            var e = Assert.Throws<MISISAPIException>(() => _api.patient_demographic("9990009999"));
            Assert.Equal("No Patient found for NHSNumber 9990009999", e.Message);
            Assert.Equal("API Error - GetPatientRecord", e.Description);
        }

        [Fact]
        public void CurrentPatient()
        {
            // No patient is current until one is set. Setting the same patient again succeeds, but
            // switching to another while one is current throws.
            Assert.Throws<MISISAPIPatientNotSelectedException>(() => _api.patient_getcurrent());
            _api.patient_setcurrent(John);
            Assert.Equal(John, _api.patient_getcurrent());
            _api.patient_setcurrent(John);
            Assert.Throws<MISISAPIException>(() => _api.patient_setcurrent(Jane));
        }

        [Fact]
        public void Attach()
        {
            var info = new patient_attachment_info { Heading = "Review", Detail = "Seen today", StaffId = "drsmith", DateAttached = DateTime.Now };
            info.Coding.Add(new coded_data { CodeScheme = "Read V2", CodeValue = "8B3..", CodeTerm = "Medication review" });
            // No files and a false flag. The coded entry and the blood-pressure reading each
            // return a non-empty id, and the two differ.
            string coded = _api.patient_attach(Jane, info, new patient_attachment_data[0], false);
            string bp = _api.patient_attach_bp(new attach_params_bp { PatientId = Jane, StaffId = "drsmith", DateAttached = DateTime.Now, Systolic = 120, Diastolic = 80 });
            Assert.False(string.IsNullOrEmpty(coded));
            Assert.False(string.IsNullOrEmpty(bp));
            Assert.NotEqual(coded, bp);
        }

        [Fact]
        public void Attachments()
        {
            var file = new patient_attachment_data { Name = "letter.txt", Data = Encoding.UTF8.GetBytes("Dear Dr Smith") };
            var info = new patient_attachment_info { Heading = "Letter", StaffId = "drsmith", DateAttached = DateTime.Now };
            _api.patient_attach(John, info, new[] { file }, false);

            var listed = _api.patient_attachments(John, DateTime.UtcNow.AddDays(-1)).Single();
            Assert.Equal("letter.txt", listed.FileName);
            // The size is the UTF-8 byte length of "Dear Dr Smith": 4 + 1 + 2 + 1 + 5 = 13.
            Assert.Equal("13", listed.FileSize);
            Assert.Equal(file.Data, _api.patient_attachment(John, listed.Id).Data);
            // Full record reads are throttled (5 s by default).
            Assert.Throws<MISISAPIThrottleException>(() => _api.patient_attachments(Jane, DateTime.UtcNow.AddDays(-1)));
        }

        [Fact]
        public void PatientAppointments()
        {
            // The only booking for John today is nursejones at 10:20, reported as 20 minutes at
            // Branch Surgery.
            var appt = _api.patient_appointments(John, Today, Tomorrow).Single();
            Assert.Equal("Branch Surgery", appt.Site);
            Assert.Equal("nursejones", appt.ConsultingStaffId);
            Assert.Equal(appointment_slot.SlotStatus.Booked, appt.Status);
            Assert.Equal(20, appt.Duration);
        }

        [Fact]
        public void Organisation()
        {
            organisation o = _api.primary_organisation();
            Assert.Equal("S1", o.ID);
            Assert.Equal("TE1 9ZZ", o.Address.PostCode);
        }

        [Fact]
        public void CurrentStaff()
        {
            staff s = _api.staff_getcurrent();
            Assert.Equal("drsmith", s.ID);
            Assert.Equal("GMC/G1234567", s.GUID);
            Assert.True(s.Consult);
        }

        [Fact]
        public void StaffList()
        {
            var list = _api.staff_list();
            // Staff come back in the seeded order, and reception1 is the one not flagged to
            // consult.
            Assert.Equal(new[] { "drsmith", "nursejones", "reception1" }, list.Select(s => s.ID));
            Assert.False(list.Single(s => s.ID == "reception1").Consult);
        }

        [Fact]
        public void BookedAppointments()
        {
            var booked = _api.get_booked_appointments_by_date(Today, Tomorrow);
            // Amy's finished appointment is left out, leaving Jane's 09:00 and John's 10:20 in
            // time order.
            Assert.Equal(new[] { Jane, John }, booked.Select(a => a.Patient.ID));
            // The SlotTypes filter keeps only Routine bookings, which is Jane's alone.
            var routine = _api.get_booked_appointments_by_date(Today, Tomorrow, false, new AppointmentFilters { SlotTypes = new List<string> { "Routine" } });
            Assert.Equal(Jane, routine.Single().Patient.ID);
            Assert.Equal(2, _api.get_booked_appointments(24 * 60, 24 * 60, true).Count(a => a.ConsultingStaff != null));
        }

        [Fact]
        public void CompletedAppointments()
        {
            Assert.Equal(Amy, _api.get_completed_appointments(Today, Tomorrow).Single().Patient.ID);
        }

        [Fact]
        public void FreeSlots()
        {
            var all = _api.get_appointment_slots(Today, Tomorrow);
            // 8 Routine + 4 Telephone + 6 Nurse = 18 slots, minus the 3 booked (Jane, John, Amy),
            // gives 15 free. None of the Telephone slots is booked, so all 4 are free.
            Assert.Equal(15, all.Count);
            Assert.Equal(4, _api.get_appointment_slots(Today, Tomorrow, "Telephone").Count);
            // A reversed range returns an empty list rather than throwing.
            Assert.Empty(_api.get_appointment_slots(Tomorrow, Today));
        }

        [Fact]
        public void FreeSlotsPaginated()
        {
            var nurse = _api.paginated_get_appointment_slots(Today, Tomorrow, clinicians: new[] { "nursejones" });
            // The nurse's 6 slots minus John's and Amy's bookings leave 4, all at Branch Surgery.
            Assert.Equal(4, nurse.Count);
            Assert.All(nurse, s => Assert.Equal("Branch Surgery", s.Site));
        }

        [Fact]
        public void FreeSlotsCounted()
        {
            Assert.Equal(15, _api.count_appointment_slots(Today, Tomorrow));
            // Routine slots at Main Surgery: 8 minus Jane's 09:00 booking gives 7.
            Assert.Equal(7, _api.count_appointment_slots(Today, Tomorrow, new[] { "Routine" }, new[] { "Main Surgery" }));
        }

        [Fact]
        public void Book()
        {
            var slot = _api.get_appointment_slots(Today, Tomorrow, "Telephone").First();
            // Booking needs both the slot id and its start time, and returns the new appointment
            // id checked below.
            string id = _api.book_appointment(Amy, "drsmith", slot.Id, slot.StartTime);

            // The booked slot leaves the free list: 4 Telephone slots become 3.
            Assert.Equal(3, _api.get_appointment_slots(Today, Tomorrow, "Telephone").Count);
            var booked = _api.get_booked_appointments_by_date(Today, Tomorrow).Single(a => a.Id == id);
            Assert.Equal(Amy, booked.Patient.ID);
            Assert.Equal("Telephone Clinic", booked.Session);
        }

        [Fact]
        public void Cancel()
        {
            string id = _api.get_booked_appointments_by_date(Today, Tomorrow).Single(a => a.Patient.ID == Jane).Id;
            // Cancelling returns the appointment id and frees the slot, bringing free Routine
            // slots from 7 back to 8.
            Assert.Equal(id, _api.cancel_appointment(Jane, id));
            Assert.DoesNotContain(_api.get_booked_appointments_by_date(Today, Tomorrow), a => a.Id == id);
            Assert.Equal(8, _api.get_appointment_slots(Today, Tomorrow, "Routine").Count);
        }

        [Fact]
        public void Arrive()
        {
            string id = _api.get_booked_appointments_by_date(Today, Tomorrow).Single(a => a.Patient.ID == Jane).Id;
            // Arriving returns the id. drsmith's only booking today then shows with Waiting
            // status.
            Assert.Equal(id, _api.arrive_patient(Jane, id));
            var waiting = _api.staff_appointments(Today, Tomorrow, "drsmith").Single();
            Assert.Equal(id, waiting.Id);
            Assert.Equal(appointment_slot.SlotStatus.Waiting, waiting.Status);
        }

        [Fact]
        public void SlotTypes()
        {
            // Slot types are listed in the seeded order, with their names as ids.
            Assert.Equal(new[] { "Routine", "Telephone", "Nurse Appointment" }, _api.appointment_slot_types.Select(t => t.Id));
        }

        [Fact]
        public void Locations()
        {
            var sites = _api.locations.ToList();
            // LocalId carries the site code, while Id carries the site name.
            Assert.Equal(new[] { "S1", "S2" }, sites.Select(s => s.LocalId));
            Assert.Equal("Main Surgery", sites[0].Id);
        }

        [Fact]
        public void Owners()
        {
            var owners = _api.appointment_owners.ToList();
            Assert.Equal(new object[] { "drsmith", "nursejones", "reception1" }, owners.Select(o => o.Id));
            Assert.Contains("Alice", (string)owners[0].Name);
        }

        [Fact]
        public void SmsConsent()
        {
            Assert.True(Tpp.get_patient_consent(Jane).SmsConsent);
            Assert.False(Tpp.get_patient_consent(John).SmsConsent);
            // Consent has three states: true, false, and null when none is recorded.
            Assert.Null(Tpp.get_patient_consent(Amy).SmsConsent);
        }

        [Fact]
        public void JobsMarkedNotSupportedStaySo()
        {
            // Both jobs throw NotSupportedException, before or instead of any request reaching the
            // server.
            Assert.Throws<NotSupportedException>(() => _api.listen_for_call_in());
            Assert.Throws<NotSupportedException>(() => Tpp.get_changed_patients(Today));
        }
    }
}
