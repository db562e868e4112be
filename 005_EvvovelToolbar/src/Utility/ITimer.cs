/*
 * Disposable timer contract with interval, auto-reset and enabled settings, an Elapsed event, and
 * start and stop calls.
 */
using System;

namespace EvvovelToolbar.Utility
{
    public interface ITimer : IDisposable
    {
        public bool AutoReset { get; set; }
        public bool Enabled { get; set; }
        public double Interval { get; set; }
        event EventHandler Elapsed;
        void Start();
        void Stop();
    }
}
