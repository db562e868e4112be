/*
 * Thin wrapper over File, Directory, Path and FileStream so callers can be given another
 * IFileUtility; each call keeps System.IO's own behaviour and exceptions.
 */
using System.IO;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Passes each call to System.IO.
    /// </summary>
    public class FileUtility : IFileUtility
    {
        public void Copy(string sourceFileName, string destFileName, bool overwrite)
        {
            File.Copy(sourceFileName, destFileName, overwrite);
        }

        public bool Exists(string fileName)
        {
            return File.Exists(fileName);
        }

        public void Delete(string fileName)
        {
            File.Delete(fileName);
        }

        public Stream CreateFileStream(string fileName, FileMode fileMode)
        {
            // The caller owns the returned stream and must dispose it; with only a mode given, the
            // file opens for read and write, except in Append mode, which is write-only.
            return new FileStream(fileName, fileMode);
        }

        public string GetTempPath()
        {
            return Path.GetTempPath();
        }

        public IDirectoryInfoUtility CreateDirectory(string folderName)
        {
            // An existing directory is no error; the returned object holds nothing about it.
            Directory.CreateDirectory(folderName);
            return new DirectoryInfoUtility();
        }
    }
}
