/*
 * Declares classes that XmlSerializer fills when it reads a customer payment status report. The
 * report is read in three levels: a group header plus the original group's status, then per
 * original payment instruction, then per transaction, and each level can carry repeated status
 * reasons. Several choice members are typed object or use a choice identifier, so callers must
 * check runtime types or the identifier to learn which element was present.
 */
using System;
using System.Xml.Serialization;

// XML serialization model (xsd.exe style) of the Swiss payment status report pain.002.001.03.ch.02, with the
// members FibPain002 reads, in the schema's sequence order; elements it does not read are skipped on reading.
namespace MilaDor.Pain002
{
    internal static class Ns
    {
        /// <summary>
        /// All types below are bound to this one namespace, so a document in any other namespace
        /// will not match the Document root.
        /// </summary>
        public const string Pain002 = "http://www.six-interbank-clearing.com/de/pain.002.001.03.ch.02.xsd";
    }

    [Serializable, XmlType(Namespace = Ns.Pain002), XmlRoot("Document", Namespace = Ns.Pain002, IsNullable = false)]
    public class Document
    {
        public CustomerPaymentStatusReportV03CH CstmrPmtStsRpt { get; set; }
    }

    /// <summary>
    /// The XmlType name only sets the XML type name used in schemas and xsi:type. Element names
    /// still come from the property names.
    /// </summary>
    [Serializable, XmlType("CustomerPaymentStatusReportV03-CH", Namespace = Ns.Pain002)]
    public class CustomerPaymentStatusReportV03CH
    {
        public GroupHeader36CH GrpHdr { get; set; }
        public OriginalGroupInformation20CH OrgnlGrpInfAndSts { get; set; }
        /// <summary>
        /// Holds one entry per OrgnlPmtInfAndSts element and stays null when the report has none.
        /// </summary>
        [XmlElement("OrgnlPmtInfAndSts")] public OriginalPaymentInformation1CH[] OrgnlPmtInfAndSts { get; set; }
    }

    [Serializable, XmlType("GroupHeader36-CH", Namespace = Ns.Pain002)]
    public class GroupHeader36CH
    {
        public string MsgId { get; set; }
        public DateTime CreDtTm { get; set; }
        public PartyIdentification32CH_NameAndId InitgPty { get; set; }
        public BranchAndFinancialInstitutionIdentification4 DbtrAgt { get; set; }
    }

    [Serializable, XmlType("PartyIdentification32-CH_NameAndId", Namespace = Ns.Pain002)]
    public class PartyIdentification32CH_NameAndId
    {
        public string Nm { get; set; }
        public Party6ChoiceCH Id { get; set; }
    }

    [Serializable, XmlType("Party6Choice-CH", Namespace = Ns.Pain002)]
    public class Party6ChoiceCH
    {
        /// <summary>
        /// Only OrgId is mapped here, so after reading, Item is either null or an
        /// OrganisationIdentification4CH.
        /// </summary>
        [XmlElement("OrgId", typeof(OrganisationIdentification4CH))] public object Item { get; set; }
    }

