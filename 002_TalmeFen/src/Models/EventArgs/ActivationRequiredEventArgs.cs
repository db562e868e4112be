/*
 * Event arguments that carry an activation message as a read-only Data value.
 */
namespace TalmeFen.Models.EventArgs;

public class ActivationRequiredEventArgs : System.EventArgs
{
    public ActivationRequiredEventArgs(Core.Models.ActivateEmisMessage data)
    {
        Data = data;
    }

    public Core.Models.ActivateEmisMessage Data { get; }
}
