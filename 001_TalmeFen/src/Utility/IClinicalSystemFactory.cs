/*
 * Factory contract whose Create returns an IClinicalSystem.
 */
using TalmeFen.Clinical;

namespace TalmeFen.Utility
{
    public interface IClinicalSystemFactory
    {
        IClinicalSystem Create();
    }
}
