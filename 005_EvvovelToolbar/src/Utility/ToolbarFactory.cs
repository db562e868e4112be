/*
 * Builds a fresh toolbar on each call: a main window and a content window, each given a new
 * transient view model from the container, joined by a Toolbar with the browser event service. The
 * calling thread owns the new WPF windows.
 */
using EvvovelToolbar.Pages;
using EvvovelToolbar.Services;
using SimpleInjector;

namespace EvvovelToolbar.Utility {
  public class ToolbarFactory : IToolbarFactory {
    private readonly Container container;

    public ToolbarFactory(Container _container) {
      container = _container;
    }

    public IToolbar GetInstance() {
      var toolbar = new MainWindow(container.GetInstance<IMainViewModel>());
      var content = new ContentWindow(container.GetInstance<IContentViewModel>());
      var browserEventService = container.GetInstance<IBrowserEventService>();
      return new Toolbar(toolbar, content, browserEventService);
    }
  }
}
