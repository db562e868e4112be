/*
 * Contract for logging in with a username and password, returning a string asynchronously.
 */
namespace TalmeFen.Api;

public interface ILoginApi
{
	Task<string> Login(string username, string password);
}
