using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class RateType4Choice
    {
        private object itemField;

        [XmlElement("Othr", typeof(string))]
        [XmlElement("Pctg", typeof(decimal))]
        public object Item
        {
            get => itemField;
            set => itemField = value;
        }
    }

}
