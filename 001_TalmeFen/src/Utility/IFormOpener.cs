/*
 * Opens forms by type, modeless or modal with a DialogResult, and shows message boxes; TForm must
 * be a reference type.
 */
using System.Windows.Forms;

namespace TalmeFen.Utility
{
    public interface IFormOpener
    {
        void ShowModelessForm<TForm>() where TForm : class;
        DialogResult ShowModalForm<TForm>() where TForm : class;
        DialogResult ShowMessageBox(string text, string caption, MessageBoxButtons buttons);
    }
}
