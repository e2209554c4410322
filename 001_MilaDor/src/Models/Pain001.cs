/*
 * Maps a credit-transfer initiation document. A Document root holds one initiation with a group
 * header and payment-information blocks. Each block carries its debtor, debtor account and agent,
 * plus a list of transactions with amount, creditor agent, creditor, creditor account and
 * remittance data. XmlType names carry the schema's hyphenated type names so the C# classes can
 * use legal identifiers. Several enums hold a single member, which fixes those codes in every
 * message.
 */
using System;
using System.Xml.Serialization;

// XML serialization model (xsd.exe style) of the Swiss pain.001.001.03.ch.02 message (credit transfer
// initiation), with the members FibPain001 uses, in the schema's sequence order.
namespace MilaDor.Pain001
{
    internal static class Ns
    {
        public const string Pain001 = "http://www.six-interbank-clearing.com/de/pain.001.001.03.ch.02.xsd";
    }

    /// <summary>
    /// XmlRoot fixes the root element as Document in the message namespace, so renaming the C#
    /// class does not change the output.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Pain001), XmlRoot("Document", Namespace = Ns.Pain001, IsNullable = false)]
    public class Document
    {
        public CustomerCreditTransferInitiationV03CH CstmrCdtTrfInitn { get; set; }
    }

    [Serializable, XmlType("CustomerCreditTransferInitiationV03-CH", Namespace = Ns.Pain001)]
    public class CustomerCreditTransferInitiationV03CH
    {
        public GroupHeader32CH GrpHdr { get; set; }
        /// <summary>
        /// Arrays with XmlElement repeat the element directly under its parent; a null array writes
        /// no element.
        /// </summary>
        [XmlElement("PmtInf")] public PaymentInstructionInformation3CH[] PmtInf { get; set; }
    }

    [Serializable, XmlType("GroupHeader32-CH", Namespace = Ns.Pain001)]
    public class GroupHeader32CH
    {
        public string MsgId { get; set; }
        public DateTime CreDtTm { get; set; }
        /// <summary>
        /// NbOfTxs is a string, so the count is written exactly as assigned. Nothing here keeps it
        /// in step with the number of CdtTrfTxInf items.
        /// </summary>
        public string NbOfTxs { get; set; }
        /// <summary>
        /// CtrlSum is written only while CtrlSumSpecified is true, following the serializer's
        /// Specified-property convention. If the flag is left false, the header has no control sum
        /// even when CtrlSum is non-zero.
        /// </summary>
        public decimal CtrlSum { get; set; }
        [XmlIgnore] public bool CtrlSumSpecified { get; set; }
        public PartyIdentification32CH_NameAndId InitgPty { get; set; }
    }

    [Serializable, XmlType("PartyIdentification32-CH_NameAndId", Namespace = Ns.Pain001)]
    public class PartyIdentification32CH_NameAndId
    {
        public string Nm { get; set; }
        public ContactDetails2CH CtctDtls { get; set; }
    }

    [Serializable, XmlType("ContactDetails2-CH", Namespace = Ns.Pain001)]
    public class ContactDetails2CH
    {
        public string Nm { get; set; }
        public string Othr { get; set; }
    }

    [Serializable, XmlType("PaymentInstructionInformation3-CH", Namespace = Ns.Pain001)]
    public class PaymentInstructionInformation3CH
    {
        public string PmtInfId { get; set; }
        /// <summary>
        /// PaymentMethod3Code has only TRF, so every block is written as a transfer.
        /// </summary>
        public PaymentMethod3Code PmtMtd { get; set; }
        /// <summary>
        /// With BtchBookgSpecified false the element is omitted, so false and absent are distinct
        /// outputs.
        /// </summary>
        public bool BtchBookg { get; set; }
        [XmlIgnore] public bool BtchBookgSpecified { get; set; }
        public string NbOfTxs { get; set; }
        /// <summary>
        /// Unlike the header sum, this CtrlSum has no Specified flag, so it is always written, as 0
        /// when unassigned.
        /// </summary>
        public decimal CtrlSum { get; set; }
        public PaymentTypeInformation19CH PmtTpInf { get; set; }
        /// <summary>
        /// DataType "date" writes only the date part and drops the time of day.
        /// </summary>
        [XmlElement(DataType = "date")] public DateTime ReqdExctnDt { get; set; }
        public PartyIdentification32CH Dbtr { get; set; }
        public CashAccount16CH_IdTpCcy DbtrAcct { get; set; }
        public BranchAndFinancialInstitutionIdentification4CH_BicOrClrId DbtrAgt { get; set; }
        [XmlElement("CdtTrfTxInf")] public CreditTransferTransactionInformation10CH[] CdtTrfTxInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public enum PaymentMethod3Code
    {
        TRF,
    }

