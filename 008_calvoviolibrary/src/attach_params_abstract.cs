using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace calvovio.library
{
    /// <summary>
    /// What every attach request carries: whose record, who files it, when, and the heading and
    /// detail text. Subclasses add their payload and fill themselves from a loosely typed object
    /// (a page's script object) in Populate.
    /// </summary>
    public abstract class attach_params_abstract
    {
        public string PatientId { get; set; }
        public string StaffId { get; set; }
        public string StaffGuid { get; set; }
        public string Heading { get; set; }
        public string Detail { get; set; }
        public DateTime? DateAttached { get; set; }

        /// <summary>
        /// Reads the common members by late binding; a DBNull or missing value becomes null.
        /// </summary>
        protected virtual void Populate(object source)
        {
            PopulateCommon(source);
        }

        protected void PopulateCommon(object source)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            PatientId = Conversions.ToString(Member(source, "PatientId"));
            StaffId = Conversions.ToString(Member(source, "StaffId"));
            StaffGuid = Conversions.ToString(Member(source, "StaffGuid"));
            Heading = Conversions.ToString(Member(source, "Heading"));
            Detail = Conversions.ToString(Member(source, "Detail"));
            object dateAttached = Member(source, "DateAttached");
            DateAttached = dateAttached == null ? (DateTime?)null : wiggly.lib.DateHelper.JavascriptDateObjectToDotNetDateTime(dateAttached);
        }

        /// <summary>
        /// One member of the source by late binding, with DBNull given as null.
        /// </summary>
        protected static object Member(object source, string name)
        {
            object value = NewLateBinding.LateGet(source, null, name, new object[0], null, null, null);
            return Information.IsDBNull(value) ? null : value;
        }
    }
}
