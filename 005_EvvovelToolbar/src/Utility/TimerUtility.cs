/*
 * Adapts System.Timers.Timer to ITimer. A hiding Elapsed event re-raises each base tick with this
 * object as sender and empty args, and each ITimer member forwards to the base timer.
 */
using System;
using System.Timers;

namespace EvvovelToolbar.Utility {
  public class TimerUtility : Timer, ITimer {
    public new event EventHandler Elapsed;
    public TimerUtility() : base() {
      // Unless SynchronizingObject is set, the base event fires on a thread-pool thread, so
      // Elapsed handlers run off the UI thread.
      base.Elapsed += (s, e) => {
        this.Elapsed?.Invoke(this, EventArgs.Empty);
      };
    }

    bool ITimer.AutoReset {
      get {
        return AutoReset;
      }
      set {
        AutoReset = value;
      }
    }

    bool ITimer.Enabled {
      get {
        return Enabled;
      }
      set {
        Enabled = value;
      }
    }

    double ITimer.Interval {
      get {
        return Interval;
      }
      set {
        Interval = value;
      }
    }

    void ITimer.Start() {
      Start();
    }

    void ITimer.Stop() {
      Stop();
    }
  }
}
