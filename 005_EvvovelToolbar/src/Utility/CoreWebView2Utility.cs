/*
 * Wraps a CoreWebView2 behind an interface, re-raising its context menu and new window events and
 * passing script, reload and dev tools calls through to it. It also allows multiple automatic
 * downloads for pages on one domain's subdomains.
 */
using Microsoft.Web.WebView2.Core;
using System;

namespace EvvovelToolbar.Utility {
  public class CoreWebView2Utility : ICoreWebView2Utility {
    private readonly CoreWebView2 coreWebView2;

    public ICoreWebView2SettingsUtility Settings {
      get {
        // Each get returns a new wrapper, always over the same underlying settings object.
        return new CoreWebView2SettingsUtility(coreWebView2.Settings);
      }
    }

    public event EventHandler<CoreWebView2ContextMenuRequestedEventArgs> ContextMenuRequested;
    public event EventHandler<CoreWebView2NewWindowRequestedEventArgs> NewWindowRequested;

    public CoreWebView2Utility(CoreWebView2 _coreWebView2) {
      coreWebView2 = _coreWebView2;
      coreWebView2.ContextMenuRequested += (s, e) => {
        ContextMenuRequested.Invoke(s, e);
      };
      coreWebView2.NewWindowRequested += (s, e) => {
        NewWindowRequested.Invoke(s, e);
      };
      coreWebView2.PermissionRequested += (s, e) => {
        if (e.PermissionKind == CoreWebView2PermissionKind.MultipleAutomaticDownloads &&
          new Uri(e.Uri).Host.EndsWith(".clinic-portal.example")) {
          e.State = CoreWebView2PermissionState.Allow;
        }
      };
    }

    public void AddHostObjectToScript(string name, object rawObject) {
      coreWebView2.AddHostObjectToScript(name, rawObject);
    }

    public void OpenDevToolsWindow() {
      coreWebView2.OpenDevToolsWindow();
    }

    public void Reload() {
      coreWebView2.Reload();
    }

    public async System.Threading.Tasks.Task<string> ExecuteScriptAsync(string javaScript) {
      // WebView2 returns the script's result encoded as JSON.
      return await coreWebView2.ExecuteScriptAsync(javaScript);
    }
  }
}
