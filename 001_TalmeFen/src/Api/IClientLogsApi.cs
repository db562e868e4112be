using System.Threading.Tasks;

namespace TalmeFen.Api
{
    /// <summary>
    /// Sends an error with its method and request; the bool reports whether posting succeeded.
    /// </summary>
    public interface IClientLogsApi
    {
        Task<bool> Post(string error, string method, object request);
    }
}
