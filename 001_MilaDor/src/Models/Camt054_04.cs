/*
 * Maps a camt.054.001.04 notification onto objects for XmlSerializer. The root Document holds a
 * header and account notifications; each notification holds entries, each entry holds details, and
 * each detail holds transactions carrying amount, parties, remittance text, dates and tax. Every
 * type uses the version's namespace URN, so only documents declaring exactly that namespace
 * deserialize. Repeated elements map to arrays without wrapper elements.
 */
using System;
using System.Xml.Serialization;

// XML serialization model (xsd.exe style) of the bank-to-customer debit/credit notification camt.054.001.04, with
// the members DebCamt054_04 reads, in the schema's sequence order; elements it does not read are skipped on reading.
namespace MilaDor.camt054_04
{
    /// <summary>
    /// Keeping the URN in one constant puts all types of this file in the same XML namespace.
    /// </summary>
    internal static class Ns
    {
        public const string Camt054 = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.04";
    }

    /// <summary>
    /// IsNullable = false means the root is never written with xsi:nil. A root Document element in
    /// another namespace fails to deserialize with an InvalidOperationException.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Camt054), XmlRoot("Document", Namespace = Ns.Camt054, IsNullable = false)]
    public class Document
    {
        public BankToCustomerDebitCreditNotificationV04 BkToCstmrDbtCdtNtfctn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class BankToCustomerDebitCreditNotificationV04
    {
        public GroupHeader58 GrpHdr { get; set; }
        /// <summary>
        /// XmlElement on the array makes each Ntfctn a direct child. When none is present, the
        /// array stays null rather than empty.
        /// </summary>
        [XmlElement("Ntfctn")] public AccountNotification7[] Ntfctn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class GroupHeader58
    {
        public string MsgId { get; set; }
        public Pagination MsgPgntn { get; set; }
        public string AddtlInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class Pagination
    {
        public string PgNb { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AccountNotification7
    {
        public string Id { get; set; }
        /// <summary>
        /// CreDtTm is a non-nullable DateTime, so if the element is absent it stays
        /// DateTime.MinValue.
        /// </summary>
        public DateTime CreDtTm { get; set; }
        public CashAccount25 Acct { get; set; }
        [XmlElement("Ntry")] public ReportEntry4[] Ntry { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class CashAccount25
    {
        public AccountIdentification4Choice Id { get; set; }
        public PartyIdentification43 Ownr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class CashAccount24
    {
        public AccountIdentification4Choice Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AccountIdentification4Choice
    {
        /// <summary>
        /// The runtime type chooses the element: a string is IBAN and a
        /// GenericAccountIdentification1 is Othr. Reading sets Item to one of these two types or
        /// leaves it null, so callers test its type before casting.
        /// </summary>
        [XmlElement("IBAN", typeof(string)), XmlElement("Othr", typeof(GenericAccountIdentification1))]
        public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class GenericAccountIdentification1
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class PartyIdentification43
    {
        public string Nm { get; set; }
        public PostalAddress6 PstlAdr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class PostalAddress6
    {
        public string StrtNm { get; set; }
        public string BldgNb { get; set; }
        public string PstCd { get; set; }
        public string TwnNm { get; set; }
        public string Ctry { get; set; }
        /// <summary>
        /// Address lines repeat without a wrapper. The structured fields and AdrLine are
        /// independent, and each stays null when its element is absent.
        /// </summary>
        [XmlElement("AdrLine")] public string[] AdrLine { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class ReportEntry4
    {
        public string NtryRef { get; set; }
        /// <summary>
        /// The enum is read by member name. A value other than CRDT or DBIT throws, and an absent
        /// indicator leaves the default CRDT.
        /// </summary>
        public CreditDebitCode CdtDbtInd { get; set; }
        public DateAndDateTimeChoice BookgDt { get; set; }
        public DateAndDateTimeChoice ValDt { get; set; }
        public BankTransactionCodeStructure4 BkTxCd { get; set; }
        [XmlElement("NtryDtls")] public EntryDetails3[] NtryDtls { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public enum CreditDebitCode
    {
        CRDT,
        DBIT,
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class DateAndDateTimeChoice
    {
        /// <summary>
        /// ItemElementName records which element was read, so code can tell a bare date, whose time
        /// is midnight, from a full timestamp.
        /// </summary>
        [XmlElement("Dt", typeof(DateTime), DataType = "date"), XmlElement("DtTm", typeof(DateTime)), XmlChoiceIdentifier("ItemElementName")]
        public DateTime Item { get; set; }
        [XmlIgnore] public ItemChoiceType ItemElementName { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054, IncludeInSchema = false)]
    public enum ItemChoiceType
    {
        Dt,
        DtTm,
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class BankTransactionCodeStructure4
    {
        /// <summary>
        /// The code chain of Domn, Fmly, Cd and SubFmlyCd is nested, so each level can be null when
        /// its element is absent.
        /// </summary>
        public BankTransactionCodeStructure5 Domn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class BankTransactionCodeStructure5
    {
        public BankTransactionCodeStructure6 Fmly { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class BankTransactionCodeStructure6
    {
        public string Cd { get; set; }
        public string SubFmlyCd { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class EntryDetails3
    {
        [XmlElement("TxDtls")] public EntryTransaction4[] TxDtls { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class EntryTransaction4
    {
        public TransactionReferences3 Refs { get; set; }
        /// <summary>
        /// AmtDtls holds up to four single amounts plus a repeated proprietary amount. Each is a
        /// separate Ccy and Value pair that the model does not tie to Amt's currency.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }
        public AmountAndCurrencyExchange3 AmtDtls { get; set; }
        public BankTransactionCodeStructure4 BkTxCd { get; set; }
        public TransactionParties3 RltdPties { get; set; }
        public RemittanceInformation7 RmtInf { get; set; }
        public TransactionDates2 RltdDts { get; set; }
        public TaxInformation3 Tax { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class TransactionReferences3
    {
        public string AcctSvcrRef { get; set; }
        public string InstrId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        [XmlAttribute] public string Ccy { get; set; }
        /// <summary>
        /// Value is the element text parsed as a decimal in invariant format, for example 1250.40
        /// with Ccy CHF. Text that is not a valid decimal makes deserialization throw.
        /// </summary>
        [XmlText] public decimal Value { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AmountAndCurrencyExchange3
    {
        public AmountAndCurrencyExchangeDetails3 InstdAmt { get; set; }
        public AmountAndCurrencyExchangeDetails3 TxAmt { get; set; }
        public AmountAndCurrencyExchangeDetails3 CntrValAmt { get; set; }
        public AmountAndCurrencyExchangeDetails3 AnncdPstngAmt { get; set; }
        [XmlElement("PrtryAmt")] public AmountAndCurrencyExchangeDetails4[] PrtryAmt { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AmountAndCurrencyExchangeDetails3
    {
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AmountAndCurrencyExchangeDetails4
    {
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class TransactionParties3
    {
        /// <summary>
        /// Dbtr and UltmtDbtr use the same party type as the account owner, PartyIdentification43,
        /// so name and address are read the same way for all three.
        /// </summary>
        public PartyIdentification43 Dbtr { get; set; }
        public CashAccount24 DbtrAcct { get; set; }
        public PartyIdentification43 UltmtDbtr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class RemittanceInformation7
    {
        /// <summary>
        /// Both members are arrays, so a transaction can carry several unstructured lines and
        /// several structured blocks; each array is null when absent.
        /// </summary>
        [XmlElement("Ustrd")] public string[] Ustrd { get; set; }
        [XmlElement("Strd")] public StructuredRemittanceInformation9[] Strd { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class StructuredRemittanceInformation9
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }
        [XmlElement("AddtlRmtInf")] public string[] AddtlRmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class CreditorReferenceInformation2
    {
        public string Ref { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class TransactionDates2
    {
        /// <summary>
        /// An absent AccptncDtTm leaves DateTime.MinValue, which is indistinguishable from an
        /// explicit minimum date.
        /// </summary>
        public DateTime AccptncDtTm { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class TaxInformation3
    {
        public ActiveOrHistoricCurrencyAndAmount TtlTaxAmt { get; set; }
    }
}
