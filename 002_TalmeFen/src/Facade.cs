using TalmeFen.Core.Utility;
using TalmeFen.Trace;

namespace TalmeFen
{
    /// <summary>
    /// The agent's shared services for code that is not built by the container: its log (the
    /// TalmeFen trace source), the environment and the process factory of TalmeFen.Core.
    /// </summary>
    public static class Facade
    {
        public static ILogger Log { get; set; } = new TraceSourceLogger(Program.TalmeFenTrace);

        public static IEnvironmentUtility Environment { get; set; } = new EnvironmentUtility();

        public static IProcessFactory ProcessFactory { get; set; } = new ProcessFactory();
    }
}
