namespace TalmeFen.Services
{
    /// <summary>
    /// Time-stamps each clinical log entry, marks errors, and hands it to the listeners (the log
    /// window).
    /// </summary>
    public class ClinicalLoggingService : IClinicalLoggingService
    {
        public event EventHandler<string> NewLogEntry;

        public void AddLogEntry(string entry, bool isError = false)
        {
            NewLogEntry?.Invoke(this, DateTime.Now.ToString("HH:mm:ss") + (isError ? " Error: " : " ") + entry);
        }
    }
}
