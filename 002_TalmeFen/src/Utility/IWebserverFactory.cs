using System;
using System.Threading.Tasks;
using WatsonWebserver.Core;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Abstraction over the initilzation of webserver utility objects.
    /// </summary>
    public interface IWebserverFactory
    {
        /// <summary>
        /// Full access to the server utility.
        /// </summary>
        IWebserverUtility Create(WebserverSettings settings, Func<HttpContextBase, Task> defaultRoute);
    }
}
