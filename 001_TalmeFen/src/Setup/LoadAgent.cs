/*
 * Resolves the agent update service and awaits loading the agent file during startup. A warning
 * with the full exception text is logged if loading throws.
 */
using TalmeFen.Config;
using TalmeFen.Services;
using System.Threading.Tasks;

namespace TalmeFen.Setup
{
    public static class LoadAgent
    {
        public static async Task Init(SimpleInjector.Container container)
        {
            // Resolution happens outside the try block, so a container failure still reaches the
            // caller.
            IAgentUpdateService agentUpdateService = container.GetInstance<IAgentUpdateService>();
            
            try
            {
                await agentUpdateService.LoadAgentFile();
            }
            catch (System.Exception e)
            {
                Program.TalmeFenTrace.TraceWarning($"Failed to load agent.json: {e}");
            }
        }
    }
}
