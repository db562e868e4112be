using System.Threading.Tasks;

namespace TalmeFen.Api
{
    /// <summary>
    /// Sends an error message to the service's client log.
    /// </summary>
    public interface IClientLogsApi
    {
        Task<bool> Post(string message);
    }
}
