/*
 * Factory contract whose CreateNew returns an IProcessUtility.
 */
namespace TalmeFen.Utility
{
    public interface IProcessFactory
    {
        IProcessUtility CreateNew();
    }
}
