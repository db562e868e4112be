/*
 * Part of the agent configuration contract: practice code, name, credentials, token, device and
 * pairing values and settings, which can be loaded from a JSON string and returned as an
 * AgentModel.
 */
using TalmeFen.Models;

namespace TalmeFen.Config
{
    public partial interface IAgent
    {
        string OdsCode { get; set; }
        string Name { get; set; }
        /// <summary>
        /// Nullable here, unlike the int WcmsId on Agent.
        /// </summary>
        int? WcmsId { get; set; }
        string AgentGuid { get; set; }
        string AgentPassword { get; set; }
        string Token { get; set; }
        string DeviceId { get; set; }
        string PairingCode { get; set; }
        string PairingGuid { get; set; }
        AgentDataModel AgentSettings {get; set;}
        void LoadFromString(string json);
        AgentModel GetModel();
    }
}