    [Serializable, XmlType("PaymentTypeInformation19-CH", Namespace = Ns.Pain001)]
    public class PaymentTypeInformation19CH
    {
        /// <summary>
        /// InstrPrty is a non-nullable enum with one member and no Specified flag, so any written
        /// PmtTpInf carries NORM.
        /// </summary>
        public Priority2Code InstrPrty { get; set; }
        public LocalInstrument2Choice LclInstrm { get; set; }
        public CategoryPurpose1CH_Code CtgyPurp { get; set; }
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
        /// The choice identifier can only be Prtry, the sole member of ItemChoiceType5, so the
        /// local instrument is always written as a proprietary string.
        /// </summary>
        [XmlElement("Prtry", typeof(string)), XmlChoiceIdentifier("ItemElementName")] public string Item { get; set; }
        [XmlIgnore] public ItemChoiceType5 ItemElementName { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001, IncludeInSchema = false)]
    public enum ItemChoiceType5
    {
        Prtry,
    }

    [Serializable, XmlType("CategoryPurpose1-CH_Code", Namespace = Ns.Pain001)]
    public class CategoryPurpose1CH_Code
    {
        public string Cd { get; set; }
    }

    [Serializable, XmlType("PartyIdentification32-CH", Namespace = Ns.Pain001)]
    public class PartyIdentification32CH
    {
        public string Nm { get; set; }
    }

    [Serializable, XmlType("CashAccount16-CH_IdTpCcy", Namespace = Ns.Pain001)]
    public class CashAccount16CH_IdTpCcy
    {
        public AccountIdentification4ChoiceCH Id { get; set; }
        public CashAccountType2 Tp { get; set; }
    }

    [Serializable, XmlType("AccountIdentification4Choice-CH", Namespace = Ns.Pain001)]
    public class AccountIdentification4ChoiceCH
    {
        /// <summary>
        /// Item's runtime type picks the element: a string writes IBAN and a
        /// GenericAccountIdentification1CH writes Othr. Any other type makes serialization throw.
        /// </summary>
        [XmlElement("IBAN", typeof(string)), XmlElement("Othr", typeof(GenericAccountIdentification1CH))]
        public object Item { get; set; }
    }

    [Serializable, XmlType("GenericAccountIdentification1-CH", Namespace = Ns.Pain001)]
    public class GenericAccountIdentification1CH
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class CashAccountType2
    {
        /// <summary>
        /// Only the Prtry element is mapped, so Item must be a string or null.
        /// </summary>
        [XmlElement("Prtry", typeof(string))] public object Item { get; set; }
    }

    [Serializable, XmlType("BranchAndFinancialInstitutionIdentification4-CH_BicOrClrId", Namespace = Ns.Pain001)]
    public class BranchAndFinancialInstitutionIdentification4CH_BicOrClrId
    {
        public FinancialInstitutionIdentification7CH_BicOrClrId FinInstnId { get; set; }
    }

