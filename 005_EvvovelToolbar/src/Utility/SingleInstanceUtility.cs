/*
 * Wraps a SingleInstanceService keyed by the identifier given at construction. It reports whether
 * this process is first, forwards arguments to the first process and exposes arguments received
 * from later launches.
 */
using SingleInstance;
using System;
using System.Collections.Generic;

namespace EvvovelToolbar.Utility {
  public class SingleInstanceUtility : ISingleInstanceUtility {
    private readonly SingleInstanceService singleInstanceService;

    public IObservable<string[]> ArgumentsReceived {
      get {
        return singleInstanceService.ArgumentsReceived;
      }
    }

    /// <summary>
    /// Read from the service on each access; while waiting for an earlier process to quit,
    /// App.OnStartup builds new instances instead of rereading this one.
    /// </summary>
    public bool IsFirstInstance {
      get {
        return singleInstanceService.IsFirstInstance;
      }
    }

    public SingleInstanceUtility(string identifier) {
      singleInstanceService = new SingleInstanceService(identifier);
    }

    public void ListenForArgumentsFromSuccessiveInstances() {
      singleInstanceService.ListenForArgumentsFromSuccessiveInstances();
    }

    public bool PassArgumentsToFirstInstance(IEnumerable<string> arguments) {
      return singleInstanceService.PassArgumentsToFirstInstance(arguments);
    }
  }
}
