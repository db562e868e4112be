using System;

namespace TalmeFen.Models.EventArgs
{
    public class AgentJsonUpdatedEventArgs : System.EventArgs
    {
        public Config.IAgent Agent { get; }

        public AgentJsonUpdatedEventArgs(Config.IAgent agent)
        {
            Agent = agent;
        }
    }
}
