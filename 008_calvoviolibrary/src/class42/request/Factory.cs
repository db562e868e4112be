/*
 * Builds request objects that share the factory's API key, device id and device version. Callers
 * set those three properties first. Each Create method then makes a new Request, copies the
 * current values into it through PrepareCommonProperties, gives it a fresh UID and attaches a new
 * function object for the caller to fill in before the request is written.
 */
using System;
using System.Security.Permissions;
using System.Security;

namespace calvovio.library.class42.request
{
    internal class Factory
    {
        private string _APIKey;

        public string APIKey
        {
            get { return _APIKey; }
            set { _APIKey = value;  }
        }

        private string _DeviceId;

        public string DeviceId
        {
            get { return _DeviceId; }
            set { _DeviceId = value;  }
        }

        private string _DeviceVersion;

        public string DeviceVersion
        {
            get { return _DeviceVersion; }
            set { _DeviceVersion = value;  }
        }

        /// <summary>
        /// Values are copied when the request is created, so changing a factory property later
        /// leaves requests already built unchanged. Each call draws a new GUID, so every request
        /// gets its own UID.
        /// </summary>
        private void PrepareCommonProperties(Request req)
        {
            req.APIKey = APIKey;
            req.DeviceId = DeviceId;
            req.DeviceVersion = DeviceVersion;
            req.UID = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// Null and empty both count as unknown, while a whitespace-only id counts as known.
        /// </summary>
        public bool DeviceIdIsKnown()
        {
            return !String.IsNullOrEmpty(_DeviceId);
        }

        /// <summary>
        /// The Create methods differ only in the function type they attach. Adding an operation
        /// means adding a RequestFunction subclass and a matching method here.
        /// </summary>
        public Request CreateIsPatientRetrievedObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new IsPatientRetrieved();

            return req;
        }

        public Request CreateGetAppointmentSlotsObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new GetAppointmentSlots();

            return req;
        }

        internal Request CreateGetCurrentActivityObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new GetCurrentActivity();

            return req;
        }

        internal Request CreateGetDiaryObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new GetDiary();

            return req;
        }

        internal Request CreateGetDocumentObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new GetDocument();

            return req;
        }

        internal Request CreateGetOrganisationMetaDataObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new GetOrganisationMetaData();

            return req;
        }

        internal Request CreateGetPatientRecordObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new GetPatientRecord();

            return req;
        }

        internal Request CreatePatientSearchObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new PatientSearch();

            return req;
        }

        internal Request CreateUpdatePatientRecordObject()
        {
            var req = new Request();
            PrepareCommonProperties(req);
            req.Function = new UpdatePatientRecord();

            return req;
        }
    }
}
