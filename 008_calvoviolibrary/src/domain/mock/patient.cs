/*
 * Builds a fixed catalogue of patient records in memory and tests a patient against search
 * criteria. Each public static factory passes one row of literal strings to the private make
 * method. make parses the date of birth and the Current flag, joins the two coordinates, and wires
 * one address carrying one telephone contact, plus two patient-level contacts (a telephone and an
 * email). matches then filters such objects field by field. Names and the first address's postcode
 * use a case-insensitive prefix test; date of birth, NHS and sex must be exactly equal; unset
 * criteria are skipped. No state is shared between calls, and every factory call returns a new
 * object graph.
 */
using System;

namespace calvovio.library.domain.mock {
    /// <summary>
    /// Extends domain.patient, whose properties make fills, with a criteria filter and one static
    /// factory per record. Each factory's name equals the ID string it passes as the first
    /// argument.
    /// </summary>
    public class patient : domain.patient {
        /// <summary>
        /// make builds each instance through this parameterless constructor together with an object
        /// initializer. It does no setup of its own, so the Addresses and Contacts collections that
        /// make adds to are not created here.
        /// </summary>
        public patient(){}
        /// <summary>
        /// Returns true only when this patient satisfies every criterion that is set. Checks run in
        /// a fixed order, and the first one that fails returns false. A criterion counts as unset
        /// when its string is null or its date equals DateTime.MinValue, so a criteria object with
        /// nothing set accepts every patient.
        /// </summary>
        public bool matches(patient_search_criteria criteria) {
            // A null criteria object is rejected up front with ArgumentNullException instead of
            // being read as match-all.
            if (criteria == null) {
                throw new ArgumentNullException(nameof(criteria));
            }
            // Forename uses a prefix test under the invariant culture, ignoring case. For example,
            // criteria "jo" accepts a Forename of "Joanna". A patient whose Forename is null fails
            // whenever this criterion is set.
            if (criteria.Forename != null) {
                // The null check must come first, because calling StartsWith on a null Forename
                // would throw NullReferenceException.
                if (Forename == null || !Forename.StartsWith(criteria.Forename, StringComparison.InvariantCultureIgnoreCase)) {
                    return false;
                }
            }
            // Surname follows the same null-safe, case-insensitive prefix rule. M658360 and
            // Q609156 carry the same Surname, so any prefix of it accepts both records.
            if (criteria.Surname != null) {
                if (Surname == null || !Surname.StartsWith(criteria.Surname, StringComparison.InvariantCultureIgnoreCase)) {
                    return false;
                }
            }
            // PostCode is read only from Addresses[0], and later addresses are never consulted. A
            // patient with no address list, an empty list or a null first postcode fails when this
            // criterion is set.
            if (criteria.PostCode != null) {
                // Each condition guards the next: the null list check comes first, then Count
                // below 1 before indexing, then the null postcode before StartsWith. For example,
                // criteria "la1" accepts a first-address postcode of "LA10" as a prefix match.
                if (Addresses == null || Addresses.Count < 1 || Addresses[0].PostCode == null || !Addresses[0].PostCode.StartsWith(criteria.PostCode, StringComparison.InvariantCultureIgnoreCase)) {
                    return false;
                }
            }
            // DateTime.MinValue marks the date criterion as unset, because criteria.DateOfBirth is
            // compared as a plain DateTime and cannot be null here.
            if (DateTime.Compare(criteria.DateOfBirth, DateTime.MinValue) != 0) {
                // Unlike the string fields above, a null DOB does not reject the patient under a
                // date criterion. Otherwise the comparison is exact to the tick. make parses
                // "22/06/1999" to midnight of 22 June 1999, so criteria holding that date at
                // midnight accept X879377 and G468610, while the same day with a non-midnight time
                // accepts neither.
                if (DOB != null && DateTime.Compare((DateTime)DOB, criteria.DateOfBirth) != 0) {
                    return false;
                }
            }
            // NHS must equal the criterion as a whole string, not as a prefix. V248811 and K427883
            // share their first seven digits, yet a criterion made of those seven digits accepts
            // neither.
            if (criteria.NHS != null) {
                // String.CompareTo performs a culture-sensitive, case-sensitive comparison, and
                // zero means equal. A null NHS, as in Q836272, P326071 and S638736, fails whenever
                // this criterion is set. An empty NHS, as in O209282 and Q471880, is not null, so
                // it goes on to the comparison.
                if (NHS == null || NHS.CompareTo(criteria.NHS) != 0) {
                    return false;
                }

            }
            // Sex follows the same whole-value rule as NHS. The records below use the values F, M,
            // U and I.
            if (criteria.Sex != null) {
                // Because the comparison is case-sensitive, a criterion of "f" does not accept a
                // Sex of "F".
                if (Sex == null || Sex.CompareTo(criteria.Sex) != 0) {
                    return false;
                }
            }
        
            // Reached only when every set criterion has passed, so the individual tests combine as
            // a logical AND.
            return true;
        }
        /// <summary>
        /// Builds one patient from a flat row of strings. Each value lands in a field by its
        /// argument position, so every factory below depends on this exact parameter order. DOB and
        /// Current are parsed and the two coordinates are joined. Every other value is stored as
        /// given, including empty strings and trailing spaces.
        /// </summary>
        private static patient make( 
            string ID, 
            string Title, 
            string Initials, 
            string Forename,
            string Middlenames,
            string Surname,
            string Alias,
            string Sex,
            string DOB,
            string NHS,
            string Current,
            string GUID,
            string RegisteredWithGPId,
            string RegisteredWithGPGUID,
            string UsualGPId,
            string UsualGPGUID,
            string Address_Id,
            string Address_Title,
            string Address_Address1,
            string Address_Address2,
            string Address_Address3,
            string Address_Address4,
            string Address_Address5,
            string Address_Postcode,
            string Address_Country,
            string Address_Position_Lat,
            string Address_Position_Long,
            string c1_Id,
            string C1_title,
            string c1_number,
            string c2_Id,
            string C2_title,
            string c2_number,
            string c3_Id,
            string C3_title,
            string c3_address
            ) {
            // DOB must be in dd/MM/yyyy form under the invariant culture, so "02/05/1993" becomes
            // 2 May 1993, not 5 February. Any other layout throws FormatException, and null throws
            // ArgumentNullException. Boolean.Parse accepts "True" or "False" in any case and
            // throws on anything else; every factory passes one of those two.
            patient p = new patient {
                ID = ID, 
                Title = Title,
                Initials = Initials, 
                Forename = Forename, 
                Middlenames = Middlenames, 
                Surname = Surname, 
                Alias = Alias, 
                Sex = Sex, 
                DOB = DateTime.ParseExact(DOB, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), 
                NHS = NHS, 
                Current = Boolean.Parse(Current), 
                GUID = GUID, 
                RegisteredWithGPId = RegisteredWithGPId, 
                RegisteredWithGPGUID = RegisteredWithGPGUID, 
                UsualGPId = UsualGPId, 
                UsualGPGUID = UsualGPGUID
            };
            // Each patient gets exactly one address, built from the Address_ arguments. Unused
            // lines arrive as empty strings and are kept, so Address4 or Address5 is often empty
            // but not null.
            address a = new address();
            a.Id = Address_Id;
            a.Title = Address_Title;
            a.Address1 = Address_Address1;
            a.Address2 = Address_Address2;
            a.Address3 = Address_Address3;
            a.Address4 = Address_Address4;
            a.Address5 = Address_Address5;
            a.PostCode = Address_Postcode;
            a.Country = Address_Country;
            // Position is a single string with latitude first, each part trimmed of outer
            // whitespace. M658360 passes "-79.51695" and "139.38515", giving "-79.51695,
            // 139.38515". Both coordinates are dereferenced, so a null coordinate would throw at
            // Trim.
            a.Position = $"{Address_Position_Lat.Trim()}, {Address_Position_Long.Trim()}";
            // This first telephone contact is attached to the address, not directly to the
            // patient.
            telephoneContact c1 = new telephoneContact();
            c1.Id = c1_Id;
            c1.Title = C1_title;
            c1.Number = c1_number;
            // The second telephone contact is attached to the patient itself, next to the email
            // contact.
            telephoneContact c2 = new telephoneContact();
            c2.Id = c2_Id;
            c2.Title = C2_title;
            c2.Number = c2_number;
            // The emailContact's value is stored in its Address property; every factory passes
            // "email" as its title.
            emailContact c3 = new emailContact();
            c3.Id = c3_Id;
            c3.Title = C3_title;
            c3.Address = c3_address;
            // make never creates a.Contacts, so a collection must already be there once the
            // address is constructed.
            a.Contacts.Add(c1);
            // This is the only address added, so it becomes Addresses[0], the one matches reads
            // for PostCode.
            p.Addresses.Add(a);
            // c2 is added before c3, so within what make adds, the telephone precedes the email in
            // p.Contacts.
            p.Contacts.Add(c2);
            p.Contacts.Add(c3);
            // Nothing is cached: each call returns a new graph, so changes to one returned patient
            // never show up in a later call's result.
            return p;
        }
        /// <summary>
        /// Sex F, Current true, with a three-line address. Its Surname is the same as Q609156's, so
        /// a prefix of that surname returns both records.
        /// </summary>
        public static patient M658360() {
            return make("M658360", "Mr.", "FTG", "Aretha", "Angela", "Hendricks", "Cheyenne", "F", "14/08/2005", "4000274651", "True", "4C2747F4-04B8-F465-E6FA-70D3-5E4B1756", "GP832057", "DCF1871C-D6A3-55B6-3FB2-474B-CAF37724", "GP89412", "798E4C3A-7AD7-5FBD-479E-6D6E-0B3210C9", "Q349", "Home", "Ap #585-3756 Scelerisque Ave", "Hereford", "Herefordshire", "", "", "SE6 1NX", "United Kingdom", "-79.51695", "139.38515", "17", "mobile", "1 75 711 6590-4076", "28", "land", "138-7853", "C73", "email", "orci.Ut@Sed.org");
        }
        /// <summary>
        /// Sex M, Current false. Its DOB "02/05/1993" is read by make as 2 May 1993 because the day
        /// comes first.
        /// </summary>
        public static patient V277071() {
            return make("V277071", "Dr.", "UOI", "Doris", "Phoebe", "Nicholson", "Phillip", "M", "02/05/1993", "4000457764", "False", "3DFE928B-B7C8-A75C-37BA-7470-9BC47BCB", "GP89412", "3D9AA252-715E-D061-86B4-2FCE-B7772955", "GP945309", "5496A84A-E535-1780-36CB-E3D8-93F832A8", "K290", "Home", "Ap #785-5875 A St.", "Horsham", "SS", "", "", "X28 9FO", "United Kingdom", "1.18309", "-121.59938", "16", "mobile", "1 66 604 3961-4233", "85", "land", "864-4001", "19F", "email", "Mauris.ut.quam@Quisque.ca");
        }
        /// <summary>
        /// One of two records whose address fills all five lines, Address1 through Address5; the
        /// other is N343344. Sex F, Current true.
        /// </summary>
        public static patient F119596() {
            return make("F119596", "Ms.", "MKD", "Austin", "Gail", "Burch", "George", "F", "05/11/1997", "4000744283", "True", "DD43B9FB-C8A0-BCF4-AA30-548C-6918F80C", "GP02198", "FCA86A42-A8D4-CDA0-567F-8FE0-0B55B63B", "GP43994", "8B3088D5-3DB9-5A24-9254-8AFE-DA1BEA47", "I548", "Home", "P.O. Box 312", "1782 Quam", "Street", "Cambridge", "Cambridgeshire", "OV2 0NK", "United Kingdom", "53.07357", "52.60592", "85", "land", "1 17 211 5674-6617", "41", "mobile", "1-646-295-2274", "7DF", "email", "tincidunt@Nullamvitae.com");
        }
        /// <summary>
        /// Sex M, Current false. Four address lines are used, and both telephone contacts are
        /// titled land.
        /// </summary>
        public static patient B637074() {
            return make("B637074", "Dr.", "MHC", "Francesca", "Denise", "Dudley", "Wendy", "M", "25/04/2008", "4000918133", "False", "327CB41C-C7DD-12A2-F28A-E223-4778628A", "GP43994", "8E1FBF1D-94CB-C7AE-AE31-6B88-42E49F91", "GP89412", "36373F3B-9258-67E1-0653-5AC4-3E2E0B83", "D773", "Home", "P.O. Box 378", "1622 Vivamus Avenue", "Halkirk", "CA", "", "N3T 7DU", "United Kingdom", "21.91097", "-143.52259", "85", "land", "1 76 910 2469-7888", "79", "land", "178-5652", "B3C", "email", "Nulla@utdolordapibus.net");
        }
        /// <summary>
        /// Sex M, Current true, four address lines. The first part of its postcode has four
        /// characters, and both telephones are titled land.
        /// </summary>
        public static patient G444541() {
            return make("G444541", "Dr.", "FMQ", "Hyacinth", "Darryl", "Rojas", "Elizabeth", "M", "16/02/1994", "4001068117", "True", "09882E4D-0164-8DC1-4F64-D575-FE8B3873", "GP02198", "01E183A5-0BA0-2FD8-7276-B394-AD699A89", "GP43994", "5AA15A44-8CCA-3266-BA18-0B1B-3B7A6C4C", "K987", "Home", "P.O. Box 232", "9271 Venenatis St.", "Great Yarmouth", "Norfolk", "", "SX4A 2ZE", "United Kingdom", "-28.13694", "-83.43301", "82", "land", "1 35 786 3933-6601", "35", "land", "380-4830", "3BC", "email", "Aliquam@quam.net");
        }
        /// <summary>
        /// Sex F, Current true. The address telephone is titled land and the patient telephone
        /// mobile.
        /// </summary>
        public static patient C533724() {
            return make("C533724", "Mr.", "RAW", "Jane", "Cedric", "Weeks", "Lucas", "F", "18/09/1990", "4001495368", "True", "D098F092-0C71-4E70-2F35-B6FB-47E31EEE", "GP832057", "018C9A17-21A1-5FDB-F806-7376-1659D31D", "GP65322", "B57DF82E-5EEE-E461-CC32-1CF5-EDA889D3", "X308", "Home", "2500 Nunc Street", "Holyhead", "AG", "", "", "GD87 6UN", "United Kingdom", "-82.79073", "-59.40382", "72", "land", "1 15 273 4941-9807", "56", "mobile", "1-145-976-8686", "3F6", "email", "vel@lobortisaugue.com");
        }
        /// <summary>
        /// Sex M, Current false, and both telephone contacts are titled mobile.
        /// </summary>
        public static patient R113017() {
            return make("R113017", "Mrs.", "EJT", "Laurel", "Kaden", "Cooper", "Cameron", "M", "07/03/2008", "4001713756", "False", "C63081C3-D488-7AE9-CABE-D813-4AB7C4F9", "GP945309", "661BEA39-8C63-8400-545F-FCC4-C6FF0227", "GP65322", "6F826BAA-CB00-000D-C493-3835-BAE0D4F3", "H446", "Home", "938-7941 Aliquet St.", "Dunstable", "Bedfordshire", "", "", "V3 4FS", "United Kingdom", "40.27761", "-76.35763", "98", "mobile", "1 96 222 4476-8427", "52", "mobile", "1-433-970-0849", "35C", "email", "eget.odio.Aliquam@nondapibus.ca");
        }
        /// <summary>
        /// Shares its NHS value with Q609156, so an NHS criterion equal to that value accepts both
        /// records.
        /// </summary>
        public static patient A748145() {
            return make("A748145", "Ms.", "HCN", "Jonah", "Jena", "Foreman", "Cedric", "M", "22/04/2008", "4001858169", "True", "B260345B-7107-D75F-EDF4-D19F-916E409F", "GP02198", "51B6234A-8396-3D44-73D8-ABCB-5CE5C4A2", "GP832057", "D320C849-C810-6AB2-7673-4D08-72EDB768", "R554", "Home", "P.O. Box 917", "3799 Donec Av.", "Cheltenham", "Gloucestershire", "", "H3 0EI", "United Kingdom", "21.28221", "-156.0602", "97", "land", "1 68 203 4324-8668", "53", "mobile", "754-4303", "1AE", "email", "libero.lacus@adipiscingMauris.ca");
        }
        /// <summary>
        /// Repeats the NHS value of A748145 and the Surname of M658360, so it matches searches
        /// aimed at either of them.
        /// </summary>
        public static patient Q609156() {
            return make("Q609156", "Mrs.", "BJM", "Carly", "Alvin", "Hendricks", "Leilani", "M", "28/11/2010", "4001858169", "True", "D7CF9159-3A0D-51C7-A51A-61AC-9DCF6BC4", "GP832057", "96C37A99-603C-1D33-8FC5-CCC7-81B0589F", "GP89412", "BE7C24E0-7187-EE3A-BB2C-632F-C1D34350", "D872", "Home", "625-7689 Erat. Ave", "Oakham", "Rutland", "", "", "W71 7EZ", "United Kingdom", "9.16015", "-56.88867", "16", "land", "1 32 494 3363-2451", "78", "mobile", "185-7570", "A72", "email", "tristique@risusDonec.org");
        }
        /// <summary>
        /// Shares its date of birth with G468610, so a date criterion for that day returns both.
        /// Sex M, Current true.
        /// </summary>
        public static patient X879377() {
            return make("X879377", "Ms.", "NFI", "Xaviera", "Hamish", "Freeman", "Allegra", "M", "22/06/1999", "4002520226", "True", "80FBEBDA-ED0D-BBC1-77F0-CA8F-F85484D1", "GP02198", "AD77D538-1409-405E-95D1-A2AF-FB3D8762", "GP65322", "D942AE6B-3548-3635-025B-624D-961703AD", "V994", "Home", "P.O. Box 158", "7735 In Road", "Market Drayton", "SA", "", "KJ1 5UP", "United Kingdom", "21.63868", "83.35912", "69", "land", "1 83 896 6388-2423", "83", "land", "1-513-518-3603", "C6E", "email", "Aliquam@Sedauctorodio.net");
        }
        /// <summary>
        /// NHS is passed as null, so matches rejects this record under any NHS criterion, while its
        /// other fields still match normally.
        /// </summary>
        public static patient Q836272() {
            return make("Q836272", "Mrs.", "XWW", "Fatima", "Rachel", "Booth", "Logan", "M", "25/07/1999", null, "True", "5A5E0B0A-8962-7DDC-910C-A1A8-FF409E9E", "GP832057", "D336A5E7-3A14-BDFC-87C7-CD0A-7F36BC19", "GP65322", "E2E94242-11A9-E26B-2132-49E0-B7106BB5", "X691", "Home", "927-3608 Risus. Street", "Forres", "Morayshire", "", "", "I14 8FI", "United Kingdom", "70.07091", "175.66517", "53", "mobile", "1 99 301 4272-3473", "52", "mobile", "141-2502", "073", "email", "orci@egetmagna.net");
        }
        /// <summary>
        /// Title is an empty string; matches never reads Title. Sex F, Current true.
        /// </summary>
        public static patient L999594() {
            return make("L999594", "", "LUT", "Taylor", "Yoshi", "Bennett", "Brody", "F", "18/10/1985", "4002569098", "True", "DAC10F9D-2E19-EF87-EF21-EE9B-A7AB9267", "GP945309", "2A40BEFB-77A6-AC58-512D-BD6E-3EB66889", "GP65322", "992149B0-F460-63C4-9A87-5EED-77041EFB", "N177", "Home", "7227 Nullam Rd.", "Livingston", "WL", "", "", "XZ3L 7FC", "United Kingdom", "21.09146", "97.07242", "27", "mobile", "1 45 401 9558-4429", "45", "mobile", "1-457-865-6404", "194", "email", "Donec.est@adipiscing.ca");
        }
        /// <summary>
        /// Empty Title, Sex M, Current false, with different registered and usual GP ids.
        /// </summary>
        public static patient W523600() {
            return make("W523600", "", "HDP", "Kieran", "Nell", "Porter", "Marsden", "M", "24/07/2008", "4002655024", "False", "0A4E9954-D78B-0C0B-C04B-1403-E9E939E3", "GP43994", "82A0B507-5B46-0075-1B3A-9DE3-B27E55BE", "GP02198", "FB0BF6B0-E129-4C31-B7DD-FB24-60CCFF7E", "R466", "Home", "Ap #826-4396 Enim. Road", "Retford", "NT", "", "", "NT5 8MB", "United Kingdom", "-76.77806", "-59.75786", "47", "land", "1 68 406 2033-2740", "54", "mobile", "1-137-594-4312", "4E4", "email", "urna@Proinnonmassa.co.uk");
        }
        /// <summary>
        /// Sex M, Current true, and both telephone contacts are titled land.
        /// </summary>
        public static patient X410681() {
            return make("X410681", "Dr.", "OWW", "Isabelle", "Caryn", "Church", "Melodie", "M", "02/06/2008", "4002692302", "True", "AF7373C5-BD29-43AF-1C46-9CF7-A6AD179B", "GP945309", "B4F869DA-4CB0-029D-1188-B592-F5A1486F", "GP43994", "5E31A32C-D0EF-96AF-0DF5-70A0-69DC11B7", "A956", "Home", "139-8141 At Ave", "Brampton", "Cumberland", "", "", "DI0E 2GT", "United Kingdom", "13.65984", "55.19474", "94", "land", "1 63 843 2938-9748", "56", "land", "1-309-256-3303", "834", "email", "tellus.non@sagittis.com");
        }
        /// <summary>
        /// Sex M with a 2013 date of birth, Current true; the address telephone is mobile.
        /// </summary>
        public static patient O109243() {
            return make("O109243", "Dr.", "WXA", "Carol", "Hasad", "Mcclain", "Erin", "M", "31/05/2013", "4002804089", "True", "E3B08D3D-0FCA-1C96-4E30-40E2-00995783", "GP65322", "7017CB99-5FD4-3E83-CB3D-4D2B-5668B993", "GP89412", "40D3E16C-9995-D6AA-95FF-C8B6-2E0E975D", "N104", "Home", "884-609 Augue. Road", "Duns", "BE", "", "", "R66 4CD", "United Kingdom", "50.72497", "88.35525", "28", "mobile", "1 85 824 8095-3134", "99", "land", "1-474-588-7216", "F2D", "email", "ipsum.leo.elementum@et.com");
        }
        /// <summary>
        /// Sex F, Current false. Its DOB is one day after E890821's, and the exact date comparison
        /// separates them.
        /// </summary>
        public static patient Z951580() {
            return make("Z951580", "Mr.", "THD", "Ulric", "Bertha", "Brady", "Arthur", "F", "03/10/1992", "4003188187", "False", "5239DD34-F59F-411E-F250-68CA-ABCCC331", "GP945309", "E7440382-4626-C2D4-E7F9-4B67-E7D52090", "GP65322", "DB54DC00-95E1-485F-EDE6-B39B-DA3AFBBC", "L002", "Home", "503-4470 Cursus St.", "Bournemouth", "HA", "", "", "HQ6 3DV", "United Kingdom", "50.05534", "164.18822", "57", "land", "1 87 776 2486-1633", "43", "mobile", "730-4191", "ACF", "email", "et@adipiscinglobortisrisus.com");
        }
        /// <summary>
        /// Empty Title. Its DOB has the same day and month as V277071's but a different year, so
        /// the exact comparison in matches tells them apart.
        /// </summary>
        public static patient Z870354() {
            return make("Z870354", "", "CJZ", "Seth", "Ginger", "Ballard", "India", "F", "02/05/1983", "4003190289", "False", "A0C446EA-8C28-AF90-7066-8B7E-B54BC5F7", "GP89412", "94B57306-C0DC-7452-C4E1-99EE-95350E7A", "GP02198", "0020DF72-5AE9-8032-E1B4-5143-8F6BF01F", "A208", "Home", "P.O. Box 570", "1497 Semper Rd.", "Clovenfords", "Selkirkshire", "", "LR67 1VB", "United Kingdom", "-65.98576", "-64.5384", "27", "land", "1 48 845 2864-0134", "83", "mobile", "1-934-233-3838", "D04", "email", "Praesent.eu.dui@auctornuncnulla.net");
        }
        /// <summary>
        /// Sex M, Current false. Its DOB falls one day before Z951580's.
        /// </summary>
        public static patient E890821() {
            return make("E890821", "Dr.", "SJX", "Adara", "Arthur", "Mack", "Orla", "M", "02/10/1992", "4003223187", "False", "D004BBFE-806B-E5CC-9E32-61DC-0DD99BE6", "GP832057", "A52BBDA1-A6B8-9DFB-BCB9-A425-390347EF", "GP65322", "6A9D5272-12DE-E683-9E63-EA76-87392C89", "L137", "Home", "3855 Conubia Av.", "Norwich", "NF", "", "", "L73 2MV", "United Kingdom", "-80.8842", "152.9296", "83", "land", "1 28 186 5061-5069", "33", "mobile", "599-8816", "F47", "email", "enim@eleifendnon.co.uk");
        }
        /// <summary>
        /// Sex F, Current true, and both telephone contacts are titled land.
        /// </summary>
        public static patient P025275() {
            return make("P025275", "Ms.", "FKI", "Joy", "Sheila", "Green", "Hollee", "F", "02/03/1980", "4003234863", "True", "5A7912E5-9B63-CBD0-7631-D944-EC143828", "GP02198", "196C099B-7A3D-D4B6-9F55-198A-C1D63125", "GP945309", "B795B73F-3A82-FE49-6E58-BCCD-F19835AE", "V325", "Home", "991-1346 Et Rd.", "Elgin", "MO", "", "", "DO5 0GU", "United Kingdom", "21.30551", "27.91096", "21", "land", "1 56 430 8186-9775", "39", "land", "762-8665", "09D", "email", "faucibus@massaInteger.com");
        }
        /// <summary>
        /// Empty Title, Sex M, Current false. The address telephone is mobile and the patient
        /// telephone land.
        /// </summary>
        public static patient L871958() {
            return make("L871958", "", "YJX", "Lacota", "Clarke", "Blackwell", "Aidan", "M", "02/09/1999", "4003867130", "False", "4DECF740-B122-FE4D-710E-8DDE-C61D6C1A", "GP02198", "CA1DC3CB-8A39-B129-E155-33CF-47A3E4AA", "GP832057", "5770A1BC-45A5-A08E-C823-2626-0C5C51BA", "N261", "Home", "6332 Metus. Road", "Brora", "Sutherland", "", "", "CK65 0ED", "United Kingdom", "-81.8406", "171.3948", "69", "mobile", "1 65 340 5618-8586", "96", "land", "1-936-563-6976", "51A", "email", "id.risus.quis@elitelit.net");
        }
        /// <summary>
        /// The registered and usual GP ids hold the same value. Sex M, Current true, and both
        /// telephones are mobile.
        /// </summary>
        public static patient W104756() {
            return make("W104756", "Mrs.", "RXM", "Guy", "Tate", "Reed", "Ulysses", "M", "09/02/2005", "4003913175", "True", "52478FF8-21E0-3F7E-8230-B9BA-118D0376", "GP832057", "D6EE4E24-51D7-4D3E-9D0A-6EB9-51F1EDDC", "GP832057", "DDEEB639-A227-2DE1-8769-7885-54A0F39D", "C578", "Home", "605-886 Ac Avenue", "Basildon", "ES", "", "", "FW02 0UD", "United Kingdom", "-88.94794", "-64.90769", "13", "mobile", "1 93 847 5929-2628", "63", "mobile", "1-302-880-7742", "A2A", "email", "eu.augue@portaelit.edu");
        }
        /// <summary>
        /// The registered and usual GP ids are equal. Sex F, Current true.
        /// </summary>
        public static patient N857751() {
            return make("N857751", "Mrs.", "ABL", "May", "Macaulay", "Trujillo", "Evan", "F", "21/06/2008", "4003967283", "True", "32B70BB1-8D40-BDC8-5E52-4A24-1DE025F5", "GP02198", "8AE6EF2C-BA1A-04EA-62B3-1B57-BBF788D1", "GP02198", "9E74F143-FEA2-AE36-3B2F-A983-7964180B", "L494", "Home", "Ap #607-1959 Mauris Street", "Macduff", "BA", "", "", "HG45 2TV", "United Kingdom", "-81.82363", "154.013", "78", "mobile", "1 92 464 4309-5559", "86", "land", "721-5418", "C54", "email", "nulla@arcu.co.uk");
        }
        /// <summary>
        /// Empty Title, Sex M, Current false, with four address lines.
        /// </summary>
        public static patient P350081() {
            return make("P350081", "", "FBU", "Jayme", "Charlotte", "Christian", "Matthew", "M", "18/02/2011", "4004150396", "False", "59B9D320-F098-5386-0B05-F880-4037A180", "GP43994", "D96D3F36-8973-9D22-6366-6E17-712BCB39", "GP832057", "AF2465E3-80AB-6015-29C4-C808-BAD616FB", "J197", "Home", "P.O. Box 126", "8756 Mattis Av.", "Swindon", "Wiltshire", "", "F2K 8QP", "United Kingdom", "61.25712", "-111.857", "73", "land", "1 86 844 1291-7675", "18", "land", "1-153-251-6417", "CB7", "email", "montes.nascetur.ridiculus@cubiliaCurae;.com");
        }
        /// <summary>
        /// Sex M, Current false, and both telephone contacts are titled land.
        /// </summary>
        public static patient U289917() {
            return make("U289917", "Dr.", "ATN", "Nyssa", "Damian", "Kirkland", "Griffith", "M", "20/10/2011", "4004287839", "False", "B3807D74-71A4-5734-90B5-5751-F15762B2", "GP89412", "A29BDD14-06E1-1369-988A-D010-B37F6511", "GP832057", "EA949A5C-1E69-7077-2735-F3B5-5DD09388", "X174", "Home", "936-742 Tellus St.", "Bracknell", "Berkshire", "", "", "ZE18 9QM", "United Kingdom", "-45.90979", "-165.25071", "55", "land", "1 10 852 2449-7776", "84", "land", "828-3983", "5AF", "email", "sagittis.semper.Nam@metusurnaconvallis.co.uk");
        }
        /// <summary>
        /// Sex M, Current true. Four address lines are used, and Address5 is empty.
        /// </summary>
        public static patient Z272001() {
            return make("Z272001", "Dr.", "THM", "Noelle", "Bruce", "Mcmahon", "Levi", "M", "30/08/1983", "4004348838", "True", "30432602-0850-C24D-3532-51E9-8AC238B7", "GP945309", "BD6336F5-AD80-1B52-AFA4-BD83-8FC797D5", "GP832057", "8E456462-A9DA-4151-A999-513D-F8231ADA", "N009", "Home", "P.O. Box 154", "442 Urna Rd.", "Slough", "BK", "", "W4O 6OT", "United Kingdom", "64.51885", "33.67875", "73", "mobile", "1 13 769 3914-8009", "32", "land", "313-6239", "0F3", "email", "orci@utaliquamiaculis.edu");
        }
        /// <summary>
        /// Sex F, Current true, four address lines. The address telephone is mobile and the patient
        /// telephone land.
        /// </summary>
        public static patient R379011() {
            return make("R379011", "Dr.", "SHU", "Naomi", "Jerry", "Rush", "Rana", "F", "28/02/1993", "4004390494", "True", "FE66CDE7-6AF0-0BF0-D159-714B-EF3BB65B", "GP02198", "08FA70B3-0B11-1A92-E51D-8C9F-143E6476", "GP65322", "C8979B93-4B29-D029-A1BF-4959-1B68DB19", "G608", "Home", "P.O. Box 661", "4127 Lorem Rd.", "Clovenfords", "Selkirkshire", "", "V9 9ES", "United Kingdom", "58.33736", "-129.7363", "23", "mobile", "1 48 945 8711-3197", "77", "land", "1-837-546-8074", "81F", "email", "turpis@libero.org");
        }
        /// <summary>
        /// A second record with a null NHS, after Q836272. The registered and usual GP ids are
        /// equal.
        /// </summary>
        public static patient P326071() {
            return make("P326071", "Ms.", "NLK", "Adara", "Kellie", "Hebert", "Donovan", "M", "20/11/1995", null, "True", "E1A53843-AFA3-5FE6-B162-FBA6-1AF8EB1D", "GP945309", "74E6E2CD-1292-9B24-6950-8DF3-FD0BF1F6", "GP945309", "922CB557-7AD1-FE9D-EDDB-E8A0-8167FB89", "W635", "Home", "P.O. Box 568", "3497 Tincidunt Ave", "Buxton", "Derbyshire", "", "TK0M 2VO", "United Kingdom", "43.863", "111.20624", "64", "land", "1 22 700 4950-9113", "52", "mobile", "249-4216", "2B5", "email", "auctor@Fuscedolor.org");
        }
        /// <summary>
        /// Sex F, Current false. Address2 holds only a street-type word, so the address spans four
        /// lines.
        /// </summary>
        public static patient Q339578() {
            return make("Q339578", "Ms.", "ADL", "Geoffrey", "Dakota", "Perkins", "Quail", "F", "19/05/2001", "4004730228", "False", "5A110195-E218-8671-2513-5C37-39BF5F0B", "GP02198", "6F290B17-3298-4DE1-0549-13E0-49A665AD", "GP832057", "7DBA74F4-2048-5E98-DAD7-53EA-EBFB1539", "E926", "Home", "3655 Pede", "Street", "Croydon", "Surrey", "", "FD0 2VR", "United Kingdom", "-46.907", "-25.33952", "28", "land", "1 14 291 9441-2100", "18", "mobile", "1-406-699-2110", "401", "email", "tempus.scelerisque.lorem@arcu.ca");
        }
        /// <summary>
        /// Sex F, Current true, with equal registered and usual GP ids; both telephones are mobile.
        /// </summary>
        public static patient U849994() {
            return make("U849994", "Dr.", "HQX", "Evangeline", "Oprah", "Michael", "Rama", "F", "21/09/1992", "4004834015", "True", "56A0AC1E-9C25-A85A-8CDE-472E-67904AA9", "GP89412", "B9A8C024-6DC2-BB72-D585-E999-33A8D599", "GP89412", "40B1DEC8-5F6A-8B91-5249-CD62-602A2EF6", "Y657", "Home", "919-3035 Hendrerit Street", "Ferness", "NA", "", "", "I3 1RP", "United Kingdom", "-40.52393", "-135.12471", "68", "mobile", "1 29 822 4007-2484", "29", "mobile", "1-132-890-3232", "47B", "email", "Suspendisse.aliquet@interdumligula.co.uk");
        }
        /// <summary>
        /// Empty Title, Sex M, Current false. The first part of the postcode has four characters.
        /// </summary>
        public static patient P638064() {
            return make("P638064", "", "LAC", "Odysseus", "Josiah", "Sargent", "Armando", "M", "06/10/2006", "4004916569", "False", "AEBAE0F0-B8F4-3423-E965-51D5-28DF9D54", "GP02198", "EBC7A1AF-3EDC-4325-0889-6834-D7FE6AF4", "GP65322", "6004ED81-FE28-6CEF-F2D7-2BED-B327F335", "G261", "Home", "P.O. Box 182", "638 Enim. St.", "Gateshead", "Durham", "", "ZC2Z 3WQ", "United Kingdom", "59.93043", "-170.79433", "65", "mobile", "1 54 262 6895-6778", "27", "mobile", "1-403-664-7768", "A00", "email", "Integer.aliquam@semmolestie.net");
        }
        /// <summary>
        /// Sex F, Current false, with four address lines.
        /// </summary>
        public static patient Q444248() {
            return make("Q444248", "Mr.", "BNK", "Avye", "Adele", "Hatfield", "Marshall", "F", "09/04/1991", "4005028462", "False", "F2FE43EA-187B-FE23-50D0-E316-9260D91C", "GP945309", "8B512000-3464-1624-89EA-0E7A-0361E757", "GP832057", "96FDC4E2-63A0-1500-DA01-12F9-86C4F208", "N033", "Home", "753-4882 Enim", "Street", "Lerwick", "SH", "", "C79 4KP", "United Kingdom", "-87.97044", "-38.03303", "76", "land", "1 86 446 4684-2380", "68", "mobile", "564-0127", "C6F", "email", "sapien.imperdiet@inhendrerit.ca");
        }
        /// <summary>
        /// Sex M, Current true, with four address lines.
        /// </summary>
        public static patient J628364() {
            return make("J628364", "Mrs.", "NEV", "Vielka", "Brock", "Crawford", "Clio", "M", "23/01/2008", "4005249027", "True", "DC61D105-8A8E-3BB8-6353-D6BF-3A17DA3B", "GP65322", "D93722BD-D440-97EF-2D3C-FAAA-E508254F", "GP89412", "2F7638FB-6FD4-3A4E-5ECA-F5D5-9C4035A6", "H175", "Home", "P.O. Box 180", "7609 Magnis Ave", "Newport", "Hampshire", "", "PT05 5LJ", "United Kingdom", "12.18779", "25.6457", "49", "land", "1 68 156 7595-8531", "66", "mobile", "1-397-472-0551", "CC1", "email", "ac@aaliquet.com");
        }
        /// <summary>
        /// Sex M, Current false. Address2 has a full stop inside its text, and both telephones are
        /// titled land.
        /// </summary>
        public static patient N937292() {
            return make("N937292", "Dr.", "QFK", "Oren", "Kenneth", "Browning", "Guy", "M", "23/10/2000", "4005305652", "False", "501FC284-9E22-C7D0-618B-825C-905A600C", "GP945309", "41E231EB-EF20-7D9A-3533-AEAB-F7B13867", "GP89412", "7A47C5FA-E9D4-D1FC-CAB3-6D6F-3D9868EE", "D239", "Home", "Ap #524-9288 Mauris Street", "Uppingham. Cottesmore", "RU", "", "", "HP44 6LB", "United Kingdom", "60.78056", "137.60404", "78", "land", "1 75 332 5719-7383", "83", "land", "897-5441", "D74", "email", "magna.et@Aliquam.co.uk");
        }
        /// <summary>
        /// The registered and usual GP ids are equal. Both telephone contacts reuse the same Id
        /// value, one on the address and one on the patient.
        /// </summary>
        public static patient Y909706() {
            return make("Y909706", "", "IYY", "Maia", "Kyle", "Kirk", "Sybill", "M", "19/08/1988", "4005401619", "False", "FA1349BE-FC7E-B8D7-98C2-9478-311BF01E", "GP02198", "EFCA6A6F-8D90-ABAE-3324-5D46-F32262F4", "GP02198", "57F31FDC-ACFD-E43C-99BC-BE3E-E7F9770D", "Z900", "Home", "5979 Vivamus Av.", "Scunthorpe", "Lincolnshire", "", "", "J05 8OX", "United Kingdom", "-33.7132", "-60.11754", "85", "land", "1 26 372 1509-7882", "85", "land", "100-4521", "F6F", "email", "elit.pellentesque@molestieintempus.com");
        }
        /// <summary>
        /// Sex M with a 2013 date of birth, Current false, four address lines.
        /// </summary>
        public static patient B374575() {
            return make("B374575", "Mrs.", "LZU", "Shannon", "Wilma", "Eaton", "Dominic", "M", "13/04/2013", "4005500439", "False", "9CEC2F50-8369-9211-F9B3-A9AA-5899C815", "GP43994", "777BD040-16FB-135B-E006-9A22-C87BAEA2", "GP945309", "144840A7-5555-6CF0-F2D8-9928-35E62294", "L877", "Home", "P.O. Box 318", "7402 Lectus Road", "Birmingham", "WA", "", "YL3 6UA", "United Kingdom", "-79.73582", "3.24036", "62", "mobile", "1 61 370 8359-8827", "25", "land", "1-773-650-5927", "AF3", "email", "commodo.hendrerit.Donec@at.org");
        }
        /// <summary>
        /// Empty Title, with equal registered and usual GP ids. Sex M, Current false.
        /// </summary>
        public static patient W510389() {
            return make("W510389", "", "RLK", "Mia", "Lynn", "Hart", "Dara", "M", "06/04/2001", "4005795404", "False", "A3B3239D-F90D-23E8-1D4C-DF74-61EC5AFF", "GP02198", "CEE6FB92-A148-5055-8ABA-88F3-7F233320", "GP02198", "03627E78-4D1F-9B81-BB9B-DCE0-EE2E52B6", "K158", "Home", "430-8472 Netus St.", "Kinross", "Kinross-shire", "", "", "QZ18 1RO", "United Kingdom", "51.77147", "33.15079", "34", "mobile", "1 84 950 6485-4746", "78", "land", "1-422-571-5759", "A8D", "email", "Integer@Curabituregestas.edu");
        }
        /// <summary>
        /// The registered and usual GP ids are equal. Sex M, Current false.
        /// </summary>
        public static patient G281894() {
            return make("G281894", "Mrs.", "MEV", "Evangeline", "Connor", "Cole", "Mira", "M", "19/02/1980", "4005798330", "False", "7F12E4F1-F863-C459-3C67-5BE7-83BBE7F6", "GP945309", "7750D8C2-E65A-DCF8-B70E-2BC9-B20DB533", "GP945309", "0CE6294E-9C91-D838-5D48-E133-560DABEA", "N706", "Home", "Ap #989-1415 Eu Road", "Coventry", "Warwickshire", "", "", "HG4 7UF", "United Kingdom", "57.50527", "-16.34334", "19", "land", "1 35 117 6097-2223", "18", "mobile", "101-0845", "947", "email", "Mauris.non@commodo.org");
        }
        /// <summary>
        /// Empty Title, Sex F, Current false, with a 1973 date of birth; both telephones are
        /// mobile.
        /// </summary>
        public static patient A328439() {
            return make("A328439", "", "WPS", "Castor", "Aristotle", "Gibbs", "Hayfa", "F", "23/02/1973", "4440277098", "False", "DC651ACE-7F48-585C-E463-081A-34B8A0C7", "GP832057", "9C590DE9-3B78-1B99-C3D0-E5AF-22C5FA39", "GP65322", "10BD83E3-C8FF-5FEB-ADED-94C4-86B1928B", "F257", "Home", "2548 Sodales Rd.", "Pitlochry", "PE", "", "", "NR10 3NZ", "United Kingdom", "-21.59207", "-57.25756", "83", "mobile", "1 81 250 1362-1975", "68", "mobile", "1-748-963-6185", "DC5", "email", "Duis@eratvolutpat.org");
        }
        /// <summary>
        /// Sex F, Current true, equal registered and usual GP ids, four address lines.
        /// </summary>
        public static patient L410894() {
            return make("L410894", "Mr.", "NRB", "Scarlett", "Stone", "Lee", "Ingrid", "F", "25/01/2001", "4006103514", "True", "C2E04AA2-607D-79E5-96CB-303D-11BA8F85", "GP89412", "0990177A-5D3B-9FEA-3CC4-77D7-02A77097", "GP89412", "06FD9B79-A1D6-E2E5-F551-FD90-71AA9649", "T243", "Home", "6194 Non", "Avenue", "Arbroath", "Angus", "", "G5R 1JT", "United Kingdom", "-14.94738", "-104.75565", "81", "land", "1 99 392 7925-5296", "96", "mobile", "1-388-112-4114", "2E2", "email", "Maecenas@lobortisultricesVivamus.org");
        }
        /// <summary>
        /// Sex M, Current false, and both telephone contacts are titled land.
        /// </summary>
        public static patient Q248610() {
            return make("Q248610", "Mr.", "QSI", "Kyla", "Stephanie", "Hopkins", "Oprah", "M", "09/11/2004", "4006392362", "False", "23787F3A-5FF0-36DE-9ED8-102D-5BAC73EA", "GP89412", "59B58B8F-9687-4184-459F-0574-41C93BF9", "GP65322", "7CFE5726-06A6-0A75-1BA2-8463-3F8FF666", "E334", "Home", "8375 Porta Rd.", "Keswick", "Cumberland", "", "", "ZE9S 3FW", "United Kingdom", "55.80618", "-90.79281", "52", "land", "1 26 324 9391-7147", "74", "land", "1-171-314-7996", "81F", "email", "et.arcu.imperdiet@parturient.com");
        }
        /// <summary>
        /// Empty Title, Sex F, Current true. The address telephone is mobile and the patient
        /// telephone land.
        /// </summary>
        public static patient Y875656() {
            return make("Y875656", "", "JMK", "Guy", "Hilary", "Holcomb", "Kenyon", "F", "17/02/2004", "4006466382", "True", "2871B6D0-9BC8-8712-0DD5-C2B4-91B0AC9C", "GP65322", "B017CAF4-C249-FA62-6BB7-6B23-5E86D8E8", "GP89412", "FA81E119-83F3-F7AB-9D08-575E-5E76DC1D", "L593", "Home", "2337 Nibh St.", "Rothes", "MO", "", "", "J37 5XP", "United Kingdom", "-73.00523", "-131.90386", "95", "mobile", "1 41 909 9524-8177", "62", "land", "1-424-884-2551", "840", "email", "dapibus@necimperdiet.net");
        }
        /// <summary>
        /// Empty Title, Sex F, Current false.
        /// </summary>
        public static patient I898976() {
            return make("I898976", "", "HSE", "Keegan", "Omar", "Elliott", "Astra", "F", "19/12/1982", "4006707207", "False", "C5F1B6D4-46B9-3B63-6156-CFA8-223636A0", "GP02198", "FB467EA2-5D96-2F21-9A4C-EA04-410E37E2", "GP89412", "3D607D36-F50A-9D93-ED8F-E625-5589E3A1", "B014", "Home", "8979 Consectetuer Road", "Penicuik", "Midlothian", "", "", "N2K 5JL", "United Kingdom", "-60.58982", "165.53212", "96", "mobile", "1 81 569 9684-7270", "74", "land", "923-4415", "C9F", "email", "aliquam.enim@eueleifend.net");
        }
        /// <summary>
        /// Sex F, Current false, and both telephone contacts are titled mobile.
        /// </summary>
        public static patient P951344() {
            return make("P951344", "Dr.", "NXQ", "Blake", "Stone", "Barnes", "Latifah", "F", "26/08/2006", "4006835930", "False", "478BFC27-290C-7AEC-2570-4492-EA0F4538", "GP65322", "639F467E-540A-B1F0-A2F5-3F98-225D605C", "GP02198", "36A77438-4436-3893-2254-73A8-87C734C6", "R381", "Home", "Ap #956-3640 Aliquam St.", "Falmouth", "Cornwall", "", "", "U1 2KZ", "United Kingdom", "-24.12083", "23.53776", "46", "mobile", "1 98 511 8534-0898", "32", "mobile", "1-168-559-1651", "891", "email", "Nunc@interdumCurabitur.net");
        }
        /// <summary>
        /// Sex F, Current true, with four address lines.
        /// </summary>
        public static patient Y885495() {
            return make("Y885495", "Mrs.", "VOA", "Halee", "Burke", "Burks", "Jermaine", "F", "19/03/1988", "4006958005", "True", "AE4B01D4-7DE7-BC03-B912-BCF5-C57ED8A7", "GP65322", "0B8EAF96-FD29-F45B-4A89-177A-2E012812", "GP89412", "B498637B-83F2-C943-0E6F-F717-94A358D0", "U452", "Home", "1801 Montes", "Avenue", "Wellingborough", "Northamptonshire", "", "Z4M 6OJ", "United Kingdom", "-66.26234", "19.88061", "84", "land", "1 56 245 6440-4967", "68", "mobile", "979-3739", "D67", "email", "mollis@inaliquet.net");
        }
        /// <summary>
        /// Empty Title, Sex F, Current true.
        /// </summary>
        public static patient E467565() {
            return make("E467565", "", "XFQ", "Finn", "Nathaniel", "Small", "Clementine", "F", "06/07/1995", "4007527717", "True", "05F557D0-03D2-A8E3-27A1-C6FF-05AE8E78", "GP832057", "B9EE619F-0D17-734E-34E8-ED0D-480B79A2", "GP43994", "B8A892FD-6D0A-C89A-96E2-7A91-5C3EDC89", "I109", "Home", "7613 Odio St.", "Llandovery", "Carmarthenshire", "", "", "T5 2LJ", "United Kingdom", "-58.77725", "145.79656", "84", "land", "1 40 494 3099-6023", "32", "mobile", "1-178-489-3291", "3F4", "email", "id@Quisque.co.uk");
        }
        /// <summary>
        /// Forename and Middlenames hold the same value. matches reads only Forename, so a name
        /// prefix is tested against that field alone.
        /// </summary>
        public static patient I285205() {
            return make("I285205", "Dr.", "ELW", "Hedy", "Hedy", "Clayton", "Mercedes", "F", "10/06/1987", "4007568359", "False", "930E6C79-3D28-1116-1A9F-A721-59783CFD", "GP65322", "20FF3814-A754-15F9-80F1-8754-7247DB30", "GP43994", "12598ABD-9559-462B-C63E-BAC7-ED21D1CF", "H157", "Home", "Ap #406-6262 Consequat Street", "Watford", "HR", "", "", "KY1X 2NZ", "United Kingdom", "-45.76298", "-40.58621", "98", "mobile", "1 16 258 1258-7468", "55", "mobile", "1-342-400-1374", "065", "email", "ac@tincidunt.org");
        }
        /// <summary>
        /// Sex F, Current false, with four address lines.
        /// </summary>
        public static patient Q301375() {
            return make("Q301375", "Mrs.", "BDE", "Hop", "James", "Bowman", "Lysandra", "F", "08/01/1991", "4007629390", "False", "864E56D8-FDD9-3DB8-84D5-5967-CDFD774F", "GP945309", "BCF899B7-4408-26EB-D68A-562C-B1A40D5B", "GP02198", "0B25BA71-83FF-B941-C1CD-C1DA-694BE78E", "F629", "Home", "P.O. Box 904", "9175 Arcu Ave", "Kendal", "WE", "", "BK8 5AS", "United Kingdom", "37.0208", "114.91518", "86", "land", "1 27 425 2060-6069", "76", "mobile", "459-0117", "64B", "email", "ultrices.Duis@aliquameuaccumsan.co.uk");
        }
        /// <summary>
        /// Equal registered and usual GP ids, Sex M, Current false; both telephones are titled
        /// land.
        /// </summary>
        public static patient O971106() {
            return make("O971106", "Mr.", "UIP", "Armand", "Althea", "Yang", "Vernon", "M", "29/03/1986", "4007720940", "False", "C406563D-6E1F-ED1F-EC1F-94CE-EDEECCE9", "GP02198", "24C16B04-D029-1125-E14B-028C-01D01454", "GP02198", "64B66578-7D68-1284-B54C-35E7-B21D81BF", "J437", "Home", "362-7056 Lacinia Av.", "Solihull", "Warwickshire", "", "", "M9L 4YX", "United Kingdom", "14.40089", "-175.06487", "88", "land", "1 40 673 4972-4344", "31", "land", "1-999-537-2105", "82B", "email", "iaculis.lacus@ipsumnuncid.com");
        }
        /// <summary>
        /// Sex F, Current true, and both telephone contacts are titled land.
        /// </summary>
        public static patient Q186674() {
            return make("Q186674", "Mrs.", "DKL", "Debra", "Brady", "Waller", "Basil", "F", "11/09/1994", "4007834245", "True", "593C0337-222D-4080-CF12-1F48-78969B3E", "GP43994", "FCE1FB6F-36B2-8D48-1CFA-5531-8260DBBD", "GP65322", "568C2B40-FC2B-CC11-03A2-9A05-6EC0D363", "R998", "Home", "6871 Pellentesque Street", "Kirkcaldy", "Fife", "", "", "SH59 3ZA", "United Kingdom", "2.43484", "32.65261", "14", "land", "1 95 997 6132-1670", "58", "land", "1-710-410-2831", "14E", "email", "Praesent@auctor.com");
        }
        /// <summary>
        /// Sex M, Current false, four address lines; both telephones are titled land.
        /// </summary>
        public static patient G884337() {
            return make("G884337", "Dr.", "ZAC", "Talon", "Connor", "Pierce", "Blaze", "M", "01/05/1995", "4007843015", "False", "0FEC47AA-6B1B-9E2F-3E4E-C1DC-3B0ED9FE", "GP945309", "68C1A7B9-9AD7-FB40-9135-122A-2140C252", "GP02198", "FE29B996-E9FF-D500-7B29-F262-88D9D21C", "C247", "Home", "P.O. Box 756", "5859 Et Avenue", "Keswick", "Cumberland", "", "YP5 1HV", "United Kingdom", "13.30911", "31.71394", "74", "land", "1 74 146 6479-5254", "84", "land", "1-916-354-0568", "9A0", "email", "dictum@in.net");
        }
        /// <summary>
        /// Sex F, Current true, four address lines; both telephones are mobile.
        /// </summary>
        public static patient T814633() {
            return make("T814633", "Mr.", "WEY", "Josiah", "Clayton", "Weiss", "Vance", "F", "26/01/2011", "4007937761", "True", "AD84C2DE-6A92-9C94-1E6F-ACCC-B4FA333E", "GP89412", "0C5B5741-183F-F29B-F664-6179-46B088F9", "GP832057", "8CD10C02-6B1C-2523-DC83-79C0-856C9082", "W328", "Home", "P.O. Box 600", "9615 Quis Street", "Kingston-on-Thames", "Surrey", "", "Q5T 0RK", "United Kingdom", "53.55124", "-71.50956", "42", "mobile", "1 53 328 5743-8061", "83", "mobile", "717-8522", "827", "email", "libero@dictumsapienAenean.ca");
        }
        /// <summary>
        /// Sex F, Current true, and both telephone contacts are titled mobile.
        /// </summary>
        public static patient R246617() {
            return make("R246617", "Mrs.", "IFE", "Jerome", "Mechelle", "Johnson", "Blaze", "F", "03/11/2000", "4008208518", "True", "BCF278E7-350D-9783-A49B-930C-687DAD76", "GP43994", "792CA051-89BD-3766-83C0-AAA8-20399580", "GP832057", "294C52FD-855B-266D-1E01-19B6-2B4E8DAB", "L948", "Home", "Ap #639-8095 Magna Road", "Dalbeattie", "KK", "", "", "K7P 7LS", "United Kingdom", "58.59234", "-119.63954", "39", "mobile", "1 78 558 6642-0603", "56", "mobile", "111-0588", "6C8", "email", "placerat@antedictumcursus.co.uk");
        }
        /// <summary>
        /// Sex M, Current false. The first part of the postcode has four characters.
        /// </summary>
        public static patient X870681() {
            return make("X870681", "Dr.", "TPZ", "Julie", "Benedict", "Bates", "Phyllis", "M", "15/03/2007", "4008319506", "False", "ABC119BC-065E-41EF-E0BB-A474-3F54B386", "GP43994", "3DEA2CF4-BE2C-AE7E-6B26-0724-F8340424", "GP02198", "E99CB56A-C507-768E-8DE1-1325-66775C53", "J800", "Home", "Ap #131-7789 Velit. Rd.", "Coupar Angus", "Perthshire", "", "", "BU3A 7RA", "United Kingdom", "-66.49114", "-14.39753", "53", "mobile", "1 11 781 7939-3638", "27", "land", "1-499-490-5476", "1C1", "email", "Aliquam@metus.net");
        }
        /// <summary>
        /// Shares its DOB with X879377 but has Current false, so a date search returns one current
        /// and one non-current record.
        /// </summary>
        public static patient G468610() {
            return make("G468610", "Mrs.", "DHP", "Davis", "Finn", "Owens", "Desirae", "M", "22/06/1999", "4008392335", "False", "9D5A9AB5-5B29-2C7D-E70B-ADDE-71426E9F", "GP832057", "6BF1E84B-F2A7-2610-3075-4AB3-4BF365DC", "GP945309", "3C556C8C-D80E-063A-26ED-624C-F1EC0F13", "S451", "Home", "580 Mauris St.", "Wigtown", "WI", "", "", "QO5W 5YN", "United Kingdom", "-56.70721", "143.78145", "99", "land", "1 41 445 3394-6737", "72", "land", "1-629-465-4863", "28A", "email", "ridiculus.mus@Vivamus.com");
        }
        /// <summary>
        /// Sex M, Current false. The address telephone is land and the patient telephone mobile.
        /// </summary>
        public static patient K367291() {
            return make("K367291", "Mr.", "HYO", "Xyla", "Inga", "Blair", "Armand", "M", "22/01/2003", "4008697500", "False", "8652FE07-D883-E201-1120-E25D-B44C5D2E", "GP65322", "2B3B3795-7A79-C77E-C5A1-9676-86AF8E5A", "GP89412", "F2899261-A5EF-FF95-7FEE-AD68-312D6EE5", "C496", "Home", "Ap #341-7370 Elit Road", "Alexandria", "DN", "", "", "RS7X 8AD", "United Kingdom", "73.95692", "26.04564", "37", "land", "1 80 179 9483-0041", "99", "mobile", "424-0821", "01E", "email", "ipsum.nunc@purus.co.uk");
        }
        /// <summary>
        /// Sex M, Current false. The address telephone is mobile and the patient telephone land.
        /// </summary>
        public static patient Z721146() {
            return make("Z721146", "Ms.", "FXK", "Bernard", "Harding", "Fuentes", "Henry", "M", "18/04/2005", "4008941657", "False", "282D3EB1-EECE-A00C-8AFD-7506-B1C08A5A", "GP89412", "374242C5-39DD-9A5E-ACAC-8A42-0F587BEB", "GP02198", "ACA4A8D5-EC0A-6C21-1411-AA85-848C202C", "V804", "Home", "2083 Sed Avenue", "Appleby", "Westmorland", "", "", "TV7G 4KN", "United Kingdom", "-40.6345", "154.12068", "88", "mobile", "1 69 372 4899-3256", "83", "land", "828-6446", "3EF", "email", "mattis@massaSuspendisseeleifend.edu");
        }
        /// <summary>
        /// Equal registered and usual GP ids, Current true, four address lines.
        /// </summary>
        public static patient O165984() {
            return make("O165984", "Ms.", "YCC", "Tara", "Caesar", "Sweet", "Scott", "M", "16/10/2002", "4008971580", "True", "49D0784D-ECE7-F80E-667B-5AA6-C89A519A", "GP43994", "00DDF4C7-5AEC-291C-388C-1223-CDF29219", "GP43994", "399D8501-7C50-5218-5542-47B6-9598CCCF", "J388", "Home", "P.O. Box 316", "6395 Nec Av.", "Beaumaris", "Anglesey", "", "LY1F 0UU", "United Kingdom", "64.06652", "-136.20268", "39", "land", "1 45 868 1927-3809", "48", "land", "148-0925", "D5D", "email", "fermentum.metus.Aenean@vitaemauris.ca");
        }
        /// <summary>
        /// Sex M with a 2012 date of birth, Current false; both telephones are mobile.
        /// </summary>
        public static patient E217366() {
            return make("E217366", "Dr.", "LSH", "Emery", "Kelsie", "Waters", "Sydnee", "M", "11/04/2012", "4009039639", "False", "8E7FEA2F-6F19-3468-E0D8-ECF9-14202D8A", "GP832057", "CA0BCAE0-07F1-48F1-783B-B3E9-B95B305F", "GP43994", "A801726F-177A-A35E-1EAA-45D5-BD018712", "Z124", "Home", "436-1398 Pharetra Rd.", "Hamilton", "LK", "", "", "I0 6RM", "United Kingdom", "-26.87283", "27.97712", "18", "mobile", "1 47 323 9577-9469", "52", "mobile", "434-1589", "24B", "email", "Nunc.pulvinar.arcu@pedePraesent.ca");
        }
        /// <summary>
        /// Sex F, Current true, and both telephone contacts are titled land.
        /// </summary>
        public static patient G355808() {
            return make("G355808", "Ms.", "JZL", "Julian", "Dexter", "Cabrera", "Craig", "F", "07/10/1985", "4010040289", "True", "DDC7D178-BF0F-5972-9551-6F76-6FA83F21", "GP43994", "02CF3C5C-3869-D80D-073F-1C31-F4EED8ED", "GP945309", "2BAB148A-55AC-9AE5-DF42-D3F6-1C2CA02C", "U848", "Home", "Ap #481-3749 Nunc St.", "Burntisland", "Fife", "", "", "G81 3FV", "United Kingdom", "-63.35722", "25.05491", "29", "land", "1 13 706 8988-3964", "73", "land", "994-9842", "8D6", "email", "nascetur.ridiculus@Aliquam.ca");
        }
        /// <summary>
        /// Sex F, Current true, with four address lines.
        /// </summary>
        public static patient K651840() {
            return make("K651840", "Dr.", "QLG", "Judah", "Stewart", "Ramsey", "Chaney", "F", "19/12/1983", "4010070803", "True", "C1F15D3A-0096-A197-9AAF-8590-91E540F1", "GP43994", "52B6C20D-B765-26E7-0E12-D67D-6804A7F0", "GP832057", "8480BE21-DA2C-C493-B694-7DFF-D0987050", "H900", "Home", "P.O. Box 669", "8757 Erat St.", "Dingwall", "Ross-shire", "", "MO9M 2VM", "United Kingdom", "-40.00973", "69.00073", "46", "land", "1 98 344 5824-7054", "69", "mobile", "117-7665", "1F7", "email", "Mauris.ut.quam@congueInscelerisque.org");
        }
        /// <summary>
        /// Sex F, Current true, and both telephone contacts are titled land.
        /// </summary>
        public static patient N788895() {
            return make("N788895", "Mr.", "PID", "Avye", "Dexter", "Harris", "Aurelia", "F", "21/10/2008", "4010583355", "True", "92B0BB80-8001-CEE9-D717-B310-524C348C", "GP65322", "62872930-7CEF-D6A1-7A79-E3D3-CAA08CFE", "GP43994", "81950836-24DD-C7C0-4FCE-9D76-C554B664", "N965", "Home", "6585 Molestie Av.", "Llanidloes", "MG", "", "", "US78 9FU", "United Kingdom", "64.76361", "174.15811", "75", "land", "1 22 942 7385-8232", "66", "land", "176-5688", "514", "email", "risus.Nunc.ac@dignissimtemporarcu.com");
        }
        /// <summary>
        /// Sex F, Current true. It has four address lines, with a street-type word alone in
        /// Address2.
        /// </summary>
        public static patient F241328() {
            return make("F241328", "Dr.", "LAW", "Octavia", "Patricia", "Roberts", "Kevyn", "F", "16/03/1991", "4010691905", "True", "B1A8C65C-919C-50EB-3BA1-6787-4321C707", "GP02198", "42B6B8CB-67F2-2099-80EC-3F8B-004B0AD5", "GP65322", "84703A23-4BC5-9989-2492-9534-281B49CC", "W280", "Home", "316-6647 Vel", "Avenue", "Leominster", "HE", "", "Y57 7JN", "United Kingdom", "-2.6344", "-87.1164", "63", "land", "1 28 844 1972-2973", "71", "land", "335-5063", "0DE", "email", "pretium@ornare.ca");
        }
        /// <summary>
        /// Sex M, Current true, with four address lines.
        /// </summary>
        public static patient G204138() {
            return make("G204138", "Mr.", "GUL", "Arthur", "Orlando", "Hunter", "Murphy", "M", "27/09/2011", "4010864095", "True", "4C58BD48-3CF7-0FE3-4CF2-A567-C72320F6", "GP02198", "30500D10-B447-4729-D955-C97D-8DADD3F0", "GP89412", "24E796B1-85F2-B4E4-BBC9-696A-97EE830B", "N911", "Home", "P.O. Box 907", "2498 Urna. Avenue", "Kington", "Herefordshire", "", "B14 9NN", "United Kingdom", "-63.86218", "107.15611", "19", "mobile", "1 92 260 7061-6166", "12", "land", "1-283-204-4963", "F52", "email", "nonummy@vitae.edu");
        }
        /// <summary>
        /// Sex M, Current true. The address telephone is mobile and the patient telephone land.
        /// </summary>
        public static patient A097315() {
            return make("A097315", "Mr.", "OGC", "Tatiana", "Hedda", "Carey", "Shaeleigh", "M", "08/08/1998", "4010986328", "True", "F933A6A8-F28F-36A9-845C-1755-94BB1691", "GP02198", "F322B252-DEA1-473C-D851-412B-A4B895B8", "GP945309", "06EF1039-306B-5706-AC1E-798D-5064CB5C", "C272", "Home", "4613 Quis St.", "Huntley", "Aberdeenshire", "", "", "P8Y 0FN", "United Kingdom", "-31.75187", "-87.54836", "22", "mobile", "1 62 820 9244-7387", "81", "land", "1-543-660-7915", "AD3", "email", "rhoncus.Nullam.velit@magnaDuisdignissim.net");
        }
        /// <summary>
        /// Equal registered and usual GP ids, Sex F, Current true.
        /// </summary>
        public static patient H364805() {
            return make("H364805", "Ms.", "MIO", "Florence", "Keaton", "Hogan", "Meredith", "F", "04/07/1985", "4011109290", "True", "5B5D43C5-650A-9A17-B905-AFDF-828FDBF3", "GP89412", "D0E218CB-A473-4CE4-AEDC-6DA1-CD81D49A", "GP89412", "91AD9E26-D70B-4D11-73E4-B01F-AC42AA23", "T803", "Home", "Ap #653-6704 Etiam Street", "Northampton", "NT", "", "", "Y22 9IA", "United Kingdom", "-0.56827", "28.12539", "39", "land", "1 40 969 3393-3616", "78", "mobile", "1-900-803-5301", "9F9", "email", "nonummy.ac.feugiat@justoeuarcu.ca");
        }
        /// <summary>
        /// A third record with a null NHS, with Current false.
        /// </summary>
        public static patient S638736() {
            return make("S638736", "Ms.", "HIU", "Dale", "Vivien", "Peterson", "Chandler", "M", "19/01/2001", null, "False", "C0F1F35E-86F4-F51C-AB0F-B430-17FCAEC6", "GP89412", "DD83CC31-DFC9-0B44-F467-4212-F81C00CD", "GP02198", "4BF38843-C931-FA61-C914-AD4B-928E3207", "X063", "Home", "Ap #408-5196 Justo. Avenue", "Runcorn", "CH", "", "", "T44 3UO", "United Kingdom", "-71.62587", "22.43217", "45", "land", "1 85 346 6058-7103", "12", "mobile", "1-263-237-6230", "B8A", "email", "orci.Phasellus.dapibus@ligulaeu.com");
        }
        /// <summary>
        /// NHS is string.Empty, not null, so it gets past the null check in matches and is then
        /// compared with the criterion.
        /// </summary>
        public static patient O209282() {
            return make("O209282", "Mr.", "XBT", "Imani", "Ocean", "Mann", "Joel", "F", "08/03/2001", string.Empty, "False", "BC10877F-40AD-4BC8-7048-F570-1ECA60D1", "GP02198", "85A9F8DA-5625-BB51-3631-2E73-B809A603", "GP945309", "96809EB5-3C89-09CE-109A-0347-373E4E1D", "J689", "Home", "744-4224 Felis Rd.", "Aberystwyth", "Cardiganshire", "", "", "S2 4SK", "United Kingdom", "50.25147", "133.78435", "44", "mobile", "1 23 518 2104-6398", "22", "land", "1-301-990-3531", "B82", "email", "nascetur.ridiculus.mus@anteNunc.co.uk");
        }
        /// <summary>
        /// Like O209282, it carries an empty NHS. The registered and usual GP ids are equal.
        /// </summary>
        public static patient Q471880() {
            return make("Q471880", "Dr.", "WCP", "Lenore", "Maryam", "Rocha", "Kaden", "F", "24/07/1993", string.Empty, "False", "14E86ACD-532F-BD28-B38F-A1DC-B667EBE0", "GP43994", "53C85C33-ECE2-5DD6-B921-090B-70B491BF", "GP43994", "BD38B6D9-344D-66D0-6987-5D16-80B18554", "E589", "Home", "271-298 Nec", "Ave", "Slough", "BK", "", "M91 5KP", "United Kingdom", "45.27236", "93.59202", "15", "mobile", "1 84 640 1781-1318", "57", "mobile", "1-804-493-3685", "E96", "email", "est.vitae@fermentumrisus.co.uk");
        }
        /// <summary>
        /// Empty Title. Its 2014 date of birth is the latest in the set.
        /// </summary>
        public static patient T905562() {
            return make("T905562", "", "JIM", "Zephr", "Nolan", "Burris", "James", "F", "31/01/2014", "4011802506", "True", "5FAA79CF-F66B-574E-281F-7B5D-2584CC31", "GP945309", "926F8150-642E-5260-733C-C898-BA497700", "GP89412", "42F95EE7-4FE8-2B4A-4C6F-1F68-F61664FB", "L927", "Home", "P.O. Box 203", "1420 Mi St.", "Buckley", "Flintshire", "", "I9E 4ZU", "United Kingdom", "43.99821", "-21.77331", "63", "land", "1 99 273 2725-2293", "74", "land", "1-700-638-4505", "C36", "email", "sed.dolor@ultricesDuisvolutpat.net");
        }
        /// <summary>
        /// Sex M, Current false. It pairs with K427883 in the whole-value NHS example given at
        /// matches.
        /// </summary>
        public static patient V248811() {
            return make("V248811", "Mr.", "AOX", "Daniel", "Acton", "Kline", "Palmer", "M", "01/10/1988", "9434765919", "False", "8FAF482B-8F95-3F30-1502-A233-163923FA", "GP43994", "D3ADCF0B-30D9-1F33-2649-ADCD-C7F6278F", "GP02198", "D25DFEFF-1228-7B25-8F1F-F816-0102D74A", "Q655", "Home", "Ap #680-6786 Placerat. Rd.", "Southampton", "HA", "", "", "YB5P 8SU", "United Kingdom", "73.62887", "-69.41695", "22", "mobile", "1 34 925 9200-6007", "39", "mobile", "465-5089", "28E", "email", "est.ac@aduiCras.net");
        }
        /// <summary>
        /// Empty Title, Sex M, Current false. Its NHS value differs from V248811's only in the last
        /// three digits.
        /// </summary>
        public static patient K427883() {
            return make("K427883", "", "YIV", "Shaine", "Quinlan", "Hodge", "Phyllis", "M", "22/02/2006", "9434765870", "False", "BB1BC94A-40FB-8375-2DB1-0005-DE14AF66", "GP65322", "535620E6-8495-FA50-BAD9-C13C-8A8FB001", "GP02198", "6DDB62B1-7BD2-96FB-AC35-4204-21879ED0", "U661", "Home", "391-1071 Mauris Road", "Peterborough", "NT", "", "", "KB1R 0BQ", "United Kingdom", "-15.97199", "62.32665", "56", "land", "1 53 225 5475-7863", "43", "mobile", "1-220-891-6340", "30E", "email", "et.ultrices.posuere@tellusSuspendisse.ca");
        }
        /// <summary>
        /// Sex U, one of two values used here besides F and M; Current false.
        /// </summary>
        public static patient S977432() {
            return make("S977432", "Mr.", "WKB", "Prescott", "Britanni", "Roth", "Clio", "U", "05/05/1989", "4012371126", "False", "576B7968-A0C5-0817-E516-814F-201F3B69", "GP02198", "B20BF5C8-736C-5C56-1491-5951-0E3C3E3E", "GP43994", "5809FDEB-25C6-FEC9-3E92-2650-931CD253", "S486", "Home", "447-1073 Dolor Ave", "Ellesmere Port", "Cheshire", "", "", "J4U 4CO", "United Kingdom", "-40.59957", "103.52359", "81", "mobile", "1 66 352 5667-6198", "98", "land", "1-406-783-9573", "5AC", "email", "ornare.In.faucibus@sitamet.org");
        }
        /// <summary>
        /// Sex U with Current true, so a Sex criterion of U returns both S977432 and this record.
        /// </summary>
        public static patient K581950() {
            return make("K581950", "Mrs.", "TJG", "Hedley", "Buffy", "Dickson", "Meredith", "U", "09/03/2006", "4012521985", "True", "23699D50-EE45-6275-A870-86BE-A21ECCDE", "GP43994", "D9ECD420-B8B3-0BC6-7B19-CF68-C58FD1FA", "GP02198", "99E2422F-F96A-AF79-506A-868A-62559E83", "N437", "Home", "Ap #570-1029 Vestibulum Rd.", "Coldstream", "Berwickshire", "", "", "E36 8CL", "United Kingdom", "-12.07981", "52.98331", "27", "mobile", "1 73 577 2216-9583", "95", "mobile", "1-467-805-3529", "882", "email", "erat.vel.pede@eratvitaerisus.com");
        }
        /// <summary>
        /// Sex I, Current true.
        /// </summary>
        public static patient Q858722() {
            return make("Q858722", "Dr.", "KTG", "Wynter", "Vera", "Booth", "Nero", "I", "29/11/1989", "4013000482", "True", "07F3A5D8-7571-2FEE-32DD-F83B-C3ADE6BE", "GP02198", "02859989-87CB-4AAC-E581-06F6-2E5D1FE1", "GP43994", "F49715BB-0896-1A68-ADA9-27A1-6B3E2DF2", "D562", "Home", "9474 Justo Road", "Tiverton", "DE", "", "", "TO77 7WG", "United Kingdom", "-62.18462", "-139.01928", "64", "mobile", "1 37 595 2476-1818", "11", "mobile", "418-7215", "01F", "email", "fames.ac@Curabiturvel.net");
        }
        
