using System.Xml;

namespace calvovio.library.domain
{
    /// <summary>
    /// A way to reach a patient or an address (telephone, email) that writes its own element.
    /// </summary>
    public interface IContact
    {
        void ToXML(XmlWriter writer);
    }
}
