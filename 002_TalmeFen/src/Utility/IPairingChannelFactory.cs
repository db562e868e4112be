/*
 * Declares a factory whose Create method returns an IAgentPairingChannel.
 */
using TalmeFen.Api;

namespace TalmeFen.Utility
{
    public interface IPairingChannelFactory
    {
        IAgentPairingChannel Create();
    }
}
