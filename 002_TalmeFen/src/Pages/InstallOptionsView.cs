/*
 * Shows a single checkbox and a Continue button. Clicking Continue passes the checkbox's state to
 * the controller, and the button's OK result then closes the dialog when it is shown modally.
 */
using System.Windows.Forms;

namespace TalmeFen.Pages
{
    /// <summary>
    /// Asked at install: whether the practice uses the EMIS Web API, whose partner library is then
    /// registered.
    /// </summary>
    public class InstallOptionsView : Form, IView
    {
        private readonly CheckBox emisWebApiBox = new CheckBox { Name = "emisWebApiBox", Text = "This practice uses EMIS Web", AutoSize = true, Dock = DockStyle.Top };
        private readonly Button continueButton = new Button { Name = "continueButton", Text = "Continue", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };

        public InstallOptionsView(InstallOptionsModel model, InstallOptionsCtrl ctrl)
        {
            Text = "TalmeFen Install Options";
            Width = 360;
            Height = 140;
            Controls.Add(emisWebApiBox);
            Controls.Add(continueButton);
            AcceptButton = continueButton;

            ctrl.Register(model);
            // The handler runs while the dialog is still open, so the controller gets the choice
            // before ShowDialog returns.
            continueButton.Click += (s, e) => ctrl.OnContinue(emisWebApiBox.Checked);
        }
    }
}
