/*
 * Holds one URL and its comment text as plain settable strings. attach_params_multiple_files fills
 * a list of these, one for each entry in its source's Urls.
 */
using Microsoft.VisualBasic;
using System.Security.Cryptography.X509Certificates;

namespace calvovio.library
{
    public class attach_params_url
    {
        private string _url;

        public string Url
        {
            get
            {
                return _url;
            }
            set
            {
                _url = value;
            }
        }

        private string _comments;

        public string Comments
        {
            get
            {
                return _comments;
            }
            set
            {
                _comments = value;
            }
        }
    }
}