    [Serializable, XmlType("FinancialInstitutionIdentification7-CH_BicOrClrId", Namespace = Ns.Pain001)]
    public class FinancialInstitutionIdentification7CH_BicOrClrId
    {
        /// <summary>
        /// BIC and ClrSysMmbId are separate elements, and each is written only when non-null.
        /// </summary>
        public string BIC { get; set; }
        public ClearingSystemMemberIdentification2 ClrSysMmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class ClearingSystemMemberIdentification2
    {
        public ClearingSystemIdentification2Choice ClrSysId { get; set; }
        public string MmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class ClearingSystemIdentification2Choice
    {
        [XmlElement("Cd")] public string Item { get; set; }
    }

    [Serializable, XmlType("CreditTransferTransactionInformation10-CH", Namespace = Ns.Pain001)]
    public class CreditTransferTransactionInformation10CH
    {
        public PaymentIdentification1 PmtId { get; set; }
        /// <summary>
        /// The transaction-level PmtTpInf reuses the block-level type, so it also writes NORM
        /// whenever set.
        /// </summary>
        public PaymentTypeInformation19CH PmtTpInf { get; set; }
        public AmountType3Choice Amt { get; set; }
        public BranchAndFinancialInstitutionIdentification4CH CdtrAgt { get; set; }
        public PartyIdentification32CH_Name Cdtr { get; set; }
        public CashAccount16CH_Id CdtrAcct { get; set; }
        public RemittanceInformation5CH RmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class PaymentIdentification1
    {
        public string InstrId { get; set; }
        public string EndToEndId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class AmountType3Choice
    {
        /// <summary>
        /// Only InstdAmt is mapped, so Item holds an ActiveOrHistoricCurrencyAndAmount and is
        /// written as that element.
        /// </summary>
        [XmlElement("InstdAmt", typeof(ActiveOrHistoricCurrencyAndAmount))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        [XmlAttribute] public string Ccy { get; set; }
        /// <summary>
        /// The decimal is written as invariant text that keeps the scale it holds: 100.5m writes
        /// 100.5 and 100.50m writes 100.50. Rounding to the currency's decimals is left to whoever
        /// assigns it.
        /// </summary>
        [XmlText] public decimal Value { get; set; }
    }

    [Serializable, XmlType("BranchAndFinancialInstitutionIdentification4-CH", Namespace = Ns.Pain001)]
    public class BranchAndFinancialInstitutionIdentification4CH
    {
        public FinancialInstitutionIdentification7CH FinInstnId { get; set; }
    }

    [Serializable, XmlType("FinancialInstitutionIdentification7-CH", Namespace = Ns.Pain001)]
    public class FinancialInstitutionIdentification7CH
    {
        public string BIC { get; set; }
        public ClearingSystemMemberIdentification2 ClrSysMmbId { get; set; }
    }

    [Serializable, XmlType("PartyIdentification32-CH_Name", Namespace = Ns.Pain001)]
    public class PartyIdentification32CH_Name
    {
        public string Nm { get; set; }
        /// <summary>
        /// The structured address fields and AdrLine are independent; null strings and a null array
        /// write nothing.
        /// </summary>
        public PostalAddress6CH PstlAdr { get; set; }
    }

    [Serializable, XmlType("PostalAddress6-CH", Namespace = Ns.Pain001)]
    public class PostalAddress6CH
    {
        public string StrtNm { get; set; }
        public string BldgNb { get; set; }
        public string PstCd { get; set; }
        public string TwnNm { get; set; }
        public string Ctry { get; set; }
        [XmlElement("AdrLine")] public string[] AdrLine { get; set; }
    }

    [Serializable, XmlType("CashAccount16-CH_Id", Namespace = Ns.Pain001)]
    public class CashAccount16CH_Id
    {
        public AccountIdentification4ChoiceCH Id { get; set; }
    }

    [Serializable, XmlType("RemittanceInformation5-CH", Namespace = Ns.Pain001)]
    public class RemittanceInformation5CH
    {
        /// <summary>
        /// Unlike in the camt models, Ustrd here is a single string and Strd a single block, so at
        /// most one of each is written per transaction.
        /// </summary>
        public string Ustrd { get; set; }
        public StructuredRemittanceInformation7 Strd { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public class StructuredRemittanceInformation7
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }
        [XmlElement("AddtlRmtInf")] public string[] AddtlRmtInf { get; set; }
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
        /// Item's type selects the element: a DocumentType3Code writes Cd, whose only value is
        /// SCOR, and a string writes Prtry.
        /// </summary>
        [XmlElement("Cd", typeof(DocumentType3Code)), XmlElement("Prtry", typeof(string))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain001)]
    public enum DocumentType3Code
    {
        SCOR,
    }
}
