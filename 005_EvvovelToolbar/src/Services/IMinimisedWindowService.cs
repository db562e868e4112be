/*
 * Maps a window path to the path used for its minimised state.
 */
using EvvovelToolbar.Utility;

namespace EvvovelToolbar.Services
{
    public interface IMinimisedWindowService
    {
        string DetermineMinimisedPath(string path);
    }
}
