/*
 * Entry point to the registry: wraps HKEY_CURRENT_USER, from which callers open subkeys.
 */
using Microsoft.Win32;

namespace EvvovelToolbar.Utility {
  public class RegistryUtility : IRegistryUtility {
    public IRegistryKeyUtility GetCurrentUserKey() {
      return new RegistryKeyUtility(Registry.CurrentUser);
    }
  }
}
