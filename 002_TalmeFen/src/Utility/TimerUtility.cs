namespace TalmeFen.Utility
{
    /// <summary>
    /// A System.Timers.Timer, which already has every member ITimer names.
    /// </summary>
    public class TimerUtility : System.Timers.Timer, ITimer
    {
    }
}
