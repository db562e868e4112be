/*
 * Contract for a real-time agent channel: subscribe or unsubscribe, register callbacks for agent
 * changes and deletion, and send connection status strings.
 */
using System;
using System.Threading.Tasks;
using TalmeFen.Api.GraphQLModels;
using TalmeFen.Models;

namespace TalmeFen.Api
{
    public interface IAgentChannel
    {
        bool Subscribed { get; }
        void OnAgentChange(Action<AgentDataModel> callback);
        void OnAgentDeleted(Action callback);
        void SendConnectionStatus(string status);
        Task Subscribe();
        Task Unsubscribe();
    }
}
