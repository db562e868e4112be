/*
 * A request function with no parameters: it reports its name and version, and its AddToOutput
 * writes no elements.
 */
using System;

namespace calvovio.library.class42.request
{
    internal class GetCurrentActivity : RequestFunction
    {
        public GetCurrentActivity()
        { }

        public override string Name
        {
            get { return "GetCurrentActivity"; }
        }

        public override string Version
        {
            get { return "1.0"; }
        }

        public override void AddToOutput(System.Xml.XmlWriter writer)
        { }
    }
}
