/*
 * Maps a camt.054.001.08 notification onto XmlSerializer objects with the same nesting as the 04
 * model: Document, header, account notifications, entries, entry details and transactions. The
 * types have their own C# namespace and the 08 URN, so they reuse the 04 class names without
 * clashing and read only documents of this version. The visible structural change is that related
 * parties come wrapped in Party40Choice.
 */
using System;
using System.Xml.Serialization;

// XML serialization model (xsd.exe style) of the bank-to-customer debit/credit notification camt.054.001.08, with
// the members DebCamt054_08 reads, in the schema's sequence order; elements it does not read are skipped on reading.
namespace MilaDor.Camt054_08
{
    internal static class Ns
    {
        public const string Camt054 = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.08";
    }

    /// <summary>
    /// A root Document element in another namespace, such as the 04 URN, is rejected with an
    /// InvalidOperationException rather than read partially.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Camt054), XmlRoot("Document", Namespace = Ns.Camt054, IsNullable = false)]
    public class Document
    {
        public BankToCustomerDebitCreditNotificationV08 BkToCstmrDbtCdtNtfctn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class BankToCustomerDebitCreditNotificationV08
    {
        public GroupHeader81 GrpHdr { get; set; }
        /// <summary>
        /// Each Ntfctn element becomes one array item. If there are none, the array is null, so
        /// loops over it need a null check.
        /// </summary>
        [XmlElement("Ntfctn")] public AccountNotification17[] Ntfctn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class GroupHeader81
    {
        public string MsgId { get; set; }
        /// <summary>
        /// MsgPgntn and AddtlInf are optional references that stay null when absent.
        /// </summary>
        public Pagination MsgPgntn { get; set; }
        public string AddtlInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class Pagination
    {
        public string PgNb { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AccountNotification17
    {
        public string Id { get; set; }
        public DateTime CreDtTm { get; set; }
        public CashAccount39 Acct { get; set; }
        [XmlElement("Ntry")] public ReportEntry10[] Ntry { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class CashAccount39
    {
        public AccountIdentification4Choice Id { get; set; }
        public PartyIdentification135 Ownr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class CashAccount38
    {
        public AccountIdentification4Choice Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class AccountIdentification4Choice
    {
        /// <summary>
        /// Two element names share one object property. The serializer writes IBAN for a string and
        /// Othr for a GenericAccountIdentification1, and throws if Item holds any other type.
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
    public class PartyIdentification135
    {
        public string Nm { get; set; }
        public PostalAddress24 PstlAdr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class PostalAddress24
    {
        public string StrtNm { get; set; }
        public string BldgNb { get; set; }
        public string PstCd { get; set; }
        public string TwnNm { get; set; }
        public string Ctry { get; set; }
        [XmlElement("AdrLine")] public string[] AdrLine { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class ReportEntry10
    {
        public string NtryRef { get; set; }
        public CreditDebitCode CdtDbtInd { get; set; }
        /// <summary>
        /// BookgDt and ValDt are separate objects; each is either null or holds one date choice.
        /// </summary>
        public DateAndDateTime2Choice BookgDt { get; set; }
        public DateAndDateTime2Choice ValDt { get; set; }
        public BankTransactionCodeStructure4 BkTxCd { get; set; }
        [XmlElement("NtryDtls")] public EntryDetails9[] NtryDtls { get; set; }
    }

    /// <summary>
    /// Any indicator text other than these two member names makes deserialization fail.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public enum CreditDebitCode
    {
        CRDT,
        DBIT,
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class DateAndDateTime2Choice
    {
        /// <summary>
        /// On reading, ItemElementName is set to Dt or DtTm, and for Dt the time part of Item is
        /// midnight. When writing, the pair must agree, since the identifier alone picks the
        /// element name.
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
    public class EntryDetails9
    {
        /// <summary>
        /// One entry detail can list several transactions; each TxDtls becomes an array item in
        /// document order.
        /// </summary>
        [XmlElement("TxDtls")] public EntryTransaction10[] TxDtls { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class EntryTransaction10
    {
        public TransactionReferences6 Refs { get; set; }
        /// <summary>
        /// Amt is a reference, so a transaction without Amt has null here rather than a zero
        /// amount.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount Amt { get; set; }
        public AmountAndCurrencyExchange3 AmtDtls { get; set; }
        public BankTransactionCodeStructure4 BkTxCd { get; set; }
        public TransactionParties6 RltdPties { get; set; }
        public RemittanceInformation16 RmtInf { get; set; }
        public TransactionDates3 RltdDts { get; set; }
        public TaxInformation8 Tax { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class TransactionReferences6
    {
        public string AcctSvcrRef { get; set; }
        public string InstrId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        [XmlAttribute] public string Ccy { get; set; }
        /// <summary>
        /// Decimal text is parsed with the invariant format, so a comma separator such as 12,50
        /// fails to parse.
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
    public class TransactionParties6
    {
        /// <summary>
        /// Unlike in version 04, Dbtr and UltmtDbtr are Party40Choice wrappers, so the party sits
        /// one level deeper in Item.
        /// </summary>
        public Party40Choice Dbtr { get; set; }
        /// <summary>
        /// The debtor account uses CashAccount38, which maps only the identification choice,
        /// whereas CashAccount39 for the notified account also maps the owner.
        /// </summary>
        public CashAccount38 DbtrAcct { get; set; }
        public Party40Choice UltmtDbtr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class Party40Choice
    {
        /// <summary>
        /// Only Pty is mapped, so Item is either null or a PartyIdentification135; a type check
        /// before use also covers the null case.
        /// </summary>
        [XmlElement("Pty", typeof(PartyIdentification135))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class RemittanceInformation16
    {
        [XmlElement("Ustrd")] public string[] Ustrd { get; set; }
        /// <summary>
        /// Each Strd block holds an optional creditor reference and any number of additional
        /// remittance lines.
        /// </summary>
        [XmlElement("Strd")] public StructuredRemittanceInformation16[] Strd { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class StructuredRemittanceInformation16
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
    public class TransactionDates3
    {
        /// <summary>
        /// An absent acceptance time leaves DateTime.MinValue.
        /// </summary>
        public DateTime AccptncDtTm { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Camt054)]
    public class TaxInformation8
    {
        public ActiveOrHistoricCurrencyAndAmount TtlTaxAmt { get; set; }
    }
}
