/*
 * Drives a pop-up browser window anchored to a toolbar. It holds the window's address, size,
 * visibility and screen position as reactive properties for the view to bind to, and it reacts to
 * open, close and minimise events raised by the toolbar's browser functions. Init subscribes to
 * those events once, and each handler makes its property changes on the captured synchronization
 * context. SetPosition stores the toolbar's geometry so later open events can reuse it, then
 * chooses whichever of four candidate placements keeps most of the window on screen. When a
 * browser is assigned, the constructor's subscription exposes host objects to its scripts and tags
 * its user agent.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Config;
using EvvovelToolbar.Models;
using EvvovelToolbar.Services;
using EvvovelToolbar.Utility;
using ReactiveUI;
using zallevel;

namespace EvvovelToolbar.Pages
{
  public class ContentViewModel : ReactiveObject, IContentViewModel
  {
    private ICoreWebView2Utility windowBrowser;
    public ICoreWebView2Utility WindowBrowser
    {
      get => windowBrowser;
      set => this.RaiseAndSetIfChanged(ref windowBrowser, value);
    }

    private Uri windowAddress;
    public Uri WindowAddress
    {
      get => windowAddress;
      set => this.RaiseAndSetIfChanged(ref windowAddress, value);
    }

    private bool windowVisible;
    public bool WindowVisible
    {
      get => windowVisible;
      set => this.RaiseAndSetIfChanged(ref windowVisible, value);
    }
    
    private double windowHeight = 400;
    public double WindowHeight
    {
      get => windowHeight;
      set => this.RaiseAndSetIfChanged(ref windowHeight, value);
    }

    private double windowWidth = 400;
    public double WindowWidth
    {
      get => windowWidth;
      set => this.RaiseAndSetIfChanged(ref windowWidth, value);
    }
    
    private string evvovelAddress = "http://localhost:3000";
    public string EvvovelAddress
    {
      get => evvovelAddress;
      set => this.RaiseAndSetIfChanged(ref evvovelAddress, value);
    }

    /// <summary>
    /// Holds the path that DetermineMinimisedPath returned for the page currently loaded. It is
    /// empty when no page is held, so the next open request navigates.
    /// </summary>
    private string minimisedPath = "";
    
    private double windowXLocation;
    public double WindowXLocation
    {
      get => windowXLocation;
      set => this.RaiseAndSetIfChanged(ref windowXLocation, value);
    }

    private double windowYLocation;
    public double WindowYLocation
    {
      get => windowYLocation;
      set => this.RaiseAndSetIfChanged(ref windowYLocation, value);
    }

    private double windowXOffset;
    public double WindowXOffset
    {
      get => windowXOffset;
      set => this.RaiseAndSetIfChanged(ref windowXOffset, value);
    }
    
    private bool isWebViewReady;
    public bool IsWebViewReady
    {
      get => isWebViewReady;
      set => this.RaiseAndSetIfChanged(ref isWebViewReady, value);
    }
    
    private readonly IToolbarBrowserFunctions toolbarBrowserFunctions;
    private readonly IHostScript browserFunctions;
    private readonly IScreenLocationService screenLocationService;
    private readonly IMinimisedWindowService minimisedWindowService;

    private readonly SynchronizationContext syncContext;
    private readonly ITaskUtility taskUtility;
    private string baseUrl;

    public ContentViewModel(IScreenLocationService _screenLocationService,
      IToolbarBrowserFunctions _toolbarBrowserFunctions,
      IHostScript _browserFunctions,
      SynchronizationContext _syncContext,
      IAppSettings _appSettings,
      ITaskUtility _taskUtility,
      IMinimisedWindowService _minimisedWindowService){
      
      // Sets the default base for page addresses; Init replaces it when given a non-null value.
      baseUrl = _appSettings.ClientUrl;
      minimisedWindowService = _minimisedWindowService;
      WindowAddress = new UriBuilder("about:blank").Uri;
      toolbarBrowserFunctions = _toolbarBrowserFunctions;
      screenLocationService = _screenLocationService;
      browserFunctions = _browserFunctions;
      syncContext = _syncContext;
      taskUtility = _taskUtility;
      
      // Runs for each distinct browser assigned, including the initial null, which the null checks
      // skip. It registers the toolbar functions, the current host script and a browser type tag
      // for page scripts, and routes context-menu and new-window requests to their handlers. It
      // also appends " Zallevel/" plus the executing assembly's product version to the user agent.
      this.WhenAnyValue(v => v.WindowBrowser).Subscribe(b =>
      {
        b?.AddHostObjectToScript("toolbarFunctions", toolbarBrowserFunctions);
        b?.AddHostObjectToScript("zallevelFunctions", browserFunctions.Current);
        b?.AddHostObjectToScript("browserType", new BrowserType("toolbarContent"));
        if (b != null)
        {
          b.ContextMenuRequested += HandleContextMenuRequested.Handle;
          b.NewWindowRequested += (s, e) =>
            HandleNewWindowRequested.Handle(s, null, e);
          var fileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
          var productVersion = fileVersionInfo.ProductVersion;
          var settings = b.Settings;
          settings.UserAgent = settings.UserAgent + " Zallevel/" + productVersion;
        }
      });
    }

    /// <summary>
    /// Chooses how to dismiss the window when its open request is repeated. Pages under the four
    /// listed paths are closed, and any other page is only minimised, so it can be shown again
    /// without reloading.
    /// </summary>
    private void HandleMinimiseWindowFromToolbar(string path)
    {
      if (
        !path.StartsWith("/outbound-menu") &&
        !path.StartsWith("/messages-menu") &&
        !path.StartsWith("/alert") &&
        !path.StartsWith("/close-window")
      )
      {
        toolbarBrowserFunctions.MinimiseWindow();
      }
      else
      {
        toolbarBrowserFunctions.CloseWindow();
      }     
    }

    private bool initialised = false;
    public void Init(string _baseUrl)
    {
      // Guards against subscribing the handlers twice, which would run each open, close and
      // minimise action twice per event.
      if (initialised)
      {
        return;
      }

      initialised = true;
      if (_baseUrl != null)
      {
        baseUrl = _baseUrl;
      }

      toolbarBrowserFunctions.OpenWindowEvent += async (s, e) =>
      {
        
        // Send runs the block synchronously on the captured context, so the property changes are
        // made on that context before the delay starts.
        syncContext.Send((_) =>
        {
          var destination = minimisedWindowService.DetermineMinimisedPath("/" + e.Path);

          // A new-window request works as follows. With no destination or a different one, the
          // window is resized, navigated and repositioned. With the same destination while
          // visible, the window is dismissed, so the request acts as a toggle. With the same
          // destination while hidden, the loaded page is shown again without navigating.
          if (e.IsNewWindow)
          {
            if (destination == "" || destination != minimisedPath)
            {
              WindowHeight = e.Height;
              WindowWidth = e.Width;      
              WindowAddress = new UriBuilder(baseUrl + "/" + e.Path).Uri;
              // Reuses the toolbar geometry stored by the last SetPosition call, together with
              // this request's horizontal offset.
              SetPosition(toolbarXLocation, toolbarYLocation, toolbarWidth, toolbarHeight, e.XPosition);

              minimisedPath = destination;
              WindowVisible = true;
            }
            else if (WindowVisible == true)
            {
              HandleMinimiseWindowFromToolbar(WindowAddress.AbsolutePath);
            }
            else
            {
              WindowVisible = true;
            }
          }
          else
          {
            // Requests for a window that is already open only resize and reposition it; the
            // address is kept.
            WindowHeight = e.Height;
            WindowWidth = e.Width;      
            SetPosition(toolbarXLocation, toolbarYLocation, toolbarWidth, toolbarHeight, e.XPosition);
          }          
        }, null);
        
        // Adding a delay and then toggling visibility of the modal window to fix issue where outbound sizing hits
        // the viewmodel early and window renders in the wrong place until it is toggled
        await taskUtility.Delay(100);
        
        syncContext.Send((_) =>
        {
          if (WindowVisible)
          {
            WindowVisible = false;
            WindowVisible = true;
          }
        }, null);
      };

      toolbarBrowserFunctions.CloseWindowEvent += async (s, e) =>
      {
        syncContext.Send((_) =>
        {
          // Clearing minimisedPath makes the next open request for any page navigate afresh.
          minimisedPath = "";
          WindowAddress = new UriBuilder("about:blank").Uri;
        }, null);
        // Adding a delay as setting icon visibility to false kills the webview so we need it to navigate away first
        await taskUtility.Delay(100);
        syncContext.Send((_) =>
        {
          WindowVisible = false;
        }, null);
      };

      // Minimising only hides the window. minimisedPath and the address are kept, so the page can
      // be shown again as it was loaded.
      toolbarBrowserFunctions.MinimiseWindowEvent += (s, e) =>
      {
        syncContext.Send((_) =>
        {
          WindowVisible = false;
        }, null);
      };
    }

    double toolbarXLocation;
    double toolbarYLocation;
    double toolbarHeight;
    double toolbarWidth;
    private const double ToolbarMargin = 5;
    private const double MinimisedWindowMargin = 20;
    /// <summary>
    /// Stores the toolbar's bounds for later open requests. A non-null xPosition replaces the
    /// stored horizontal offset by writing the backing field directly, so WindowXOffset raises no
    /// change notification here. A null xPosition keeps the previous offset.
    /// </summary>
    public void SetPosition(double toolbarX, double toolbarY, double _toolbarWidth, double _toolbarHeight, double? xPosition = null)
    {
      toolbarXLocation = toolbarX;
      toolbarYLocation = toolbarY;
      toolbarWidth = _toolbarWidth;
      toolbarHeight = _toolbarHeight;

      if (xPosition != null)
      {
        windowXOffset =  xPosition.GetValueOrDefault();
      }

      // defaultY places the window below the toolbar with a 5-unit gap. resetY places it above the
      // toolbar, overlapping it by 15 units. Example: a toolbar at Y 100 with height 30 and a
      // window height of 400 gives defaultY 135 and resetY 100 - 400 - 5 + 20 = -285.
      var defaultY = toolbarYLocation + toolbarHeight + ToolbarMargin;
      var resetY = toolbarYLocation - WindowHeight - ToolbarMargin + MinimisedWindowMargin;
      
      // Aligns the window's right edge with the toolbar's right edge. Example: toolbar X 1000,
      // toolbar width 300 and window width 400 give 900.
      var defaultX = toolbarXLocation + toolbarWidth - WindowWidth;
      
      var yPosition = defaultY;
      // This is the xPosition offset from sub menu items
      var xPos = toolbarX + windowXOffset;
      // The candidates by index are: 0 at the offset X below the toolbar, 1 at the offset X above
      // it, 2 right-aligned below it, and 3 right-aligned above it.
      var positions = new List<Point>
      {
        new Point(xPos, defaultY),
        new Point(xPos, resetY),
        new Point(defaultX, defaultY),
        new Point(defaultX, resetY),
      };
      // Scores each candidate by the window area that screenLocationService reports as on screen.
      // Candidates are sorted by that area in descending order using a DoubleComparer of 0.1, and
      // ties are broken by index, so the earlier candidate wins between equal scores.
      var correctRects = positions.Select(i => new Rect(i, new Size(WindowWidth, WindowHeight))).Select(i => screenLocationService.AreaOnScreen(i))
        .Select((i, k) => new KeyValuePair<int, double>(k, i))
        .OrderByDescending(i => i.Value, new DoubleComparer(0.1))
        .ThenBy(i => i.Key);
      var verdict = correctRects.First().Key;
      // Indexes 2 and 3 take the right-aligned X, and indexes 1 and 3 take the upper Y; index 0
      // keeps the offset X and the lower Y.
      var useBottom = (verdict == 2 || verdict == 3);
      
      if (verdict == 1 || verdict == 3)
      {
        yPosition = resetY;
      }

      if (useBottom)
      {
           xPos = defaultX;
      }

     
      
      WindowYLocation = yPosition;
      WindowXLocation = xPos;

    }
  }
}
