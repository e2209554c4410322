using System;
using System.Xml.Serialization;

namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [System.CodeDom.Compiler.GeneratedCode("xsd", "2.0.50727.3038")]
    [System.Diagnostics.DebuggerStepThrough]
    [System.ComponentModel.DesignerCategory("code")]
    [System.Xml.Serialization.XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class ReportEntry7
    {
        private string ntryRefField;

        private ActiveOrHistoricCurrencyAndAmount amtField;

        private CreditDebitCode cdtDbtIndField;

        private bool rvslIndField;

        private bool rvslIndFieldSpecified;

        private EntryStatus2Code stsField;

        private DateAndDateTimeChoice bookgDtField;

        private DateAndDateTimeChoice valDtField;

        private string acctSvcrRefField;

        private CashBalanceAvailability2[] avlbtyField;

        private BankTransactionCodeStructure4 bkTxCdField;

        private bool comssnWvrIndField;

        private bool comssnWvrIndFieldSpecified;

        private MessageIdentification2 addtlInfIndField;

        private AmountAndCurrencyExchange3 amtDtlsField;

        private Charges4 chrgsField;

        private TechnicalInputChannel1Choice techInptChanlField;

        private TransactionInterest3 intrstField;

        private CardEntry2 cardTxField;

        private EntryDetails6[] ntryDtlsField;

        private string addtlNtryInfField;

        public string NtryRef
        {
            get => ntryRefField;
            set => ntryRefField = value;
        }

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

        public bool RvslInd
        {
            get => rvslIndField;
            set => rvslIndField = value;
        }

        [XmlIgnore()]
        public bool RvslIndSpecified
        {
            get => rvslIndFieldSpecified;
            set => rvslIndFieldSpecified = value;
        }

        public EntryStatus2Code Sts
        {
            get => stsField;
            set => stsField = value;
        }

        public DateAndDateTimeChoice BookgDt
        {
            get => bookgDtField;
            set => bookgDtField = value;
        }

        public DateAndDateTimeChoice ValDt
        {
            get => valDtField;
            set => valDtField = value;
        }

        public string AcctSvcrRef
        {
            get => acctSvcrRefField;
            set => acctSvcrRefField = value;
        }

        [XmlElement("Avlbty")]
        public CashBalanceAvailability2[] Avlbty
        {
            get => avlbtyField;
            set => avlbtyField = value;
        }

        public BankTransactionCodeStructure4 BkTxCd
        {
            get => bkTxCdField;
            set => bkTxCdField = value;
        }

        public bool ComssnWvrInd
        {
            get => comssnWvrIndField;
            set => comssnWvrIndField = value;
        }

        [XmlIgnore]
        public bool ComssnWvrIndSpecified
        {
            get => comssnWvrIndFieldSpecified;
            set => comssnWvrIndFieldSpecified = value;
        }

        public MessageIdentification2 AddtlInfInd
        {
            get => addtlInfIndField;
            set => addtlInfIndField = value;
        }

        public AmountAndCurrencyExchange3 AmtDtls
        {
            get => amtDtlsField;
            set => amtDtlsField = value;
        }

        public Charges4 Chrgs
        {
            get => chrgsField;
            set => chrgsField = value;
        }

        public TechnicalInputChannel1Choice TechInptChanl
        {
            get => techInptChanlField;
            set => techInptChanlField = value;
        }

        public TransactionInterest3 Intrst
        {
            get => intrstField;
            set => intrstField = value;
        }

        public CardEntry2 CardTx
        {
            get => cardTxField;
            set => cardTxField = value;
        }

        [XmlElement("NtryDtls")]
        public EntryDetails6[] NtryDtls
        {
            get => ntryDtlsField;
            set => ntryDtlsField = value;
        }

        public string AddtlNtryInf
        {
            get => addtlNtryInfField;
            set => addtlNtryInfField = value;
        }
    }

}
