/*
 * Resolves the agent and every service from the container at the moment Create is called, so each
 * call yields a new ClinicalSystem built over the agent settings current then.
 */
using calvovio.library.ClinicalAPI;
using Microsoft.Extensions.Options;
using SimpleInjector;
using TalmeFen.Api;
using TalmeFen.Clinical;
using TalmeFen.Config;
using TalmeFen.Services;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Builds the clinical system the agent's settings name, over a new API object for it (an
    /// unsupported system throws), with the container's services.
    /// </summary>
    public class ClinicalSystemFactory : IClinicalSystemFactory
    {
        private readonly Container container;

        public ClinicalSystemFactory(Container container)
        {
            this.container = container;
        }

        public IClinicalSystem Create()
        {
            IAgent agent = container.GetInstance<IAgent>();
            // Missing settings give unknown; the value is then cast by number to the library's
            // identifiers, so ClinicalSystemId values must carry the same numbers, and FromId
            // throws NotSupportedException for any value it has no case for.
            ClinicalSystemId id = agent.AgentSettings?.ClinicalSystem ?? ClinicalSystemId.unknown;

            return new ClinicalSystem(
                ClinicalAPIModule.FromId((identifiers)id),
                agent,
                container.GetInstance<IClinicalLoggingService>(),
                container.GetInstance<IStatusService>(),
                container.GetInstance<ITimerFactory>(),
                container.GetInstance<IIm1TransactionsApi>(),
                container.GetInstance<IOptions<AppSettings>>(),
                container.GetInstance<IAgentUpdateService>(),
                container.GetInstance<IRegisterService>());
        }
    }
}
