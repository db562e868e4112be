/*
 * Wraps a WebView2 settings object behind an interface; UserAgent reads and writes pass straight
 * through to the wrapped settings.
 */
using Microsoft.Web.WebView2.Core;

namespace EvvovelToolbar.Utility {
  public class CoreWebView2SettingsUtility : ICoreWebView2SettingsUtility {
    private readonly CoreWebView2Settings settings;

    public CoreWebView2SettingsUtility(CoreWebView2Settings _settings) {
      settings = _settings;
    }

    public string UserAgent {
      get {
        return settings.UserAgent;
      }
      set {
        settings.UserAgent = value;
      }
    }
  }
}
