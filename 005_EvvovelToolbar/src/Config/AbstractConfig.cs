/*
 * Base for settings classes that fill their own properties from JSON. Each load is overlaid onto
 * the current instance, so a later load replaces only the keys it contains.
 */
using System.IO;
using EvvovelToolbar.Utility;
using Newtonsoft.Json;

namespace EvvovelToolbar.Config
{
    public abstract class AbstractConfig
    {
        protected readonly IFileUtility fileUtility;

        protected AbstractConfig(IFileUtility _fileUtility) => fileUtility = _fileUtility;

        protected void LoadFromFile(string file)
        {
            // A missing file is skipped without error, and values from earlier loads stay in
            // place.
            if (fileUtility.Exists(file))
                JsonConvert.PopulateObject(fileUtility.ReadAllText(file), this);
        }

        protected void LoadFromResource(byte[] resource)
        {
            using var stream = new MemoryStream(resource);
            using var streamReader = new StreamReader(stream);
            JsonConvert.PopulateObject(streamReader.ReadToEnd(), this);
        }
    }
}
