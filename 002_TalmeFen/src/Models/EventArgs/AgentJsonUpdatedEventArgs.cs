/*
 * Event arguments handing subscribers the agent whose JSON was just saved or loaded.
 */
using TalmeFen.Config;

namespace TalmeFen.Models.EventArgs;
public class AgentJsonUpdatedEventArgs : System.EventArgs
{
    public AgentJsonUpdatedEventArgs(IAgent agent)
    {
        this.Agent = agent;
    }

    public IAgent Agent { get; }
}
