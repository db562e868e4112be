using System.Collections.Generic;

namespace calvovio.library.domain
{
    /// <summary>
    /// One link filed in a patient record, with its comments.
    /// </summary>
    public class attachment_url
    {
        public string Url { get; set; }
        public string Comments { get; set; }
    }

    public class attachment_url_list : List<attachment_url>
    {
        public attachment_url_list()
        {
        }

        public attachment_url_list(IEnumerable<attachment_url> collection) : base(collection)
        {
        }
    }
}
