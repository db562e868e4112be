/*
 * Exposes a debug flag; AppSettings uses it to choose the dev or prod settings resource.
 */
namespace EvvovelToolbar.Utility
{
    public interface IDebugUtility
    {
        bool IsDebug { get; }
    }
}
