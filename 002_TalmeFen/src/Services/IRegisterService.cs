/*
 * Contract with one parameterless registration operation, RegisterEmPaccWeb, returning nothing.
 */
namespace TalmeFen.Services;

public interface IRegisterService
{
	void RegisterEmPaccWeb();
}
