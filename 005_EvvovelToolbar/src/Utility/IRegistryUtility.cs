/*
 * Entry point to the registry through the current user's key.
 */
namespace EvvovelToolbar.Utility
{
    public interface IRegistryUtility
    {
        IRegistryKeyUtility GetCurrentUserKey();
    }
}
