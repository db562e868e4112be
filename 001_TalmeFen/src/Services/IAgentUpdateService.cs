/*
 * Contract that loads and saves the agent file, reports whether an agent is loaded, and raises
 * AgentJsonUpdated or AgentJsonError.
 */
using System;
using System.Threading.Tasks;
using TalmeFen.Config;
using TalmeFen.Forms;
using TalmeFen.Models;
using TalmeFen.Models.EventArgs;

namespace TalmeFen.Services
{
    public interface IAgentUpdateService
    {
        event EventHandler<AgentJsonUpdatedEventArgs> AgentJsonUpdated;
        event EventHandler AgentJsonError;
        bool AgentLoaded { get; }
        Task LoadAgentFile();
        void SaveAgentFile(IAgent _agent);
    }
}
