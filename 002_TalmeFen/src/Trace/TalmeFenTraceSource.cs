using System.Diagnostics;

namespace TalmeFen.Trace
{
    /// <summary>
    /// A trace source with one call per event level, beside TraceSource's own TraceInformation.
    /// </summary>
    public class TalmeFenTraceSource : TraceSource
    {
        public TalmeFenTraceSource(string name) : base(name)
        {
        }

        public void TraceVerbose(string message)
        {
            TraceEvent(TraceEventType.Verbose, 0, message);
        }

        public void TraceWarning(string message)
        {
            TraceEvent(TraceEventType.Warning, 0, message);
        }

        public void TraceError(string message)
        {
            TraceEvent(TraceEventType.Error, 0, message);
        }
    }
}
