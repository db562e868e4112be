/*
 * Reports debug mode as always off, so anything gated on IsDebug stays disabled.
 */
namespace EvvovelToolbar.Utility {
  public class DebugUtility : IDebugUtility {
    public bool IsDebug {
      get {
        return false;
      }
    }
  }
}
