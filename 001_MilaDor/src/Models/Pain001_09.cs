/*
 * Declares classes that XmlSerializer maps to and from a customer credit transfer initiation XML
 * document. The root Document holds one initiation made of a group header and repeated payment
 * instructions, and each instruction in turn holds repeated credit transfer transactions. Nested
 * types carry the parties, accounts, agents, amounts and remittance data of each level. Element
 * order follows the order in which the properties are declared, and how each member is written
 * depends on its serializer attributes.
 */
using System;
using System.Xml.Serialization;

// XML serialization model (xsd.exe style) of the pain.001.001.09 message in its Swiss form (pain.001.001.09.ch.03),
// with the members FibPain001_09 uses, in the schema's sequence order.
namespace MilaDor.pain001_009
{
    internal static class Ns
    {
        /// <summary>
        /// Every type in this file is bound to this namespace, root included, so all elements are
        /// written in one namespace; changing the string moves all of them.
        /// </summary>
        public const string Pain001 = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";
    }

    /// <summary>
    /// This is the only type marked XmlRoot, so it is the one to serialize. It produces a Document
    /// element whose single child CstmrCdtTrfInitn is left out when null.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Pain001), XmlRoot("Document", Namespace = Ns.Pain001, IsNullable = false)]
    public class Document
    {
        public CustomerCreditTransferInitiationV09_pain001_ch CstmrCdtTrfInitn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CustomerCreditTransferInitiationV09_pain001_ch
    {
        public GroupHeader85_pain001_ch GrpHdr { get; set; }
        /// <summary>
        /// XmlElement on an array writes each instruction as a sibling PmtInf element directly
        /// under the parent, with no wrapper; a null array writes none.
        /// </summary>
        [XmlElement("PmtInf")] public PaymentInstruction30_pain001_ch[] PmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class GroupHeader85_pain001_ch
    {
        public string MsgId { get; set; }
        public DateTime CreDtTm { get; set; }
        public string NbOfTxs { get; set; }
        public decimal CtrlSum { get; set; }
        /// <summary>
        /// CtrlSum is written only while this flag is true; left false, the element is omitted even
        /// if CtrlSum holds a value.
        /// </summary>
        [XmlIgnore] public bool CtrlSumSpecified { get; set; }
        public PartyIdentification135_pain001_ch InitgPty { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PartyIdentification135_pain001_ch
    {
        public string Nm { get; set; }
        public Contact4_pain001_ch CtctDtls { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class Contact4_pain001_ch
    {
        /// <summary>
        /// Each array entry becomes its own Othr element under CtctDtls.
        /// </summary>
        [XmlElement("Othr")] public OtherContact1_pain001_ch[] Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class OtherContact1_pain001_ch
    {
        public string ChanlTp { get; set; }
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PaymentInstruction30_pain001_ch
    {
        public string PmtInfId { get; set; }
        /// <summary>
        /// PmtMtd is a value-type enum with the single member TRF, so it is always written, as TRF,
        /// even if never assigned.
        /// </summary>
        public PaymentMethod3Code PmtMtd { get; set; }
        public bool BtchBookg { get; set; }
        /// <summary>
        /// BtchBookg appears only when this is set, so a false value and an absent element look
        /// alike unless the flag is true.
        /// </summary>
        [XmlIgnore] public bool BtchBookgSpecified { get; set; }
        public string NbOfTxs { get; set; }
        /// <summary>
        /// Unlike the group header's CtrlSum, this one has no Specified flag, so it is always
        /// written, as 0 when left unset.
        /// </summary>
        public decimal CtrlSum { get; set; }
        public PaymentTypeInformation26_pain001_ch PmtTpInf { get; set; }
        public DateAndDateTime2Choice ReqdExctnDt { get; set; }
        public PartyIdentification135_pain001_ch_2 Dbtr { get; set; }
        public CashAccount38_pain001_ch_2 DbtrAcct { get; set; }
        public BranchAndFinancialInstitutionIdentification6_pain001_ch_2 DbtrAgt { get; set; }
        [XmlElement("CdtTrfTxInf")] public CreditTransferTransaction34_pain001_ch[] CdtTrfTxInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public enum PaymentMethod3Code
    {
        TRF,
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PaymentTypeInformation26_pain001_ch
    {
        /// <summary>
        /// Once PmtTpInf is non-null, InstrPrty is always written, and its only possible value is
        /// NORM.
        /// </summary>
        public Priority2Code InstrPrty { get; set; }
        public LocalInstrument2Choice LclInstrm { get; set; }
        public CategoryPurpose1Choice_pain001_ch CtgyPurp { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public enum Priority2Code
    {
        NORM,
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class LocalInstrument2Choice
    {
        /// <summary>
        /// XmlChoiceIdentifier makes ItemElementName pick the element name. Because ItemChoiceType5
        /// has only Prtry, with value 0, its default already selects Prtry, so setting Item alone
        /// writes a Prtry element.
        /// </summary>
        [XmlElement("Prtry", typeof(string)), XmlChoiceIdentifier("ItemElementName")] public string Item { get; set; }
        [XmlIgnore] public ItemChoiceType5 ItemElementName { get; set; }
    }

    /// <summary>
    /// This enum exists only to drive the choice identifier and is excluded from generated schemas.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Pain001, IncludeInSchema = false)]
    public enum ItemChoiceType5
    {
        Prtry,
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CategoryPurpose1Choice_pain001_ch
    {
        [XmlElement("Cd")] public string Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class DateAndDateTime2Choice
    {
        /// <summary>
        /// Item must hold a DateTime, the only type mapped here. DataType "date" writes it as Dt
        /// with just the calendar date, and the time of day is dropped.
        /// </summary>
        [XmlElement("Dt", typeof(DateTime), DataType = "date")] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PartyIdentification135_pain001_ch_2
    {
        public string Nm { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CashAccount38_pain001_ch_2
    {
        public AccountIdentification4Choice_pain001_ch Id { get; set; }
        public CashAccountType2Choice Tp { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class AccountIdentification4Choice_pain001_ch
    {
        /// <summary>
        /// The runtime type of Item selects the element: a string is written as IBAN and a
        /// GenericAccountIdentification1_pain001_ch as Othr. An object of any other type makes
        /// serialization throw.
        /// </summary>
        [XmlElement("IBAN", typeof(string)), XmlElement("Othr", typeof(GenericAccountIdentification1_pain001_ch))]
        public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class GenericAccountIdentification1_pain001_ch
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CashAccountType2Choice
    {
        [XmlElement("Prtry", typeof(string)), XmlChoiceIdentifier("ItemElementName")] public string Item { get; set; }
        [XmlIgnore] public ItemChoiceType9 ItemElementName { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001, IncludeInSchema = false)]
    public enum ItemChoiceType9
    {
        Prtry,
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class BranchAndFinancialInstitutionIdentification6_pain001_ch_2
    {
        public FinancialInstitutionIdentification18_pain001_ch_2 FinInstnId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class FinancialInstitutionIdentification18_pain001_ch_2
    {
        public string BICFI { get; set; }
        /// <summary>
        /// Both agent variants use this same clearing member type, so a change here affects debtor
        /// and creditor agents alike.
        /// </summary>
        public ClearingSystemMemberIdentification2_pain001_ch ClrSysMmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class ClearingSystemMemberIdentification2_pain001_ch
    {
        public ClearingSystemIdentification2Choice_pain001_ch ClrSysId { get; set; }
        public string MmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class ClearingSystemIdentification2Choice_pain001_ch
    {
        [XmlElement("Cd")] public string Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CreditTransferTransaction34_pain001_ch
    {
        public PaymentIdentification6_pain001_ch PmtId { get; set; }
        /// <summary>
        /// The transaction-level PmtTpInf reuses the instruction-level type, with the same
        /// always-written InstrPrty.
        /// </summary>
        public PaymentTypeInformation26_pain001_ch PmtTpInf { get; set; }
        public AmountType4Choice Amt { get; set; }
        public BranchAndFinancialInstitutionIdentification6_pain001_ch_4 CdtrAgt { get; set; }
        public PartyIdentification135_pain001_ch_4 Cdtr { get; set; }
        public CashAccount38_pain001_ch_4 CdtrAcct { get; set; }
        public RemittanceInformation16_pain001_ch RmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PaymentIdentification6_pain001_ch
    {
        public string InstrId { get; set; }
        public string EndToEndId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class AmountType4Choice
    {
        /// <summary>
        /// The wrapper yields Amt containing an InstdAmt element; InstdAmt is the only type mapped,
        /// so Item must hold one.
        /// </summary>
        [XmlElement("InstdAmt", typeof(ActiveOrHistoricCurrencyAndAmount))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        /// <summary>
        /// Ccy becomes an attribute and Value the element text. For example, Ccy "CHF" and Value
        /// 100.50m give InstdAmt Ccy="CHF" with text 100.50, because the decimal keeps its own
        /// scale and is written with invariant formatting.
        /// </summary>
        [XmlAttribute] public string Ccy { get; set; }
        [XmlText] public decimal Value { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class BranchAndFinancialInstitutionIdentification6_pain001_ch_4
    {
        public FinancialInstitutionIdentification18_pain001_ch_4 FinInstnId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class FinancialInstitutionIdentification18_pain001_ch_4
    {
        public string BICFI { get; set; }
        public ClearingSystemMemberIdentification2_pain001_ch ClrSysMmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PartyIdentification135_pain001_ch_4
    {
        public string Nm { get; set; }
        public PostalAddress24_pain001_ch_3 PstlAdr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PostalAddress24_pain001_ch_3
    {
        public string StrtNm { get; set; }
        public string BldgNb { get; set; }
        public string PstCd { get; set; }
        public string TwnNm { get; set; }
        public string Ctry { get; set; }
        /// <summary>
        /// Each line becomes a separate AdrLine element, written after the structured address
        /// parts.
        /// </summary>
        [XmlElement("AdrLine")] public string[] AdrLine { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CashAccount38_pain001_ch_4
    {
        public AccountIdentification4Choice_pain001_ch Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class RemittanceInformation16_pain001_ch
    {
        /// <summary>
        /// Ustrd and Strd each repeat as sibling elements; all Ustrd entries are written before any
        /// Strd entry.
        /// </summary>
        [XmlElement("Ustrd")] public string[] Ustrd { get; set; }
        [XmlElement("Strd")] public StructuredRemittanceInformation16[] Strd { get; set; }
    }

    /// <summary>
    /// Strd is typed as this empty base. XmlInclude lets the serializer accept the derived type,
    /// which it writes with an xsi:type attribute naming it; without it, writing a derived instance
    /// throws.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Pain001), XmlInclude(typeof(StructuredRemittanceInformation16_pain001_ch))]
    public class StructuredRemittanceInformation16
    {
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class StructuredRemittanceInformation16_pain001_ch : StructuredRemittanceInformation16
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CreditorReferenceInformation2
    {
        public CreditorReferenceType2 Tp { get; set; }
        public string Ref { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CreditorReferenceType2
    {
        public CreditorReferenceType1Choice CdOrPrtry { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CreditorReferenceType1Choice
    {
        /// <summary>
        /// The two mapped types differ, so no choice identifier is needed: a DocumentType3Code
        /// value is written as Cd, and a string as Prtry.
        /// </summary>
        [XmlElement("Cd", typeof(DocumentType3Code)), XmlElement("Prtry", typeof(string))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public enum DocumentType3Code
    {
        /// <summary>
        /// SCOR is the only code this enum can write or read.
        /// </summary>
        SCOR,
    }
}
