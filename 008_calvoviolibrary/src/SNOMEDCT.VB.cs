/*
 * Holds SNOMED CT identifiers for weight and blood pressure observations in three parallel
 * classes: concept ids, description ids and display terms. Each class uses the same member names,
 * so one name supplies the Code, DescriptionId and Term fields that defCode carries, with SCHEME
 * as its Scheme.
 */
namespace calvovio.library
{
    public class SNOMEDCT
    {
        public const string SCHEME = "SNOMED CT";

        public class Concept
        {
            public const string OEWeight = "162763007";
            public const string OESystolicBPReading = "163030003";
            public const string OEDiastolicBPReading = "163031004";
            public const string AvgHomeSystolicBPReading = "413606001";
            public const string AvgHomeDiastolicBPReading = "413605002";
            public const string AvgHomeBPReading = "1285115008";
        }

        public class Description
        {
            public const string OEWeight = "253677014";
            public const string OESystolicBPReading = "254075012";
            public const string OEDiastolicBPReading = "254076013";
            public const string AvgHomeSystolicBPReading = "2530179016";
            public const string AvgHomeDiastolicBPReading = "2530200013";
            public const string AvgHomeBPReading = "5245460018";
        }

        /// <summary>
        /// Term text pairs with the description ids above by member name. It is kept exactly as
        /// written, including the "(observable entity)" suffix on the home readings.
        /// </summary>
        public class Term
        {
            public const string OEWeight = "O/E - weight";
            public const string OESystolicBPReading = "O/E - Systolic BP reading";
            public const string OEDiastolicBPReading = "O/E - Diastolic BP reading";
            public const string AvgHomeSystolicBPReading = "Average home systolic blood pressure (observable entity)";
            public const string AvgHomeDiastolicBPReading = "Average home diastolic blood pressure (observable entity)";
            public const string AvgHomeBPReading = "Average home blood pressure (observable entity)";
        }
    }
}
