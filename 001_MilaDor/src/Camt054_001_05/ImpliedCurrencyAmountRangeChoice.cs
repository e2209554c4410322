using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class ImpliedCurrencyAmountRangeChoice
    {
        private object itemField;

        private ItemChoiceType7 itemElementNameField;

        [XmlElement("EQAmt", typeof(decimal))]
        [XmlElement("FrAmt", typeof(AmountRangeBoundary1))]
        [XmlElement("FrToAmt", typeof(FromToAmountRange))]
        [XmlElement("NEQAmt", typeof(decimal))]
        [XmlElement("ToAmt", typeof(AmountRangeBoundary1))]
        [XmlChoiceIdentifier("ItemElementName")]
        public object Item
        {
            get => itemField;
            set => itemField = value;
        }

        [XmlIgnore]
        public ItemChoiceType7 ItemElementName
        {
            get => itemElementNameField;
            set => itemElementNameField = value;
        }
    }

}
