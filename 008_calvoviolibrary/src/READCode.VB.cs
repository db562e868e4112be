using System;

// Class containing Read code constants and utility methods
namespace calvovio.library
{
    /// <summary>
    /// Read V2 codes. Each is five characters, with trailing dots filling unused levels of the
    /// hierarchy.
    /// </summary>
    public class READCode
    {
        public const string SCHEME = "Read V2";

        public const string HODrugAllergy = "14L..";
        public const string HONonDrugAllergy = "14M..";
        public const string OEHeight = "229..";
        public const string OEWeight = "22A..";
        public const string BodyMassIndex = "22K..";
        public const string WaistCircumference = "22N0.";
        public const string OEBloodPressureReading = "246..";
        public const string OESystolicBPReading = "2469.";
        public const string OEDiastolicBPReading = "246A.";
        public const string SelfMeasuredBPReading = "246g.";
        public const string DrugHypersensitivityNOS = "SN52.";
        public const string AllergyUnspecified = "SN53.";
        public const string FoodAllergy = "SN58.";
        public const string AllergicReactionToVenom = "SN59.";
        public const string DrugAdverseReaction = "TJ...";
        public const string DrugCausAdvEffInTherap = "U60..";
        public const string PersonalHistoryOfDrugAllergy = "ZV14.";
        public const string EncounterByComputerLink = "9N34.";

        /// <summary>
        /// Marked [Flags], but Matches switches on single values only, so a combined Exact |
        /// Partial matches nothing.
        /// </summary>
        [Flags]
        public enum MatchingOptions
        {
            /// <summary>
            /// The input code matches exactly with the match to code.
            /// </summary>
            Exact = 1,

            /// <summary>
            /// The input code only matches to a specified depth or hierarchy of the match to code.
            /// </summary>
            Partial = 2
        }

        /// <summary>
        /// Matches a code to another code.
        /// </summary>
        /// <param name="inputCode">The code to match against the matchesTo code.</param>
        /// <param name="matchesTo">The code to match the input code against.</param>
        /// <param name="options">The criteria with which to match the code.</param>
        public static bool Matches(string inputCode, string matchesTo, MatchingOptions options)
        {
            bool returnValue;
            if (inputCode is null)
            {
                returnValue = false;
            }
            else if (matchesTo is null)
            {
                returnValue = false;
            }
            else
            {
                switch (options)
                {
                    case MatchingOptions.Exact:
                        {
                            // An exact match ignores case, so "14l.." matches "14L..".
                            returnValue = string.Compare(inputCode, matchesTo, StringComparison.OrdinalIgnoreCase) == 0;
                            break;
                        }
                    case MatchingOptions.Partial:
                        {
                            // The target's trailing dots are removed and the input must start with
                            // what is left. "SN52." then matches any code under "SN52". An all-dot
                            // or empty target matches every input.
                            returnValue = inputCode.StartsWith(matchesTo.TrimEnd(new[] { '.' }), StringComparison.OrdinalIgnoreCase);
                            break;
                        }
                    default:
                        {
                            // Any value other than exactly Exact or Exact's partner Partial,
                            // including combined flags, never matches.
                            returnValue = false;
                            break;
                        }
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Matches a set of codes against a pool of codes.
        /// </summary>
        /// <param name="inputCode">The code to match on.</param>
        /// <param name="matchesTo">The pool of codes we are trying to match with.</param>
        /// <param name="options">The criteria with which to match the code.</param>
        public static bool MatchesAny(string inputCode, string[] matchesTo, MatchingOptions options)
        {
            bool returnValue;
            if (inputCode is null)
            {
                returnValue = false;
            }
            else if (matchesTo is null)
            {
                returnValue = false;
            }
            else
            {
                foreach (var code in matchesTo)
                {
                    if (Matches(inputCode, code, options))
                    {
                        return true;
                    }
                }

                returnValue = false;
            }

            return returnValue;
        }
    }
}
