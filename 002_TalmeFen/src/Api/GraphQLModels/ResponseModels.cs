namespace TalmeFen.Api.GraphQLModels
{
    /// <summary>
    /// The pairing code shown to the user and the GUID of the pairing channel that then carries
    /// the agent's credentials (AgentPairingChannel).
    /// </summary>
    public class AgentCode
    {
        public string Code { get; set; } = null!;
        public string Guid { get; set; } = null!;
    }

    public class GetAgentCodeResponse
    {
        public AgentCode GetAgentCode { get; set; } = null!;
    }

    public class UpdateAgentLastSeenResponse
    {
        public bool UpdateAgentLastSeen { get; set; }
    }

    public class CallPatientFromClinicalResponse
    {
        public bool CallPatientFromClinical { get; set; }
    }

    public class UpdateAgentTaskResponse
    {
        public UpdatedAgentTask UpdateAgentTask { get; set; } = null!;

        public class UpdatedAgentTask
        {
            public string Id { get; set; } = null!;
        }
    }
}
