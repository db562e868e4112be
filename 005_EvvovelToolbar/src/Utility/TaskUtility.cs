/*
 * Runs an action on the thread pool or waits a given number of milliseconds, with each call
 * awaited.
 */
using System;
using System.Threading.Tasks;

namespace EvvovelToolbar.Utility {
  public class TaskUtility : ITaskUtility {
    public async Task Run(Action action) {
      await Task.Run(action);
    }

    public async Task Delay(int millisecondsDelay) {
      await Task.Delay(millisecondsDelay);
    }
  }
}
