/*
 * Supplies enums and classes in the camt.054.001.05 XML namespace so that the version's model
 * types can compile and serialize against them. The enums serialize as their member names, the
 * amount type as element text with a currency attribute, and the date choice as one of two
 * elements. The remaining classes declare no members, so they read and write as empty elements.
 */
using System;
using System.Xml.Serialization;

// The types that the camt.054.001.05 model files name and don't hold, with only what those files use.
namespace MilaDor.Camt054_001_05
{
    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public enum CreditDebitCode
    {
        CRDT,
        DBIT,
    }

    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public enum EntryStatus2Code
    {
        BOOK,
        PDNG,
        INFO,
    }

    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public enum InterestType1Code
    {
        INDY,
        OVRN,
    }

    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05", IncludeInSchema = false)]
    public enum ItemChoiceType7
    {
        EQAmt,
        FrAmt,
        FrToAmt,
        NEQAmt,
        ToAmt,
    }

    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class ActiveOrHistoricCurrencyAndAmount
    {
        [XmlAttribute] public string Ccy { get; set; }
        /// <summary>
        /// The amount is the element's text and the currency is its attribute. For example, Ccy
        /// "CHF" with Value 12.50 gives Ccy="CHF" and the text 12.50.
        /// </summary>
        [XmlText] public decimal Value { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class DateAndDateTimeChoice
    {
        /// <summary>
        /// ItemElementName decides which element is written: Dt writes only the date part and DtTm
        /// the full timestamp. On reading, the serializer sets it to the name it found.
        /// </summary>
        [XmlElement("Dt", typeof(DateTime), DataType = "date"), XmlElement("DtTm", typeof(DateTime)), XmlChoiceIdentifier("ItemElementName")]
        public DateTime Item { get; set; }
        [XmlIgnore] public ItemChoiceType ItemElementName { get; set; }
    }

    [Serializable]
    [XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05", IncludeInSchema = false)]
    public enum ItemChoiceType
    {
        Dt,
        DtTm,
    }

    /// <summary>
    /// The classes from here on declare no members, so any content inside such an element is
    /// skipped on reading, and an assigned instance writes an empty element.
    /// </summary>
    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class TaxCharges2 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class DateTimePeriodDetails { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class CashBalanceAvailability2 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class BankTransactionCodeStructure4 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class TransactionInterest3 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class TechnicalInputChannel1Choice { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class PointOfInteraction1 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class PaymentCard4 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class EntryTransaction7 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class Charges4 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class CashAccount24 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class CardAggregated1 { }

    [Serializable, XmlType(Namespace = "urn:iso:std:iso:20022:tech:xsd:camt.054.001.05")]
    public class AmountAndCurrencyExchange3 { }
}
