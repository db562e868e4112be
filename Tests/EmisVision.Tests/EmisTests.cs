using System;
using System.Collections.Specialized;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;
using calvovio.library;
using calvovio.library.ClinicalAPI;
using wiggly.lib;
using Xunit;

namespace EmisVision.Tests
{
    /// <summary>
    /// EMIS Web and PCS up to where a session would start: a session needs a 32-bit process, which
    /// these machines lack. One class, as the window list and UDP ports 8088/8089 are shared.
    /// </summary>
    public class EmisTests
    {
        private static StringDictionary Parameters()
        {
            return new StringDictionary { { "host", "127.0.0.1" }, { "db", "practice" }, { "supplier_id", Guid.NewGuid().ToString() }, { "uid", "gp1" }, { "pwd", "secret" } };
        }

        [Theory]
        [InlineData(identifiers.EMIS_WEB, "EMIS Web")]
        [InlineData(identifiers.EMIS_PCS, "PCS")]
        public void IsActiveWhileTheDesktopProgramsWindowIsOpen(identifiers id, string title)
        {
            IClinicalAPI api = ClinicalAPIModule.FromId(id);
            Assert.False(api.is_active());
            IntPtr window = WinAPI.OpenWindow(title);
            try
            {
                Assert.True(api.is_active());
            }
            finally
            {
                WinAPI.CloseWindow(window);
            }
            Assert.False(api.is_active());
        }

        [Theory]
        [InlineData(identifiers.EMIS_WEB)]
        [InlineData(identifiers.EMIS_PCS)]
        public void SetupRefusesA64BitProcess(identifiers id)
        {
            // The COM class (the stand-in, found by its Guid) is created and, for PCS, the hashing
            // class registered for COM clients; then the bitness check refuses the session.
            IClinicalAPI api = ClinicalAPIModule.FromId(id);
            var ex = Assert.Throws<MISISAPIException>(() => api.Setup(null, Parameters()));
            Assert.Equal("Must execute within a 32-bit process to use this API", ex.Message);
        }

        [Fact]
        public void CallInAndAppointmentMessagesPairIntoOneEvent()
        {
            IClinicalAPI api = ClinicalAPIModule.FromId(identifiers.EMIS_WEB);
            PatientCallInEventArgs received = null;
            using (var got = new ManualResetEventSlim())
            {
                api.PatientCallIn += (s, e) => { received = e; got.Set(); };
                api.listen_for_call_in();
                try
                {
                    string callIn = "<LedNotifyMessage><LedMessage LineOneMessage=\"Mrs Ada Fernley\" LineTwoMessage=\"Room 4\" /></LedNotifyMessage>";
                    string appointment = "<AptsMsg OrganisationGUID=\"7D3A6E2C-0000-4000-8000-000000000001\" SessionId=\"301\"><Slot Id=\"5002\"><NewId>3</NewId>"
                        + "<SendInAlertMessage>Please send in Mrs Ada Fernley</SendInAlertMessage></Slot></AptsMsg>";
                    // The listener binds a moment after it starts: send the pair until it is heard.
                    for (int i = 0; i < 20 && !got.IsSet; i++)
                    {
                        Send(8089, callIn);
                        Send(8088, appointment);
                        got.Wait(500);
                    }
                }
                finally
                {
                    api.stop_listening_for_call_in();
                }
                Assert.True(got.IsSet);
            }
            Assert.Equal("Mrs Ada Fernley", received.PatientName);
            Assert.Equal("Room 4", received.ToDestination);
        }

        /// <summary>A message as the clinical system sends it: wrapped in EMISMsg/Msg, to loopback.</summary>
        private static void Send(int port, string message)
        {
            byte[] data = Encoding.ASCII.GetBytes("<EMISMsg><Msg>" + SecurityElement.Escape(message) + "</Msg></EMISMsg>");
            using (var client = new UdpClient())
            {
                client.Send(data, data.Length, "127.0.0.1", port);
            }
        }
    }
}
