/*
 * Exercises the Mock clinical system through IClinicalAPI after joining it the way the programs
 * do. The tests cover patient search and demographics, the current patient, attachments, booked
 * appointments and free slots, and staff and organisation data. Each test calls Join, or Setup
 * directly, before using the API. The attachment tests each write to a different patient, so each
 * listing holds only what its own test stored. The expected ids, counts and error messages are the
 * mock's fixed data, so a change to that data shows up here.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using calvovio.library;
using calvovio.library.ClinicalAPI;
using calvovio.library.domain;
using Xunit;

namespace MockClinical.Tests
{
    /// <summary>
    /// The built-in mock clinical system, joined as the programs join it and driven through IClinicalAPI.
    /// </summary>
    public class MockClinicalTests
    {
        /// <summary>As the agent (002) joins it: no logger, its connection parameters.</summary>
        static IClinicalAPI Join()
        {
            // FromId selects the mock implementation. Setup is given the same keys the agent
            // passes, mostly null here, with no delay between patient record requests and
            // require_ui set to false.
            var api = ClinicalAPIModule.FromId(identifiers.Mock);
            api.Setup(null, new StringDictionary { { "host", null }, { "db", null }, { "uid", null }, { "pwd", null }, { "api_key", null }, { "supplier_id", null }, { "port", null }, { "msecs_between_get_patient_record_requests", "0" }, { "require_ui", "false" } });
            return api;
        }

        /// <summary>
        /// The file data is UTF-8 text, so for ASCII text the byte count equals the text length:
        /// "first letter" gives 12.
        /// </summary>
        static patient_attachment_data File(string name, string text) => new patient_attachment_data { Name = name, Data = Encoding.UTF8.GetBytes(text) };

        /// <summary>
        /// Fixed metadata whose staff id is the current staff member's in Organisation_and_staff;
        /// only the attach date varies.
        /// </summary>
        static patient_attachment_info Info(DateTime when) => new patient_attachment_info { Title = "Letter", Heading = "Correspondence", Detail = "From the clinic", DateAttached = when, StaffId = "GP945309", StaffGUID = "1F2B2F1A-6BCB-E168-7E30-A00E-A8E12364" };

        static coded_data Code(string value, string term) => new coded_data { CodeScheme = "SNOMED CT", CodeValue = value, CodeTerm = term, AssignedDate = DateTime.Today };

        [Fact]
        public void Search_finds_patients_by_prefix_and_stops_at_five()
        {
            var api = Join();

            // Surname matching ignores case and matches a prefix, so "hend" finds two patients.
            var byName = api.patient_search(new patient_search_criteria { Surname = "hend" });
            Assert.Equal(patient_search_results.Outcomes.Success, byName.outcome);
            Assert.Equal(new[] { "M658360", "Q609156" }, byName.matches.Select(p => p.ID));

            // Adding a date of birth narrows the same prefix match to one patient.
            var exact = api.patient_search(new patient_search_criteria { Surname = "Hendricks", DateOfBirth = new DateTime(2005, 8, 14) });
            Assert.Equal("M658360", Assert.Single(exact.matches).ID);

            // A search on sex alone matches more than five patients, so the outcome is
            // TooManyMatches and only the first five are returned.
            var many = api.patient_search(new patient_search_criteria { Sex = "F" });
            Assert.Equal(patient_search_results.Outcomes.TooManyMatches, many.outcome);
            Assert.Equal(5, many.matches.Count);
            Assert.All(many.matches, p => Assert.Equal("F", p.Sex));
        }

        [Fact]
        public void National_id_gives_the_local_id()
        {
            var api = Join();

            // An unknown national number throws CALVOVIOException, while unknown local ids
            // elsewhere throw MISISAPIException.
            Assert.Equal("M658360", api.patient_nationalId_to_localId("4000274651"));
            Assert.Equal("V277071", api.patient_nationalId_to_localId("4000457764"));
            Assert.Throws<CALVOVIOException>(() => api.patient_nationalId_to_localId("9999999999"));
        }

        [Fact]
        public void Demographics_of_a_known_patient_and_an_unknown_one()
        {
            var api = Join();

            var p = api.patient_demographic("M658360");
            Assert.Equal(("Aretha", "Hendricks", "4000274651", new DateTime(2005, 8, 14)), (p.Forename, p.Surname, p.NHS, p.DOB.Value));
            Assert.Equal("SE6 1NX", p.Addresses[0].PostCode);
            Assert.Equal(2, p.Contacts.Count);
            Assert.Equal("Doris", api.patient_demographic("V277071").Forename);

            // An unknown local id throws rather than giving null.
            Assert.Throws<MISISAPIException>(() => api.patient_demographic("NOONE"));
        }

        [Fact]
        public void Current_patient_is_the_one_set_after_the_user_closes_the_message()
        {
            // As the desktop client (010) joins it: an XML log folder, no parameters, synchronised.
            var api = ClinicalAPIModule.FromId(identifiers.Mock);
            // Setup is given an XML log folder, an empty dictionary and the Synchronise option, as
            // the desktop client does.
            api.Setup(new XMLLogFile(Path.Combine(Path.GetTempPath(), "mockclinical-log")), new StringDictionary(), IClinicalAPI.Options.Synchronise);

            // With none set, the mock names one of its own patients.
            Assert.NotNull(api.patient_demographic(api.patient_getcurrent()));

            // The message box is closed as a user would: a click on its OK button.
            string shown = null;
            // patient_setcurrent blocks until its Information message box is dismissed. So a
            // background thread checks the open forms every 50 ms, up to 200 times (about 10
            // seconds), and clicks OK once the box appears.
            var user = new Thread(() =>
            {
                for (int i = 0; i < 200 && shown == null; i++)
                {
                    Thread.Sleep(50);
                    var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Text == "Information");
                    if (box != null)
                    {
                        shown = box.Text;
                        var ok = box.Controls.OfType<Button>().First(b => b.Text == "OK");
                        // The click is sent to the thread that owns the box, since a WinForms
                        // control must be used from the thread that created it.
                        box.BeginInvoke((Action)(() => ok.PerformClick()));
                    }
                }
            }) { IsBackground = true };
            user.Start();
            api.patient_setcurrent("V277071");
            // Waiting for the thread makes shown final before it is checked.
            user.Join();

            Assert.Equal("Information", shown);
            Assert.Equal("V277071", api.patient_getcurrent());

            // An unknown patient is refused before any message, and the current one stays.
            Assert.Throws<MISISAPIException>(() => api.patient_setcurrent("NOONE"));
            Assert.Equal("V277071", api.patient_getcurrent());
        }

        [Fact]
        public void Attaching_files_keeps_the_first_file_with_its_listing_entry()
        {
            var api = Join();
            var info = Info(DateTime.Now);
            info.Urls.Add(new attachment_url { Url = "https://example.org/a", Comments = "a" });
            info.Coding.Add(Code("183444007", "Referral to service"));
            info.Coding.Add(Code("185389009", "Follow-up visit"));

            // Two files are passed, but only the first is stored; the returned id is also written
            // back into info.Id.
            var id = api.patient_attach("M658360", info, new[] { File("letter.txt", "first letter"), File("second.txt", "second") }, false);

            Assert.False(string.IsNullOrEmpty(id));
            Assert.Equal(id, info.Id);
            Assert.Equal("first letter", Encoding.UTF8.GetString(api.patient_attachment("M658360", id).Data));
            var listed = Assert.Single(api.patient_attachments("M658360", DateTime.Today));
            // FileSize is text: the 12 bytes of "first letter".
            Assert.Equal((id, "letter.txt", "12", "GP945309"), (listed.Id, listed.FileName, listed.FileSize, listed.StaffId));
            Assert.Equal(new[] { "183444007", "185389009" }, listed.Coding.Select(c => c.CodeValue));
            Assert.Contains("From the clinic", listed.Comments);

            // A dry run checks and stores nothing; an unknown patient is refused.
            Assert.Equal(string.Empty, api.attach("M658360", Info(DateTime.Now), new[] { File("x.txt", "x") }, true));
            Assert.Single(api.patient_attachments("M658360", DateTime.Today));
            Assert.Throws<MISISAPIException>(() => api.patient_attach("NOONE", Info(DateTime.Now), new[] { File("x.txt", "x") }, false));
        }

        [Fact]
        public void Attaching_free_text_and_codes_as_the_agent_does()
        {
            var api = Join();

            // Text lines and codes with no file make an entry whose Comments holds the lines
            // joined by CRLF, and whose content is fetched as null.
            var id = api.base_attach("V277071", Info(DateTime.Now), new[] { "Seen today", "Review in 2 weeks" }, new[] { Code("271737000", "Anaemia"), Code("38341003", "Hypertension") });

            var listed = Assert.Single(api.patient_attachments("V277071", DateTime.Today));
            Assert.Equal(id, listed.Id);
            Assert.Null(listed.FileName);
            Assert.Contains("Seen today\r\nReview in 2 weeks", listed.Comments);
            Assert.Equal(new[] { "271737000", "38341003" }, listed.Coding.Select(c => c.CodeValue));
            Assert.Null(api.patient_attachment("V277071", id));
        }

        [Fact]
        public void Attaching_urls_and_files_as_the_desktop_client_does()
        {
            var api = Join();
            var urls = new[] { new attachment_url { Url = "https://example.org/1", Comments = "one" }, new attachment_url { Url = "https://example.org/2", Comments = "two" } };

            var info = Info(DateTime.Now);
            // The longer base_attach overload also takes URLs and files, and the URLs end up on
            // the info object passed in.
            var id = api.base_attach("F119596", info, new string[0], new coded_data[0], urls, new[] { File("scan.pdf", "%PDF-1.4") });

            Assert.Equal(new[] { "https://example.org/1", "https://example.org/2" }, info.Urls.Select(u => u.Url));
            Assert.Equal("%PDF-1.4", Encoding.UTF8.GetString(api.patient_attachment("F119596", id).Data));
            Assert.Equal("scan.pdf", Assert.Single(api.patient_attachments("F119596", DateTime.Today)).FileName);
        }

        [Fact]
        public void Blood_pressure_reading_is_filed_as_a_coded_entry()
        {
            var api = Join();

            // A blood pressure reading becomes one coded entry whose two values are systolic and
            // diastolic in mmHg.
            var id = api.patient_attach_bp(new attach_params_bp { PatientId = "B637074", StaffId = "GP945309", Heading = "Home reading", DateAttached = DateTime.Now, Systolic = 128, Diastolic = 84 });

            var listed = Assert.Single(api.patient_attachments("B637074", DateTime.Today));
            Assert.Equal(id, listed.Id);
            var code = Assert.Single(listed.Coding);
            Assert.Equal("246..", code.CodeValue);
            Assert.Equal(new[] { ("systolic", "128", "mmHg"), ("diastolic", "84", "mmHg") }, code.CodedDataValues.Select(v => (v.Description, v.Value, v.UOM)));

            // A systolic value of zero is refused with ArgumentOutOfRangeException.
            Assert.Throws<ArgumentOutOfRangeException>(() => api.patient_attach_bp(new attach_params_bp { PatientId = "B637074", StaffId = "GP945309", DateAttached = DateTime.Now, Systolic = 0, Diastolic = 84 }));
        }

        [Fact]
        public void Attachment_list_is_filtered_by_date_and_fetches_by_id()
        {
            var api = Join();
            // The entries are dated 30 days and 1 day ago, so a 60-day cut-off lists both, in that
            // order, and a 7-day cut-off lists only the recent one.
            var old = api.patient_attach("G444541", Info(DateTime.Today.AddDays(-30)), new[] { File("old.txt", "old") }, false);
            var recent = api.patient_attach("G444541", Info(DateTime.Today.AddDays(-1)), new[] { File("recent.txt", "recent") }, false);

            Assert.Equal(new[] { old, recent }, api.patient_attachments("G444541", DateTime.Today.AddDays(-60)).Select(a => a.Id));
            Assert.Equal(new[] { recent }, api.patient_attachments("G444541", DateTime.Today.AddDays(-7)).Select(a => a.Id));
            // A known patient with nothing attached gives an empty list rather than an error.
            Assert.Empty(api.patient_attachments("C533724", DateTime.MinValue));
            Assert.Equal("old", Encoding.UTF8.GetString(api.patient_attachment("G444541", old).Data));

            // An unknown attachment id throws exactly Exception, while an unknown patient in the
            // listing throws ArgumentException.
            Assert.Throws<Exception>(() => api.patient_attachment("G444541", "no-such-attachment"));
            Assert.Throws<ArgumentException>(() => api.patient_attachments("NOONE", DateTime.MinValue));
        }

        [Fact]
        public void Patient_appointments_give_the_next_booked_one()
        {
            var api = Join();
            // The next booked appointment in the coming day, if there is one, is the one
            // patient_appointments should give for today through tomorrow.
            var next = api.get_booked_appointments(0, 24 * 60).FirstOrDefault();

            var found = api.patient_appointments("L122321", DateTime.Today, DateTime.Today.AddDays(1));

            // After the day's last slot (22:55) there is none left.
            Assert.Equal(next?.Id, found.SingleOrDefault()?.Id);
            Assert.All(found, a => Assert.Equal("L122321", a.Patient.ID));
        }

        [Fact]
        public void Organisation_and_staff()
        {
            var api = Join();

            var org = api.primary_organisation();
            Assert.Equal(("O7834", "O740794", "L6P 8PM"), (org.ID, org.NationalCode, org.Address.PostCode));

            var me = api.staff_getcurrent();
            Assert.Equal(("GP945309", "Yeo ROBERTSON"), (me.ID, me.Fullname));

            // The staff list comes back in a fixed order that includes the current staff member.
            Assert.Equal(new[] { "GP02198", "GP65322", "GP945309", "GP832057", "GP43994", "GP89412" }, api.staff_list().Select(s => s.ID));
        }

        [Fact]
        public void Booked_appointments_by_minutes_around_now()
        {
            var api = Join();

            // The arguments are minutes before and after now, so 24 hours each way covers all 180
            // of today's booked slots, each for the same patient and clinician and five minutes
            // long.
            var day = api.get_booked_appointments(24 * 60, 24 * 60);
            Assert.Equal(180, day.Count);
            Assert.All(day, a => Assert.Equal((appointment_slot.SlotStatus.Booked, "L122321", "GP89412", 5), (a.Status, a.Patient.ID, a.ConsultingStaffId, a.Duration.Value)));

            var now = DateTime.Now;
            // Thirty minutes each side of now can hold at most 13 slots five minutes apart. The
            // range check allows a minute of slack for the time the call takes.
            var hour = api.get_booked_appointments(30, 30);
            Assert.All(hour, a => Assert.InRange(a.StartTime, now.AddMinutes(-31), now.AddMinutes(31)));
            Assert.True(hour.Count <= 13);
        }

        [Fact]
        public void Booked_appointments_by_dates()
        {
            var api = Join();

            // Bounds of 13:58 and 15:02 give the 13 slots starting from 14:00 through 15:00. The
            // 13:55 and 15:05 slots are left out, so selection goes by start time.
            var afternoon = api.get_booked_appointments_by_date(DateTime.Today.AddHours(13).AddMinutes(58), DateTime.Today.AddHours(15).AddMinutes(2));
            Assert.Equal(Enumerable.Range(0, 13).Select(i => DateTime.Today.AddHours(14).AddMinutes(5 * i)), afternoon.Select(a => a.StartTime));

            Assert.Equal(180, api.get_booked_appointments_by_date(DateTime.Today, DateTime.Today.AddDays(1)).Count);
            // The range from two days ago to yesterday holds no booked slots.
            Assert.Empty(api.get_booked_appointments_by_date(DateTime.Today.AddDays(-2), DateTime.Today.AddDays(-1)));
        }

        [Fact]
        public void Staff_appointments_of_one_clinician()
        {
            var api = Join();

            // From 8:58 to 10:02 this clinician has the 13 slots starting 9:00 through 10:00,
            // again chosen by start time.
            var morning = api.staff_appointments(DateTime.Today.AddHours(8).AddMinutes(58), DateTime.Today.AddHours(10).AddMinutes(2), "GP89412", true);
            Assert.Equal(13, morning.Count);
            Assert.All(morning, a => Assert.Equal("GP89412", a.ConsultingStaffId));
            Assert.Equal(180, api.staff_appointments(DateTime.Today, DateTime.Today.AddDays(1), "GP89412").Count);
            // The current staff member has no booked appointments that day.
            Assert.Empty(api.staff_appointments(DateTime.Today, DateTime.Today.AddDays(1), "GP945309"));
        }

        [Fact]
        public void Free_slots_plain_paginated_and_counted()
        {
            var api = Join();

            // Free slots are ten minutes long, have no patient, and number 60 over the day, 24 of
            // them before noon.
            var plain = api.get_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1));
            Assert.Equal(60, plain.Count);
            Assert.All(plain, s => Assert.Equal((appointment_slot.SlotStatus.Available, null, 10), (s.Status, s.Patient, s.Duration.Value)));
            Assert.Equal(24, plain.Count(s => s.StartTime.Hour < 12));

            // The paginated call with type, site and owner filters gives the same slots in the
            // same order as the plain call.
            var paged = api.paginated_get_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1), new[] { "ST101" }, new[] { "S201" }, new[] { "GP945309" }, 11);
            Assert.Equal(plain.Select(s => s.Id), paged.Select(s => s.Id));
            Assert.Equal(60, api.count_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1), new[] { "ST101" }));
        }

        [Fact]
        public void Setup_again_after_teardown_as_the_agent_reconnects()
        {
            var api = Join();
            // After Teardown, Setup with an empty dictionary builds the slot types and the day's
            // free slots again.
            api.Teardown();
            api.Setup(null, new StringDictionary());

            Assert.Equal(3, api.appointment_slot_types.Count());
            Assert.Equal(60, api.get_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1)).Count);
        }

        [Fact]
        public void Booking_a_free_slot_and_refusing_a_booked_one()
        {
            var api = Join();
            var free = api.get_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1)).Take(2).ToList();
            // Index 0 is used because every booked slot belongs to the same patient.
            var booked = api.get_booked_appointments(24 * 60, 24 * 60)[0];

            // Booking returns the slot's id, and a second slot can be booked for another patient
            // and clinician.
            Assert.Equal(free[0].Id, api.book_appointment("M658360", "GP945309", free[0].Id, free[0].StartTime));
            Assert.Equal(free[1].Id, api.book_appointment("V277071", "GP89412", free[1].Id, free[1].StartTime));

            // The error texts are checked word for word.
            Assert.Equal("Appointment not available", Assert.Throws<MISISAPIException>(() => api.book_appointment("M658360", "GP89412", booked.Id, booked.StartTime)).Message);
            Assert.Equal("Staff Member not found", Assert.Throws<MISISAPIException>(() => api.book_appointment("M658360", "GP000", free[0].Id, free[0].StartTime)).Message);
        }

        [Fact]
        public void Cancelling_gives_back_the_appointment_id()
        {
            var api = Join();
            var booked = api.get_booked_appointments(24 * 60, 24 * 60)[0];

            // Cancelling takes the patient and appointment ids and gives back the appointment id.
            Assert.Equal(booked.Id, api.cancel_appointment("L122321", booked.Id));
        }

        [Fact]
        public void Arriving_a_booked_patient_and_refusing_a_free_slot()
        {
            var api = Join();
            var booked = api.get_booked_appointments(24 * 60, 24 * 60)[0];
            var free = api.get_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1))[0];

            Assert.Equal(booked.Id, api.arrive_patient("L122321", booked.Id));
            // Arrival needs a booked slot; a free one is refused with its own message.
            Assert.Equal("Appointment not booked", Assert.Throws<MISISAPIException>(() => api.arrive_patient("L122321", free.Id)).Message);
        }

        [Fact]
        public void Slot_types_locations_and_owners()
        {
            var api = Join();

            Assert.Equal(new[] { ("ST101", "Routine Consultation"), ("ST102", "Telephone Consultation"), ("ST103", "Nurse Appointment") }, api.appointment_slot_types.Select(t => (t.Id, t.Description)));
            Assert.Equal(new[] { ("S201", "Riverside Surgery"), ("S202", "Hilltop Branch Surgery") }, api.locations.Select(s => (s.Id, (string)s.Name)));
            // Every free slot of the day has the first slot type and the first location.
            Assert.All(api.get_appointment_slots(DateTime.Today, DateTime.Today.AddDays(1)), s => Assert.Equal(("Routine Consultation", "Riverside Surgery"), (s.Type, s.Site)));

            var owners = api.appointment_owners.ToList();
            // The appointment owners match the staff list, id for id and in the same order.
            Assert.Equal(api.staff_list().Select(s => s.ID), owners.Select(o => o.Id));
            Assert.Equal("Dr. Yvette RANDALL", owners.Single(o => o.Id == "GP89412").Name);
        }
    }
}
