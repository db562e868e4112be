/*
 * Factory contract that supplies an IAgentChannel from each Create call.
 */
using TalmeFen.Api;

namespace TalmeFen.Utility;

public interface IAgentChannelFactory
{
	IAgentChannel Create();
}
