// XmlSerializer classes of the yellowbill invoice 2.0 (ybInvoiceType) in the style xsd.exe generates:
// the element names, order and types of the public schema, with the elements this library fills and
// the schema's required elements (enumerations default to their first value, as in xsd.exe's output).
using System;
using System.Xml.Serialization;

namespace Dialog.Business.ERechnung.Generated
{
    [Serializable]
    [XmlType(AnonymousType = true)]
    [XmlRoot(Namespace = "", IsNullable = false)]
    public partial class Envelope
    {
        /// <summary>
        /// Without Order attributes, XmlSerializer writes Header before Body, following declaration
        /// order.
        /// </summary>
        public HeaderType Header { get; set; }

        public ybInvoiceType Body { get; set; }

        /// <summary>
        /// Serialized as an attribute of Envelope; a null type is left out.
        /// </summary>
        [XmlAttribute]
        public string type { get; set; }
    }

    [Serializable]
    public partial class HeaderType
    {
        /// <summary>
        /// A null string member such as From is left out rather than written as an empty element.
        /// </summary>
        public string From { get; set; }

        public HeaderTypeTo To { get; set; }

        public HeaderTypeUseCase UseCase { get; set; }

        public HeaderTypeSessionID SessionID { get; set; }

        /// <summary>
        /// Value-type members such as Version and Status are always written, as 0 when never set.
        /// </summary>
        public decimal Version { get; set; }

        public short Status { get; set; }

        public string SoftwareName { get; set; }

        public string SoftwareVersion { get; set; }
    }

    /// <summary>
    /// Each of these one-member enums has a single value, so an unset field still serializes that
    /// value.
    /// </summary>
    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum HeaderTypeTo { IPECeBILLServer }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum HeaderTypeUseCase { CreateybInvoice }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum HeaderTypeSessionID
    {
        /// <summary>
        /// XmlEnum writes Item1 as the text 1, a value no C# identifier can take.
        /// </summary>
        [XmlEnum("1")]
        Item1
    }

    [Serializable]
    public partial class ybInvoiceType
    {
        /// <summary>
        /// A null DeliveryInfo, Bill or Appendix is left out of the XML.
        /// </summary>
        public DeliveryType DeliveryInfo { get; set; }

        public BillType Bill { get; set; }

        public AppendixType Appendix { get; set; }
    }

    [Serializable]
    public partial class DeliveryType
    {
        public long BillerID { get; set; }

        /// <summary>
        /// The property Item appears in the XML as the eBillAccountID element.
        /// </summary>
        [XmlElement("eBillAccountID")]
        public long Item { get; set; }

        /// <summary>
        /// DataType date writes only the date part, as yyyy-MM-dd; an unset DeliveryDate becomes
        /// 0001-01-01.
        /// </summary>
        [XmlElement(DataType = "date")]
        public DateTime DeliveryDate { get; set; }

        public string TransactionID { get; set; }

        public DeliveryTypeBillDetailsType BillDetailsType { get; set; }

        /// <summary>
        /// IsNullable: null is written as an empty element with xsi:nil="true" instead of being
        /// omitted.
        /// </summary>
        [XmlElement(IsNullable = true)]
        public string URLBillDetails { get; set; }
    }

    /// <summary>
    /// An unset BillDetailsType serializes as PDF, the first member.
    /// </summary>
    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum DeliveryTypeBillDetailsType { PDF, PDFSystem, PDFAppendix }

    [Serializable]
    public partial class BillType
    {
        public BillTypeHeader Header { get; set; }

        /// <summary>
        /// Written as one LineItems wrapper holding a LineItem element per entry; IsNullable =
        /// false means null entries get no element.
        /// </summary>
        [XmlArrayItem("LineItem", IsNullable = false)]
        public LineItemType[] LineItems { get; set; }

