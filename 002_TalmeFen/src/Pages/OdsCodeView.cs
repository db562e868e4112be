/*
 * A small modal dialog with a text box and OK and Cancel buttons. It has no model or controller,
 * and its opener reads and writes the code through OdsCode around ShowDialog.
 */
using System.Windows.Forms;

namespace TalmeFen.Pages
{
    /// <summary>
    /// Asks for the practice's ODS code.
    /// </summary>
    public class OdsCodeView : Form, IView
    {
        private readonly TextBox odsCodeBox = new TextBox { Name = "odsCodeBox", Dock = DockStyle.Top };
        private readonly Button okButton = new Button { Name = "okButton", Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Left };
        private readonly Button cancelButton = new Button { Name = "cancelButton", Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Right };

        public OdsCodeView()
        {
            Text = "Change ODS Code";
            Width = 300;
            Height = 120;
            var buttons = new Panel { Dock = DockStyle.Bottom, Height = 30 };
            buttons.Controls.Add(okButton);
            buttons.Controls.Add(cancelButton);
            Controls.Add(odsCodeBox);
            Controls.Add(buttons);
            // Enter and Escape act as OK and Cancel, and both buttons close a modal showing with
            // their DialogResult.
            AcceptButton = okButton;
            CancelButton = cancelButton;
        }

        /// <summary>
        /// Passes the box's text through unchanged, with no trimming or check.
        /// </summary>
        public string OdsCode
        {
            get { return odsCodeBox.Text; }
            set { odsCodeBox.Text = value; }
        }
    }
}
