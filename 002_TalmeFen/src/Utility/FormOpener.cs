/*
 * Resolves each form from the container by type and shows it through IView, so TForm must resolve
 * to something implementing IView or the cast throws.
 */
using System.Windows.Forms;
using SimpleInjector;
using TalmeFen.Pages;

namespace TalmeFen.Utility
{
    /// <summary>
    /// Opens the container's views.
    /// </summary>
    public class FormOpener : IFormOpener
    {
        private readonly Container container;

        public FormOpener(Container container)
        {
            this.container = container;
        }

        /// <summary>
        /// Returns as soon as the form is shown and never disposes it.
        /// </summary>
        public void ShowModelessForm<TForm>() where TForm : class
        {
            ((IView)container.GetInstance<TForm>()).Show();
        }

        public DialogResult ShowModalForm<TForm>() where TForm : class
        {
            // The view is disposed once ShowDialog returns, after the user closes it.
            using (IView view = (IView)container.GetInstance<TForm>())
            {
                return view.ShowDialog();
            }
        }

        public DialogResult ShowMessageBox(string text, string caption, MessageBoxButtons buttons)
        {
            return MessageBox.Show(text, caption, buttons);
        }
    }
}
