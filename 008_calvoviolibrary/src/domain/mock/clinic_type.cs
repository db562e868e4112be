/*
 * Supplies two fixed sample clinic types, CT301 and CT302. Each call returns a new instance, so
 * callers may change what they get.
 */
namespace calvovio.library.domain.mock
{
  /// <summary>
  /// Sample clinic types. All builds new instances on every read.
  /// </summary>
  public class clinic_type
  {
    static calvovio.library.domain.clinic_type make(string Id, string Description)
    {
      return new calvovio.library.domain.clinic_type() { Id = Id, Description = Description };
    }

    public static calvovio.library.domain.clinic_type[] All
    {
      get
      {
        // Returns a new two-element array on every read, in the order CT301, CT302.
        return new calvovio.library.domain.clinic_type[] { CT301(), CT302() };
      }
    }

    public static calvovio.library.domain.clinic_type CT301()
    {
      return make("CT301", "General Clinic");
    }
    public static calvovio.library.domain.clinic_type CT302()
    {
      return make("CT302", "Minor Illness Clinic");
    }
  }
}
