/*
 * Loads JSON into this agent by merging a parsed model over it, and returns a shallow copy as its
 * model.
 */
using Newtonsoft.Json.Linq;

namespace TalmeFen.Config;

public class Agent : AgentModel, IAgent
{ 
    public void LoadFromString(string json)
    {
        var result  = JObject.Parse(json);
        var loadedModel = result.ToObject<AgentModel>();
        if (loadedModel != null)
            CopyValues(this, loadedModel);
    }

    public AgentModel GetModel()
    {
        return (Agent)this.MemberwiseClone();
    }
}
