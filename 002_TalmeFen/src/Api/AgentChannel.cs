/*
 * Wraps one private socket channel named after the agent's guid, so callers can react to
 * agent-change and agent-reset events and whisper a connection status back. The constructor builds
 * the channel once, handlers attach through it, and Subscribe and Unsubscribe pass straight
 * through. SendConnectionStatus reports the clinical settings timestamp and then clears it, so
 * that value goes out with one status message only.
 */
using System.Text.Json;
using TalmeFen.Config;
using TalmeFen.Models;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using SocketIOClient;


namespace TalmeFen.Api
{
    public class AgentChannel : IAgentChannel
    {
        private readonly BaseChannel channel;
        private readonly IAgent agent;

        public bool Subscribed => channel.Subscribed;

        public AgentChannel(
            IBaseSocketIO socketIO,
            IAgent _agent,
            IOptions<AppSettings> appSettings
        )
        {
            agent = _agent;
            // No type is passed, so BaseChannel applies its "private" default and the final name
            // becomes "private-" plus the prefix plus "agent.{guid}".
            channel = new BaseChannel(socketIO, appSettings, $"agent.{agent.AgentGuid}");
        }

        public void OnAgentChange(Action<AgentDataModel> callback)
        {
            channel.On("App\\Events\\AgentEvent", response =>
            {
                // Element 1 of the socket payload holds the event body, and its "agent" object is
                // turned back into raw JSON text for the deserializer.
                var json = response.GetValue<JsonElement>(1).GetProperty("agent").ToString();
                // This path uses EvvovelJsonConvert, while the pairing channel uses plain
                // JsonConvert.
                var parsed = EvvovelJsonConvert.DeserializeObject<AgentDataModel>(json);
                callback(parsed);
            });
        }

        public void OnAgentDeleted(Action callback)
        {
            channel.On("App\\Events\\AgentResetEvent", response =>
            {
                callback();
            });
        }

        public void SendConnectionStatus(string status)
        {
            channel.Whisper("connectionStatus", new
            {
                status = status,
                updatedAt = agent.AgentSettings?.ClinicalSettings?.UpdatedAt
            });

            // The timestamp is cleared after the whisper, so later status messages send null until
            // something sets it again.
            if (agent?.AgentSettings?.ClinicalSettings?.UpdatedAt != null)
            {
                agent.AgentSettings.ClinicalSettings.UpdatedAt = null;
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
