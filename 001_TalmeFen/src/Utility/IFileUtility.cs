/*
 * Contract for copying a file, with a flag that permits overwriting the destination.
 */
namespace TalmeFen.Utility
{
    public interface IFileUtility
    {
        void Copy(string sourceFileName, string destFileName, bool overwrite);
    }
}
