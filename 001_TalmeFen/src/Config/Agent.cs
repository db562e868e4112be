/*
 * Loads agent settings from JSON over the current values, keeping any property the JSON leaves
 * null, and hands out shallow copies that share AgentSettings.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TalmeFen.Config
{
    public class Agent : AgentModel, IAgent
    {
        public void LoadFromString(string json)
        {
            var model = JObject.Parse(json).ToObject<AgentModel>();
            if (model != null)
            {
                CopyValues(this, model);
            }
        }

        public AgentModel GetModel()
        {
            return (Agent)MemberwiseClone();
        }
    }
}
