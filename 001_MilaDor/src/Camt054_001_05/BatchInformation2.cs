using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class BatchInformation2
    {
        private string msgIdField;

        private string pmtInfIdField;

        private string nbOfTxsField;

        private ActiveOrHistoricCurrencyAndAmount ttlAmtField;

        private CreditDebitCode cdtDbtIndField;

        private bool cdtDbtIndFieldSpecified;

        public string MsgId
        {
            get => msgIdField;
            set => msgIdField = value;
        }

        public string PmtInfId
        {
            get => pmtInfIdField;
            set => pmtInfIdField = value;
        }

        public string NbOfTxs
        {
            get => nbOfTxsField;
            set => nbOfTxsField = value;
        }

        public ActiveOrHistoricCurrencyAndAmount TtlAmt
        {
            get => ttlAmtField;
            set => ttlAmtField = value;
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
    }

}
