/*
 * Holds no data, so only its type tells it apart.
 */
namespace TalmeFen.Core.Models;

public class ShutdownMessage
{
    public ShutdownMessage()
    {
    }
}
