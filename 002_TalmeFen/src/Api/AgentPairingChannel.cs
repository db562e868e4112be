/*
 * Listens on a public channel keyed by the agent's pairing guid. Each pairing event's "data"
 * object is deserialized with Newtonsoft into the GraphQL Agent model and handed to the caller's
 * callback.
 */
using System.Text.Json;
using TalmeFen.Api.GraphQLModels;
using TalmeFen.Config;
using Microsoft.Extensions.Options;
using Newtonsoft.Json;
using Agent = TalmeFen.Api.GraphQLModels.Agent;

namespace TalmeFen.Api
{
    public class AgentPairingChannel : IAgentPairingChannel
    {
        private readonly BaseChannel channel;

        public AgentPairingChannel(IBaseSocketIO socketIO, IAgent agent, IOptions<AppSettings> appSettings)
        {
            // Passing "public" stops BaseChannel from adding a type prefix, so the name is only
            // the prefix plus "agentPairing.{guid}".
            channel = new BaseChannel(socketIO, appSettings, $"agentPairing.{agent.PairingGuid}", "public");
        }

        public void OnPairing(Action<Agent> callback)
        {
            channel.On("App\\Events\\AgentPairingEvent", response =>
            {
                // Element 1 of the payload carries the event body, and only its "data" property is
                // kept.
                var json = response.GetValue<JsonElement>(1).GetProperty("data").ToString();
                var parsed = JsonConvert.DeserializeObject<Agent>(json);

                callback(parsed);
            });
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
