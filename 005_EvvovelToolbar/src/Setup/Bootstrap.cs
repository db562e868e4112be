/*
 * Builds the SimpleInjector container for the whole app and makes it the Splat service locator
 * that ReactiveUI resolves through. Objects that exist before the container, the single-instance
 * guard and the captured synchronization context, are registered as singletons by factory so every
 * consumer shares them. The other types are mapped from interface to class and are transient
 * unless marked singleton.
 */
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Config;
using EvvovelToolbar.Pages;
using EvvovelToolbar.Services;
using EvvovelToolbar.Utility;
using ReactiveUI;
using Splat;
using Splat.SimpleInjector;
using System.Reactive.Concurrency;
using System.Reactive.Disposables;
using System.Threading;
using zallevel;
using SimpleInjector;
using SimpleInjector.Advanced;
using SimpleInjector.Diagnostics;

namespace EvvovelToolbar.Setup {
  public class Bootstrap {
    public Container Init(SingleInstanceUtility singleInstance) {
      var resolver = new SimpleInjectorInitializer();
      // Splat's global locator is replaced first, so later Locator lookups go through this
      // resolver.
      Locator.SetLocator(resolver);
      resolver.InitializeSplat();
      resolver.InitializeReactiveUI();

      var container = new Container();
      // The context is captured on the calling thread; since this is called from App.OnStartup, it
      // is the UI thread's context, handed to anything that asks for a SynchronizationContext.
      SynchronizationContext syncContext = SynchronizationContext.Current;

      container.UseSimpleInjectorDependencyResolver(resolver);

      // We need to jump through some hoops to support the single instance requirement
      container.Register<ISingleInstanceUtility>(() => {
        return singleInstance;
      }, Lifestyle.Singleton);

      // A single CancellationTokenSource is shared by every component that takes one, so
      // cancelling it reaches all of them.
      container.Register(() => {
        return new CancellationTokenSource();
      }, Lifestyle.Singleton);

      container.Register(() => {
        return syncContext;
      }, Lifestyle.Singleton);

      container.Register<ITimer, TimerUtility>();
      container.Register<IRegistryUtility, RegistryUtility>();
      container.Register<IScreenUtility, ScreenUtility>();
      container.Register<IFileUtility, FileUtility>(Lifestyle.Singleton);
      container.Register<IDebugUtility, DebugUtility>(Lifestyle.Singleton);

      container.Register<ITaskUtility, TaskUtility>();
      container.Register<IUserSettings, UserSettings>(Lifestyle.Singleton);
      container.Register<IAppSettings, AppSettings>(Lifestyle.Singleton);
      container.Register<IBrowserFormFactory, BrowserFormFactory>(Lifestyle.Singleton);
      container.Register<IStaThread, StaThread>(Lifestyle.Singleton);
      container.Register<IToolbarFactory>(() => {
        // The factory holds the container itself so it can build new window pairs after startup.
        return new ToolbarFactory(container);
      }, Lifestyle.Singleton);
      // Transient, so each resolve creates a new manager, and the one App.OnStartup wires up is
      // not handed to other consumers.
      container.Register<IClinicalUIInteractionManager, ClinicalUIInteractionManager>();
      container.Register<IHostScript>(() => {
        return HostScript.GetInstance();
      }, Lifestyle.Singleton);
      container.Register<IEnvironmentUtility, EnvironmentUtility>(Lifestyle.Singleton);
      container.Register<IProcessUtility, ProcessUtility>();
      container.Register<IScreenLocationService, ScreenLocationService>();
      container.Register<IBrowserEventService, BrowserEventService>();
      container.Register<StartupService>();
      container.Register<IUrlService, UrlService>(Lifestyle.Singleton);
      container.Register<IMinimisedWindowService, MinimisedWindowService>(Lifestyle.Singleton);
      container.Register<IToolbarBrowserFunctions, ToolbarBrowserFunctions>(Lifestyle.Singleton);
      container.Register<IMainViewModel, MainViewModel>();
      container.Register<IContentViewModel, ContentViewModel>();
      container.Register<TrayIconViewModel>();

      // Dispose is called explicitly from the application
      container.GetRegistration(typeof(ITimer)).Registration.SuppressDiagnosticWarning(DiagnosticType.DisposableTransientComponent, "Dispose is being called by the application code");

      return container;
    }
  }
}