        public SummaryType Summary { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillTypeHeader : BillHeaderType
    {
    }

    [Serializable]
    public partial class BillHeaderType
    {
        public BillHeaderTypeDocumentType DocumentType { get; set; }

        public string DocumentID { get; set; }

        [XmlElement(DataType = "date")]
        public DateTime DocumentDate { get; set; }

        public BillHeaderTypeSenderParty SenderParty { get; set; }

        public BillHeaderTypeReceiverParty ReceiverParty { get; set; }

        /// <summary>
        /// DeliveryPlace uses PartyType directly, while sender and receiver wrap it in their own
        /// anonymous types.
        /// </summary>
        public PartyType DeliveryPlace { get; set; }

        public AchievementDateType AchievementDate { get; set; }

        public BillHeaderTypeCurrency Currency { get; set; }

        public BillHeaderTypeLanguage Language { get; set; }

        public BillHeaderTypePaymentInformation PaymentInformation { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum BillHeaderTypeDocumentType
    {
        BILL,
        REMINDER,
        CREDITADVICE,
        /// <summary>
        /// XmlEnum("") maps an empty DocumentType element to Item on reading and writes Item as an
        /// empty element.
        /// </summary>
        [XmlEnum("")]
        Item
    }

    /// <summary>
    /// An unset Currency serializes as CHF and an unset Language as de, their first members.
    /// </summary>
    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum BillHeaderTypeCurrency { CHF, EUR, AUD, CAD, DKK, GBP, JPY, NOK, SEK, USD }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum BillHeaderTypeLanguage { de, fr, it, en }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillHeaderTypeSenderParty
    {
        public BillHeaderTypeSenderPartyTaxLiability TaxLiability { get; set; }

        public PartyType PartyType { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum BillHeaderTypeSenderPartyTaxLiability { FRE, VAT }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillHeaderTypeReceiverParty
    {
        public PartyType PartyType { get; set; }
    }

    [Serializable]
    public partial class PartyType
    {
        /// <summary>
        /// A non-null PartyType with a null Address serializes as an empty element.
        /// </summary>
        public AddressType Address { get; set; }
    }

    [Serializable]
    public partial class AddressType
    {
        public string CompanyName { get; set; }

        public string CompanyDivision { get; set; }

        public string Title { get; set; }

        public string FamilyName { get; set; }

        public string GivenName { get; set; }

        public string Address1 { get; set; }

        public string Address2 { get; set; }

        public string POBox { get; set; }

        public string ZIP { get; set; }

        public string City { get; set; }

        public string Country { get; set; }

        public string Email { get; set; }

        public string Contact1 { get; set; }

        public string Contact2 { get; set; }
    }

    [Serializable]
    public partial class AchievementDateType
    {
        [XmlElement(DataType = "date")]
        public DateTime StartDateAchievement { get; set; }

        [XmlElement(DataType = "date")]
        public DateTime EndDateAchievement { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillHeaderTypePaymentInformation
    {
        [XmlElement(DataType = "date")]
        public DateTime PaymentDueDate { get; set; }

        public BillHeaderTypePaymentInformationPaymentType PaymentType { get; set; }

        public BillHeaderTypePaymentInformationFixAmount fixAmount { get; set; }

        /// <summary>
        /// A null ESR or IBAN object is left out entirely.
        /// </summary>
        public BillHeaderTypePaymentInformationESR ESR { get; set; }

        public BillHeaderTypePaymentInformationIBAN IBAN { get; set; }

        /// <summary>
        /// There is no wrapper: each array entry becomes its own Instalments element, and a null
        /// array writes none.
        /// </summary>
        [XmlElement("Instalments")]
        public BillHeaderTypePaymentInformationInstalments[] Instalments { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum BillHeaderTypePaymentInformationPaymentType { ESR, DD, CREDIT, OTHER, IBAN }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum BillHeaderTypePaymentInformationFixAmount { Yes, No }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillHeaderTypePaymentInformationESR
    {
        public string ESRCustomerNumber { get; set; }

        public string ESRReferenceNumber { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillHeaderTypePaymentInformationIBAN
    {
        public string IBAN { get; set; }

        public string CreditorReference { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class BillHeaderTypePaymentInformationInstalments
    {
        /// <summary>
        /// Each InstalmentType becomes a separate Instalment element directly inside Instalments.
        /// </summary>
        [XmlElement("Instalment")]
        public InstalmentType[] Instalment { get; set; }
    }

    [Serializable]
    public partial class InstalmentType
    {
        public string Description { get; set; }

        public decimal Amount { get; set; }

        [XmlElement(DataType = "date")]
        public DateTime PaymentDueDate { get; set; }

        /// <summary>
        /// Item is written under one of two names, picked by ItemElementName because both mappings
        /// are string; for example, ItemElementName = CreditorReference and Item = "X" give
        /// &lt;CreditorReference&gt;X&lt;/CreditorReference&gt;.
        /// </summary>
        [XmlElement("ESRReferenceNr", typeof(string))]
        [XmlElement("CreditorReference", typeof(string))]
        [XmlChoiceIdentifier("ItemElementName")]
        public string Item { get; set; }

        /// <summary>
        /// This property is not written itself; left unset it is ESRReferenceNr, so Item goes out
        /// as ESRReferenceNr.
        /// </summary>
        [XmlIgnore]
        public ItemChoiceType ItemElementName { get; set; }
    }

    /// <summary>
    /// IncludeInSchema = false keeps this choice enum out of any schema; it only names the element
    /// for Item.
    /// </summary>
    [Serializable]
    [XmlType(IncludeInSchema = false)]
    public enum ItemChoiceType { ESRReferenceNr, CreditorReference }

    [Serializable]
    public partial class LineItemType
    {
        /// <summary>
        /// Named LineItemType1 because a member can't share its class's name; XmlElement restores
        /// the LineItemType element name.
        /// </summary>
        [XmlElement("LineItemType")]
        public LineItemTypeLineItemType LineItemType1 { get; set; }

        public string LineItemID { get; set; }

        public string ProductGroup { get; set; }

        public string ProductSubGroup { get; set; }

        public string ProductDescription { get; set; }

        public decimal Quantity { get; set; }

        public string QuantityDescription { get; set; }

        public decimal PriceUnit { get; set; }

        public decimal PriceInclusiveTax { get; set; }

        /// <summary>
        /// PriceInclusiveTax is written only when this is true; it is false by default, so the
        /// element is omitted unless set.
        /// </summary>
        [XmlIgnore]
        public bool PriceInclusiveTaxSpecified { get; set; }

        public decimal PriceExclusiveTax { get; set; }

        /// <summary>
        /// The same rule applies to PriceExclusiveTax, so a line can carry either price or both.
        /// </summary>
        [XmlIgnore]
        public bool PriceExclusiveTaxSpecified { get; set; }

        public TaxLineItemType Tax { get; set; }

        public decimal AmountInclusiveTax { get; set; }

        /// <summary>
        /// The same rule applies to AmountInclusiveTax; AmountExclusiveTax has no such flag and is
        /// always written.
        /// </summary>
        [XmlIgnore]
        public bool AmountInclusiveTaxSpecified { get; set; }

        public decimal AmountExclusiveTax { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public enum LineItemTypeLineItemType
    {
        NORMAL,
        LINEITEMALLOWANCEANDCHARGE,
        GLOBALALLOWANCEANDCHARGE,
        SHIPPINGANDHANDLING,
        ROUNDING
    }

    [Serializable]
    public partial class TaxLineItemType
    {
        /// <summary>
        /// A line holds one TaxDetail, unlike TaxType in the summary, which repeats TaxDetail
        /// elements.
        /// </summary>
        public TaxDetailType TaxDetail { get; set; }

        public decimal TotalTax { get; set; }
    }

    [Serializable]
    public partial class TaxType
    {
        /// <summary>
        /// Unwrapped: one TaxDetail element per array entry, directly inside Tax.
        /// </summary>
        [XmlElement("TaxDetail")]
        public TaxDetailType[] TaxDetail { get; set; }

        public decimal TotalTax { get; set; }
    }

    [Serializable]
    public partial class TaxDetailType
    {
        /// <summary>
        /// All four decimals are always written, in the invariant form XmlSerializer uses for
        /// decimal, e.g. 7.7.
        /// </summary>
        public decimal Rate { get; set; }

        public decimal Amount { get; set; }

        public decimal BaseAmountExclusiveTax { get; set; }

        public decimal BaseAmountInclusiveTax { get; set; }
    }

    [Serializable]
    public partial class SummaryType
    {
        public TaxType Tax { get; set; }

        public decimal TotalAmountExclusiveTax { get; set; }

        public decimal TotalAmountInclusiveTax { get; set; }

        public decimal TotalAmountDue { get; set; }

        /// <summary>
        /// TotalAmountDue is written only when this is true; the two totals above are always
        /// written.
        /// </summary>
        [XmlIgnore]
        public bool TotalAmountDueSpecified { get; set; }
    }

    [Serializable]
    public partial class AppendixType
    {
        /// <summary>
        /// Each entry is a Document element directly inside Appendix.
        /// </summary>
        [XmlElement("Document")]
        public AppendixTypeDocument[] Document { get; set; }
    }

    [Serializable]
    [XmlType(AnonymousType = true)]
    public partial class AppendixTypeDocument
    {
        /// <summary>
        /// MimeType becomes an attribute of Document and Value its text content, e.g. &lt;Document
        /// MimeType="x"&gt;text&lt;/Document&gt;.
        /// </summary>
        [XmlAttribute]
        public string MimeType { get; set; }

        [XmlText]
        public string Value { get; set; }
    }
}
