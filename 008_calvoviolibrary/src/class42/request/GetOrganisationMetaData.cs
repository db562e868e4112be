/*
 * A request function for organisation metadata with one option, LoggedOnUserOnly. AddToOutput
 * sends it as an empty element when true and omits it when false.
 */
using System;

namespace calvovio.library.class42.request
{
    internal class GetOrganisationMetaData : RequestFunction
    {
        private bool _LoggedOnUserOnly;

        public GetOrganisationMetaData()
        { }

        public bool LoggedOnUserOnly
        {
            get { return _LoggedOnUserOnly;  }
            set { _LoggedOnUserOnly = value;  }
        }

        public override string Name
        {
            get { return "GetOrganisationMetaData"; }
        }

        public override string Version
        {
            get { return "1.0"; }
        }

        public override void AddToOutput(System.Xml.XmlWriter writer)
        {
            if (LoggedOnUserOnly)
            {
                writer.WriteStartElement("LoggedOnUserOnly");
                writer.WriteEndElement();
            }
        }
    }
}
