/*
 * Runs an AutoUpdater.NET check against the configured feed unless settings turn updates off,
 * comparing the feed with this executable's file version.
 */
using AutoUpdaterDotNET;
using EvvovelToolbar.Config;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.Reflection;
using System.Threading.Tasks;

using SimpleInjector;
using zallevel;

namespace EvvovelToolbar.Setup {
  public static class UpdateManager {
    public static async Task Init(Container container) {
      try {
        IAppSettings appSettings = container.GetInstance<IAppSettings>();
        if (appSettings.DisableAutoUpdates) {
          return;
        }
        // Mandatory together with ForcedDownload makes AutoUpdater.NET fetch the update without
        // giving the user a choice to skip it or be reminded later.
        AutoUpdater.Mandatory = true;
        AutoUpdater.UpdateMode = Mode.ForcedDownload;
        AutoUpdater.RunUpdateAsAdmin = false;
        var fileVersion = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
        AutoUpdater.InstalledVersion = new System.Version(fileVersion);
        AutoUpdater.Start(appSettings.UpdateFeed);
      } catch (Exception ex) {
        MyTrace.Main().TraceEvent(TraceEventType.Error, 0, "Failed  to check updates: {0}", ex);
      }
    }
  }
}
