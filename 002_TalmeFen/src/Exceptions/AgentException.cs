/*
 * Carries only a message and adds nothing beyond the base Exception.
 */
namespace TalmeFen.Exceptions;
public class AgentException : Exception
{
    public AgentException(string message) : base(message)
    {
    }
}
