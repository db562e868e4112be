/*
 * Builds the parameters for attaching several files and URLs in one call from a loosely typed
 * source object, whose members are read and written by name through late binding.
 * FromJavascriptObject creates an instance and calls Populate, which runs the base population
 * first, then reads Title, then copies each Urls entry, then converts each Attachments entry.
 * Before each file entry is converted, the source's shared fields are written onto that entry.
 * This changes the source's own items, so every file carries the same patient, title, heading,
 * detail, date and staff values as the parent.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Security.Cryptography.X509Certificates;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace calvovio.library
{
    public class attach_params_multiple_files : attach_params_abstract
    {
        /// <summary>
        /// Stays null until Populate meets a first attachment, so an empty Attachments sequence
        /// leaves it null rather than an empty array.
        /// </summary>
        private attach_params_file[] _Attachments;

        public attach_params_multiple_files()
        {
            // Populate appends to this list rather than replacing it, so it must exist before
            // Populate runs.
            Urls = new List<attach_params_url>();
        }

        public attach_params_file[] Attachments
        {
            get
            {
                return _Attachments;
            }
            set
            {
                _Attachments = value;
            }
        }

        private List<attach_params_url> _Urls;

        public List<attach_params_url> Urls
        {
            get
            {
                return _Urls;
            }
            set
            {
                _Urls = value;
            }
        }

        private string _Title;
        public string Title
        {
            get
            {
                return _Title;
            }
            set
            {
                _Title = value;
            }
        }

        /// <summary>
        /// Order matters: base fields first, then Title, URLs and files, with the shared values
        /// read from the source again for each file.
        /// </summary>
        protected override void Populate(object source)
        {
            if (source == null)
                throw new ArgumentNullException("source");
            base.Populate(RuntimeHelpers.GetObjectValue(source));
            // The Title member is fetched twice. A DBNull value becomes null, and any other value
            // goes through Conversions.ToString.
            Title = Conversions.ToString(Information.IsDBNull(RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(source, null, "Title", new object[0], null, null, null))) ? null : NewLateBinding.LateGet(source, null, "Title", new object[0], null, null, null));
            var urlsEnum = default(IEnumerator);
            try
            {
                // A Urls member that is null or not enumerable throws here. The finally block
                // still runs, because it tests the enumerator before disposing it.
                urlsEnum = ((IEnumerable)NewLateBinding.LateGet(source, null, "Urls", new object[0], null, null, null)).GetEnumerator();   
                while (urlsEnum.MoveNext())
                {
                    object urlsItem = RuntimeHelpers.GetObjectValue(urlsEnum.Current);

                    var attachUrl = new attach_params_url()
                    {
                        Url = Conversions.ToString(NewLateBinding.LateGet(urlsItem, null, "Url", new object[0], null, null, null)),
                        Comments = Conversions.ToString(NewLateBinding.LateGet(urlsItem, null, "Comments", new object[0], null, null, null)),
                    };

                    Urls.Add(attachUrl);
                }
            }
            finally
            {
                // Disposes only enumerators that implement IDisposable, as a foreach loop would.
                if (urlsEnum is IDisposable)
                {
                    (urlsEnum as IDisposable).Dispose();
                }
            }

            int attachCount = 0;
            var attachEnum = default(IEnumerator);
            try
            {
                attachEnum = ((IEnumerable)NewLateBinding.LateGet(source, null, "Attachments", new object[0], null, null, null)).GetEnumerator();
                while (attachEnum.MoveNext())
                {
                    object attachItem = RuntimeHelpers.GetObjectValue(attachEnum.Current);
                    // Grows the array by one slot per item and copies the existing entries across.
                    // For three attachments the sizes are 1, 2 and 3, and the first pass starts
                    // from a null array.
                    Attachments = (attach_params_file[])Utils.CopyArray(Attachments, new attach_params_file[checked(attachCount + 1)]);

                    // copy the same details over
                    NewLateBinding.LateSet(attachItem, null, "PatientId", new object[] { NewLateBinding.LateGet(source, null, "PatientId", new object[0], null, null, null) }, null, null);
                    NewLateBinding.LateSet(attachItem, null, "Title", new object[] { NewLateBinding.LateGet(source, null, "Title", new object[0], null, null, null) }, null, null);
                    NewLateBinding.LateSet(attachItem, null, "Heading", new object[] { NewLateBinding.LateGet(source, null, "Heading", new object[0], null, null, null) }, null, null);
                    NewLateBinding.LateSet(attachItem, null, "Detail", new object[] { NewLateBinding.LateGet(source, null, "Detail", new object[0], null, null, null) }, null, null);
                    NewLateBinding.LateSet(attachItem, null, "DateAttached", new object[] { NewLateBinding.LateGet(source, null, "DateAttached", new object[0], null, null, null) }, null, null);
                    NewLateBinding.LateSet(attachItem, null, "StaffGuid", new object[] { NewLateBinding.LateGet(source, null, "StaffGuid", new object[0], null, null, null) }, null, null);
                    NewLateBinding.LateSet(attachItem, null, "StaffId", new object[] { NewLateBinding.LateGet(source, null, "StaffId", new object[0], null, null, null) }, null, null);

                    // Conversion runs after the shared values are written, so the resulting file
                    // object sees the parent's values instead of the item's own.
                    var attach = attach_params_file.FromJavascriptObject(RuntimeHelpers.GetObjectValue(attachItem));
                    Attachments[attachCount] = attach;
                    // Checked arithmetic throws on overflow instead of wrapping to a negative
                    // index.
                    attachCount = checked(attachCount + 1);
                }
            }
            finally
            {
                if (attachEnum is IDisposable)
                {
                    (attachEnum as IDisposable).Dispose();
                }
            }
        }

        /// <summary>
        /// Rejects null, then lets Populate do all the reading on a fresh instance.
        /// </summary>
        public static attach_params_multiple_files FromJavascriptObject(object source)
        {
            if (source == null)
                throw new ArgumentNullException("source");
            var attachArgs = new attach_params_multiple_files();
            attachArgs.Populate(RuntimeHelpers.GetObjectValue(source));
            return attachArgs;
        }
    }
}
