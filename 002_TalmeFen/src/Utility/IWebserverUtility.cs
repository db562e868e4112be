using System;
using WatsonWebserver.Core;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Abstraction over the webserver utility Object.
    /// </summary>
    public interface IWebserverUtility : IDisposable
    {
        /// <summary>
        /// The main routes for this webserver.
        /// </summary>
        WebserverRoutes Routes { get; set; }

        /// <summary>
        /// Start the server utility.
        /// </summary>
        void Start();

        /// <summary>
        /// Stop the server utility.
        /// </summary>
        void Stop();
    }
}
