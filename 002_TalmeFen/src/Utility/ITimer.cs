/*
 * Exposes the System.Timers.Timer members that callers need as a disposable interface, and reuses
 * that library's ElapsedEventHandler so Elapsed handlers keep the standard signature.
 */
using System;
using ElapsedEventHandler = System.Timers.ElapsedEventHandler;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Abstraction over System.Timers.Timer class.
    /// </summary>
    public interface ITimer : IDisposable
    {
        bool AutoReset { get; set; }
        bool Enabled { get; set; }
        double Interval { get; set; }

        event ElapsedEventHandler Elapsed;

        void Start();
        void Stop();
    }
}
