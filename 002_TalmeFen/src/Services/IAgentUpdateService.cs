/*
 * Loads and saves the agent file, reports whether the agent is loaded, and raises update or error
 * events.
 */
using TalmeFen.Config;
using TalmeFen.Models.EventArgs;

namespace TalmeFen.Services;

public interface IAgentUpdateService
{
	event EventHandler<AgentJsonUpdatedEventArgs> AgentJsonUpdated;

	event EventHandler AgentJsonError;

	bool AgentLoaded { get; }

	public Task LoadAgentFile();

	public void SaveAgentFile(IAgent _agent);
}
