/*
 * Contract that logs in with a username and password, returning a string.
 */
using System.Threading.Tasks;

namespace TalmeFen.Api
{
    public interface ILoginApi
    {
        Task<string> Login(string username, string password);
    }
}
