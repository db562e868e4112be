/*
 * Supplies ITimer instances through CreateNew, so callers never construct timers themselves.
 */
namespace TalmeFen.Utility
{
    public interface ITimerFactory
    {
        ITimer CreateNew();
    }
}
