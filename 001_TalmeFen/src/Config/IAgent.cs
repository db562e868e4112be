namespace TalmeFen.Config
{
    public partial interface IAgent : IAgentModel
    {
    }
}
