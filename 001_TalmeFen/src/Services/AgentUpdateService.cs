/*
 * The agent JSON lives at a fixed path: the common application data folder, then
 * "MineFen/TalmeFen", then the configured PathToAgentFile. LoadAgentFile fills the shared IAgent
 * from that file's text, sets AgentLoaded and raises AgentJsonUpdated. Any exception during load
 * goes to AgentFail instead. AgentFail clears AgentLoaded, sets the clinical system to unknown,
 * raises AgentJsonError and logs a warning, so load failures come back as an event rather than a
 * throw. SaveAgentFile creates the folder, writes the given agent's serialized model and raises
 * AgentJsonUpdated with that agent.
 */
using TalmeFen.Config;
using TalmeFen.Models;
using TalmeFen.Models.EventArgs;
using TalmeFen.Utility;
using Newtonsoft.Json;
using System;
using System.IO.Abstractions;
using System.Threading.Tasks;

namespace TalmeFen.Services
{
    /// <summary>
    /// Loads and saves the agent file.
    /// </summary>
    public class AgentUpdateService : IAgentUpdateService
    {
        private readonly IStatusService statusService;
        private readonly IAgent agent;
        private readonly System.IO.Abstractions.IFile file;
        private readonly string fullPathToAgent;

        public event EventHandler<AgentJsonUpdatedEventArgs> AgentJsonUpdated;
        public event EventHandler AgentJsonError;

        public bool AgentLoaded { get; private set; }

        public AgentUpdateService(
            Config.AppSettings config,
            IStatusService _statusService,
            IAgent _agent,
            IFileSystem _fileSystem,
            ITimerFactory timerFactory
            )
        {
            this.file = _fileSystem.File;
            this.statusService = _statusService;
            this.agent = _agent;
            AgentLoaded = false;
            // For example, a PathToAgentFile of "agent.json" resolves to
            // "<CommonApplicationData>/MineFen/TalmeFen/agent.json".
            this.fullPathToAgent = System.IO.Path.Combine(
                        System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData),
                        "MineFen/TalmeFen",
                        config.PathToAgentFile
                        );
        }

        public void SaveAgentFile(IAgent _agent)
        {
            System.IO.FileInfo fileInfo = new System.IO.FileInfo(fullPathToAgent);
            // Creating a directory that already exists is a no-op, so this is safe to repeat on
            // every save.
            fileInfo.Directory.Create();
            // SaveAgentFile has no try block, so a write or serialization exception reaches the
            // caller and the update event is not raised.
            file.WriteAllText(fullPathToAgent, JsonConvert.SerializeObject(_agent.GetModel()));

            this.AgentJsonUpdated?.Invoke(this, new AgentJsonUpdatedEventArgs(_agent));
        }

        public async Task LoadAgentFile()
        {
            try
            {
                string result = null;
                if (file.Exists(fullPathToAgent))
                {
                    result = await file.ReadAllTextAsync(fullPathToAgent);
                }

                // A missing or empty file leaves the agent's current values unchanged, but the
                // agent still counts as loaded and the update event still fires.
                if (result != null && result != "")
                {
                    agent.LoadFromString(result);
                }

                // AgentLoaded is set before the event so handlers see it as true.
                AgentLoaded = true;
                this.AgentJsonUpdated?.Invoke(this, new AgentJsonUpdatedEventArgs(this.agent));

            }
            catch (Exception e)
            {
                AgentFail(e.Message);
            }
        }

        private void AgentFail(string msg)
        {
            AgentLoaded = false;
            statusService.SetClinicalSystem(ClinicalSystemId.unknown);
            AgentJsonError?.Invoke(this, EventArgs.Empty);
            Program.TalmeFenTrace.TraceWarning($"Failed to load agent.json: {msg}");
        }
    }
}
