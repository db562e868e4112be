/*
 * Starts the toolbar as one instance per user. A later launch hands its arguments to the running
 * one and exits, while a launch with -restart asks the running one to quit and waits to take its
 * place. After that it loads the app settings, adds the jump list task, builds the container and
 * runs the update check. It then hooks the clinical manager to the host script and shows the tray
 * icon window.
 */
using System;
using System.Configuration;
using System.Linq;
using System.Threading;
using System.Windows;
using zallevel;
using EvvovelToolbar.Config;
using EvvovelToolbar.Pages;
using EvvovelToolbar.Services;
using EvvovelToolbar.Setup;
using EvvovelToolbar.Utility;

namespace EvvovelToolbar {
  /// <summary>
  /// Interaction logic for App.xaml
  /// </summary>
  public partial class App : Application {
    protected override async void OnStartup(StartupEventArgs e) {
      SingleInstanceUtility singleInstance = new SingleInstanceUtility(@$"Global\EvvovelToolbar-01263834648-{Environment.UserName}");
      if (!singleInstance.IsFirstInstance) {
        // The running instance is sent -quit, then this process polls every 100 ms on the startup
        // thread, building a fresh SingleInstanceUtility each time until it becomes the first
        // instance.
        if (e.Args.Contains("-restart")) {
          string[] args = { "-quit" };
          singleInstance.PassArgumentsToFirstInstance(args);
          while (!singleInstance.IsFirstInstance) {
            // wait until attempting to connect again.
            Thread.Sleep(100);
            singleInstance = new SingleInstanceUtility(@$"Global\EvvovelToolbar-01263834648-{Environment.UserName}");
          }
        } else {
          singleInstance.PassArgumentsToFirstInstance(e.Args);
          Environment.Exit(0);
        }

      }
      // Listening starts only once this process is known to be first, so arguments from later
      // launches reach it from here on.
      singleInstance.ListenForArgumentsFromSuccessiveInstances();

      // Given this is a single instance application, it's fine to load the application settings here
      zallevel.configuration.application.SetAppSettings(ConfigurationManager.AppSettings);

      JumpTaskSetup jumpTaskSetup = new();
      jumpTaskSetup.Init(new JumpListUtility(), new FileUtility());

      Bootstrap bootstrap = new();
      var container = bootstrap.Init(singleInstance);
      await UpdateManager.Init(container);

      StartupService startupService = container.GetInstance<StartupService>();

      base.OnStartup(e);

      var clinicalManager = container.GetInstance<IClinicalUIInteractionManager>();
      var browserFunctions = container.GetInstance<IHostScript>();

      startupService.InitialiseClinicalManager(clinicalManager, browserFunctions);

      TrayIconWindow trayIconWindow = new(container.GetInstance<TrayIconViewModel>());
      trayIconWindow.Show();

      bool minimizedOnStartup = e.Args.Contains("-a");
      trayIconWindow.ViewModel.Init(minimizedOnStartup);
    }
  }
}
