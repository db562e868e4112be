/*
 * Raises a named DOM CustomEvent in a WebView2 page by running a small script that builds the
 * event and dispatches it on the document.
 */
using EvvovelToolbar.Utility;
using Newtonsoft.Json;
using System.Threading.Tasks;

namespace EvvovelToolbar.Services {
  public class BrowserEventService : IBrowserEventService {
    public Task<string> SendJavascriptEvent(ICoreWebView2Utility browser, string eventName, object data = null) {
      if (data == null) {
        data = new {};
      }
      if (browser == null) {
        return null;
      }
      // data is serialized as the CustomEvent init object, so new { detail = 5 } becomes
      // {"detail":5}; a null browser gives back a null task instead of a running one.
      return browser.ExecuteScriptAsync($@"(() => {{const event = new CustomEvent('{eventName}', {JsonConvert.SerializeObject(data)});window.document.dispatchEvent(event);}})()");
    }
  }
}
