/*
 * Timer contract matching System.Timers.Timer members: AutoReset, Enabled, Interval, an Elapsed
 * event, start and stop, and disposal.
 */
using System;
using System.Timers;

namespace TalmeFen.Utility
{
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
