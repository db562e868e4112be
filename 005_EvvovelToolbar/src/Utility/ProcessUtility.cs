/*
 * Opens a file through the Windows shell, so a document or URL opens in its associated program.
 */
using System.Diagnostics;

namespace EvvovelToolbar.Utility {
  internal class ProcessUtility : IProcessUtility {
    public void Start(string fileName) {
      Process.Start(new ProcessStartInfo(fileName) { UseShellExecute = true });
    }
  }
}
