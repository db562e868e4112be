namespace TalmeFen.Clinical.Models;

/// <summary>
/// Success false always comes with ErrorMessage set. ShouldRetry is set only after a step-down.
/// </summary>
public abstract class AbstractClinicalResponse
{
    public bool Success { get; set; }

    public string? ErrorMessage { get; set; }

    //Should the request be re-sent?
    public bool ShouldRetry { get; set; }
}
