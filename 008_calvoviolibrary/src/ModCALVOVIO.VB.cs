/*
 * Gathers static helpers that turn loosely formatted patient and system data into fixed shapes.
 * Text is filtered to an allowed character set, ethnicity phrases become Read V2 codes, names
 * become initials, titles become a sex letter, Read codes are cut and dot-padded to five
 * characters, and telephone strings are split into extension and digits and classed by their first
 * two digits. Each method works only on its arguments and returns a fresh value, so no call order
 * is needed; none of these methods read the public static fields. Further helpers look up a COM
 * class's assembly path, a file's version or extension, a stream's MD5 hex digest and a top-level
 * window title.
 */
using System;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.Xml;
using Microsoft.Win32;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library
{
    [StandardModule]
    public static partial class ModCALVOVIO
    {
        /// <summary>
        /// Accepted date patterns: numeric year-month-day, or day, abbreviated month name and year.
        /// Each comes with seconds, with minutes only, or without a time, listed from most to least
        /// detailed within each of the two orders.
        /// </summary>
        public static string[] INPUT_ATTRIBUTE_DATE_FORMATS = { "yyyy-M-d H:mm:ss", "yyyy-M-d H:mm", "yyyy-M-d", "d-MMM-yyyy H:mm:ss", "d-MMM-yyyy H:mm", "d-MMM-yyyy" };

        public static int XML_Ver = 1;
        /// <summary>
        /// 67108864 bytes is 64 × 1024 × 1024, that is 64 MiB.
        /// </summary>
        public static long XML_Max_Size = 67108864;

        public static bool XML_Log_Host = true;
        public static bool XML_Log_CALVOVIO = true;

        /// <summary>
        /// Directory the application domain loads from, captured once when the module's static
        /// fields are initialised.
        /// </summary>
        public static string AppPath = AppDomain.CurrentDomain.BaseDirectory;

        // ---

        // clean up text of invalid chars
        public static string CleanText(object oIn)
        {
            if (oIn is null)
                return null;

            // Any non-null value is converted to a string, and characters outside letters, digits,
            // space, CR, LF and the listed punctuation are deleted, so "Café\tbar" becomes
            // "Cafbar". If conversion or replacement throws, the result is an empty string rather
            // than an error; null input returns null.
            try
            {
                // this pattern just ignores invalid chars
                string strOut = Regex.Replace(Conversions.ToString(oIn), "[^A-Za-z0-9 !\"£$%^\\&\\*()\\-+={}\\[\\]:@~;`'#<>\\?,\\.\\\\/\\r\\n]+", "");
                // ' must be `
                strOut = strOut.Replace("'", "`");
                return strOut;
            }
            catch (Exception ex)
            {
                string strOut = "";
                return strOut;
            }
        }

        /// <summary>
        /// Returns an absent node as an empty string, so optional XML elements can be read without
        /// null checks; a present node yields the text of all its descendants joined together.
        /// </summary>
        public static string ChkXMLNode(XmlNode oElement)
        {
            if (oElement is null)
            {
                return "";
            }
            else
            {
                return oElement.InnerText;
            }
        }

        /// <summary>
        /// Coded value holding the coding scheme name, the code, its display term and a description
        /// id; GetEthnicityFromText fills the first three and leaves DescriptionId null.
        /// </summary>
        public struct defCode
        {
            public string Scheme;
            public string Code;
            public string Term;
            public string DescriptionId;
        }

        /// <summary>
        /// Trims and lower-cases the input, then needs an exact match with one of the listed
        /// phrases, so "  Irish " maps to 9i1.. but "Irish Traveller" or a misspelling does not. A
        /// recognised phrase sets Scheme to "Read V2" with the code and a canonical term. Anything
        /// else, including null or blank input, blanks Scheme, Code and Term, so a caller can test
        /// Code for "".
        /// </summary>
        public static defCode GetEthnicityFromText(string strEthnicity)
        {
            defCode oOut = default;
            oOut.Scheme = "Read V2";
            var strSrce = Strings.LCase(Strings.Trim(strEthnicity));
            switch (strSrce ?? "")
            {
                case "irish":
                    {
                        {
                            oOut.Code = "9i1..";
                            oOut.Term = "Irish";
                            break;
                        }
                    }
                case "british or mixed british":
                    {
                        {
                            oOut.Code = "9i0..";
                            oOut.Term = "British or mixed British";
                            break;
                        }
                    }
                case "other white background":
                    {
                        {
                            oOut.Code = "9i2..";
                            oOut.Term = "Other White background";
                            break;
                        }
                    }
                case "white and black caribbean":
                    {
                        {
                            oOut.Code = "9i3..";
                            oOut.Term = "White and Black Caribbean";
                            break;
                        }
                    }
                case "white and black african":
                    {
                        {
                            oOut.Code = "9i4..";
                            oOut.Term = "White and Black African";
                            break;
                        }
                    }
                case "white and asian":
                    {
                        {
                            oOut.Code = "9i5..";
                            oOut.Term = "White and Asian";
                            break;
                        }
                    }
                case "other mixed background":
                    {
                        {
                            oOut.Code = "9i6..";
                            oOut.Term = "Other Mixed background";
                            break;
                        }
                    }
                case "indian or british indian":
                    {
                        {
                            oOut.Code = "9i7..";
                            oOut.Term = "Indian or British Indian";
                            break;
                        }
                    }
                case "pakistani or british pakistani":
                    {
                        {
                            oOut.Code = "9i8..";
                            oOut.Term = "Pakistani or British Pakistani";
                            break;
                        }
                    }
                case "bangladeshi or british bangladeshi":
                    {
                        {
                            oOut.Code = "9i9..";
                            oOut.Term = "Bangladeshi or British Bangladeshi";
                            break;
                        }
                    }
                case "other asian background":
                    {
                        {
                            oOut.Code = "9iA..";
                            oOut.Term = "Other Asian background";
                            break;
                        }
                    }
                case "caribbean":
                    {
                        {
                            oOut.Code = "9iB..";
                            oOut.Term = "Caribbean";
                            break;
                        }
                    }
                case "african":
                    {
                        {
                            oOut.Code = "9iC..";
                            oOut.Term = "African";
                            break;
                        }
                    }
                case "other black background":
                    {
                        {
                            oOut.Code = "9iD..";
                            oOut.Term = "Other Black background";
                            break;
                        }
                    }
                case "chinese":
                    {
                        {
                            oOut.Code = "9iE..";
                            oOut.Term = "Chinese";
                            break;
                        }
                    }
                case "other":
                    {
                        {
                            oOut.Code = "9iF..";
                            oOut.Term = "Other";
                            break;
                        }
                    }
                case "ethnic category not stated":
                    {
                        {
                            oOut.Code = "9iG..";
                            oOut.Term = "Ethnic category not stated";
                            break;
                        }
                    }
                default:
                    {
                        {
                            // Scheme was preset before the switch, so it must be cleared here too,
                            // or an unmatched phrase would still report Read V2.
                            oOut.Scheme = "";
                            oOut.Code = "";
                            oOut.Term = "";
                            break;
                        }
                    }
            }

            return oOut;
        }

        /// <summary>
        /// Upper-cases the name, takes its first character and the character after every space,
        /// then keeps only A–Z from those, joining them with PadChar. "john paul smith" with "."
        /// gives "J.P.S". "anne  o'neil" gives "AO", because the character after the first space is
        /// the second space and is dropped. Null or empty input returns "".
        /// </summary>
        public static string GetInitials(string StrName, string PadChar = "")
        {
            string strOut = "";
            int l;
            string strText = "";
            if (Strings.Len(StrName) != 0)
            {
                StrName = Strings.UCase(StrName);
                strText = Strings.Left(StrName, 1);
                l = 1;
                while (true)
                {
                    l = Strings.InStr(l, StrName, " ", Microsoft.VisualBasic.CompareMethod.Text);
                    if (l == 0)
                        break;
                    // Advances past the space so the next search starts after it and Mid picks the
                    // following character. A trailing space gives a position past the end, where
                    // Mid returns "" and the next search finds nothing.
                    l = checked(l + 1);
                    strText = strText + Strings.Mid(StrName, l, 1);
                }

                int l1 = Strings.Len(strText);
                l = 1;
                while (l <= l1)
                {
                    // Character codes 65 to 90 are A to Z, so digits and punctuation that followed
                    // a space are dropped here.
                    if (Strings.Asc(Strings.Mid(strText, l, 1)) >= 65 & Strings.Asc(Strings.Mid(strText, l, 1)) <= 90)
                    {
                        // PadChar goes only between initials, never before the first or after the
                        // last.
                        if (Strings.Len(strOut) != 0)
                            strOut = strOut + PadChar;
                        strOut = strOut + Strings.Mid(strText, l, 1);
                    }

                    l = checked(l + 1);
                }
            }

            return strOut;
        }

        /// <summary>
        /// Removes every dot and lower-cases the title, so "Mrs." and "MRS" both give "F". Titles
        /// in neither list, such as "Dr", and null input fall to the default "M", so the result is
        /// always "M" or "F".
        /// </summary>
        public static string GetSexByTitle(string strTitle)
        {
            string strOut;
            var strSrce = Strings.LCase(Strings.Replace(strTitle, ".", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary));
            switch (strSrce ?? "")
            {
                case "mr":
                case "master":
                case "sir":
                case "lord":
                case "prince":
                case "king":
                    {
                        {
                            strOut = "M";
                            break;
                        }
                    }
                case "mrs":
                case "miss":
                case "ms":
                case "lady":
                case "princess":
                case "queen":
                    {
                        {
                            strOut = "F";
                            break;
                        }
                    }

                default:
                    {
                        {
                            strOut = "M";
                            break;
                        }
                    }
            }

            return strOut;
        }

        /// <summary>
        /// For "Read V2" the code is cut to five characters and padded with dots to exactly five,
        /// so "H33" becomes "H33.." and "G30y2x" becomes "G30y2"; empty input stays empty. For any
        /// other scheme, compared case-sensitively, the code is returned untouched.
        /// </summary>
        public static string GetCode(string strCode, string strScheme)
        {
            string strOut;
            string withBlock = strScheme;
            if (withBlock == @"Read V2")
            {
                strCode = Strings.Left(strCode, 5);
                if (strCode != "")
                {
                    // The loop ends because after Left the length is at most five and each pass
                    // adds one character.
                    while (Strings.Len(strCode) != 5)
                        strCode = strCode + ".";
                }
            }

            strOut = strCode;
            return strOut;
        }

        /// <summary>
        /// Parts of a telephone number. Type is land or mobile, and blank for reserved ranges.
        /// Group names the range picked by the first two digits, Number holds only digits, and Extn
        /// holds the text after an extension marker.
        /// </summary>
        public struct defTelephone
        {
            public string Type;
            public string Group;
            public string Code;
            public string Locale;
            public string Number;
            public string Extn;
        }

        /// <summary>
        /// Every field starts as "", so null or empty input returns a blank result. Otherwise "fax"
        /// is removed, an extension is split off, the rest is reduced to digits, and its first two
        /// digits choose Type and Group. A number not starting with 01–09, such as "441234…" or one
        /// with fewer than two digits, is classed as land and geographic.
        /// </summary>
        public static defTelephone GetTelephoneParts(string strTelNo)
        {
            defTelephone oOut;
            oOut.Code = "";
            oOut.Locale = "";
            oOut.Number = "";
            oOut.Extn = "";
            oOut.Type = "";
            oOut.Group = "";
            string strNo = strTelNo;
            try
            {
                if (string.IsNullOrEmpty(strNo))
                    return oOut;
                strNo = Strings.Replace(strNo, "fax", "", 1, -1, Microsoft.VisualBasic.CompareMethod.Text);
                // Markers are separated by "|" and tried longest first, and the trailing "|" lets
                // the last one be split off like the rest. The order matters: trying "ex" before
                // "ext" on "ext 12" would leave "t 12" as the extension.
                string strExtnIn = "extn|ext|xtn|ex|x|";
                string strExtn;
                do
                {
                    // Takes the text before the first "|" as the current marker and drops it and
                    // its "|" from the list; the loop stops once the list is empty.
                    strExtn = Strings.Left(strExtnIn, checked(Strings.InStr(strExtnIn, "|", Microsoft.VisualBasic.CompareMethod.Binary) - 1));
                    strExtnIn = Strings.Right(strExtnIn, checked(Strings.Len(strExtnIn) - Strings.InStr(strExtnIn, "|", Microsoft.VisualBasic.CompareMethod.Binary)));
                    if (Strings.InStr(strNo, strExtn, Microsoft.VisualBasic.CompareMethod.Text) != 0)
                    {
                        // Everything after the marker is the extension. With "01234 567890 ext
                        // 12", Extn is "12" and the number part is "01234 567890 ".
                        oOut.Extn = Strings.Trim(Strings.Right(strNo, checked(Strings.Len(strNo) - (Strings.InStr(strNo, strExtn, Microsoft.VisualBasic.CompareMethod.Text) - 1 + Strings.Len(strExtn)))));
                        // Only the part before the marker stays as the number; Extn keeps any
                        // non-digit characters after the marker, trimmed.
                        strNo = Strings.Left(strNo, checked(Strings.InStr(strNo, strExtn, Microsoft.VisualBasic.CompareMethod.Text) - 1));
                        break;
                    }
                }
                while (strExtnIn != "");
                // Spaces, brackets, plus signs and other non-digits are removed, so "+44 (0)1234"
                // becomes "4401234" and is classed by "44".
                strNo = Regex.Replace(strNo, "[^0-9]", "");
                strNo = Strings.Trim(strNo);
                string strLocalCode = Strings.Left(strNo, 2);

                var strSrce = strLocalCode;
                switch (strSrce ?? "")
                {
                    case "01":
                    case "02":
                        {
                            {
                                oOut.Type = "land";
                                oOut.Group = "geographic";
                                break;
                            }
                        }
                    case "03":
                        {
                            {
                                oOut.Type = "land";
                                oOut.Group = "non-geographic";
                                break;
                            }
                        }
                    case "04":
                        {
                            {
                                oOut.Type = "";
                                oOut.Group = "reserved";
                                break;
                            }
                        }
                    case "05":
                        {
                            {
                                oOut.Type = "land";
                                oOut.Group = "corporate";
                                break;
                            }
                        }
                    case "06":
                        {
                            {
                                oOut.Type = "";
                                oOut.Group = "reserved";
                                break;
                            }
                        }
                    case "07":
                        {
                            {
                                oOut.Type = "mobile";
                                oOut.Group = "mobile";
                                break;
                            }
                        }
                    case "08":
                        {
                            {
                                oOut.Type = "land";
                                oOut.Group = "freephone";
                                break;
                            }
                        }
                    case "09":
                        {
                            {
                                oOut.Type = "land";
                                oOut.Group = "premium rate";
                                break;
                            }
                        }
                    default:
                        {
                            {
                                oOut.Type = "land";
                                oOut.Group = "geographic";
                                break;
                            }
                        }
                }

                if (oOut.Number == "")
                    oOut.Number = strNo;
            }
            catch (Exception ex)
            {
                // On failure the unparsed input, including any extension text, is returned as
                // Number.
                oOut.Number = strTelNo;
                oOut.Type = "land";
                oOut.Group = "geographic";
            }

            return oOut;
        }

        /// <summary>
        /// Reads the default value of the InprocServer32 key for the class id under
        /// HKEY_CLASSES_ROOT\CLSID. The class id is placed into the key path exactly as given, so
        /// it must carry the braces the registry key uses.
        /// </summary>
        public static string GetAssemblyPath(string ClassID)
        {
            string strSubKey = @"HKEY_CLASSES_ROOT\CLSID\" + ClassID + @"\InprocServer32";
            string strDir = Conversions.ToString(Registry.GetValue(strSubKey, "", null));
            // if com server is .net, codebase needs to be retrieved
            if (!string.IsNullOrEmpty(strDir))
            {
                if (strDir.ToLower() == @"mscoree.dll")
                    strDir = Conversions.ToString(Registry.GetValue(strSubKey, "CodeBase", null));
                try
                {
                    // A value that does not parse as a URI raises UriFormatException and is
                    // returned unchanged. An absolute Windows path parses as a file URI and comes
                    // back as the same path.
                    strDir = new Uri(strDir).LocalPath;
                }
                catch (UriFormatException ex)
                {
                }
            }

            // .NET encodes the path characters, so uri needed to decode file
            return strDir;
        }

        /// <summary>
        /// Reads the file version from the file's version resource; a missing or unreadable file
        /// gives "" instead of an exception.
        /// </summary>
        public static string File_Version(string strFilePath)
        {
            string strOut;
            try
            {
                strOut = System.Diagnostics.FileVersionInfo.GetVersionInfo(strFilePath).FileVersion;
            }
            catch (Exception ex)
            {
                strOut = "";
            }

            return strOut;
        }

        // gets the extension including the .
        public static string File_GetExt(string strFilePath)
        {
            // Walks backwards from the last character, building the suffix until it reaches a dot.
            // So "archive.tar.gz" gives ".gz", while "README" or null gives "".
            var withBlock = strFilePath;
            var strOut = "";
            long i;
            {
                var loopTo = Strings.Len(withBlock);
                for (i = loopTo; i >= 1L; i -= 1)
                {
                    strOut = Strings.Mid(withBlock, (int)i, 1) + strOut;
                    if (Strings.Mid(withBlock, (int)i, 1) == ".")
                        return strOut;
                }
            }

            strOut = "";
            return strOut;
        }

        /// <summary>
        /// Hashes from the stream's current position to its end and returns 32 lowercase hex
        /// characters. A null stream throws, while a failure during reading or hashing returns an
        /// empty string.
        /// </summary>
        public static string Stream_MD5(Stream aStream)
        {
            if (aStream is null)
                throw new ArgumentNullException("aStream");
            string strOut = default;
            try
            {
                using (var md5gen = new MD5CryptoServiceProvider())
                    strOut = ByteArrayToString(md5gen.ComputeHash(aStream));
            }
            catch (Exception ex)
            {
                strOut = string.Empty;
            }

            return strOut;
        }

        /// <summary>
        /// Writes each byte as two uppercase hex digits and lower-cases the whole string at the
        /// end, so {0x0A, 0xFF} gives "0aff". The builder is sized to exactly twice the byte count.
        /// </summary>
        private static string ByteArrayToString(byte[] arrInput)
        {
            var sb = new StringBuilder(checked(unchecked(arrInput.Length) * 2));
            int i;
            var loopTo = checked(unchecked(arrInput.Length) - 1);
            for (i = 0; i <= loopTo; i++)
                sb.Append(arrInput[i].ToString("X2"));
            return sb.ToString().ToLower();
        }

        /// <summary>
        /// Starts at the desktop window's first child and moves to each next sibling until a zero
        /// handle. It returns the first title that contains WindowText as a case-sensitive
        /// substring, or "" if none does. Titles are read into a 255-character buffer, so longer
        /// ones are cut short before matching; WindowText is passed by reference but never changed.
        /// </summary>
        public static string FindWindow_Title(ref string WindowText)
        {
            string strOut = "";
            int i = wiggly.lib.WinAPI.GetWindow(wiggly.lib.WinAPI.GetDesktopWindow(), wiggly.lib.WinAPI.GetWindow_Cmd.GW_CHILD).ToInt32();
            while (i != 0)
            {
                string strLength;
                string aWindowOut;
                var sb = new StringBuilder(new string(' ', 255));
                strLength = Conversions.ToString(wiggly.lib.WinAPI.GetWindowText(new IntPtr(i), sb, 255));
                // The returned count is the number of characters copied, so the substring drops
                // the buffer's unused padding spaces.
                aWindowOut = sb.ToString().Substring(0, Conversions.ToInteger(strLength));
                if (aWindowOut.IndexOf(WindowText) >= 0)
                {
                    strOut = aWindowOut;
                    break;
                }

                i = wiggly.lib.WinAPI.GetWindow(new IntPtr(i), wiggly.lib.WinAPI.GetWindow_Cmd.GW_HWNDNEXT).ToInt32();
            }

            return strOut;
        }
    }
}
