/*
 * Loads the two tray icons from manifest resources named "TalmeFen.Resources." plus the file name.
 */
using System.Drawing;

namespace TalmeFen
{
    /// <summary>
    /// The tray icons, embedded in the assembly (src/Resources/*.ico).
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// Each read builds a new Icon, since the property is computed, not cached.
        /// </summary>
        internal static Icon evvovel_icon => LoadIcon("evvovel_icon.ico");

        internal static Icon evvovel_warning_icon => LoadIcon("evvovel_warning_icon.ico");

        private static Icon LoadIcon(string name)
        {
            using (Stream stream = typeof(Resources).Assembly.GetManifestResourceStream("TalmeFen.Resources." + name)!)
            {
                return new Icon(stream);
            }
        }
    }
}
