/*
 * Provides a fixed set of mock domain locations, each built fresh by its own static factory
 * through the shared make helper, with All gathering every factory's result into one array in a
 * fixed order.
 */
using System.Collections.Generic;
using System.Linq;

namespace calvovio.library.domain.mock
{
  public class location
  {
    /// <summary>
    /// Maps arguments one-to-one onto a new domain location; typeID and typeName may be null, as
    /// two of the factories below pass, so consumers of TypeId or TypeName must handle null.
    /// </summary>
    static calvovio.library.domain.location make(
      string ID,
      string GUID,
      string Name,
      string typeID,
      string typeName)
    {
      return new calvovio.library.domain.location()
      {
        ID = ID,
        GUID = GUID,
        Name = Name,
        TypeId = typeID,
        TypeName = typeName
      };
    }

    public static calvovio.library.domain.location[] All
    {
      get
      {
        return new List<calvovio.library.domain.location>()
    {
		   L02191(),L6533F(),L945381(),L8320C8(),L43953(),L894D3(), 
    }.ToArray();
      }
    }

    /// <summary>
    /// The ID returned differs from the method name (this method yields "L02198"), so match
    /// locations by their ID field rather than by which factory made them.
    /// </summary>
    public static calvovio.library.domain.location L02191()
    {
      return location.make(
        "L02198",
        "9b1e90cd-d69b-4631-b89d-56720e3487d1",
        "Gallery of Deception",
        "LT501",
        "Primary Care Organisation"
      );
    }
    public static calvovio.library.domain.location L6533F()
    {
      return location.make(
        "L65322",
        "e5f9f3f3-5d90-4dab-9cbe-3b46a2da603f",
        "Laboratory of the Sun",
        "LT502",
        "Hospital"
      );
    }
    public static calvovio.library.domain.location L945381()
    {
      return location.make(
        "L945309",
        "763df4e8-e693-48ba-a1ff-0b077a666981",
        "Icy Office",
        "LT503",
        "Office Tower"
      );
    }
    /// <summary>
    /// No type is given here, so both type fields come back null.
    /// </summary>
    public static calvovio.library.domain.location L8320C8()
    {
      return location.make(
        "L832057",
        "d1b1988c-6bef-4331-98cc-6237aac744c8",
        "Belfry of Candles/North Gate",
        null,
        null
      );
    }
    public static calvovio.library.domain.location L43953()
    {
      return location.make(
        "L43994",
        "8473e8ff-c6f3-4a45-b15d-4d8d33936553",
        "Dwarfs' Room",
        "LT501",
        "Primary Care Organisation"
      );
    }
    public static calvovio.library.domain.location L894D3()
    {
      return location.make(
        "L89412",
        "0e5896c9-1cfe-47f9-82a9-09cec66822d3",
        "Ancient Specter's Garderobe",
        null,
        null
      );
    }
  }

}
