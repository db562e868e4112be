/*
 * Contract exposing the process path and machine name as read-only strings.
 */
namespace TalmeFen.Utility
{
    public interface IEnvironmentUtility
    {
        string ProcessPath { get; }
        string MachineName { get; }
    }
}
