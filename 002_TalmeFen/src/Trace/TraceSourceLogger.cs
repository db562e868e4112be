/*
 * Maps each logging level onto a trace event type and lets the trace source's switch decide what
 * passes, so one switch setting governs both ILogger calls and direct trace calls.
 */
using System.Diagnostics;

namespace TalmeFen.Trace
{
    /// <summary>
    /// An ILogger that writes to a trace source, so the agent's Facade.Log and its trace source
    /// share one log and one switch.
    /// </summary>
    public class TraceSourceLogger : ILogger
    {
        private readonly TraceSource source;

        public TraceSourceLogger(TraceSource source)
        {
            this.source = source;
        }

        /// <summary>
        /// Trace and Debug both become Verbose; Critical and anything else become Critical, None
        /// having been filtered out by IsEnabled.
        /// </summary>
        private static TraceEventType EventType(LogLevel logLevel) => logLevel switch
        {
            LogLevel.Trace or LogLevel.Debug => TraceEventType.Verbose,
            LogLevel.Information => TraceEventType.Information,
            LogLevel.Warning => TraceEventType.Warning,
            LogLevel.Error => TraceEventType.Error,
            _ => TraceEventType.Critical,
        };

        public bool IsEnabled(LogLevel logLevel)
        {
            // E.g. with the switch at Information, Debug maps to Verbose, ShouldTrace returns
            // false and the entry is dropped.
            return logLevel != LogLevel.None && source.Switch.ShouldTrace(EventType(logLevel));
        }

        public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter)
        {
            if (!IsEnabled(logLevel))
            {
                return;
            }

            string message = formatter(state, exception);
            if (exception != null)
            {
                // The exception's full text, with its stack trace, goes on a new line after the
                // formatted message.
                message += System.Environment.NewLine + exception;
            }
            source.TraceEvent(EventType(logLevel), eventId.Id, message);
        }

        public IDisposable? BeginScope<TState>(TState state) where TState : notnull
        {
            // Scopes are not recorded.
            return null;
        }
    }
}
