/*
 * Event arguments with one read-only flag, ApiOnly, fixed when the arguments are created.
 */
using TalmeFen.Config;
using TalmeFen.Models;
using System;

namespace TalmeFen.Models.EventArgs;

public class StepDownAgentEventArgs : System.EventArgs
{
    public StepDownAgentEventArgs(bool apiOnly)
    {
        ApiOnly = apiOnly;
    }

    public bool ApiOnly { get; }
}
