/*
 * Contract with one registration call, RegisterEmPaccWeb, taking no arguments.
 */
namespace TalmeFen.Services
{
    public interface IRegisterService
    {
        void RegisterEmPaccWeb();
    }
}
