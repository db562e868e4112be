/*
 * Factory contract whose Create returns an IAgentChannel.
 */
using TalmeFen.Api;

namespace TalmeFen.Utility
{
    public interface IAgentChannelFactory
    {
        IAgentChannel Create();
    }
}
