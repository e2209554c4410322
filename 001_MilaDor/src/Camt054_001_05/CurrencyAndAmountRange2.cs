using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class CurrencyAndAmountRange2
    {
        private ImpliedCurrencyAmountRangeChoice amtField;

        private CreditDebitCode cdtDbtIndField;

        private bool cdtDbtIndFieldSpecified;

        private string ccyField;

        public ImpliedCurrencyAmountRangeChoice Amt
        {
            get => amtField;
            set => amtField = value;
        }

        public CreditDebitCode CdtDbtInd
        {
            get => cdtDbtIndField;
            set => cdtDbtIndField = value;
        }

        [XmlIgnore]
        public bool CdtDbtIndSpecified
        {
            get => cdtDbtIndFieldSpecified;
            set => cdtDbtIndFieldSpecified = value;
        }

        public string Ccy
        {
            get => ccyField;
            set => ccyField = value;
        }
    }

}
