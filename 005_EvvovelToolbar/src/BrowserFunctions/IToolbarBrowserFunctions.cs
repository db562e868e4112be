/*
 * Declares the calls a browser-facing object accepts and the events it raises in answer. In the
 * implementation shown, window, desktop and toolbar requests become events for subscribers, and
 * the two state setters only record flags.
 */
using EvvovelToolbar.Models;
using System;
using zallevel;

namespace EvvovelToolbar.BrowserFunctions
{
    public interface IToolbarBrowserFunctions
    {
        event EventHandler<OpenWindowEventArgs> OpenWindowEvent;
        event EventHandler<ToolbarWidthEventArgs> SetToolbarWidthEvent;
        event EventHandler<MenuItemsEventArgs> SetMenuItemsEvent;
        event EventHandler CloseWindowEvent;
        event EventHandler MinimiseWindowEvent;
        event EventHandler<OpenPageEventArgs> OpenDesktopEvent;
        event EventHandler<OpenPageEventArgs> OpenToolbarEvent;
        event EventHandler<ToolbarMessageEventArgs> ToolbarMessageEvent;
        /// <summary>
        /// When the caller leaves them out, xPosition defaults to 0 and isNewWindow to true.
        /// </summary>
        void OpenWindow(int height, int width, string path, int xPosition = 0, bool isNewWindow = true);
        void CloseWindow();
        void MinimiseWindow();
        void OpenDesktopV2(string environment = "");
        void SetDesktopState(bool state);
        void SetToolbarState(bool state);
    }
}
