/*
 * Ends the process at once with the given exit code, zero by default.
 */
using System;

namespace EvvovelToolbar.Utility {
  public class EnvironmentUtility : IEnvironmentUtility {
    public void Exit(int exitCode = 0) {
      Environment.Exit(exitCode);
    }
  }
}
