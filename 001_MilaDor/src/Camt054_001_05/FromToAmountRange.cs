using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class FromToAmountRange
    {
        private AmountRangeBoundary1 frAmtField;

        private AmountRangeBoundary1 toAmtField;

        public AmountRangeBoundary1 FrAmt
        {
            get => frAmtField;
            set => frAmtField = value;
        }

        public AmountRangeBoundary1 ToAmt
        {
            get => toAmtField;
            set => toAmtField = value;
        }
    }

}
