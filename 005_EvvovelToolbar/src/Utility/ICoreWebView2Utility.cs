/*
 * Thin contracts over WebView2 core members: the user-agent setting, the context-menu and
 * new-window events, adding host objects for script, opening dev tools, reloading, and running
 * script asynchronously with a string result.
 */
using System;
using System.Threading.Tasks;
using Microsoft.Web.WebView2.Core;

namespace EvvovelToolbar.Utility
{
    public interface ICoreWebView2SettingsUtility
    {
        public string UserAgent { get; set; }
    }

    public interface ICoreWebView2Utility
    {
        event EventHandler<CoreWebView2ContextMenuRequestedEventArgs> ContextMenuRequested;
        event EventHandler<CoreWebView2NewWindowRequestedEventArgs> NewWindowRequested;

        ICoreWebView2SettingsUtility Settings { get; }
        void AddHostObjectToScript(string name, object rawObject);
        void OpenDevToolsWindow();
        void Reload();
        Task<string> ExecuteScriptAsync(string javaScript);
    }
}
