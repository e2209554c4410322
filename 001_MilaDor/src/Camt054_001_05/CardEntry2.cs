using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class CardEntry2
    {
        private PaymentCard4 cardField;

        private PointOfInteraction1 pOIField;

        private CardAggregated1 aggtdNtryField;

        private CashAccount24 prePdAcctField;

        public PaymentCard4 Card
        {
            get => cardField;
            set => cardField = value;
        }

        public PointOfInteraction1 POI
        {
            get => pOIField;
            set => pOIField = value;
        }

        public CardAggregated1 AggtdNtry
        {
            get => aggtdNtryField;
            set => aggtdNtryField = value;
        }

        public CashAccount24 PrePdAcct
        {
            get => prePdAcctField;
            set => prePdAcctField = value;
        }
    }

}
