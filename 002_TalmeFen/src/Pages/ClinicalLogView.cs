/*
 * Shows a resizable list of the clinical log model's entries. The list is rebuilt from LogOutput
 * on each model change, on the window's thread, and closing the window tells the controller to
 * stop listening.
 */
using System.Windows.Forms;
using TalmeFen.Extensions;

namespace TalmeFen.Pages
{
    /// <summary>
    /// Lists the clinical log entries that arrive while it is open, newest first.
    /// </summary>
    public class ClinicalLogView : Form, IView
    {
        private readonly ClinicalLogModel model;
        private readonly ListBox logList = new ListBox { Name = "logList", Dock = DockStyle.Fill };

        public ClinicalLogView(ClinicalLogModel _model, ClinicalLogCtrl ctrl)
        {
            Text = "TalmeFen Log";
            Width = 600;
            Height = 400;
            Controls.Add(logList);

            model = _model;
            ctrl.Register(model);
            model.PropertyChanged += (s, e) => this.BeginInvokeIfRequired(ShowEntries);
            Closed += (s, e) => ctrl.StopListeningToLogOutput();
        }

        private void ShowEntries()
        {
            // BeginUpdate and EndUpdate hold off repainting while the list is cleared and refilled
            // in full, so each change draws once.
            logList.BeginUpdate();
            logList.Items.Clear();
            logList.Items.AddRange(model.LogOutput.ToArray());
            logList.EndUpdate();
        }
    }
}
