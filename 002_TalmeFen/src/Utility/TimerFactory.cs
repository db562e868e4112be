/*
 * Gives a new, independent System.Timers.Timer on each call.
 */
namespace TalmeFen.Utility
{
    public class TimerFactory : ITimerFactory
    {
        public ITimer CreateNew()
        {
            return new TimerUtility();
        }
    }
}
