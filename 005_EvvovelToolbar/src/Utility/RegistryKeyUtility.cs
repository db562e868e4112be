/*
 * Wraps a RegistryKey so that subkeys come back as further wrappers and values pass straight
 * through.
 */
using Microsoft.Win32;

namespace EvvovelToolbar.Utility {
  public class RegistryKeyUtility : IRegistryKeyUtility {
    private readonly RegistryKey key;

    public RegistryKeyUtility(RegistryKey _key) {
      key = _key;
    }

    /// <summary>
    /// The subkey opens read-only unless writable is true, and SetValue needs a writable key.
    /// </summary>
    public IRegistryKeyUtility OpenSubKey(string name, bool writable) {
      return new RegistryKeyUtility(key.OpenSubKey(name, writable));
    }

    public object GetValue(string name) {
      return key.GetValue(name);
    }

    public void SetValue(string name, object value) {
      key.SetValue(name, value);
    }
  }
}
