/*
 * Supplies two sample sites. Each has a bare local id and a prefixed id, for example "201" and
 * "S201".
 */
namespace calvovio.library.domain.mock
{
  /// <summary>
  /// Sample sites. All builds new instances on every read.
  /// </summary>
  public class site
  {
    /// <summary>
    /// The order of arguments is LocalId, Id, Name. Swapping the first two would swap the local and
    /// prefixed ids.
    /// </summary>
    static calvovio.library.domain.site make(string LocalId, string Id, string Name)
    {
      return new calvovio.library.domain.site() { LocalId = LocalId, Id = Id, Name = Name };
    }

    public static calvovio.library.domain.site[] All
    {
      get
      {
        return new calvovio.library.domain.site[] { S201(), S202() };
      }
    }

    public static calvovio.library.domain.site S201()
    {
      return make("201", "S201", "Riverside Surgery");
    }
    public static calvovio.library.domain.site S202()
    {
      return make("202", "S202", "Hilltop Branch Surgery");
    }
  }
}
