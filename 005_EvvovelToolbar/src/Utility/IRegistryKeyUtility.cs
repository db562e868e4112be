/*
 * Registry key wrapper. Opening a subkey returns another wrapper, so calls can chain down a key
 * path.
 */
namespace EvvovelToolbar.Utility
{
    public interface IRegistryKeyUtility
    {
        IRegistryKeyUtility OpenSubKey(string name, bool writable);
        object GetValue(string name);
        void SetValue(string name, object value);
    }
}
