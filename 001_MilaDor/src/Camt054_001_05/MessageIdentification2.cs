using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class MessageIdentification2
    {
        private string msgNmIdField;

        private string msgIdField;

        public string MsgNmId
        {
            get => msgNmIdField;
            set => msgNmIdField = value;
        }

        public string MsgId
        {
            get => msgIdField;
            set => msgIdField = value;
        }
    }

}
