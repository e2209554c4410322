using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class EntryDetails6
    {
        private BatchInformation2 btchField;

        private EntryTransaction7[] txDtlsField;

        public BatchInformation2 Btch
        {
            get => btchField;
            set => btchField = value;
        }

        [XmlElement("TxDtls")]
        public EntryTransaction7[] TxDtls
        {
            get => txDtlsField;
            set => txDtlsField = value;
        }
    }

}
