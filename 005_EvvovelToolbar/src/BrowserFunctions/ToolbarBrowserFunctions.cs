/*
 * Relays calls from web content as .NET events: each request method packs its arguments into an
 * event-args object and raises the matching event, which does nothing when no handler is attached.
 * The host records whether the desktop and toolbar are open through the two state setters, and the
 * page reads these back as JSON. SetMenuItems is the only method that does real work, parsing a
 * JSON string into a menu tree before raising its event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using DynamicData.Kernel;
using EvvovelToolbar.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using zallevel;

namespace EvvovelToolbar.BrowserFunctions
{
    /// <summary>
    /// COM-visible with an AutoDual class interface, so COM clients can call these public methods.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ToolbarBrowserFunctions : IToolbarBrowserFunctions
    {
        /// <summary>
        /// Changed only by the two state setters below. Both start false, so the queries report
        /// closed until the host says otherwise.
        /// </summary>
        private bool toolbarOpen;
        private bool desktopOpen;

        public event EventHandler<OpenWindowEventArgs> OpenWindowEvent;
        public event EventHandler<ToolbarWidthEventArgs> SetToolbarWidthEvent;
        public event EventHandler<MenuItemsEventArgs> SetMenuItemsEvent;
        public event EventHandler CloseWindowEvent;
        public event EventHandler MinimiseWindowEvent;
        public event EventHandler<OpenPageEventArgs> OpenDesktopEvent;
        public event EventHandler<OpenPageEventArgs> OpenToolbarEvent;
        public event EventHandler<ToolbarMessageEventArgs> ToolbarMessageEvent;

        public void OpenWindow(int height, int width, string path, int xPosition = 0, bool isNewWindow = true)
        {
            OpenWindowEvent?.Invoke(this, new OpenWindowEventArgs(height, width, path, xPosition, isNewWindow));
        }

        public void CloseWindow()
        {
            CloseWindowEvent?.Invoke(this, new EventArgs());
        }
        public void MinimiseWindow()
        {
            MinimiseWindowEvent?.Invoke(this, new EventArgs());
        }

        public void SetToolbarWidth(int width)
        {
            SetToolbarWidthEvent?.Invoke(this, new ToolbarWidthEventArgs(width));
        }

        /// <summary>
        /// Raises the same event as OpenDesktopV2, with an empty environment.
        /// </summary>
        public void OpenDesktop()
        {
            OpenDesktopEvent?.Invoke(this, new OpenPageEventArgs(""));
        }

        public void OpenToolbar()
        {
            OpenToolbarEvent?.Invoke(this, new OpenPageEventArgs(""));
        }

        public void OpenDesktopV2(string environment = "")
        {
            OpenDesktopEvent?.Invoke(this, new OpenPageEventArgs(environment));
        }
        
        public void OpenToolbarV2(string environment = "")
        {
            OpenToolbarEvent?.Invoke(this, new OpenPageEventArgs(environment));
        }
        /// <summary>
        /// Each flag is sent as the result field of a JSON object, not as a bare bool.
        /// </summary>
        public string IsDesktopOpen() => JsonConvert.SerializeObject(new WebViewResponse { result = desktopOpen });
        public string IsToolbarOpen() => JsonConvert.SerializeObject(new WebViewResponse { result = toolbarOpen });

        public void SetToolbarState(bool state) => toolbarOpen = state;
        public void SetDesktopState(bool state) => desktopOpen = state;
        public void ToolbarMessage(
            string message, 
            string textColour,
            string backgroundColour,
            int time
        )
        {
            ToolbarMessageEvent?.Invoke(
                this, 
                new ToolbarMessageEventArgs(message, textColour, backgroundColour, time)
            );
        }

        /// <summary>
        /// Returns a constant true that depends on no state in this class.
        /// </summary>
        public bool ConnectionStatusEventsEmitted()
        {
            return true;
        }

        /// <summary>
        /// Input must be a JSON array, e.g.
        /// [{"name":"Notes","height":300,"width":400,"url":"/notes","xPosition":0,"isNewWindow":true}].
        /// Any other JSON makes JArray.Parse throw, and elements that are not objects are dropped.
        /// </summary>
        public void SetMenuItems(string itemsString)
        {
            var root = JArray.Parse(itemsString);
            var itemsArray = root.Children<JObject>().AsList();
            var itemsSource = GetModelListFromObjectList(itemsArray);
            this.SetMenuItemsEvent?.Invoke(this, new MenuItemsEventArgs(itemsSource));
        }


        /// <summary>
        /// Builds one model per object, in input order. The window fields are cast directly, so a
        /// missing height, width, xPosition or isNewWindow throws, while a missing name or url
        /// gives null. clinicalDependant is optional and is false when absent.
        /// </summary>
        private BurgerMenuItemModel[] GetModelListFromObjectList(List<JObject> items)
        {
            return items.Select(item => {
                var model = new BurgerMenuItemModel
                {
                    Name = (string)item.GetValue("name"),
                    Params = new OpenWindowEventArgs(
                        (int)item.GetValue("height"), 
                        (int)item.GetValue("width"),
                        (string)item.GetValue("url"),
                        (int)item.GetValue("xPosition"),
                        (bool)item.GetValue("isNewWindow")
                    ),
                    ClinicalDependant = item.ContainsKey("clinicalDependant") && (bool)item.GetValue("clinicalDependant")
                };

                // Children arrive as a string holding another JSON array, not as an inline array,
                // so the string is parsed again and mapped recursively. An item without the key
                // keeps ItemsSource null.
                if(item.ContainsKey("items"))
                {
                    var itemsArray = JArray.Parse((string)item.GetValue("items")).Children<JObject>().ToList();
                    model.ItemsSource = GetModelListFromObjectList(itemsArray);
                }

                return model;
            }).ToArray();
        }
    }
}
