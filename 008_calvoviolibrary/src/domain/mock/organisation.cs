/*
 * Supplies mock domain organisations, each produced by a static factory named after the ID it
 * returns. Every factory hands its literal values to make, which sets the organisation's ID, GUID
 * and NationalCode, then builds one address from the remaining arguments and attaches it before
 * returning. Unlike the location mock, there is no combined list here, so callers reach each
 * organisation by calling its factory directly, and each call yields a new object.
 */
namespace calvovio.library.domain.mock
{
	public class organisation
	{
    /// <summary>
    /// Takes thirteen strings in a fixed positional order, so a swapped argument in a caller
    /// silently lands in the wrong field; nothing is validated, and empty strings are stored as
    /// empty rather than turned into null.
    /// </summary>
    static calvovio.library.domain.organisation make(
      string ID,
      string GUID,
      string Address_Id,
      string Address_Title,
      string Address_Address1,
      string Address_Address2,
      string Address_Address3,
      string Address_Address4,
      string Address_Address5,
      string Address_Postcode,
      string Address_Country,
      string Address_Position,
      string NationalCode
    )
    {
      // Only the three organisation-level values go into the initializer; the address is built
      // separately and attached afterwards.
      calvovio.library.domain.organisation org = new calvovio.library.domain.organisation()
      {
        ID = ID,
        GUID = GUID,
        NationalCode = NationalCode
      };

      // add organisation address
      address add = new address();

      // Each address field is copied unchanged, including Position, which holds two
      // comma-separated decimals as one string and is never parsed here.
      add.Id = Address_Id;
      add.Title = Address_Title;
      add.Address1 = Address_Address1;
      add.Address2 = Address_Address2;
      add.Address3 = Address_Address3;
      add.Address4 = Address_Address4;
      add.Address5 = Address_Address5;
      add.PostCode = Address_Postcode;
      add.Country = Address_Country;
      add.Position = Address_Position;

      // Each organisation gets its own new address object, so changing one organisation's address
      // cannot affect another's.
      org.Address = add;

      return org;
    }

    /// <summary>
    /// Every factory here passes "Main" as the title, empty strings for Address4 and Address5, and
    /// "United Kingdom" as the country, so code reading these mocks sees filled, non-null values in
    /// all of those fields.
    /// </summary>
    public static calvovio.library.domain.organisation O9221()
    {
      return organisation.make(
        "O9221",
        "654AD0F8-BF56-7627-D403-CAD9-3542994F",
        "Y5",
        "Main",
        "Ap #614-2944 Duis Ave",
        "Wallasey",
        "CH",
        "",
        "",
        "O1 9FY",
        "United Kingdom",
        "83.84423, 6.54215",
        "O566008"
      );
    }

    public static calvovio.library.domain.organisation O4285()
    {
      return organisation.make(
        "O4285",
        "D6DC5562-EF62-80D9-0B2E-EB0C-EF4531E0",
        "N7",
        "Main",
        "P.O. Box 315, 237 In Av.",
        "Callander",
        "PE",
        "",
        "",
        "NL52 4KD",
        "United Kingdom",
        "-55.42431, 24.87361",
        "O241740"
      );
    }

    public static calvovio.library.domain.organisation O6467()
    {
      return organisation.make(
        "O6467",
        "5A50832C-31FA-4B14-1A09-19D8-FFFA6A7B",
        "I7",
        "Main",
        "9038 Tortor, Av.",
        "Rhyl",
        "FL",
        "",
        "",
        "P5A 7FW",
        "United Kingdom",
        "-24.23134, 157.04964",
        "O105833"
      );
    }

    public static calvovio.library.domain.organisation O1828()
    {
      return organisation.make(
        "O1828",
        "3E5F32B0-1A95-A22F-718E-B2E6-5CB89F6C",
        "V7",
        "Main",
        "4876 Elit St.",
        "Ellon",
        "AB",
        "",
        "",
        "Q3G 3MD",
        "United Kingdom",
        "-4.03886, 126.58956",
        "O016378"
      );
    }

    /// <summary>
    /// Address3 here holds a full word where most factories pass two letters; make stores whatever
    /// it is given.
    /// </summary>
    public static calvovio.library.domain.organisation O8944()
    {
      return organisation.make(
        "O8944",
        "77D44905-8768-91E6-F624-0785-EB2C9A20",
        "B0",
        "Main",
        "Ap #383-6716 Eget, Road",
        "Laurencekirk",
        "Kincardineshire",
        "",
        "",
        "YJ0K 9JI",
        "United Kingdom",
        "-72.86683, 48.50628",
        "O706415"
      );
    }

    public static calvovio.library.domain.organisation O5111()
    {
      return organisation.make(
        "O5111",
        "443498EE-30A4-B165-E75D-D53B-B853A85F",
        "U5",
        "Main",
        "P.O. Box 239, 2722 Amet Road",
        "Hartlepool",
        "DU",
        "",
        "",
        "QT3 9YC",
        "United Kingdom",
        "-39.94064, 119.32013",
        "O296900"
      );
    }

    public static calvovio.library.domain.organisation O4481()
    {
      return organisation.make(
        "O4481",
        "F31CC42E-773A-6DA6-EF56-91B8-0D2840A4",
        "G7",
        "Main",
        "P.O. Box 321, 9031 Neque. St.",
        "Ellon",
        "AB",
        "",
        "",
        "WG39 9WZ",
        "United Kingdom",
        "45.75723, -120.12301",
        "O611098"
      );
    }

    public static calvovio.library.domain.organisation O0410()
    {
      return organisation.make(
        "O0410",
        "265D75EB-4666-9756-F32D-78C7-6C564786",
        "W8",
        "Main",
        "P.O. Box 258, 397 Vel Street",
        "Falmouth",
        "CO",
        "",
        "",
        "T7Z 2MM",
        "United Kingdom",
        "76.59522, 98.39103",
        "O548192"
      );
    }

    public static calvovio.library.domain.organisation O2704()
    {
      return organisation.make(
        "O2704",
        "39E1626A-571E-DF1C-3AAB-65AA-D151E692",
        "Y4",
        "Main",
        "Ap #691-412 Luctus Road",
        "Slough",
        "Buckinghamshire",
        "",
        "",
        "JA0 7ST",
        "United Kingdom",
        "19.33403, 109.6953",
        "O019919"
      );
    }

    /// <summary>
    /// Adding another organisation means writing a new method like this one, since no array or
    /// registry lists them.
    /// </summary>
    public static calvovio.library.domain.organisation O7834()
    {
      return organisation.make(
        "O7834",
        "F16913FB-2073-0865-8F51-36FE-D5C92202",
        "G4",
        "Main",
        "Ap #733-464 Ipsum. Street",
        "Retford",
        "NT",
        "",
        "",
        "L6P 8PM",
        "United Kingdom",
        "6.55096, -106.26271",
        "O740794"
      );
    }    
  }
}
