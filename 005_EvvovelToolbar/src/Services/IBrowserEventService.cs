/*
 * Sends a named event with optional data into a browser's JavaScript and returns a string
 * asynchronously.
 */
using EvvovelToolbar.Utility;
using System.Threading.Tasks;

namespace EvvovelToolbar.Services
{
    public interface IBrowserEventService
    {
        Task<string> SendJavascriptEvent(ICoreWebView2Utility browser, string eventName, object data = null);
    }
}
