/*
 * Factory contract whose Create method supplies an IClinicalSystem.
 */
using TalmeFen.Clinical;

namespace TalmeFen.Utility;

public interface IClinicalSystemFactory
{
	IClinicalSystem Create();
}
