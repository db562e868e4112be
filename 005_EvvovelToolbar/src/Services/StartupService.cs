/*
 * Turns on event raising on the clinical manager before handing it to the host script.
 */
using zallevel;

namespace EvvovelToolbar.Services {
  public class StartupService : IStartupService {
    public void InitialiseClinicalManager(IClinicalUIInteractionManager clinicalManager, IHostScript browserFunctions) {
      clinicalManager.RaiseEvents = true;
      browserFunctions.InitialiseClinicalUIInteractionManager(clinicalManager);
    }
  }
}
