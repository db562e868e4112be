namespace TalmeFen.Config
{
    public interface IAgent : IAgentModel
    {
    }
}
