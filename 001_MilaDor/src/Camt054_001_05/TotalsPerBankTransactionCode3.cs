using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class TotalsPerBankTransactionCode3
    {
        private string nbOfNtriesField;

        private decimal sumField;

        private bool sumFieldSpecified;

        private AmountAndDirection35 ttlNetNtryField;

        private bool fcstIndField;

        private bool fcstIndFieldSpecified;

        private BankTransactionCodeStructure4 bkTxCdField;

        private CashBalanceAvailability2[] avlbtyField;

        public string NbOfNtries
        {
            get => nbOfNtriesField;
            set => nbOfNtriesField = value;
        }

        public decimal Sum
        {
            get => sumField;
            set => sumField = value;
        }

        [XmlIgnore()]
        public bool SumSpecified
        {
            get => sumFieldSpecified;
            set => sumFieldSpecified = value;
        }

        public AmountAndDirection35 TtlNetNtry
        {
            get => ttlNetNtryField;
            set => ttlNetNtryField = value;
        }

        public bool FcstInd
        {
            get => fcstIndField;
            set => fcstIndField = value;
        }

        [XmlIgnore()]
        public bool FcstIndSpecified
        {
            get => fcstIndFieldSpecified;
            set => fcstIndFieldSpecified = value;
        }

        public BankTransactionCodeStructure4 BkTxCd
        {
            get => bkTxCdField;
            set => bkTxCdField = value;
        }

        [XmlElement("Avlbty")]
        public CashBalanceAvailability2[] Avlbty
        {
            get => avlbtyField;
            set => avlbtyField = value;
        }
    }

}
