/*
 * Builds a two-column About window whose value labels mirror an AboutModel. The constructor lays
 * out the rows, hands the model to the controller, shows the current values, and then refreshes
 * them on every model change on the window's thread. Closing the window unsubscribes the
 * controller from the status service.
 */
using System.Windows.Forms;
using TalmeFen.Extensions;

namespace TalmeFen.Pages
{
    /// <summary>
    /// Shows the agent's version, the .NET version, both connection states and the ODS code.
    /// </summary>
    public class AboutView : Form, IView
    {
        private readonly AboutModel model;
        private readonly Label versionLabel = new Label { Name = "versionLabel", AutoSize = true };
        private readonly Label netLabel = new Label { Name = "netLabel", AutoSize = true };
        private readonly Label evvovelStatusLabel = new Label { Name = "evvovelStatusLabel", AutoSize = true };
        private readonly Label clinicalStatusLabel = new Label { Name = "clinicalStatusLabel", AutoSize = true };
        private readonly Label odsCodeLabel = new Label { Name = "odsCodeLabel", AutoSize = true };

        public AboutView(AboutModel _model, AboutCtrl ctrl)
        {
            Text = "About TalmeFen";
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            var layout = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(10) };
            AddRow(layout, "Version", versionLabel);
            AddRow(layout, ".NET", netLabel);
            AddRow(layout, "Server", evvovelStatusLabel);
            AddRow(layout, "Clinical system", clinicalStatusLabel);
            AddRow(layout, "ODS code", odsCodeLabel);
            Controls.Add(layout);

            model = _model;
            ctrl.Register(model);
            ShowValues();
            // The model can change from other threads, so the refresh is posted to the window's
            // thread; any property change redraws all five labels.
            model.PropertyChanged += (s, e) => this.BeginInvokeIfRequired(ShowValues);
            // Ends the controller's status subscription once the window is gone, so a closed form
            // is not updated.
            Closed += (s, e) => ctrl.UnsubscribeFromStatusService();
        }

        /// <summary>
        /// Each call adds two controls, which the two-column layout places as name then value on
        /// one row.
        /// </summary>
        private static void AddRow(TableLayoutPanel layout, string name, Label value)
        {
            layout.Controls.Add(new Label { Text = name, AutoSize = true });
            layout.Controls.Add(value);
        }

        private void ShowValues()
        {
            versionLabel.Text = model.VersionText;
            netLabel.Text = model.NetText;
            evvovelStatusLabel.Text = model.EvvovelStatus;
            clinicalStatusLabel.Text = model.ClinicalStatus;
            odsCodeLabel.Text = model.OdsCode;
        }
    }
}
