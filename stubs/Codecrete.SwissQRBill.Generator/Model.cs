// Replacement for the unserved Codecrete.SwissQRBill.Generator library: the data classes and enums that
// 007_DialogQrBill calls. Written from the callers and the Swiss Implementation Guidelines for the QR-bill.
// Enum values follow the caller's own enums (007 converts them by integer value).
using System.Collections.Generic;
using System.Linq;

namespace Codecrete.SwissQRBill.Generator
{
    public enum AddressType { Undetermined, Structured, CombinedElements, Conflicting }
    public enum SpsCharacterSet { Latin1Subset, ExtendedLatin, FullUnicode }
    public enum OutputSize { QrBillOnly = 0, A4PortraitSheet, QrCodeOnly, QrBillExtraSpace, QrCodeWithQuietZone, PaymentPartOnly = 5 }
    public enum Language { DE, FR, IT, RM, EN }
    public enum SeparatorType { None, SolidLine, SolidLineWithScissors, DashedLine, DashedLineWithScissors, DottedLine, DottedLineWithScissors }
    public enum GraphicsFormat { SVG, PNG, PDF }

    public class Address
    {
        public string Name { get; set; }
        public string Street { get; set; }
        public string HouseNo { get; set; }
        public string PostalCode { get; set; }
        public string Town { get; set; }
        public string CountryCode { get; set; }

        /// <summary>Structured as soon as any address element is set (this address has no free address lines).</summary>
        public AddressType Type =>
            new[] { Street, HouseNo, PostalCode, Town }.Any(s => !string.IsNullOrWhiteSpace(s)) ? AddressType.Structured : AddressType.Undetermined;

        internal bool IsEmpty => new[] { Name, Street, HouseNo, PostalCode, Town, CountryCode }.All(string.IsNullOrWhiteSpace);
    }

    public class BillFormat
    {
        public OutputSize OutputSize { get; set; } = OutputSize.QrBillOnly;
        public Language Language { get; set; } = Language.EN;
        public SeparatorType SeparatorType { get; set; } = SeparatorType.DashedLineWithScissors;
        public string FontFamily { get; set; } = "Helvetica,Arial,\"Liberation Sans\",\"DejaVu Sans\"";
        /// <summary>Resolution of PNG output, in pixels per inch.</summary>
        public int Resolution { get; set; } = 144;
        public GraphicsFormat GraphicsFormat { get; set; } = GraphicsFormat.SVG;
    }

    public class Bill
    {
        public enum QrBillStandardVersion { V2_0 }

        public QrBillStandardVersion Version { get; set; } = QrBillStandardVersion.V2_0;
        public string Account { get; set; }
        public decimal? Amount { get; set; }
        public string Currency { get; set; } = "CHF";
        public Address Creditor { get; set; } = new Address();
        public string Reference { get; set; }
        public Address Debtor { get; set; } = new Address();
        public string UnstructuredMessage { get; set; }
        public string BillInformation { get; set; }
        public SpsCharacterSet CharacterSet { get; set; } = SpsCharacterSet.Latin1Subset;
        public BillFormat Format { get; set; } = new BillFormat();
    }

    public class ValidationMessage
    {
        public enum MessageType { Warning, Error }

        public MessageType Type { get; set; }
        /// <summary>Name of the field the message is about, e.g. "account" or "creditor.name".</summary>
        public string Field { get; set; }
        public string MessageKey { get; set; }
        public string[] MessageParameters { get; set; }
    }

    public class ValidationResult
    {
        public List<ValidationMessage> ValidationMessages { get; } = new List<ValidationMessage>();
        public bool HasMessages => ValidationMessages.Count > 0;
        public bool HasWarnings => ValidationMessages.Any(m => m.Type == ValidationMessage.MessageType.Warning);
        public bool HasErrors => ValidationMessages.Any(m => m.Type == ValidationMessage.MessageType.Error);
        public bool IsValid => !HasErrors;
        public Bill CleanedBill { get; set; }
    }
}
