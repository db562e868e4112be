/*
 * Runs an action on a control's UI thread: queued without waiting when called from another thread,
 * run inline otherwise, and dropped once the control is disposing or disposed.
 */
using System;
using System.Windows.Forms;

namespace TalmeFen.Extensions
{
    public static class ControlExtension
    {
        public static void BeginInvokeIfRequired(this Control control, Action action)
        {
            if (control.Disposing || control.IsDisposed)
            {
                return;
            }
            if (control.InvokeRequired)
            {
                control.BeginInvoke(action);
            }
            else
            {
                action();
            }
        }
    }
}
