/*
 * Saves and loads the agent JSON file under the common application data folder and tells listeners
 * through events. The path is fixed in the constructor from the configured agent file name, which
 * in AppSettings carries an environment prefix outside production. LoadAgentFile merges existing
 * file contents into the shared agent instance; on any failure it resets the loaded flag, marks
 * the clinical system unknown and raises an error event.
 */
using System;
using System.Threading.Tasks;
using System.IO.Abstractions;
using TalmeFen.Models.EventArgs;
using TalmeFen.Models;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using TalmeFen.Utility;
using TalmeFen.Config;

namespace TalmeFen.Services;

public class AgentUpdateService : IAgentUpdateService
{
    public event EventHandler<AgentJsonUpdatedEventArgs>? AgentJsonUpdated;
    public event EventHandler? AgentJsonError;
    public bool AgentLoaded { get; private set; }

    private readonly IStatusService statusService;
    private readonly IAgent agent;
    private readonly IFile file;
    
    private readonly string fullPathToAgent;


    public AgentUpdateService(
        Microsoft.Extensions.Options.IOptions<AppSettings> config,
        IStatusService _statusService,
        IAgent _agent,
        IFileSystem _fileSystem,
        ITimerFactory timerFactory
    ) {
        file = _fileSystem.File;

        statusService = _statusService;
        agent = _agent;   
        AgentLoaded = false;

        string appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        // A null agent file name leaves the path pointing at the folder itself.
        fullPathToAgent = Path.Combine(appDataPath, "MineFen/TalmeFen", config.Value.PathToAgentFile ?? "");
    }

    public void SaveAgentFile(IAgent _agent)
    {
        // Creates the parent folder first because WriteAllText does not create missing
        // directories; this uses the real FileInfo, not the injected file system.
        new FileInfo(fullPathToAgent).Directory?.Create();
        file.WriteAllText(fullPathToAgent, JsonConvert.SerializeObject(_agent.GetModel()));
        AgentJsonUpdated?.Invoke(this, new(_agent));
    }

    public async Task LoadAgentFile()
    {
        try
        {
            // get existing settings
            string? existingSettings = null;
            if (file.Exists(fullPathToAgent))
            {
                string settings = await file.ReadAllTextAsync(fullPathToAgent);
                existingSettings = settings;
            }

            // A missing or empty file skips the merge but still counts as loaded, leaving the
            // agent's current values.
            if (existingSettings != null && existingSettings != "")
            {
                agent.LoadFromString(existingSettings);
            }
            AgentLoaded = true;

            AgentJsonUpdated?.Invoke(this, new(agent));
        }
        catch (Exception ex)
        {
            AgentFail(ex.Message);
        }
    }

    private void AgentFail(string msg)
    {
        AgentLoaded = false;
        statusService.SetClinicalSystem(ClinicalSystemId.unknown);
        AgentJsonError?.Invoke(this, EventArgs.Empty);
        Facade.Log.LogError("Failed to load agent.json: {msg}", msg);
    }
}
