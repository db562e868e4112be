// Stand-in for the wiggly.lib utility library (not to be had here): DateHelper, only what this project calls.
using System;
using System.Globalization;
using Microsoft.VisualBasic.CompilerServices;

namespace wiggly.lib
{
    public static class DateHelper
    {
        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// A page's date as local time. It may come as a DateTime, as ISO text, as milliseconds
        /// since 1970 UTC (what a script Date holds), or as a script Date object (read by getTime).
        /// </summary>
        public static DateTime JavascriptDateObjectToDotNetDateTime(object value)
        {
            if (value == null) throw new ArgumentNullException("value");
            if (value is DateTime dt) return dt;
            if (value is string text) return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind).ToLocalTime();
            if (!(value is IConvertible))
            {
                value = NewLateBinding.LateGet(value, null, "getTime", new object[0], null, null, null);
            }
            return Epoch.AddMilliseconds(Convert.ToDouble(value, CultureInfo.InvariantCulture)).ToLocalTime();
        }

        /// <summary>
        /// Age at a date in whole years, then months, then days, e.g. born 2020-01-15, at
        /// 2023-03-10: 3 years, 1 month, 23 days.
        /// </summary>
        public static void Age(DateTime dob, DateTime at, ref int years, ref int months, ref int days)
        {
            if (at < dob) throw new ArgumentOutOfRangeException("at", "Date is before the date of birth");
            int totalMonths = (at.Year - dob.Year) * 12 + at.Month - dob.Month;
            if (at.Day < dob.Day) totalMonths--;
            DateTime monthsOn = dob.AddMonths(totalMonths);
            years = totalMonths / 12;
            months = totalMonths % 12;
            days = (at.Date - monthsOn.Date).Days;
        }
    }
}
