/*
 * Groups attachment info and data into one object, and keeps such objects in a string-keyed
 * dictionary.
 */
using System.Collections.Generic;

namespace calvovio.library.domain.mock
{
    class patient_attachment
    {
        patient_attachment_info _info;
        patient_attachment_data _data;

        public patient_attachment()
        {
        }

        public patient_attachment_info info { get { return _info; } set { _info = value; } }
        public patient_attachment_data data { get { return _data; } set { _data = value; } }
    }

    /// <summary>
    /// Dictionary.Add rejects a key that is already present.
    /// </summary>
    class patient_attachment_list : Dictionary<string, patient_attachment>
    {
    }
}
