/*
 * Passes file, process and folder queries straight to File, Process and Environment behind
 * IFileUtility.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace EvvovelToolbar.Utility {
  public class FileUtility : IFileUtility {
    public string ReadAllText(string file) {
      return File.ReadAllText(file);
    }

    public void WriteAllText(string fileName, string text) {
      File.WriteAllText(fileName, text);
    }

    public bool Exists(string file) {
      return File.Exists(file);
    }

    public void Copy(string sourceFileName, string destFileName, bool overwrite) {
      File.Copy(sourceFileName, destFileName, overwrite);
    }

    public string GetExecutableFileName() {
      // Gives the full path of the running executable, which JumpTaskSetup uses as the jump task's
      // launch path.
      return Process.GetCurrentProcess().MainModule.FileName;
    }

    public string GetFolderPath(Environment.SpecialFolder folder) {
      return Environment.GetFolderPath(folder);
    }
  }
}