    [Serializable, XmlType("OrganisationIdentification4-CH", Namespace = Ns.Pain002)]
    public class OrganisationIdentification4CH
    {
        public string BICOrBEI { get; set; }
        public GenericOrganisationIdentification1 Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class GenericOrganisationIdentification1
    {
        public string Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class BranchAndFinancialInstitutionIdentification4
    {
        public FinancialInstitutionIdentification7 FinInstnId { get; set; }
        public BranchData2 BrnchId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class FinancialInstitutionIdentification7
    {
        public string BIC { get; set; }
        public ClearingSystemMemberIdentification2 ClrSysMmbId { get; set; }
        public string Nm { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class ClearingSystemMemberIdentification2
    {
        public ClearingSystemIdentification2Choice ClrSysId { get; set; }
        public string MmbId { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class ClearingSystemIdentification2Choice
    {
        /// <summary>
        /// Cd and Prtry are both strings, so the type cannot tell them apart. On reading,
        /// ItemElementName records which one appeared.
        /// </summary>
        [XmlElement("Cd", typeof(string)), XmlElement("Prtry", typeof(string)), XmlChoiceIdentifier("ItemElementName")]
        public string Item { get; set; }
        [XmlIgnore] public ItemChoiceType ItemElementName { get; set; }
    }

    /// <summary>
    /// This single enum serves as the choice identifier for both
    /// ClearingSystemIdentification2Choice and StatusReason6Choice. Its default value is Cd.
    /// </summary>
    [Serializable, XmlType(Namespace = Ns.Pain002, IncludeInSchema = false)]
    public enum ItemChoiceType
    {
        Cd,
        Prtry,
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class BranchData2
    {
        public string Id { get; set; }
        public string Nm { get; set; }
    }

    [Serializable, XmlType("OriginalGroupInformation20-CH", Namespace = Ns.Pain002)]
    public class OriginalGroupInformation20CH
    {
        public string OrgnlMsgId { get; set; }
        public string OrgnlMsgNmId { get; set; }
        /// <summary>
        /// GrpSts is a non-nullable enum, so a report without it reads as ACTC, the first member. A
        /// code missing from TransactionGroupStatus3Code makes deserialization throw.
        /// </summary>
        public TransactionGroupStatus3Code GrpSts { get; set; }
        [XmlElement("StsRsnInf")] public StatusReasonInformation8CH[] StsRsnInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public enum TransactionGroupStatus3Code
    {
        ACTC,
        RCVD,
        PART,
        RJCT,
        PDNG,
        ACCP,
        ACSP,
        ACSC,
        ACWC,
    }

    [Serializable, XmlType("StatusReasonInformation8-CH", Namespace = Ns.Pain002)]
    public class StatusReasonInformation8CH
    {
        public StatusReason6Choice Rsn { get; set; }
        /// <summary>
        /// Each AddtlInf element becomes one string; the array is null when there are none.
        /// </summary>
        [XmlElement("AddtlInf")] public string[] AddtlInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class StatusReason6Choice
    {
        [XmlElement("Cd", typeof(string)), XmlElement("Prtry", typeof(string)), XmlChoiceIdentifier("ItemElementName")]
        public string Item { get; set; }
        [XmlIgnore] public ItemChoiceType ItemElementName { get; set; }
    }

    [Serializable, XmlType("OriginalPaymentInformation1-CH", Namespace = Ns.Pain002)]
    public class OriginalPaymentInformation1CH
    {
        public string OrgnlPmtInfId { get; set; }
        /// <summary>
        /// The same rules as GrpSts apply: an absent element yields ACTC.
        /// </summary>
        public TransactionGroupStatus3Code PmtInfSts { get; set; }
        [XmlElement("StsRsnInf")] public StatusReasonInformation8CH[] StsRsnInf { get; set; }
        [XmlElement("TxInfAndSts")] public PaymentTransactionInformation25CH[] TxInfAndSts { get; set; }
    }

    [Serializable, XmlType("PaymentTransactionInformation25-CH", Namespace = Ns.Pain002)]
    public class PaymentTransactionInformation25CH
    {
        public string StsId { get; set; }
        public string OrgnlInstrId { get; set; }
        public string OrgnlEndToEndId { get; set; }
        /// <summary>
        /// TransactionIndividualStatus3Code has no RCVD or PART, so either code in TxSts makes
        /// reading fail, while an absent TxSts reads as ACTC.
        /// </summary>
        public TransactionIndividualStatus3Code TxSts { get; set; }
        [XmlElement("StsRsnInf")] public StatusReasonInformation8CH[] StsRsnInf { get; set; }
        /// <summary>
        /// Only CdtrSchmeId and RmtInf are mapped; other children of OrgnlTxRef are skipped.
        /// </summary>
        public OriginalTransactionReference13 OrgnlTxRef { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public enum TransactionIndividualStatus3Code
    {
        ACTC,
        RJCT,
        PDNG,
        ACCP,
        ACSP,
        ACSC,
        ACWC,
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class OriginalTransactionReference13
    {
        public PartyIdentification32 CdtrSchmeId { get; set; }
        public RemittanceInformation5 RmtInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class RemittanceInformation5
    {
        [XmlElement("Strd")] public StructuredRemittanceInformation7[] Strd { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class StructuredRemittanceInformation7
    {
        public CreditorReferenceInformation2 CdtrRefInf { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class CreditorReferenceInformation2
    {
        /// <summary>
        /// Ref is the only member, so any reference type given alongside it is skipped.
        /// </summary>
        public string Ref { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class PartyIdentification32
    {
        public Party6Choice Id { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class Party6Choice
    {
        /// <summary>
        /// Item becomes an OrganisationIdentification4 for OrgId or a PersonIdentification5 for
        /// PrvtId, so a type test on Item tells the two apart.
        /// </summary>
        [XmlElement("OrgId", typeof(OrganisationIdentification4)), XmlElement("PrvtId", typeof(PersonIdentification5))]
        public object Item { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class OrganisationIdentification4
    {
        public string BICOrBEI { get; set; }
        /// <summary>
        /// Unlike OrganisationIdentification4CH, which takes a single Othr, this type collects
        /// every repeated Othr element.
        /// </summary>
        [XmlElement("Othr")] public GenericOrganisationIdentification1[] Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class PersonIdentification5
    {
        [XmlElement("Othr")] public GenericPersonIdentification1[] Othr { get; set; }
    }

    [Serializable, XmlType(Namespace = Ns.Pain002)]
    public class GenericPersonIdentification1
    {
        public string Id { get; set; }
    }
}
