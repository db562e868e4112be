/*
 * Gathers jump tasks into one list and publishes it for the running application.
 */
using System.Windows;
using System.Windows.Shell;

namespace EvvovelToolbar.Utility {
  public class JumpListUtility : IJumpListUtility {
    private JumpList jumpList { get; set; }

    public JumpListUtility() {
      jumpList = new();
    }

    public void AddItem(JumpTask jumpTask) {
      jumpList.JumpItems.Add(jumpTask);
    }

    public void CompleteJumpList() {
      // Needs Application.Current, so this must run once the application object exists, as it does
      // in App.OnStartup.
      JumpList.SetJumpList(Application.Current, jumpList);
      jumpList.Apply();
    }
  }
}
