using System;

namespace calvovio.library
{
    /// <summary>
    /// Request to attach one file: its name and its content as base64 text. It is a multiple-file
    /// request of its own, so it can be passed on as one.
    /// </summary>
    public class attach_params_file : attach_params_multiple_files
    {
        public string Name { get; set; }
        public string Data { get; set; }

        /// <summary>
        /// Reads the common members plus Title, Name and Data; the multiple-file members (Urls,
        /// Attachments) are not part of a single file's source.
        /// </summary>
        protected override void Populate(object source)
        {
            PopulateCommon(source);
            Title = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Member(source, "Title"));
            Name = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Member(source, "Name"));
            Data = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(Member(source, "Data"));
        }

        public static new attach_params_file FromJavascriptObject(object source)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            attach_params_file result = new attach_params_file();
            result.Populate(source);
            return result;
        }
    }
}
