/*
 * Supplies three fixed sample slot types, ST101 to ST103. Each is built through make, so every
 * call returns new objects with the same id and description.
 */
namespace calvovio.library.domain.mock
{
  /// <summary>
  /// Sample slot types. All builds a new list on every read.
  /// </summary>
  public class appointment_slot_type
  {
    /// <summary>
    /// Private, so sample types are obtained only through All or the named methods.
    /// </summary>
    static calvovio.library.domain.appointment_slot_type make(string Id, string Description)
    {
      return new calvovio.library.domain.appointment_slot_type() { Id = Id, Description = Description };
    }

    public static calvovio.library.domain.appointment_slot_type_list All
    {
      get
      {
        // Returns a new list each time, so a caller that changes it or its items leaves later
        // reads unchanged.
        return new calvovio.library.domain.appointment_slot_type_list()
        {
          ST101(), ST102(), ST103()
        };
      }
    }

    public static calvovio.library.domain.appointment_slot_type ST101()
    {
      return make("ST101", "Routine Consultation");
    }
    public static calvovio.library.domain.appointment_slot_type ST102()
    {
      return make("ST102", "Telephone Consultation");
    }
    public static calvovio.library.domain.appointment_slot_type ST103()
    {
      return make("ST103", "Nurse Appointment");
    }
  }
}
