/*
 * Pairs the toolbar window with its content window and keeps them in step. The content window is
 * repositioned whenever the toolbar moves or resizes. Toolbar view-model events toggle, reload or
 * open dev tools in the content browser, and closing the toolbar closes the content. Callers see a
 * single IToolbar with one Closing event.
 */
using EvvovelToolbar.Pages;
using EvvovelToolbar.Services;
using System.ComponentModel;

namespace EvvovelToolbar {
  public class Toolbar : IToolbar {
    private readonly IContentWindow content;
    private readonly IMainWindow toolbar;
    private readonly IBrowserEventService browserEventService;

    public bool SwitchingMode {
      get {
        return toolbar.ViewModel.SwitchingMode;
      }
      set {
        toolbar.ViewModel.SwitchingMode = value;
      }
    }

    public bool IsClosed {
      get {
        return toolbar.IsClosed;
      }
    }

    public event CancelEventHandler Closing;

    public Toolbar(IMainWindow _toolbar, IContentWindow _content, IBrowserEventService _browserEventService) {
      content = _content;
      toolbar = _toolbar;
      browserEventService = _browserEventService;

      toolbar.LocationChanged += (s, e) => {
        content.ViewModel.SetPosition(toolbar.Left, toolbar.Top, toolbar.ActualWidth, toolbar.ActualHeight);
      };
      toolbar.ToolbarSizeChanged += (s, e) => {
        content.ViewModel.SetPosition(toolbar.Left, toolbar.Top, toolbar.ActualWidth, toolbar.ActualHeight);
      };
      toolbar.ViewModel.ToggleWindowEvent += (s, e) => {
        content.ViewModel.WindowVisible = !content.ViewModel.WindowVisible;
      };
      toolbar.ViewModel.WindowOpenDevToolsEvent += (s, e) => {
        content.ViewModel.WindowBrowser?.OpenDevToolsWindow();
      };
      toolbar.ViewModel.WindowReloadEvent += (s, e) => {
        content.ViewModel.WindowBrowser?.Reload();
      };
      toolbar.Closed += (s, e) => {
        content.Close();
      };
      // The event is re-raised with the same sender and args, so a handler that sets e.Cancel
      // stops the toolbar from closing.
      toolbar.Closing += (s, e) => {
        this.Closing?.Invoke(s, e);
      };
    }

    public void Logout() {
      // A null task from a missing browser is skipped; otherwise this waits at most 500 ms for the
      // script and then carries on.
      browserEventService.SendJavascriptEvent(toolbar.ViewModel.ToolbarBrowser, "logout")?.Wait(500);
    }

    public void Show(string baseUrl) {
      // The toolbar is shown first so its Left, Top and actual size exist before the content
      // window is placed against them.
      toolbar.Show();
      content.ViewModel.SetPosition(toolbar.Left, toolbar.Top, toolbar.ActualWidth, toolbar.ActualHeight);
      content.Show();
      content.ViewModel.Init(baseUrl);
      toolbar.ViewModel.Init(baseUrl);
    }

    public void Close() {
      content.Close();
      toolbar.Close();
    }

    public void Activate() {
      content.Activate();
      toolbar.Activate();
    }

    public void ResetPosition() {
      toolbar.ViewModel.ResetPosition();
    }
  }
}
