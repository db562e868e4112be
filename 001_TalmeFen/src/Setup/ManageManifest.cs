/*
 * Copies a manifest file from the executable's folder into its parent folder, replacing any
 * existing copy. A failure is logged as an error and does not stop startup.
 */
using TalmeFen.Core.Utility;
using TalmeFen.Utility;

namespace TalmeFen.Setup
{
    public static class ManageManifest
    {
        public static void Init(IEnvironmentUtility environment, IFileUtility file)
        {
            try
            {
                string path = System.IO.Path.GetDirectoryName(environment.ProcessPath);
                string manifestFile = @"\Native.calvovio.library.manifest";

                // For a process at C:\App\bin\x.exe, this copies
                // C:\App\bin\Native.calvovio.library.manifest to
                // C:\App\bin\..\Native.calvovio.library.manifest, which is C:\App.
                file.Copy(path + manifestFile, path + @"\.." + manifestFile, true);
            }
            catch (System.Exception e)
            {
                Program.TalmeFenTrace.TraceError($"Failed to copy manifest: {e}");
            }
        }
    }
}
