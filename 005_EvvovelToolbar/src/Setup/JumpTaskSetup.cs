/*
 * Adds one taskbar jump list task that relaunches this executable with -resetPosition; that launch
 * becomes a second instance, which App.OnStartup forwards to the running one.
 */
using System.Windows.Shell;

using EvvovelToolbar.Utility;

namespace EvvovelToolbar.Setup {
  public class JumpTaskSetup {
    public void Init(IJumpListUtility jumpListUtility, IFileUtility fileUtility) {
      var resetPositionJumpTask = new JumpTask() {
        Title = "Reset to default position",
        Description = "Reset the toolbar window to the default position",
        ApplicationPath = fileUtility.GetExecutableFileName(),
        Arguments = "-resetPosition"
      };
      jumpListUtility.AddItem(resetPositionJumpTask);
      jumpListUtility.CompleteJumpList();
    }
  }
}
