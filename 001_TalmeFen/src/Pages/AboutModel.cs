/*
 * AboutModel holds the text shown on an about page: the executing assembly's file version, the
 * runtime version, the clinical and Evvovel status strings and the ODS code. The status and ODS
 * setters raise a property change only when the value differs. AboutCtrl wires a model to live
 * data. Register stores the model, copies the agent's OdsCode, subscribes to both status events
 * and then seeds any non-null current statuses. Register must run before the status service raises
 * an event, because the handlers write to the stored model. UnsubscribeFromStatusService detaches
 * both handlers.
 */
using TalmeFen.Base;
using TalmeFen.Config;
using TalmeFen.Utility;
using System;
using System.Diagnostics;
using System.Reflection;

namespace TalmeFen.Pages
{
    public class AboutModel : BaseModel
    {
        private string clinicalStatus;
        private string evvovelStatus;
        private string odsCode;

        public string VersionText { get; set; }

        public string NetText { get; set; }

        public string ClinicalStatus
        {
            get { return clinicalStatus; }
            set
            {
                // Setting the same string again raises no PropertyChanged, so repeated identical
                // status pushes do not refresh bindings.
                if (value != clinicalStatus)
                {
                    clinicalStatus = value;
                    OnPropertyChanged("ClinicalStatus");
                }
            }
        }

        public string EvvovelStatus
        {
            get { return evvovelStatus; }
            set
            {
                if (value != evvovelStatus)
                {
                    evvovelStatus = value;
                    OnPropertyChanged("EvvovelStatus");
                }
            }
        }

        public string OdsCode
        {
            get { return odsCode; }
            set
            {
                if (value != odsCode)
                {
                    odsCode = value;
                    OnPropertyChanged("OdsCode");
                }
            }
        }

        public AboutModel()
        {
            // The version is read from the file metadata of the assembly's on-disk location, not
            // from the assembly version attribute.
            VersionText = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
            NetText = Environment.Version.ToString();
            ClinicalStatus = "Not connected";
            EvvovelStatus = "Unknown";
        }
    }

    public class AboutCtrl : ICtrl<AboutModel>
    {
        private IStatusService db;
        private IAgent dc;
        private AboutModel model;

        public AboutCtrl(
            IStatusService statusService,
            IAgent agent
            )
        {
            this.db = statusService;
            this.dc = agent;
        }

        private void UpdateClinicalStatus(object sender, string arg)
        {
            this.model.ClinicalStatus = arg;
        }
        private void UpdateEvvovelStatus(object sender, string arg)
        {
            this.model.EvvovelStatus = arg;
        }

        public void Register(AboutModel _model)
        {
            this.model = _model;
            this.model.OdsCode = this.dc.OdsCode;

            // Subscribing before reading the current values means a change made in between still
            // reaches the model through the event.
            db.ClinicalStatusUpdate += UpdateClinicalStatus;
            db.EvvovelStatusUpdate += UpdateEvvovelStatus;
            // The null checks keep the constructor defaults "Not connected" and "Unknown" until
            // the service has a value.
            if (db.ClinicalStatus != null) model.ClinicalStatus = db.ClinicalStatus;
            if (db.EvvovelStatus != null) model.EvvovelStatus = db.EvvovelStatus;

        }

        public void UnsubscribeFromStatusService()
        {
            db.ClinicalStatusUpdate -= UpdateClinicalStatus;
            db.EvvovelStatusUpdate -= UpdateEvvovelStatus;
        }
    }
}
