/*
 * Declares classes that XmlSerializer writes as a direct debit initiation document. The root holds
 * a group header and repeated payment instructions, and each instruction names a creditor,
 * creditor account, creditor agent and scheme id, then lists its direct debit transactions. Each
 * transaction carries its own amount, debtor agent, debtor, debtor account and remittance data.
 * Some types are shared across roles: PartyIdentification32_CH_pain008 serves the initiating
 * party, the creditor and the debtor. Element order follows property declaration order.
 */
using System;
using System.Xml.Serialization;

// XML serialization model (xsd.exe style) of the Swiss direct debit message pain.008.001.02.ch.03 (CH-DD / LSV+),
// with the members FibPain008 uses, in the schema's sequence order.
namespace MilaDor.Pain008
{
    internal static class Ns
    {
        /// <summary>
        /// Every type here is bound to this namespace, which is also the namespace of the root
        /// element.
        /// </summary>
        public const string Pain008 = "http://www.six-interbank-clearing.com/de/pain.008.001.02.ch.03.xsd";
    }

    /// <summary>
    /// The class name differs from the element name, but XmlType and XmlRoot both give Document, so
    /// the root is written as Document.
    /// </summary>
    [Serializable, XmlType("Document", Namespace = Ns.Pain008), XmlRoot("Document", Namespace = Ns.Pain008, IsNullable = false)]
    public class Document_CH_pain008
    {
        public CustomerDirectDebitInitiationV02_CH_pain008 CstmrDrctDbtInitn { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class CustomerDirectDebitInitiationV02_CH_pain008
    {
        public GroupHeader39_CH_pain008 GrpHdr { get; set; }
        /// <summary>
        /// Each instruction is written as a sibling PmtInf element, with no wrapper.
        /// </summary>
        [XmlElement("PmtInf")] public PaymentInstructionInformation4_CH_pain008[] PmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class GroupHeader39_CH_pain008
    {
        public string MsgId { get; set; }
        public DateTime CreDtTm { get; set; }
        public string NbOfTxs { get; set; }
        public decimal CtrlSum { get; set; }
        /// <summary>
        /// The group header's CtrlSum is written only while this flag is true.
        /// </summary>
        [XmlIgnore] public bool CtrlSumSpecified { get; set; }
        public PartyIdentification32_CH_pain008 InitgPty { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PartyIdentification32_CH_pain008
    {
        public string Nm { get; set; }
        /// <summary>
        /// One party type serves the initiating party, the creditor and the debtor, so any member
        /// added here can appear in all three roles.
        /// </summary>
        public PostalAddress6_CH_pain008 PstlAdr { get; set; }
        public Party6Choice_CH_pain008 Id { get; set; }
        public ContactDetails2_CH_pain008 CtctDtls { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PostalAddress6_CH_pain008
    {
        public string Ctry { get; set; }
        /// <summary>
        /// The address holds only a country and free address lines, each written as its own AdrLine
        /// element.
        /// </summary>
        [XmlElement("AdrLine")] public string[] AdrLine { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class Party6Choice_CH_pain008
    {
        /// <summary>
        /// OrgId is the only mapping, so Item must be null or an
        /// OrganisationIdentification4_CH_pain008.
        /// </summary>
        [XmlElement("OrgId", typeof(OrganisationIdentification4_CH_pain008))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class OrganisationIdentification4_CH_pain008
    {
        public GenericOrganisationIdentification1_CH_pain008 Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class GenericOrganisationIdentification1_CH_pain008
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class ContactDetails2_CH_pain008
    {
        public string Nm { get; set; }
        /// <summary>
        /// Othr is a plain string here, not a nested structure.
        /// </summary>
        public string Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PaymentInstructionInformation4_CH_pain008
    {
        public string PmtInfId { get; set; }
        /// <summary>
        /// PmtMtd is a value type with the single member DD, so it is always written as DD.
        /// </summary>
        public PaymentMethod2Code PmtMtd { get; set; }
        public PaymentTypeInformation20_CH_pain008 PmtTpInf { get; set; }
        /// <summary>
        /// The field is a non-nullable DateTime with DataType "date", so it is always written
        /// without time of day, and an unset value comes out as DateTime's minimum date.
        /// </summary>
        [XmlElement(DataType = "date")] public DateTime ReqdColltnDt { get; set; }
        public PartyIdentification32_CH_pain008 Cdtr { get; set; }
        public CashAccount16_CH_pain008 CdtrAcct { get; set; }
        /// <summary>
        /// CdtrAgt and each transaction's DbtrAgt share this type.
        /// </summary>
        public BranchAndFinancialInstitutionIdentification4_CH_pain008 CdtrAgt { get; set; }
        public PartyIdentification32_CH_pain008_4 CdtrSchmeId { get; set; }
        [XmlElement("DrctDbtTxInf")] public DirectDebitTransactionInformation9_CH_pain008[] DrctDbtTxInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public enum PaymentMethod2Code
    {
        DD,
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PaymentTypeInformation20_CH_pain008
    {
        public ServiceLevel8Choice SvcLvl { get; set; }
        /// <summary>
        /// This type is declared in this namespace, separate from the pain.001 type of the same
        /// name, and maps a plain Prtry string with no choice identifier.
        /// </summary>
        public LocalInstrument2Choice LclInstrm { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class ServiceLevel8Choice
    {
        [XmlElement("Prtry")] public string Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class LocalInstrument2Choice
    {
        [XmlElement("Prtry")] public string Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class CashAccount16_CH_pain008
    {
        public AccountIdentification4Choice Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class AccountIdentification4Choice
    {
        /// <summary>
        /// A string Item is written as IBAN and a GenericAccountIdentification1_CH_pain008 as Othr.
        /// Any other type makes serialization throw.
        /// </summary>
        [XmlElement("IBAN", typeof(string)), XmlElement("Othr", typeof(GenericAccountIdentification1_CH_pain008))]
        public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class GenericAccountIdentification1_CH_pain008
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class BranchAndFinancialInstitutionIdentification4_CH_pain008
    {
        public FinancialInstitutionIdentification7_CH_pain008 FinInstnId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class FinancialInstitutionIdentification7_CH_pain008
    {
        public ClearingSystemMemberIdentification2 ClrSysMmbId { get; set; }
        /// <summary>
        /// ClrSysMmbId and Othr are each omitted when null, so an agent can be identified by either
        /// one or by both.
        /// </summary>
        public GenericFinancialIdentification1 Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class ClearingSystemMemberIdentification2
    {
        /// <summary>
        /// Only MmbId is mapped, so no ClrSysId element can be written.
        /// </summary>
        public string MmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class GenericFinancialIdentification1
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PartyIdentification32_CH_pain008_4
    {
        public Party6Choice_CH_pain008_3 Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class Party6Choice_CH_pain008_3
    {
        /// <summary>
        /// Only PrvtId is mapped here, the reverse of Party6Choice_CH_pain008, which maps only
        /// OrgId.
        /// </summary>
        [XmlElement("PrvtId", typeof(PersonIdentification5_CH_pain008_2))] public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PersonIdentification5_CH_pain008_2
    {
        public GenericPersonIdentification1_CH_pain008 Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class GenericPersonIdentification1_CH_pain008
    {
        public string Id { get; set; }
        public PersonIdentificationSchemeName1Choice_CH_pain008 SchmeNm { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PersonIdentificationSchemeName1Choice_CH_pain008
    {
        /// <summary>
        /// ItemChoiceType1 has only Prtry, whose value is 0, so the default choice already writes
        /// Item as Prtry.
        /// </summary>
        [XmlElement("Prtry", typeof(string)), XmlChoiceIdentifier("ItemElementName")] public string Item { get; set; }
        [XmlIgnore] public ItemChoiceType1 ItemElementName { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008, IncludeInSchema = false)]
    public enum ItemChoiceType1
    {
        Prtry,
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class DirectDebitTransactionInformation9_CH_pain008
    {
        public PaymentIdentification1_CH_pain008 PmtId { get; set; }
        /// <summary>
        /// InstdAmt sits directly on the transaction rather than inside an amount choice.
        /// </summary>
        public ActiveOrHistoricCurrencyAndAmount InstdAmt { get; set; }
        public BranchAndFinancialInstitutionIdentification4_CH_pain008 DbtrAgt { get; set; }
        public PartyIdentification32_CH_pain008 Dbtr { get; set; }
        public CashAccount16_CH_pain008 DbtrAcct { get; set; }
        public RemittanceInformation5_CH_pain008 RmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class PaymentIdentification1_CH_pain008
    {
        public string InstrId { get; set; }
        public string EndToEndId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        /// <summary>
        /// Ccy is written as an attribute and Value as element text, in the decimal's own scale;
        /// for example, 25.00m is written as 25.00.
        /// </summary>
        [XmlAttribute] public string Ccy { get; set; }
        [XmlText] public decimal Value { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class RemittanceInformation5_CH_pain008
    {
        /// <summary>
        /// Ustrd and Strd are single values, not arrays, so a transaction carries at most one of
        /// each.
        /// </summary>
        public string Ustrd { get; set; }
        public StructuredRemittanceInformation7_CH_pain008 Strd { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class StructuredRemittanceInformation7_CH_pain008
    {
        public CreditorReferenceInformation2_CH_pain008 CdtrRefInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class CreditorReferenceInformation2_CH_pain008
    {
        public CreditorReferenceType2 Tp { get; set; }
        public string Ref { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class CreditorReferenceType2
    {
        public CreditorReferenceType1Choice CdOrPrtry { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain008)]
    public class CreditorReferenceType1Choice
    {
        /// <summary>
        /// Only a Prtry string is mapped, so no coded reference type can be written.
        /// </summary>
        [XmlElement("Prtry")] public string Item { get; set; }
    }
}
