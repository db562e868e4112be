/*
 * Exposes GetModel, which Agent implements by returning a shallow copy of itself.
 */
namespace TalmeFen.Config
{
    public interface IAgentModel
    {
        AgentModel GetModel();
    }
}
