/*
 * File and path operations. The settings classes use them to check for, read and write JSON files,
 * and to find the executable's folder and the application data folder.
 */
using System;

namespace EvvovelToolbar.Utility
{
    public interface IFileUtility
    {
        string ReadAllText(string file);
        void WriteAllText(string fileName, string text);
        bool Exists(string file);
        string GetExecutableFileName();
        string GetFolderPath(Environment.SpecialFolder folder);
        void Copy(string sourceFileName, string destFileName, bool overwrite);
    }
}
