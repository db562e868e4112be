/*
 * Builds domain appointment slots for mock data. Every argument is copied onto a new slot, and the
 * consulting staff member is made its session holder. Optional text is added as notes, each only
 * when non-empty.
 */
using System;

namespace calvovio.library.domain.mock
{
  /// <summary>
  /// Builds mock appointment slots. Note, reason and creator go into the slot's Notes under
  /// "Notes", "Reason" and "CreatedBy" when given.
  /// </summary>
  public class appointment_slot
  {
    public static calvovio.library.domain.appointment_slot make(
      string id,
      calvovio.library.domain.patient_demographics patient,
      DateTime startTime,
      int duration,
      string type,
      string site,
      string session,
      string consultingStaffId,
      calvovio.library.domain.appointment_slot.SlotStatus status,
      string waitingAreaId = null,
      string consultingRoomId = null,
      DateTime? arrivalTime = null,
      DateTime? departureTime = null,
      string note = null,
      string reason = null,
      string createdBy = null)
    {
      var slot = new calvovio.library.domain.appointment_slot()
      {
        Id = id,
        Patient = patient,
        StartTime = startTime,
        Duration = duration,
        Type = type,
        Site = site,
        Session = session,
        ConsultingStaffId = consultingStaffId,
        Status = status,
        WaitingAreaId = waitingAreaId,
        ConsultingRoomId = consultingRoomId,
        ArrivalTime = arrivalTime,
        DepartureTime = departureTime
      };
      // The consulting staff id is always added, so every slot made here has that one holder.
      slot.SessionHolders.Add(consultingStaffId);
      // A null or empty value adds no key at all. For example, note "x" with no reason gives a
      // single "Notes" entry.
      if (!string.IsNullOrEmpty(note)) slot.Notes.Add("Notes", note);
      if (!string.IsNullOrEmpty(reason)) slot.Notes.Add("Reason", reason);
      if (!string.IsNullOrEmpty(createdBy)) slot.Notes.Add("CreatedBy", createdBy);
      return slot;
    }
  }
}
