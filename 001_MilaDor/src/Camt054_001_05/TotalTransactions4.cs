using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class TotalTransactions4
    {
        private NumberAndSumOfTransactions4 ttlNtriesField;

        private NumberAndSumOfTransactions1 ttlCdtNtriesField;

        private NumberAndSumOfTransactions1 ttlDbtNtriesField;

        private TotalsPerBankTransactionCode3[] ttlNtriesPerBkTxCdField;

        public NumberAndSumOfTransactions4 TtlNtries
        {
            get => ttlNtriesField;
            set => ttlNtriesField = value;
        }

        public NumberAndSumOfTransactions1 TtlCdtNtries
        {
            get => ttlCdtNtriesField;
            set => ttlCdtNtriesField = value;
        }

        public NumberAndSumOfTransactions1 TtlDbtNtries
        {
            get => ttlDbtNtriesField;
            set => ttlDbtNtriesField = value;
        }

        [XmlElement("TtlNtriesPerBkTxCd")]
        public TotalsPerBankTransactionCode3[] TtlNtriesPerBkTxCd
        {
            get => ttlNtriesPerBkTxCdField;
            set => ttlNtriesPerBkTxCdField = value;
        }
    }

}
