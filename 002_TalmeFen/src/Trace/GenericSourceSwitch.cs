using System.Diagnostics;

namespace TalmeFen.Trace
{
    /// <summary>
    /// A source switch set from a log-level name as written in the settings' Logging.LogLevel
    /// section (Trace, Debug, Information, Warning, Error, Critical, None); a SourceLevels name
    /// (Verbose, All, Off...) is taken as it is. Anything else gives Information.
    /// </summary>
    public class GenericSourceSwitch : SourceSwitch
    {
        public GenericSourceSwitch(string name, string value) : base(name)
        {
            Level = value switch
            {
                "Trace" or "Debug" => SourceLevels.Verbose,
                "None" => SourceLevels.Off,
                _ => Enum.TryParse(value, true, out SourceLevels level) ? level : SourceLevels.Information,
            };
        }
    }
}