        public static patient F785103() {
            return make("F785103", "Mrs.", "CON", "Allen", "Brenna", "Harding", "Michelle", "I", "03/12/1984", "4013610833", "False", "65F2EBDA-924C-E340-4AF9-27AC-FBD56A7C", "GP945309", "D8BFD8D0-DE57-EFA5-A645-4ABF-28F97DB5", "GP89412", "24D0A4E9-F436-98B3-4A5C-AF47-B9D2E020", "J909", "Home", "Ap #325-3014 Vehicula. St.", "Musselburgh", "ML", "", "", "LQ3T 9TD", "United Kingdom", "22.70844", "38.6271", "68", "mobile", "1 40 604 4647-1139", "33", "land", "765-5096", "F21", "email", "nec.mauris@lobortisultricesVivamus.ca");
        }
        /// <summary>
        /// Sex F, Current true. Its latitude is just above zero.
        /// </summary>
        public static patient K513289() {
            return make("K513289", "Dr.", "PUR", "Nora", "Griffin", "Daugherty", "Kiona", "F", "10/10/2011", "4014393003", "True", "BBD242E4-E085-9BAD-99B8-6422-ED826902", "GP02198", "3DE364C2-EAC7-54E9-7185-9BC3-BE893196", "GP832057", "68B04369-1012-96C4-2000-894A-3AAB408B", "O278", "Home", "557-2547 Eget St.", "Macclesfield", "Cheshire", "", "", "X4 3AJ", "United Kingdom", "0.03912", "43.07628", "78", "land", "1 51 141 2084-6003", "74", "mobile", "380-1753", "070", "email", "nec@velitegestas.com");
        }
        /// <summary>
        /// Sex M, Current false. The address telephone is land and the patient telephone mobile.
        /// </summary>
        public static patient W169402() {
            return make("W169402", "Mrs.", "QSY", "Micah", "Christen", "Wolfe", "Orlando", "M", "20/05/1991", "4014620921", "False", "7DF8EEF3-E4FC-7ABE-BF3C-5460-3132DB94", "GP89412", "DA62A295-E80D-BC3F-3325-7523-F7C84401", "GP43994", "DE85E50B-8FFC-1447-686D-4F29-F4768105", "A569", "Home", "Ap #487-6675 Suspendisse Ave", "Barnstaple", "Devon", "", "", "U6 1ED", "United Kingdom", "8.3949", "112.67286", "37", "land", "1 52 306 2352-8553", "91", "mobile", "460-2554", "90E", "email", "elit.pede.malesuada@Duis.com");
        }
        /// <summary>
        /// Equal registered and usual GP ids, Current true.
        /// </summary>
        public static patient G590674() {
            return make("G590674", "Dr.", "JCS", "Tucker", "Byron", "Miranda", "Ross", "M", "13/12/1992", "5427804196", "True", "9F9C1673-99CD-2CDC-8425-F0B0-B9257F20", "GP945309", "42BEF80C-6D5B-FAA0-6BB0-E07D-38CF5B2A", "GP945309", "9BC7087B-271E-21C3-8A71-6662-8116A0C4", "S677", "Home", "373-6844 Dolor. St.", "Hamilton", "Lanarkshire", "", "", "N70 1WL", "United Kingdom", "14.58362", "113.13597", "28", "land", "1 11 265 3096-2573", "94", "mobile", "1-760-437-5528", "BCB", "email", "convallis.ligula.Donec@lobortisaugue.com");
        }
        /// <summary>
        /// Equal registered and usual GP ids, Current false, with a 2012 date of birth.
        /// </summary>
        public static patient Q908735() {
            return make("Q908735", "Dr.", "RJM", "Inga", "Brennan", "Ellis", "Clementine", "M", "18/09/2012", "5428131101", "False", "8ABD28E5-55D0-4ED0-36DA-495A-1CC5F5A8", "GP02198", "374954D3-1E78-B1D5-7763-4B29-6A9CFBA3", "GP02198", "AC593D45-A9C2-0F6C-202C-9FC5-A099D2C7", "X101", "Home", "643-9400 Lobortis Street", "Alva", "Stirlingshire", "", "", "HG3 6AJ", "United Kingdom", "40.40034", "-28.42071", "79", "mobile", "1 27 428 2889-1407", "18", "land", "1-837-938-9735", "A26", "email", "Curabitur.sed@consectetuermauris.org");
        }
        /// <summary>
        /// Sex M, Current false, and both telephone contacts are titled land.
        /// </summary>
        public static patient Y272739() {
            return make("Y272739", "Mr.", "GYD", "Irene", "Gisela", "Mcdaniel", "Isaiah", "M", "14/05/2010", "5429010561", "False", "E2977DD1-E31D-7C24-2041-CC5B-EC173DB2", "GP43994", "791BAE26-1691-BAE7-0A6D-BE19-939ED115", "GP945309", "3C2A545F-2D0D-4D82-E2B2-BAFD-B58E6D09", "Q229", "Home", "6793 Rutrum Rd.", "Hertford", "Hertfordshire", "", "", "T7 2RX", "United Kingdom", "84.68736", "-108.43473", "95", "land", "1 80 871 6892-8791", "38", "land", "1-291-814-7607", "30B", "email", "mattis@anteMaecenasmi.net");
        }
        /// <summary>
        /// Sex F, Current true.
        /// </summary>
        public static patient U373446() {
            return make("U373446", "Mrs.", "QGI", "Sebastian", "Desiree", "Ashley", "Troy", "F", "04/11/1980", "5429115800", "True", "DEDFE9B2-3920-FE66-6058-882C-DF0DE3DC", "GP945309", "63705704-E6AF-B273-5315-3F37-CF96B9A2", "GP02198", "27891744-E891-AF59-2C62-5DDF-8FCA2F45", "L795", "Home", "1362 Arcu. St.", "Aberdeen", "Aberdeenshire", "", "", "WE4L 1IV", "United Kingdom", "57.42033", "137.53817", "53", "mobile", "1 45 953 4772-5775", "54", "land", "1-560-939-4512", "BE9", "email", "Cum.sociis@nonummyacfeugiat.org");
        }
        /// <summary>
        /// Empty Title, Sex M, Current true; both telephones are mobile.
        /// </summary>
        public static patient U420118() {
            return make("U420118", "", "PQP", "Carson", "Aladdin", "Fisher", "Willa", "M", "22/12/1987", "5429758116", "True", "779490CC-69F2-0332-504C-FF59-98AE799E", "GP02198", "F7996C9A-0C01-1C11-1AA9-581E-2FF53A83", "GP89412", "52E2303F-151C-FB18-C0AC-F0F9-82BBE394", "L546", "Home", "Ap #690-102 Porttitor Ave", "Alloa", "CL", "", "", "MX7 6KJ", "United Kingdom", "81.60452", "-36.62777", "49", "mobile", "1 55 252 8528-1798", "59", "mobile", "433-3788", "51B", "email", "condimentum.eget.volutpat@imperdietnec.edu");
        }
        /// <summary>
        /// Equal registered and usual GP ids, Current true.
        /// </summary>
        public static patient O662506() {
            return make("O662506", "Dr.", "GGA", "Finn", "Yolanda", "Strickland", "Mara", "M", "23/12/1986", "5430427977", "True", "B1A59904-F698-04C8-575B-D0F1-041EE9CA", "GP945309", "08F62867-4FCB-4895-7A5B-B495-03073583", "GP945309", "084F504D-AA44-F004-965D-6D1C-54ADEBDF", "G195", "Home", "851-9102 Semper Street", "Stirling", "Stirlingshire", "", "", "ZO8 5ZF", "United Kingdom", "-37.76029", "159.95172", "29", "land", "1 21 454 3923-7664", "46", "mobile", "1-353-459-5834", "437", "email", "arcu@Etiamvestibulummassa.edu");
        }
        /// <summary>
        /// Shares its Surname with Z951580, so a prefix of that surname returns both.
        /// </summary>
        public static patient Y883254() {
            return make("Y883254", "Mrs.", "YOV", "Claudia", "Abra", "Brady", "Orson", "M", "18/10/1980", "5432830817", "False", "D386324B-17C0-4A57-3C46-1D5A-A9AB47D2", "GP832057", "D9A55A90-013D-59F2-F9D8-48DB-606DA458", "GP02198", "63A878D0-7000-D956-70C7-791B-F99F7D9E", "B234", "Home", "Ap #319-2794 Fringilla Street", "Denbigh", "DE", "", "", "ZB11 3YQ", "United Kingdom", "-33.87463", "-94.29479", "32", "mobile", "1 65 663 1191-8984", "83", "mobile", "191-1076", "6FC", "email", "in.consectetuer@Vivamusmolestiedapibus.net");
        }
        /// <summary>
        /// Fills all five address lines, like F119596.
        /// </summary>
        public static patient N343344() {
            return make("N343344", "Ms.", "EPE", "Ursula", "Brooke", "Bentley", "Solomon", "M", "16/09/1980", "5433033503", "True", "95896BBC-A5E2-B681-DFA4-2D7C-F6E046ED", "GP43994", "2EC8CF43-7607-059D-C6D3-5E7B-C574CA6F", "GP89412", "C8A2913E-B0B1-EE7C-628B-AC84-37D6029C", "S292", "Home", "P.O. Box 113", "1987 Non", "St.", "Morpeth", "Northumberland", "DW0 8IQ", "United Kingdom", "-15.31251", "149.71465", "21", "land", "1 68 273 9414-7395", "89", "land", "180-0668", "64D", "email", "eleifend.nunc.risus@Donec.net");
        }
        /// <summary>
        /// Empty Title, equal registered and usual GP ids, Current false.
        /// </summary>
        public static patient B539538() {
            return make("B539538", "", "ILP", "Lucy", "Echo", "Holmes", "Amber", "M", "03/06/1984", "5433959961", "False", "DC27E07C-5156-AA62-03B7-BFD2-97707005", "GP945309", "4886DF17-5388-F04E-D774-F7CF-81CAE8D3", "GP945309", "A6BEE4EE-9DC0-510D-DF5F-CFE5-D264C4A7", "Q335", "Home", "Ap #260-815 Non Street", "Llanidloes", "Montgomeryshire", "", "", "ED96 7OK", "United Kingdom", "-28.06191", "140.63631", "34", "mobile", "1 32 325 2051-3327", "61", "land", "296-5387", "13C", "email", "pede@vestibulumnequesed.edu");
        }
        /// <summary>
        /// Sex F, Current true, with a 2013 DOB and four address lines.
        /// </summary>
        public static patient T461567() {
            return make("T461567", "Ms.", "RRA", "Jamalia", "Pandora", "Reilly", "Harding", "F", "01/11/2013", "5438846367", "True", "858B7854-0B4C-3FEC-AADB-3A5E-ACA63D4B", "GP02198", "CE6823B1-27BC-560F-CF99-90C6-4881F27C", "GP43994", "0328FFE5-FD2E-7B88-7ECF-7EF9-5CA31D32", "B370", "Home", "369-4881 Ornare", "Rd.", "Sromness", "OK", "", "RA8K 3FV", "United Kingdom", "-37.24552", "116.23414", "39", "mobile", "1 74 762 7127-7543", "76", "mobile", "1-972-443-6079", "94E", "email", "blandit.at.nisi@Nunclaoreet.edu");
        }
        /// <summary>
        /// Its registered and usual GP id and GUID values are identical to those of L122321.
        /// </summary>
        public static patient W938450() {
            return make("W938450", "Ms.", "GOG", "Chandler", "Desiree", "Robbins", "Rinah", "M", "20/09/2005", "5438892415", "True", "E8B989FD-CC8A-BD82-6817-81B1-5E51B0FA", "GP945309", "2F1F7BB5-3DBC-F340-F66E-C8AC-8453778A", "GP945309", "5383F432-932F-A1B2-B8A0-ED75-62CFDA43", "W748", "Home", "6693 Nisi Rd.", "Maidenhead", "BR", "", "", "C09 8UN", "United Kingdom", "64.67571", "-42.76356", "26", "mobile", "1 23 699 3981-4256", "15", "mobile", "354-9073", "A3F", "email", "mollis.non@at.com");
        }
        /// <summary>
        /// Sex F, Current true, and both telephone contacts are titled land.
        /// </summary>
        public static patient X896212() {
            return make("X896212", "Mr.", "JZB", "Lisandra", "Xantha", "Mills", "Noel", "F", "14/10/2007", "5438995362", "True", "0B45C559-2EE0-CDAF-FDA0-2162-101BB26C", "GP945309", "74253320-D10B-C1DD-7FF8-1B34-1F2C1DC8", "GP02198", "06027CE8-AB0A-B8B6-C07B-23D0-06104735", "W253", "Home", "6985 Sapien. Road", "Chesterfield", "DB", "", "", "OF5 7BG", "United Kingdom", "-49.48508", "-131.42187", "94", "land", "1 50 321 7029-8292", "49", "land", "299-5745", "ABB", "email", "mi.Duis.risus@Fuscemi.com");
        }
        /// <summary>
        /// Sex F, Current false.
        /// </summary>
        public static patient L362271() {
            return make("L362271", "Dr.", "XXH", "Lila", "Lev", "Wilson", "Lana", "F", "15/12/2007", "5439098135", "False", "DD2766F2-735E-9F2D-B410-2BF1-F8AF1E7E", "GP65322", "64899628-804D-25FD-41DD-BCF9-4E5E47FA", "GP832057", "7E6834A8-47D5-5A01-9A68-04C8-374BCA93", "P078", "Home", "570-8934 Ornare. Road", "Bognor Regis", "SS", "", "", "KS26 3TQ", "United Kingdom", "41.20444", "29.95089", "82", "land", "1 83 557 9507-0223", "91", "mobile", "1-526-594-7383", "985", "email", "ridiculus@Mauris.net");
        }
        /// <summary>
        /// Empty Title. Its DOB shares its day and month with V277071 and Z870354, in a third year.
        /// </summary>
        public static patient N068260() {
            return make("N068260", "", "YRC", "Felicia", "Scarlett", "Miller", "Jasper", "F", "02/05/1985", "5439178465", "False", "DC1474ED-08B9-856D-179A-8292-4E0E6144", "GP832057", "73B0E484-A652-FFA2-9C78-C5EE-A2C0A1B2", "GP89412", "B851D70D-137E-AFB0-D9AF-6BA8-7CDDE189", "P964", "Home", "579-9321 Sem Ave", "Bracknell", "BR", "", "", "ME7Y 4NC", "United Kingdom", "-83.85589", "-92.03612", "56", "land", "1 25 572 5191-6495", "38", "land", "1-842-717-1806", "139", "email", "Phasellus@Duisrisusodio.ca");
        }
        /// <summary>
        /// Sex F, Current false, with four address lines.
        /// </summary>
        public static patient Q923704() {
            return make("Q923704", "Mr.", "QWK", "Claudia", "Brooke", "Mercer", "Timothy", "F", "28/06/2010", "5440237372", "False", "8A30CFF3-7152-097C-9EF2-B1D9-70B1FC67", "GP43994", "7608C395-A5F9-5246-FDEF-8FE5-56CFE086", "GP89412", "897D803A-59A3-8AC8-91EF-EDEE-645F38CB", "D266", "Home", "623-4317 Vitae", "Av.", "Scalloway", "Shetland", "", "Y4T 3YI", "United Kingdom", "1.9175", "62.7441", "89", "land", "1 54 363 3521-4647", "67", "mobile", "1-444-601-8853", "50A", "email", "Phasellus.ornare.Fusce@vitaesodalesat.co.uk");
        }
        /// <summary>
        /// Sex F, Current true, four address lines; both telephones are mobile.
        /// </summary>
        public static patient C126541() {
            return make("C126541", "Mr.", "JSS", "Hillary", "Gary", "Mclean", "Mari", "F", "30/01/2006", "5440261958", "True", "761E58AA-8F19-1439-C548-9AE4-54AFECE6", "GP832057", "F21F3A08-EA53-EDC9-B1E0-CEF8-C5BCA359", "GP43994", "92F37225-FB00-A0C8-F555-01F3-799D13EB", "J898", "Home", "P.O. Box 946", "8304 Interdum St.", "Peterhead", "AB", "", "TF47 7ZP", "United Kingdom", "-74.64061", "-117.17666", "95", "mobile", "1 80 313 6145-4910", "73", "mobile", "1-795-584-5954", "5AC", "email", "odio.sagittis@Fuscediam.edu");
        }
        /// <summary>
        /// Sex M, Current true, and both telephone contacts are titled mobile.
        /// </summary>
        public static patient N579344() {
            return make("N579344", "Dr.", "QBP", "Jackson", "Lillith", "Pugh", "Roth", "M", "24/01/2003", "5440590161", "True", "5891B0C7-06A9-F684-DFF4-AEEB-75532E08", "GP89412", "69BC44CA-D07D-FB8E-A360-9937-ABE450EB", "GP832057", "49C5095C-1375-97E3-B6E7-42C5-18FB1EA6", "L474", "Home", "224-3280 Dolor St.", "New Galloway", "Kirkcudbrightshire", "", "", "Q3 7VC", "United Kingdom", "7.31541", "-143.76039", "59", "mobile", "1 41 980 4122-4274", "18", "mobile", "1-727-292-2053", "08D", "email", "pretium@Donec.edu");
        }
        /// <summary>
        /// Empty Title, Sex F, Current true, four address lines.
        /// </summary>
        public static patient U318841() {
            return make("U318841", "", "OXA", "Macy", "Idola", "Stevenson", "Richard", "F", "01/02/1983", "5440650121", "True", "62C736DF-3EE0-30D0-801D-7A66-A0D8DF74", "GP02198", "94E82EB3-CBCC-DA47-1B12-8AF7-14950DFA", "GP02198", "E789456E-AEF5-F1D9-15B6-E07C-01ED42A2", "Q179", "Home", "1504 At", "St.", "Invergordon", "Ross-shire", "", "U3W 7WY", "United Kingdom", "27.07616", "52.48716", "85", "mobile", "1 93 706 4454-9340", "33", "mobile", "1-494-112-9648", "A3A", "email", "ipsum@aliquam.com");
        }
        /// <summary>
        /// Sex M, Current true, with a 2012 date of birth.
        /// </summary>
        public static patient D955720() {
            return make("D955720", "Dr.", "DYO", "Gray", "Laura", "Morris", "Cherokee", "M", "12/10/2012", "5440948481", "True", "62BDF1BB-FA91-81A4-5BAE-6905-26EC986F", "GP02198", "8522E3AF-DF59-94F2-454B-314C-847A12D9", "GP43994", "6515AAFF-A13F-6F37-30F8-899A-7317E7B4", "V764", "Home", "208-7145 Nisi Rd.", "Dunstable", "Bedfordshire", "", "", "VD62 0JI", "United Kingdom", "31.08464", "-101.8294", "12", "land", "1 36 836 4820-5626", "22", "mobile", "1-849-604-1682", "0B7", "email", "euismod.ac.fermentum@scelerisqueneque.ca");
        }
        /// <summary>
        /// Sex F, Current false, four address lines; both telephones are mobile.
        /// </summary>
        public static patient M937380() {
            return make("M937380", "Mr.", "DTT", "Louis", "Maris", "Osborne", "Benjamin", "F", "14/02/1988", "6409980949", "False", "C02A2DE3-33BA-3169-F770-3720-3CAEDA3A", "GP43994", "2265E18F-82EF-9F30-133E-E1B9-564BB3FE", "GP89412", "C40E2082-3847-C25E-EE34-3F07-FED521DF", "J885", "Home", "Ap #205-9346 Lorem", "Road", "Castle Douglas", "Kirkcudbrightshire", "", "D7N 3QL", "United Kingdom", "-40.76163", "-75.99523", "67", "mobile", "1 96 988 3082-5813", "23", "mobile", "1-128-913-8509", "595", "email", "nisi.magna@elitpharetra.com");
        }
        /// <summary>
        /// Sex F, Current true, four address lines; both telephones are mobile.
        /// </summary>
        public static patient A200241() {
            return make("A200241", "Mr.", "JIO", "Zane", "Myles", "Wynn", "Jade", "F", "13/10/1991", "6410003668", "True", "B24341BA-B22B-72CA-9E62-2A88-3833F82B", "GP945309", "A82CAE3D-BE6A-59CF-152A-86A0-85BF497E", "GP832057", "FA3D1D2A-A2CF-567B-0736-32BC-AAF45DC4", "N915", "Home", "P.O. Box 519", "4772 In Street", "Newport", "MO", "", "U1 6QY", "United Kingdom", "82.32647", "-24.22548", "48", "mobile", "1 95 547 9596-4523", "86", "mobile", "1-687-503-3358", "8D5", "email", "vulputate@malesuadamalesuadaInteger.com");
        }
        /// <summary>
        /// Its GP id and GUID values are the same as those of B123971.
        /// </summary>
        public static patient Q259837() {
            return make("Q259837", "Ms.", "TLW", "Florence", "Dillon", "Davenport", "Jillian", "F", "31/12/2002", "6410063822", "False", "055F6221-C146-6D54-31BC-729E-0E235266", "GP832057", "90BA4201-8459-0112-AF39-26F5-D5DACC95", "GP65322", "03E58869-A849-BEC2-D102-FAFB-44794805", "T962", "Home", "1531 Lorem", "St.", "Macclesfield", "CH", "", "Q3S 7HV", "United Kingdom", "-29.43809", "101.4736", "27", "mobile", "1 15 586 6052-0353", "81", "land", "1-409-106-3572", "5AC", "email", "nisl.sem@Curabitur.ca");
        }
        /// <summary>
        /// Sex M, Current false, with four address lines.
        /// </summary>
        public static patient X126399() {
            return make("X126399", "Ms.", "LYQ", "Ashton", "Orla", "Ball", "Fallon", "M", "20/02/1983", "6410125739", "False", "D533F9EA-DB6C-EB64-B612-1580-FAC0F87C", "GP945309", "F72BEE99-5E4B-F6D5-FD59-A582-D5086DD5", "GP02198", "AC380E87-CD7A-3048-976E-7E44-BA9BAB94", "M785", "Home", "P.O. Box 500", "2004 Mus. Street", "Welshpool", "Montgomeryshire", "", "TG1Q 6DJ", "United Kingdom", "-19.67258", "-80.87622", "14", "mobile", "1 49 173 9222-5091", "76", "land", "332-6855", "5EF", "email", "enim.Suspendisse@nonummy.edu");
        }
        /// <summary>
        /// Has the earliest DOB in the set, 1897, which ParseExact accepts like any other
        /// four-digit year. Its Surname is the text Null, an ordinary string to matches, unlike a
        /// null reference, and its Initials equal those of L122321.
        /// </summary>
        public static patient B123971() {
            return make("B123971", "Ms.", "JSN", "Jennifer", "Shari", "Null", "Jen Null", "F", "02/12/1897", "6410130384", "False", "79213E25-4376-4813-9A7D-C0F9AAC9233F", "GP832057", "90BA4201-8459-0112-AF39-26F5-D5DACC95", "GP65322", "03E58869-A849-BEC2-D102-FAFB-44794805", "P848", "Home", "70 Sample Lane", "Walsall", "West Midlands", "", "", "WS4 1JR", "United Kingdom", "50.61648", "-3.401144", "44", "mobile", "+44 3069 990791", "45", "land", "03069 990118", "F44", "email", "test.user1@mail.example");
        }
        /// <summary>
        /// The postcode is only a first part, so a prefix criterion such as "la1" still accepts it.
        /// The address telephone Id is alphanumeric. The email argument ends with a space, which
        /// make stores as given because only the coordinates are trimmed.
        /// </summary>
        public static patient L122321() {
            return make("L122321", "Ms.", "JSN", "Janice", "Jules", "Keihanaikukauakahihulihe'ekahaunaele", "Jankei", "F", "29/03/1945", "6411210012", "True", "B69C16E1-D163-4DA3-B48A-096986B1F59C", "GP945309", "2F1F7BB5-3DBC-F340-F66E-C8AC-8453778A", "GP945309", "5383F432-932F-A1B2-B8A0-ED75-62CFDA43", "C445", "Home", "A684", "Sedbergh", "Cumbria", "", "", "LA10", "United Kingdom", "53.804403", "-1.82326", "S444", "mobile", "+61 1900 654 321", "32", "mobile", "+44 1632 960963", "HH6", "email", "test.user2@mail.example ");
        }
    }
}
