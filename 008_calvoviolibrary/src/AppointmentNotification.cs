/*
 * Carries one appointment notification: when it arrived, its message text, and the session,
 * organisation and slot identifiers it refers to. Every property reads and writes its field
 * directly with no validation, so any string may be null.
 */
using System;

namespace calvovio.library 
{
    public class AppointmentNotification {

        private DateTime _ReceivedDate;
        private string _Message;
        private string _SessionId;
        private string _OrganisationId;
        private string _SlotId;

        /// <summary>
        /// Nothing is initialised here, so ReceivedDate stays DateTime.MinValue until it is
        /// assigned.
        /// </summary>
        public AppointmentNotification() 
        {
        }
        
        /// <summary>
        /// The DateTimeKind is kept as assigned; nothing here converts between local and UTC time.
        /// </summary>
        public DateTime ReceivedDate 
        {
            get 
            {
                return _ReceivedDate;
            }
            set 
            {
                _ReceivedDate = value;
            }
        }
        
        public string Message 
        {
            get 
            {
                return _Message;
            }
            set 
            {
                _Message = value;
            }
        }

        public string SessionId 
        {
            get 
            {
                return _SessionId;
            }
            set 
            {
                _SessionId = value;
            }
        }
        
        public string OrganisationId 
        {
            get 
            {
                return _OrganisationId;
            }
            set 
            {
                _OrganisationId = value;
            }
        }

        public string SlotId
        {
            get
            {
                return _SlotId;
            }
            set
            {
                _SlotId = value;
            }
        }
    }
}
