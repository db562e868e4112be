/*
 * Keeps one running instance per named id. A later instance forwards its arguments to the first
 * and exits. If it was started with -restart, it instead tells the first instance to quit, then
 * polls every 100 ms until it becomes the first instance itself. The instance that carries on
 * listens for forwarded arguments and exits the WinForms application when one contains -quit. The
 * service is returned to the caller.
 */
using SingleInstance;
using System;
using System.Linq;
using System.Windows.Forms;

namespace TalmeFen.Setup
{
    public static class SingleInstanceSetup
    {
        private const string singleInstanceId = "Global\\TalmeFen-d3f8a64f-3e58-4f7e-a166-632b45f2e016";

        public static SingleInstanceService Init(string[] args)
        {
            SingleInstanceService _instanceService = new SingleInstanceService(singleInstanceId);

            if (!_instanceService.IsFirstInstance)
            {
                if (args.Contains("-restart"))
                {
                    // Get the first instance to shutdown
                    string[] quitArgs = { "-quit" };
                    _instanceService.PassArgumentsToFirstInstance(quitArgs);

                    // Wait until first instance has quit
                    while (!_instanceService.IsFirstInstance)
                    {
                        System.Threading.Thread.Sleep(100);
                        // A new service is created on each pass so ownership of the id is checked
                        // again.
                        _instanceService = new SingleInstanceService(singleInstanceId);
                    }
                }
                else
                {
                    _instanceService.PassArgumentsToFirstInstance(args);
                    System.Environment.Exit(0);
                }
            }

            // Listening starts only after this instance is first, whether it started that way or
            // became first through the restart loop.
            _instanceService.ListenForArgumentsFromSuccessiveInstances();

            _instanceService.ArgumentsReceived.Subscribe(arg =>
            {
                // The -quit sent by a restarting instance arrives here and closes this
                // application.
                if (arg.Contains("-quit"))
                {
                    Application.Exit();
                }
            });

            return _instanceService;
        }
    }
}
