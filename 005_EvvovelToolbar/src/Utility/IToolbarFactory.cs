/*
 * Supplies toolbar instances through a single factory call.
 */
namespace EvvovelToolbar.Utility
{
    public interface IToolbarFactory
    {
        IToolbar GetInstance();
    }
}
