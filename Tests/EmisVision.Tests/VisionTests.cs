/*
 * Drives the Vision API against a local server built from the current time. Each test gets a fresh
 * server and API set up in the constructor and torn down in Dispose, so an arrival in one test is
 * not seen by another. The tests check the booked list, arrival and refusal of an incomplete
 * setup.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using calvovio.library;
using calvovio.library.ClinicalAPI;
using VisionServer;
using Xunit;

namespace EmisVision.Tests
{
    /// <summary>
    /// Vision through the server stand-in (stubs/VisionServer): eight 15-minute slots from the hour
    /// before now, 5001 to 5008; 5001 arrived already, 5002 is Mr Owen Talbrook (1002).
    /// </summary>
    public class VisionTests : IDisposable
    {
        private readonly DateTime _firstSlot;
        private readonly InpsServer _server;
        private readonly IClinicalAPI _api;

        public VisionTests()
        {
            DateTime now = DateTime.Now;
            // This is the start of the previous hour; at 10:37 it gives 09:00. At hour 0,
            // AddHours(-1) gives 23:00 of the day before. Kind is Unspecified because
            // ConvertTimeToUtc throws for a Local time with a non-local zone.
            _firstSlot = DateTime.SpecifyKind(now.Date.AddHours(now.Hour - 1), DateTimeKind.Unspecified);
            _server = new InpsServer(now);
            _api = ClinicalAPIModule.FromId(identifiers.Vision);
            _api.Setup(null, Parameters());
        }

        public void Dispose()
        {
            // The API is torn down before the server it talks to is disposed.
            _api.Teardown();
            _server.Dispose();
        }

        private static StringDictionary Parameters()
        {
            return new StringDictionary { { "db", "/data/practice" }, { "uid", "gp1" }, { "pwd", "secret" } };
        }

        [Fact]
        public void BookedAppointmentsAreTheDaysSlotsNotArrived()
        {
            var slots = _api.get_booked_appointments(120, 120).ToList();

            Assert.Equal(new[] { "5002", "5003", "5004", "5005", "5006", "5007", "5008" }, slots.Select(s => s.Id));
            // Relies on the list coming back in slot order, with 5002 first.
            var owen = slots[0];
            Assert.Equal("1002", owen.Patient.ID);
            Assert.Equal("Talbrook", owen.Patient.Surname);
            Assert.Equal(new DateTime(1987, 11, 19), owen.Patient.DOB);
            Assert.Equal(15, owen.Duration);
            Assert.Equal("G101", owen.ConsultingStaffId);
            // The server's times are UK local time; the class gives them in UTC.
            var london = TimeZoneConverter.TZConvert.GetTimeZoneInfo("Europe/London");
            // 5002 is the second slot, so it starts 15 minutes after the first; at 10:37 that is
            // 09:15 London time.
            Assert.Equal(TimeZoneInfo.ConvertTimeToUtc(_firstSlot.AddMinutes(15), london), owen.StartTime);
        }

        [Fact]
        public void ArriveMarksTheAppointmentArrived()
        {
            Assert.Equal("1002", _api.arrive_patient("1002", "5002"));

            // Once arrived, 5002 drops out of the booked list, as 5001 does.
            Assert.DoesNotContain("5002", _api.get_booked_appointments(120, 120).Select(s => s.Id));
            var ex = Assert.Throws<MISISAPIException>(() => _api.arrive_patient("1002", "9999"));
            Assert.Equal("Appointment 9999 not found", ex.Message);
        }

        [Fact]
        public void SetupRefusesAMissingParameter()
        {
            var parameters = Parameters();
            parameters.Remove("pwd");
            // A fresh API is used, because _api has already been set up by the constructor.
            IClinicalAPI api = ClinicalAPIModule.FromId(identifiers.Vision);
            var ex = Assert.Throws<MISISAPIException>(() => api.Setup(null, parameters));
            Assert.Equal("Value for pwd not supplied", ex.Message);
        }
    }
}
