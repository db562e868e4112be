/*
 * An Exit call that takes an exit code, which defaults to 0.
 */
namespace EvvovelToolbar.Utility
{
    public interface IEnvironmentUtility
    {
        void Exit(int exitCode = 0);
    }
}
