// Stand-in for the Watson web server library (not served by any registry): only the three types the
// agent's web-server interfaces name; nothing calls their members, so they have none.
namespace WatsonWebserver.Core
{
    public class WebserverSettings
    {
    }

    public class HttpContextBase
    {
    }

    public class WebserverRoutes
    {
    }
}
