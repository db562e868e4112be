using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using calvovio.library.domain;

namespace calvovio.library {
    public abstract partial class EmisBaseApi : cls_EMIS, IClinicalAPI {
        appointment_slot_type_list IClinicalAPI.appointment_slot_types => get_appointment_slot_types();
        IEnumerable<site> IClinicalAPI.locations => get_locations();
        IEnumerable<appointment_owner> IClinicalAPI.appointment_owners => get_appointment_owners();
        string IClinicalAPI.attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun) => patient_attach(id, info, attachments, dryRun);
        string IClinicalAPI.base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes) => base_attach(id, info, freeText, codes, new attachment_url[0], new patient_attachment_data[0]);

        /// <summary>
        /// The slots of one session. When slot types are asked for, a session with none of them
        /// available has nothing to fetch; otherwise every slot of the session comes back.
        /// </summary>
        private appointment_slot_list get_session_slots(AppointmentSession session, string[] slotTypes)
        {
            if (slotTypes != null && slotTypes.Length > 0 && !session.SlotTypes.Any(t => slotTypes.Contains(t.TypeId) && t.Available > 0))
                return new appointment_slot_list();
            return GetSlotsForSession(session.Id, session.XmlNode);
        }

        /// <summary>
        /// The patient's whole demographic record as the system sends it, default namespace
        /// removed. A failed call or any outcome but 1 throws.
        /// </summary>
        private XmlNode GetPatientFullRecordFromId(string patientId)
        {
            object xmlAnswer = null, error = null, outcome = null;
            if (EmisGetPatientDemographics(strSessionID, Convert.ToInt32(patientId), ref xmlAnswer, ref error, ref outcome) != 1)
                throw new MISISAPIException("API Error - GetPatientDemographics (Method)", Convert.ToString(error));
            if (Convert.ToInt32(outcome) != 1)
                throw new MISISAPIException("API Error - GetPatientDemographics (Outcome)", "Outcome code: " + outcome + " " + error);
            _logger?.Write(Convert.ToString(xmlAnswer), "GetPatientDemographics_out");
            var doc = new XmlDocument();
            doc.LoadXml(removeDefaultNamespaceFromXML(Convert.ToString(xmlAnswer)));
            return doc;
        }
    }
}
