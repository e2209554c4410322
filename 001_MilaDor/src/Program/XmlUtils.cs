/*
 * Reshapes serialized XML in two string passes. RemoveAllXmlNamespace parses the text, gives every
 * element its bare local name, removes namespace declarations and every attribute in a namespace,
 * and returns the root without a declaration. AdjustRootAttributes then moves every element into
 * the pain.001.001.09 namespace, declares it as the default together with xsi and schemaLocation
 * on the root, and prepends a utf-8 XML declaration.
 */
using System.Linq;
using System.Xml.Linq;

namespace MilaDor.Program
{
    /// <summary>
    /// Puts the serialized pain.001.001.09 message into its final form: no namespace declarations or
    /// prefixes inside, and the root element Document with the pain.001.001.09 namespace and schema location.
    /// </summary>
    public static class XmlUtils
    {
        private const string Pain001Namespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";
        private const string SchemaLocation = Pain001Namespace + " pain.001.001.09.ch.03.xsd";

        public static string RemoveAllXmlNamespace(string xml)
        {
            // Parse rejects whitespace before an XML declaration, so a leading BOM character,
            // blanks and line breaks are trimmed first.
            var doc = XDocument.Parse(xml.Trim('\uFEFF', ' ', '\r', '\n'));
            foreach (var element in doc.Root.DescendantsAndSelf())
            {
                element.Name = element.Name.LocalName;
                element.Attributes().Where(a => a.IsNamespaceDeclaration || a.Name.Namespace != XNamespace.None).Remove();
            }
            return doc.Root.ToString();
        }

        public static string AdjustRootAttributes(string xml)
        {
            XNamespace ns = Pain001Namespace;
            XNamespace xsi = "http://www.w3.org/2001/XMLSchema-instance";
            var root = XElement.Parse(xml);
            foreach (var element in root.DescendantsAndSelf())
            {
                element.Name = ns + element.Name.LocalName;
            }
            root.Add(new XAttribute("xmlns", Pain001Namespace),
                new XAttribute(XNamespace.Xmlns + "xsi", xsi.NamespaceName),
                new XAttribute(xsi + "schemaLocation", SchemaLocation));
            return new XDeclaration("1.0", "utf-8", null) + System.Environment.NewLine + root;
        }
    }
}
