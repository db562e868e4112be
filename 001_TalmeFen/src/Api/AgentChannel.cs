/*
 * Wraps one private real-time channel for this agent: it subscribes and unsubscribes, turns
 * agent-change events into AgentDataModel callbacks, and whispers the connection status back over
 * the same channel. All socket work goes through one BaseChannel built in the constructor.
 */
using Newtonsoft.Json;
using Facade;
using SocketIOClient;
using TalmeFen.Config;
using TalmeFen.Models.AgentDataModel;

namespace TalmeFen.Api
{
    public class AgentChannel : IAgentChannel
    {
        public bool Subscribed => channel.Subscribed;
        private readonly BaseChannel channel;
        private readonly IAgent agent;

        public AgentChannel(IBaseSocketIO socketIO, IAgent _agent, AppSettings appSettings)
        {
            this.agent = _agent;
            // The channel name is fixed from the agent's guid at construction, so a later change
            // to AgentGuid does not move this channel.
            channel = new BaseChannel(socketIO, appSettings, $"agent.{this.agent.AgentGuid}", "private");
        }

        public void OnAgentChange(Action<AgentDataModel> callback)
        {
            channel.On("App\\Events\\AgentEvent", response =>
            {
                // gets new agentData, deserializes and sends it back to callback
                AgentDataModel newAgentData;
                // Takes the second payload argument (index 1) and its agent property, then passes
                // that JSON text to Newtonsoft; GetProperty throws if the property is missing.
                var result = response.GetValue<System.Text.Json.JsonElement>(1);
                result = result.GetProperty("agent");
                newAgentData = JsonConvert.DeserializeObject<AgentDataModel>(result.ToString());
                callback(newAgentData);
            });
        }

        public void SendConnectionStatus(string status)
        {
            channel.Whisper("connectionStatus", new {
                status,
                since = this.agent.AgentSettings?.ClinicalSettings?.UpdatedAt
            });

            // Clearing UpdatedAt after the whisper means only the first status after it is set
            // carries a since value; later whispers send null until it is set again.
            if (this.agent?.AgentSettings?.ClinicalSettings?.UpdatedAt != null)
            {
                this.agent.AgentSettings.ClinicalSettings.UpdatedAt = null;
            }
            
        }

        public async Task Subscribe()
        {
            await channel.Subscribe();
        }

        public async Task Unsubscribe()
        {
            await channel.Unsubscribe();
        }
    }
}
