using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class InterestRecord1
    {
        private ActiveOrHistoricCurrencyAndAmount amtField;

        private CreditDebitCode cdtDbtIndField;

        private InterestType1Choice tpField;

        private Rate3 rateField;

        private DateTimePeriodDetails frToDtField;

        private string rsnField;

        private TaxCharges2 taxField;

        public ActiveOrHistoricCurrencyAndAmount Amt
        {
            get => amtField;
            set => amtField = value;
        }

        public CreditDebitCode CdtDbtInd
        {
            get => cdtDbtIndField;
            set => cdtDbtIndField = value;
        }

        public InterestType1Choice Tp
        {
            get => tpField;
            set => tpField = value;
        }

        public Rate3 Rate
        {
            get => rateField;
            set => rateField = value;
        }

        public DateTimePeriodDetails FrToDt
        {
            get => frToDtField;
            set => frToDtField = value;
        }

        public string Rsn
        {
            get => rsnField;
            set => rsnField = value;
        }

        public TaxCharges2 Tax
        {
            get => taxField;
            set => taxField = value;
        }
    }

}
