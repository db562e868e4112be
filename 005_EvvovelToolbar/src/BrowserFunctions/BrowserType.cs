/*
 * Holds a browser type string fixed at construction and returns it as the result field of a
 * WebViewResponse serialised to JSON.
 */
using System.Runtime.InteropServices;
using Newtonsoft.Json;
using zallevel;

namespace EvvovelToolbar.BrowserFunctions
{
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class BrowserType
    {
        private readonly string type;
        public BrowserType(string _type) => type = _type;

        public string GetBrowserType() => JsonConvert.SerializeObject(new WebViewResponse { result = type });
    }
}
