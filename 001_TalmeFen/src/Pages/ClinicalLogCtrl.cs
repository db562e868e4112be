/*
 * Copies entries from the clinical logging service into the model's LogOutput, newest first, and
 * keeps at most 100 lines. Register must precede any log event because the handler writes to the
 * stored model. StopListeningToLogOutput detaches the handler.
 */
namespace TalmeFen.Pages
{
    public class ClinicalLogCtrl : ICtrl<ClinicalLogModel>
    {
        private ClinicalLogModel model;
        private readonly IClinicalLoggingService loggingService;

        public ClinicalLogCtrl(IClinicalLoggingService _loggingService)
        {
            this.loggingService = _loggingService;
        }

        public void Register(ClinicalLogModel _model)
        {
            this.model = _model;
            this.loggingService.NewLogEntry += AddNewLogEntry;
        }

        private void AddNewLogEntry(object s, string e)
        {
            // Inserting at index 0 keeps the newest line on top. When 100 lines are already held,
            // the insert makes 101, and RemoveAt(100) drops the oldest line. One removal per
            // insert holds the cap.
            this.model.LogOutput.Insert(0, e);
            if (this.model.LogOutput.Count > 100)
            {
                this.model.LogOutput.RemoveAt(100);
            }

        }

        public void StopListeningToLogOutput()
        {
            this.loggingService.NewLogEntry -= AddNewLogEntry;
        }
    }
}
