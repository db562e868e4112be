using System;
using EvvovelToolbar.Config;

namespace EvvovelToolbar.Services
{
    public class UrlService : IUrlService
    {
        private readonly IAppSettings appSettings;

        public UrlService(IAppSettings _appSettings)
        {
            appSettings = _appSettings;
        }
        
        public string GetUrl(string environment)
        {
            var baseUrl = "https://" + appSettings.BaseUrl;

            if (environment == "sandbox")
            {
                // SandboxUrl is used as is, with no scheme added.
                baseUrl = appSettings.SandboxUrl;
            } else if (!String.IsNullOrEmpty(environment))
            {
                baseUrl = "https://" + environment + "-" + appSettings.BaseUrl;
            }

            return baseUrl;
        }
    }
}
