/*
 * Collects WPF JumpTask items and has a separate call to complete the jump list.
 */
using System.Windows.Shell;

namespace EvvovelToolbar.Utility
{
    public interface IJumpListUtility
    {
        void AddItem(JumpTask jumpTask);
        void CompleteJumpList();
    }
}
