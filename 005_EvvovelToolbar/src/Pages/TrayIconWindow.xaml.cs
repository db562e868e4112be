/*
 * Shows a tray icon whose Open and Exit buttons run the view model's commands; a left click on the
 * icon also runs Open. The view model's exit event closes the window.
 */
using System.Reactive.Disposables;
using EvvovelToolbar.Properties;
using ReactiveUI;

namespace EvvovelToolbar.Pages
{
  public partial class TrayIconWindow : ReactiveWindow<TrayIconViewModel>
  {
    public TrayIconWindow(TrayIconViewModel viewModel)
    {
      ViewModel = viewModel;
      InitializeComponent();
      NotifyIcon.Icon = Properties.Resources.evvovel_desktop_client;
      this.WhenActivated(disposableRegistration =>
      {        
        // Binding Config
        this.BindCommand(ViewModel, vm => vm.Open, v => v.OpenButton)
          .DisposeWith(disposableRegistration);

        this.BindCommand(ViewModel, vm => vm.Exit, v => v.ExitButton)
          .DisposeWith(disposableRegistration);

        this.OneWayBind(ViewModel, vm => vm.Open, v => v.NotifyIcon.LeftClickCommand)
          .DisposeWith(disposableRegistration);
      });
      
      // Subscribed in the constructor rather than inside WhenActivated, so it stays attached
      // regardless of activation.
      ViewModel.ExitEvent += (s, e) =>
      {
        Close();
      };
    }
  }
}
