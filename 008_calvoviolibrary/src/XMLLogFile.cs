using System;
using System.IO;
using System.Threading;

namespace calvovio.library
{
    /// <summary>
    /// Keeps the XML exchanged with a clinical system, one numbered file per message, in one
    /// folder.
    /// </summary>
    public class XMLLogFile
    {
        private readonly string _folder;
        private int _index;

        /// <summary>
        /// The calling user's application data folder for this library's logs.
        /// </summary>
        public static string UserApplicationData
        {
            get
            {
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "calvovio", "log");
            }
        }

        public XMLLogFile(string folder)
        {
            if (string.IsNullOrEmpty(folder))
            {
                throw new ArgumentNullException("folder");
            }
            _folder = folder;
            Directory.CreateDirectory(folder);
        }

        /// <summary>
        /// Writes the text to a new file named by time, sequence number and name, e.g.
        /// 20240305-093000-0001-GetCurrentUser_out.xml.
        /// </summary>
        public void Write(string content, string name)
        {
            int index = Interlocked.Increment(ref _index);
            string file = Path.Combine(_folder, string.Format("{0:yyyyMMdd-HHmmss}-{1:0000}-{2}.xml", DateTime.Now, index, name));
            File.WriteAllText(file, content ?? string.Empty);
        }
    }
}
