/*
 * Describes a patient being called in to a destination, timestamped when the object is created.
 * Name, destination and EventTime are fixed by the constructor, while SiteId and NhsNumber stay
 * null until they are set afterwards.
 */
using System;

namespace calvovio.library
{
    public class PatientCallInEventArgs : EventArgs
    {
        private string _PatientName;
        private string _ToDestination;
        private DateTime _EventTime;
        private string _SiteId;
        private string _NhsNumber;

        public string PatientName
        {
            get
            {
                return _PatientName;
            }
        }

        public string ToDestination
        {
            get
            {
                return _ToDestination;
            }
        }

        public DateTime EventTime
        {
            get
            {
                return _EventTime;
            }
        }

        public string SiteId
        {
            get
            {
                return _SiteId;
            }
            set
            {
                _SiteId = value;
            }
        }

        public string NhsNumber
        {
            get
            {
                return _NhsNumber;
            }
            set
            {
                _NhsNumber = value;
            }
        }

        /// <summary>
        /// Arguments are stored as given; a null name or destination is accepted without a check.
        /// </summary>
        public PatientCallInEventArgs(string _patientName, string _toDestination)
        {
            // DateTime.Now records local time at construction, so EventTime marks when the args
            // were built, not when a handler reads them.
            _EventTime = DateTime.Now;
            _PatientName = _patientName;
            _ToDestination = _toDestination;
        }
    }
}
