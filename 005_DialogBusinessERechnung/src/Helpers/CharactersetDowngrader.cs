namespace Dialog.Business.ERechnung.Helpers
{
    using System.IO;
    using System.Text;
    using System.Text.RegularExpressions;
    using System.Xml;
    using System.Xml.Serialization;

    using Generated;

    using Unidecode.NET;

    internal class CharactersetDowngrader
    {
        public static Envelope DowngradeEnvelopeToAscii(Envelope envelope)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(Envelope));
            using (MemoryStream ms = new MemoryStream())
            {
                serializer.Serialize(ms, envelope);
                ms.Position = 0;

                // Load into XmlDocument
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(ms);

                // Recursively transliterate all text and attribute values, skipping Document elements
                TransliterateXmlNode(xmlDoc.DocumentElement);

                // Save updated XML back to stream
                using (MemoryStream updatedMs = new MemoryStream())
                {
                    xmlDoc.Save(updatedMs);
                    updatedMs.Position = 0;

                    // Deserialize updated XML into Envelope
                    using (XmlReader reader = XmlReader.Create(updatedMs))
                    {
                        return (Envelope)serializer.Deserialize(reader);
                    }
                }
            }
        }

        /// <summary>
        /// Recursively descends into XML nodes, checks for and transforms to ASCII.
        /// </summary>
        /// <param name="node">The node.</param>
        private static void TransliterateXmlNode(XmlNode node)
        {
            if (node == null)
            {
                return;
            }

            // Skip transliterating everything inside elements named "Document"
            if (node.LocalName == "Document")
            {
                return;
            }

            // Transliterate text and CDATA nodes
            if (node.NodeType == XmlNodeType.Text || node.NodeType == XmlNodeType.CDATA)
            {
                node.Value = TransliterateToAscii(node.Value);
            }

            // Transliterate attributes
            if (node.Attributes != null)
            {
                foreach (XmlAttribute attr in node.Attributes)
                {
                    attr.Value = TransliterateToAscii(attr.Value);
                }
            }

            // Recurse into child nodes
            foreach (XmlNode child in node.ChildNodes)
            {
                TransliterateXmlNode(child);
            }
        }

        /// <summary>
        /// Replaces characters outside the allowed character set in the input with ASCII ones.
        /// </summary>
        /// <param name="input">The input.</param>
        /// <returns>string</returns>
        private static string TransliterateToAscii(string input)
        {
            // Regex to match only characters of the allowed character set
            Regex allowedCharRegex = new Regex("[a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ !\"#%&<>÷=@_\\$£àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ]", RegexOptions.Compiled);
            StringBuilder result = new StringBuilder();

            foreach (char c in input)
            {
                // If character is already allowed, keep it
                if (allowedCharRegex.IsMatch(c.ToString()))
                {
                    result.Append(c);
                }
                else
                {
                    // Otherwise, transliterate it to ASCII
                    result.Append(Unidecoder.Unidecode(c));
                }
            }

            return result.ToString();
        }
    }
}
