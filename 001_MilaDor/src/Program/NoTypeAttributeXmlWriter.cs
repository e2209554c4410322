/*
 * Writes XML like XmlTextWriter but leaves out any attribute named type in the XML Schema instance
 * namespace. WriteStartAttribute raises _skipAttribute for such an attribute, WriteString and
 * WriteQualifiedName then drop its value, and WriteEndAttribute lowers the flag again, so the
 * writer relies on attribute calls coming in start, value, end order.
 */
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Schema;

namespace MilaDor.Program
{
    /// <summary>
    /// XmlTextWriter that leaves out the xsi:type attributes the XmlSerializer writes for derived types.
    /// </summary>
    public class NoTypeAttributeXmlWriter : XmlTextWriter
    {
        /// <summary>
        /// True only while an xsi:type attribute is open; its value and its end call are swallowed.
        /// </summary>
        private bool _skipAttribute;

        public NoTypeAttributeXmlWriter(Stream stream, Encoding encoding) : base(stream, encoding)
        {
        }

        public override void WriteStartAttribute(string prefix, string localName, string ns)
        {
            if (localName == "type" && ns == XmlSchema.InstanceNamespace)
            {
                _skipAttribute = true;
                return;
            }
            base.WriteStartAttribute(prefix, localName, ns);
        }

        public override void WriteEndAttribute()
        {
            if (_skipAttribute)
            {
                _skipAttribute = false;
                return;
            }
            base.WriteEndAttribute();
        }

        public override void WriteString(string text)
        {
            if (!_skipAttribute) base.WriteString(text);
        }

        public override void WriteQualifiedName(string localName, string ns)
        {
            if (!_skipAttribute) base.WriteQualifiedName(localName, ns);
        }
    }
}
