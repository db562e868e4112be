/*
 * Tracks two connections: server failures are counted and reported only once FailAttempts is
 * reached or the caller overrides, while clinical failures report at once. Each outcome sets the
 * connected flag, then the text, then raises its event, so a handler of an update or fail event
 * already sees the new flag. Status texts are raised only when they change.
 */
using TalmeFen.Config;

namespace TalmeFen.Services
{
    /// <summary>
    /// The connection state of the service's server (Evvovel) and of the clinical system. A text
    /// change raises its StatusUpdate event; each success or failure raises its own event.
    /// </summary>
    public class StatusService : IStatusService
    {
        /// <summary>
        /// Failures a caller may report in a row before the server counts as unreachable, unless
        /// it overrides the count.
        /// </summary>
        private const int FailAttempts = 3;

        private string evvovelStatus;
        private string clinicalStatus;
        /// <summary>
        /// Consecutive server failures; only EvvovelSuccessStatus sets it back to zero, so it keeps
        /// counting past FailAttempts.
        /// </summary>
        private int evvovelFailures;
        private ClinicalSystemId clinicalSystem = ClinicalSystemId.unknown;

        public event EventHandler<string> EvvovelStatusUpdate;
        public event EventHandler<string> ClinicalStatusUpdate;
        public event EventHandler ClinicalFail;
        public event EventHandler ClinicalSuccess;
        public event EventHandler EvvovelFail;
        public event EventHandler EvvovelSuccess;

        public string EvvovelStatus
        {
            get { return evvovelStatus; }
            set
            {
                // Setting the same text again raises nothing, so repeated identical texts cause no
                // further update.
                if (value != evvovelStatus)
                {
                    evvovelStatus = value;
                    EvvovelStatusUpdate?.Invoke(this, value);
                }
            }
        }

        public string ClinicalStatus
        {
            get { return clinicalStatus; }
            set
            {
                if (value != clinicalStatus)
                {
                    clinicalStatus = value;
                    ClinicalStatusUpdate?.Invoke(this, value);
                }
            }
        }

        public bool EvvovelConnected { get; set; }

        public bool ClinicalConnected { get; set; }

        public void EvvovelFailStatus(string entry, bool overrideAttempts = false)
        {
            // Counted before the check, so with FailAttempts at 3 the first two calls return
            // silently and the third marks the server disconnected; every later failure reports
            // too, until a success. With overrideAttempts the failure reports at once but is still
            // counted.
            evvovelFailures++;
            if (!overrideAttempts && evvovelFailures < FailAttempts)
            {
                return;
            }
            EvvovelConnected = false;
            EvvovelStatus = entry;
            // EvvovelFail fires on each reported failure, even when the status text did not
            // change.
            EvvovelFail?.Invoke(this, EventArgs.Empty);
        }

        public void EvvovelSuccessStatus()
        {
            evvovelFailures = 0;
            EvvovelConnected = true;
            EvvovelStatus = "Connected";
            EvvovelSuccess?.Invoke(this, EventArgs.Empty);
        }

        public void ClinicalFailStatus(string entry)
        {
            ClinicalConnected = false;
            ClinicalStatus = entry;
            ClinicalFail?.Invoke(this, EventArgs.Empty);
        }

        public void ClinicalSuccessStatus()
        {
            ClinicalConnected = true;
            // The system comes from SetClinicalSystem; called before it, the text shows the
            // unknown default.
            ClinicalStatus = "Connected to " + clinicalSystem;
            ClinicalSuccess?.Invoke(this, EventArgs.Empty);
        }

        public void ClinicalProgressStatus()
        {
            ClinicalStatus = "Connecting to " + clinicalSystem;
        }

        public void SetClinicalSystem(ClinicalSystemId id)
        {
            clinicalSystem = id;
        }

        public void ConfigMissingStatus()
        {
            // A missing configuration counts as a clinical failure: ClinicalConnected goes false
            // and ClinicalFail is raised.
            ClinicalFailStatus("Not configured");
        }
    }
}
