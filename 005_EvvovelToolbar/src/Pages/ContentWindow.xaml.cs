/*
 * Hosts the WebView2 control for the content view model. On activation it binds visibility, the
 * grid's size and the window's Top and Left to the view model, then starts WebView2 setup and logs
 * any failure. Setup creates an environment with a per-user data folder, waits for the core and
 * hands a wrapper to the view model. It then marks the view model ready and only after that binds
 * the address to the control's Source, so navigation waits for the core. Every binding is disposed
 * with the activation's registration.
 */
using System;
using System.IO;
using System.Reactive.Disposables;
using System.Reactive.Threading.Tasks;
using System.Threading.Tasks;
using EvvovelToolbar.Utility;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using ReactiveUI;
using Splat;
using zallevel;

namespace EvvovelToolbar.Pages
{
  public partial class ContentWindow: ReactiveWindow<IContentViewModel>, IContentWindow
  {
    public ContentWindow(IContentViewModel viewModel)
    {
      ViewModel = viewModel;
      InitializeComponent();
      this.WhenActivated(disposableRegistration =>
      {
        // Binding Config
        this.WhenAnyValue(v => v.webView.CoreWebView2, (w) =>
        {
          if (w != null)
          {
            return new CoreWebView2Utility(w);
          }
          else
          {
            return null;
          }
        }).BindTo(this, v => v.ViewModel.WindowBrowser)
          .DisposeWith(disposableRegistration);

        this.OneWayBind(ViewModel, vm => vm.WindowVisible, v => v.WindowGrid.Visibility)
          .DisposeWith(disposableRegistration);

        // Bind is two-way, so size and position changes made on the window side flow back into the
        // view model.
        this.Bind(ViewModel, vm => vm.WindowHeight, v => v.WindowGrid.Height)
          .DisposeWith(disposableRegistration);

        this.Bind(ViewModel, vm => vm.WindowWidth, v => v.WindowGrid.Width)
          .DisposeWith(disposableRegistration);

        this.Bind(ViewModel, vm => vm.WindowYLocation, v => v.Top)
          .DisposeWith(disposableRegistration);
        
        this.Bind(ViewModel, vm => vm.WindowXLocation, v => v.Left)
          .DisposeWith(disposableRegistration);

        InitializeWebView2Async(disposableRegistration).ToObservable()
          .Subscribe(_ => { }, ex => LogHost.Default.Error(ex, "WebView2 initialisation failed."))
          .DisposeWith(disposableRegistration);
      });
    }

    private async Task InitializeWebView2Async(System.Reactive.Disposables.CompositeDisposable disposableRegistration)
    {
      var localAppData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evvovel Desktop Client", "WebView2UserData");
      var environment = await CoreWebView2Environment.CreateAsync(null, localAppData, null);
      await webView.EnsureCoreWebView2Async(environment);
      // CoreWebView2 raises no change notification, so the binding above sees only its first value, null.
      ViewModel.WindowBrowser = new CoreWebView2Utility(webView.CoreWebView2);
      ViewModel.IsWebViewReady = true;
      // Bound last so that setting an address can only reach the control once its core exists.
      this.Bind(ViewModel, vm => vm.WindowAddress, v => v.webView.Source)
        .DisposeWith(disposableRegistration);
    }
  }
}
