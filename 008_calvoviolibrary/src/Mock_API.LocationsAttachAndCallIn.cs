using System;
using System.Collections.Generic;
using System.Linq;
using calvovio.library.domain;

namespace calvovio.library
{
    public partial class Mock_API : cls_EMIS, IClinicalAPI
    {
        appointment_slot_type_list IClinicalAPI.appointment_slot_types => get_appointment_slot_types();
        IEnumerable<site> IClinicalAPI.locations => get_locations();
        IEnumerable<appointment_owner> IClinicalAPI.appointment_owners => get_appointment_owners();
        string IClinicalAPI.attach(string id, patient_attachment_info info, patient_attachment_data[] attachments, bool dryRun) => patient_attach(id, info, attachments, dryRun);
        string IClinicalAPI.base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes) => base_attach(id, info, freeText, codes, new attachment_url[0], new patient_attachment_data[0]);

        /// <summary>
        /// The sites loaded by Setup.
        /// </summary>
        public IEnumerable<site> get_locations()
        {
            return _appointmentConfiguration.Sites;
        }

        /// <summary>
        /// Booked slots of one staff member that start within the range, both ends inclusive.
        /// </summary>
        public appointment_slot_list staff_appointments(DateTime startDate, DateTime endDate, string staffId, bool includeDetails = false)
        {
            var appointments = new appointment_slot_list();
            appointments.AddRange(_bookedAppointmentSlots.Values.Where(a => a.ConsultingStaffId == staffId && a.StartTime >= startDate && a.StartTime <= endDate));
            return appointments;
        }

        /// <summary>
        /// Booked slots marked Left that start within the range, of the slot type when one is given.
        /// </summary>
        public IEnumerable<appointment_slot> get_completed_appointments(DateTime startDate, DateTime endDate, string slotType = null)
        {
            return _bookedAppointmentSlots.Values.Where(a => a.Status == appointment_slot.SlotStatus.Left && a.StartTime >= startDate && a.StartTime <= endDate && (slotType == null || a.Type == slotType)).ToList();
        }

        /// <summary>
        /// Free text, codes and urls go into the attachment's info; the files are attached as by
        /// patient_attach.
        /// </summary>
        public string base_attach(string id, patient_attachment_info info, IEnumerable<string> freeText, IEnumerable<coded_data> codes, IEnumerable<attachment_url> urls, IEnumerable<patient_attachment_data> attachments)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            info.Detail = string.Join("\r\n", new[] { info.Detail }.Concat(freeText).Where(t => !string.IsNullOrEmpty(t)));
            info.Coding.AddRange(codes);
            info.Urls.AddRange(urls);
            return patient_attach(id, info, attachments.ToArray(), false);
        }

        /// <summary>
        /// The mock has no source of call-ins, so there is nothing to start or stop.
        /// </summary>
        public void listen_for_call_in()
        {
        }

        public void stop_listening_for_call_in()
        {
        }
    }
}
