/*
 * Starts a process from a file name.
 */
namespace EvvovelToolbar.Utility
{
    public interface IProcessUtility
    {
        void Start(string fileName);
    }
}
