/*
 * Supplies a fixed set of six sample domain.staff records built from literal values; every
 * accessor builds fresh objects on each call.
 */
using System.Collections.Generic;

namespace calvovio.library.domain.mock
{
  public class staff
  {
    /// <summary>
    /// Active and Consult arrive as strings and go through bool.Parse. It accepts True or False in
    /// any letter case and throws FormatException for anything else. AppointmentStaffId is set to
    /// the same value as ID.
    /// </summary>
    static domain.staff make(
      string ID, 
      string GUID, 
      string Title, 
      string Initials, 
      string Forename, 
      string Middlenames, 
      string Surname, 
      string Sex, 
      string Mnemonic, 
      string Active, 
      string Consult, 
      string Category)
    {
      return new domain.staff { 
        ID = ID, 
        GUID = GUID, 
        Title = Title, 
        Initials = Initials, 
        Forename = Forename, 
        Middlenames = Middlenames, 
        Surname = Surname, 
        Sex = Sex, 
        Mnemonic = Mnemonic, 
        Consult = bool.Parse(Consult), 
        Active = bool.Parse(Active), 
        Category = Category,
        AppointmentStaffId = ID
      };
    }
    /// <summary>
    /// Builds new records on every read, so changes to the returned array or its records do not
    /// carry into the next call; the order of the six is fixed.
    /// </summary>
    public static domain.staff[] All 
    { 
      get {
        return new List<domain.staff> () {
          GP02198 (),
          GP65322 (),
          GP945309 (),
          GP832057 (),
          GP43994 (),
          GP89412 ()
        }.ToArray ();
      }}
    
    public static domain.staff GP02198()
    {
      return make ("GP02198", "4ACD3CDD-2A95-1C75-75A3-5170-9988F5C3", "Mr.", "IW", "Adrian", "Jescie", "Levine", "M", "UQK", "False", "True", "risus");
    }
    
    public static domain.staff GP65322()
    {
      return make ("GP65322", "95091FAD-A48A-0B9E-C219-E873-3599EC58", "Ms.", "KS", "Azalia", "Amena", "Yang", "M", "SBJ", "False", "True", "sagittis");
    }
    
    public static domain.staff GP945309()
    {
      return make ("GP945309", "1F2B2F1A-6BCB-E168-7E30-A00E-A8E12364", "", "NC", "Yeo", "Wallace", "Robertson", "M", "QRW", "False", "False", "vitae");
    }
    
    public static domain.staff GP832057()
    {
      return make ("GP832057", "62087806-8FEB-CC1B-52FB-6844-81DABAA2", "Ms.", "FR", "Nadine", "Penelope", "Middleton", "M", "MKJ", "True", "False", "parturient");
    }
    
    public static domain.staff GP43994()
    {
      return make ("GP43994", "B63C3E8E-8AA2-4F6F-A293-9092-33E5A005", "", "ER", "Kimberly", "Nadine", "Fowler", "F", "WPE", "False", "True", "Donec");
    }
    
    public static domain.staff GP89412()
    {
      return make ("GP89412", "93EC1CD3-2769-E32D-0465-68C1-86E106E9", "Dr.", "OG", "Yvette", "Nora", "Randall", "F", "IRP", "False", "True", "orci");
    }
  }
}
