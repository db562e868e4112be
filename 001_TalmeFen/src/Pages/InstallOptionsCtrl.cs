/*
 * Controller for the install options page. On continue it starts the web registration installer
 * only when that option was chosen. If it was not, continuing does nothing.
 */
using TalmeFen.Services;

namespace TalmeFen.Pages
{
    public class InstallOptionsCtrl : ICtrl<InstallOptionsModel>
    {
        private readonly IRegisterService registerService;

        private InstallOptionsModel model;

        public InstallOptionsCtrl(IRegisterService _registerService)
        {
            registerService = _registerService;
        }

        public void Register(InstallOptionsModel _model)
        {
            model = _model;
        }

        /// <summary>
        /// Any exception raised while launching the registration process reaches the caller
        /// uncaught.
        /// </summary>
        public void OnContinue(bool emisWebApiChosen)
        {
            if (emisWebApiChosen)
            {
                registerService.RegisterEmPaccWeb();
            }
        }
    }
}
