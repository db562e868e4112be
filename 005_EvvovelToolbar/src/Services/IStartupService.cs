/*
 * Sets up a clinical manager with the given browser functions object; both types come from
 * zallevel.
 */
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Pages;
using EvvovelToolbar.Utility;
using zallevel;

namespace EvvovelToolbar.Services
{
    public interface IStartupService
    {
        void InitialiseClinicalManager(IClinicalUIInteractionManager clinicalManager, IHostScript browserFunctions);    
    }
}
