using Newtonsoft.Json;
using System.IO;

namespace TalmeFen.Utility
{
    /// <summary>
    /// An abstraction over file system operations.
    /// </summary>
    public interface IFileUtility
    {
        /// <summary>
        /// Copies an existing file to a new file, optionally overwriting an existing file.
        /// </summary>
        void Copy(string sourceFileName, string destFileName, bool overwrite);
        /// <summary>
        /// Gets a value indicating whether the specified path refers to an existing file on disk.
        /// </summary>
        bool Exists(string fileName);
        /// <summary>
        /// Deletes the specified file.
        /// </summary>
        void Delete(string fileName);
        /// <summary>
        /// Opens a stream on a file in the specified path, using the specified file mode.
        /// </summary>
        Stream CreateFileStream(string fileName, FileMode fileMode);
        /// <summary>
        /// Returns the path of the current user's temporary folder.
        /// </summary>
        string GetTempPath();
        /// <summary>
        /// Creates the directory in the specified path.
        /// </summary>
        IDirectoryInfoUtility CreateDirectory(string folderName);
    }
}
