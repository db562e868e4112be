/*
 * Factory contract whose CreateNew returns an ITimer.
 */
namespace TalmeFen.Utility
{
    public interface ITimerFactory
    {
        ITimer CreateNew();
    }
}
