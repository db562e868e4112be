/*
 * Contract for the view model behind a content window: its browser wrapper, address, visibility,
 * size, position and offset, and a readiness flag.
 */
using EvvovelToolbar.Utility;
using ReactiveUI;
using System;

namespace EvvovelToolbar.Pages
{
    public interface IContentViewModel : IReactiveObject, Splat.IEnableLogger 
    {
        public ICoreWebView2Utility WindowBrowser { get; set; }
        public Uri WindowAddress { get; set; }
        public bool WindowVisible { get; set; }
        public double WindowHeight { get; set; }
        public double WindowWidth { get; set; }
        public double WindowXLocation { get; set; }
        public double WindowYLocation { get; set; }
        public double WindowXOffset { get; set; }
        public bool IsWebViewReady { get; set; }
        /// <summary>
        /// Places the window relative to the toolbar's position and size. xPosition is optional and
        /// may be null.
        /// </summary>
        void SetPosition(
            double toolbarX, 
            double toolbarY, 
            double _toolbarWidth, 
            double _toolbarHeight,
            double? xPosition = null
        );
        void Init(string _baseUrl);
    }
}
