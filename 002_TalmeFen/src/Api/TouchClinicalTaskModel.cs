namespace TalmeFen.Api
{
    /// <summary>
    /// A task of the touch-clinical-tasks resource, as the REST calls read and write it.
    /// </summary>
    public class TouchClinicalTaskModel
    {
        public string id { get; set; } = null!;

        public int? wcms_id { get; set; }

        /// <summary>
        /// The clinical system's operation that the task asks for (an IClinicalSystem method).
        /// </summary>
        public string? method { get; set; }

        /// <summary>
        /// The operation's request, as JSON.
        /// </summary>
        public string? request { get; set; }

        /// <summary>
        /// "true" once an agent has taken the task.
        /// </summary>
        public string? fetched { get; set; }

        /// <summary>
        /// The clinical system's answer, as JSON.
        /// </summary>
        public string? response { get; set; }
    }

    /// <summary>
    /// The answer sent back for a task (updateAgentTask's taskResponse): the clinical system's
    /// response, as JSON.
    /// </summary>
    public class TouchClinicalTaskResponseModel
    {
        public string response { get; set; } = null!;
    }
}
