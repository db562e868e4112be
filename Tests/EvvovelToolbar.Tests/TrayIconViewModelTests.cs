/*
 * Drives TrayIconViewModel through the single-instance argument stream, with fake factories that
 * record each call made on every toolbar and browser form they create. The assertions straight
 * after each OnNext rely on the view model having done its work synchronously on the inline
 * context. After Init nothing is open. The arguments of each later launch then decide what
 * happens: none opens both windows, -resetPosition moves the toolbar, and -quit closes both and
 * raises ExitEvent.
 */
using EvvovelToolbar.BrowserFunctions;
using EvvovelToolbar.Pages;
using EvvovelToolbar.Services;
using System.Threading;
using Xunit;

namespace EvvovelToolbar.Tests
{
    public class TrayIconViewModelTests
    {
        readonly ToolbarBrowserFunctions functions = new ToolbarBrowserFunctions();
        readonly FakeToolbarFactory toolbars = new FakeToolbarFactory();
        readonly FakeBrowserFormFactory forms = new FakeBrowserFormFactory();
        readonly FakeSingleInstance singleInstance = new FakeSingleInstance();
        readonly TrayIconViewModel viewModel;

        public TrayIconViewModelTests()
        {
            viewModel = new TrayIconViewModel(functions, new InlineSynchronizationContext(), toolbars, forms, new FakeHostScript(),
                new FakeTimer(), singleInstance, new FakeUserSettings(), null, new StaThread(new CancellationTokenSource()));
            // Started minimised: nothing opens until a later launch asks for it.
            viewModel.Init(listen: true);
        }

        [Fact]
        public void A_later_launch_without_arguments_opens_both_windows_and_resetPosition_moves_the_toolbar()
        {
            Assert.Empty(toolbars.Made);
            singleInstance.Arguments.OnNext(new string[0]);
            Assert.Equal(new[] { "Show" }, toolbars.Made[0].Calls);
            // The form is given the toolbar functions and the browser type in its JavaScript
            // repository before it is shown.
            Assert.Equal(new[] { "SetInJavaScriptRepo toolbarFunctions", "SetInJavaScriptRepo browserType", "Show" }, forms.Made[0].Calls);
            Assert.Contains("true", functions.IsToolbarOpen());
            Assert.Contains("true", functions.IsDesktopOpen());

            singleInstance.Arguments.OnNext(new[] { "-resetPosition" });
            // The second launch reuses the toolbar already made, so ResetPosition is recorded
            // right after its first Show.
            Assert.Equal("ResetPosition", toolbars.Made[0].Calls[1]);
        }

        [Fact]
        public void Quit_closes_both_windows_logs_out_once_and_ends_the_tray()
        {
            var exited = false;
            viewModel.ExitEvent += (s, e) => exited = true;
            singleInstance.Arguments.OnNext(new string[0]);

            singleInstance.Arguments.OnNext(new[] { "-quit" });
            Assert.True(exited);
            // The toolbar closes first while the desktop window is still open, so only the desktop window logs out.
            Assert.Equal(new[] { "Show", "Close" }, toolbars.Made[0].Calls);
            // The form's first three calls are its two setup calls and Show, so Close and Logout
            // come at positions 3 and 4.
            Assert.Equal(new[] { "Close", "Logout" }, forms.Made[0].Calls.GetRange(3, 2));
            Assert.Contains("false", functions.IsDesktopOpen());
        }
    }
}
