/*
 * Event data that hands subscribers the IAgent instance supplied at construction through a
 * read-only property.
 */
using TalmeFen.Config;
using System;

namespace TalmeFen.Models.EventArgs
{
    public class AgentJsonUpdatedEventArgs : System.EventArgs
    {
        public IAgent Agent { get; }
        public AgentJsonUpdatedEventArgs(IAgent agent)
        {
            Agent = agent;
        }
    }
}
