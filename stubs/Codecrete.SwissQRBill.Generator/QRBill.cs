// Replacement for the unserved Codecrete.SwissQRBill.Generator library: QRBill (validation, the "SPC" payload
// of the Swiss QR code and the output), written from 007's calls and the Swiss Implementation Guidelines for
// the QR-bill (character sets, field lengths, IBAN / QR-IBAN, QR reference, ISO 11649 creditor reference).
using System;
using System.Globalization;
using System.Linq;
using System.Text;

namespace Codecrete.SwissQRBill.Generator
{
    /// <summary>
    /// Generate runs a fresh Validator over the bill, which builds a cleaned copy, refuses the bill
    /// if any error message was recorded, and hands the cleaned copy and its SPC text from Payload
    /// to Layout.Draw. Validate and Generate share no state, since each call creates its own
    /// Validator and result.
    /// </summary>
    public static class QRBill
    {
        /// <summary>
        /// This is fixed text in this stub; the library reports the version of its own assembly.
        /// </summary>
        public static string LibraryVersion => "1.0 (replacement, QR-bill standard 2.0)";

        /// <summary>Checks the bill and returns the messages and the cleaned bill.</summary>
        public static ValidationResult Validate(Bill bill) => new Validator(bill).Run();

        /// <summary>Validates the bill and draws it in the format, size and language of bill.Format.</summary>
        public static byte[] Generate(Bill bill)
        {
            var result = Validate(bill);
            // Invalid data gives an ArgumentException in this stub, where the library throws its
            // QRBillValidationException, which carries the validation result.
            if (result.HasErrors)
                throw new ArgumentException("QR bill data is invalid: " + string.Join("; ",
                    result.ValidationMessages.Where(m => m.Type == ValidationMessage.MessageType.Error).Select(m => m.Field + ": " + m.MessageKey)));
            return Layout.Draw(result.CleanedBill, Payload(result.CleanedBill));
        }

        /// <summary>The text of the Swiss QR code ("SPC", version 0200, coding 1), lines separated by LF.</summary>
        internal static string Payload(Bill b)
        {
            var sb = new StringBuilder("SPC\n0200\n1\n").Append(b.Account).Append('\n');
            AppendAddress(sb, b.Creditor);
            sb.Append("\n\n\n\n\n\n\n"); // ultimate creditor: reserved, left empty
            sb.Append(b.Amount?.ToString("0.00", CultureInfo.InvariantCulture)).Append('\n').Append(b.Currency).Append('\n');
            AppendAddress(sb, b.Debtor);
            sb.Append(ReferenceType(b.Reference)).Append('\n').Append(b.Reference).Append('\n')
              .Append(b.UnstructuredMessage).Append("\nEPD");
            if (b.BillInformation != null) sb.Append('\n').Append(b.BillInformation);
            return sb.ToString();
        }

        private static void AppendAddress(StringBuilder sb, Address a)
        {
            if (a == null) { sb.Append("\n\n\n\n\n\n\n"); return; }
            foreach (var s in new[] { "S", a.Name, a.Street, a.HouseNo, a.PostalCode, a.Town, a.CountryCode })
                sb.Append(s).Append('\n');
        }

        internal static string ReferenceType(string reference) =>
            reference == null ? "NON" : reference.StartsWith("RF") ? "SCOR" : "QRR";

        // --- check sums -------------------------------------------------------------------------------------------

        /// <summary>ISO 7064 mod 97-10 over the text with its first four characters moved to the end.</summary>
        internal static bool Mod97(string text)
        {
            int rest = 0;
            foreach (var c in text.Substring(4) + text.Substring(0, 4))
            {
                int v = c >= '0' && c <= '9' ? c - '0' : c >= 'A' && c <= 'Z' ? c - 'A' + 10 : -1;
                if (v < 0) return false;
                rest = v >= 10 ? (rest * 100 + v) % 97 : (rest * 10 + v) % 97;
            }
            return rest == 1;
        }

        /// <summary>Recursive modulo 10 check digit of the QR reference.</summary>
        internal static int Mod10(string digits)
        {
            int[] table = { 0, 9, 4, 6, 8, 2, 7, 1, 3, 5 };
            int carry = 0;
            foreach (var c in digits) carry = table[(carry + c - '0') % 10];
            return (10 - carry) % 10;
        }

        internal static bool IsQrIban(string iban) =>
            int.TryParse(iban.Substring(4, 5), out var iid) && iid >= 30000 && iid <= 31999;
    }

    /// <summary>The rules of the Swiss Implementation Guidelines that the bill data must meet.</summary>
    internal class Validator
    {
        private readonly Bill _in;
        private readonly ValidationResult _result = new ValidationResult();

        internal Validator(Bill bill) { _in = bill; }

        internal ValidationResult Run()
        {
            var b = new Bill { Version = _in.Version, CharacterSet = _in.CharacterSet, Format = _in.Format ?? new BillFormat() };
            b.Currency = Clean(_in.Currency, "currency", 3)?.ToUpperInvariant();
            if (b.Currency == null) Error("currency", "field_value_missing");
            else if (b.Currency != "CHF" && b.Currency != "EUR") Error("currency", "currency_not_chf_or_eur");

            if (_in.Amount != null)
            {
                b.Amount = Math.Round(_in.Amount.Value, 2, MidpointRounding.AwayFromZero);
                if (b.Amount < 0m || b.Amount > 999999999.99m) Error("amount", "amount_outside_valid_range", "0.00", "999999999.99");
            }

            b.Account = Compact(_in.Account);
            bool qrIban = false, accountValid = false;
            if (b.Account == null) Error("account", "field_value_missing");
            else if (b.Account.Length < 15 || b.Account.Length > 34 || !QRBill.Mod97(b.Account)) Error("account", "account_iban_invalid");
            else if (!b.Account.StartsWith("CH") && !b.Account.StartsWith("LI")) Error("account", "account_iban_not_from_ch_or_li");
            else if (b.Account.Length != 21) Error("account", "account_iban_invalid");
            else { accountValid = true; qrIban = QRBill.IsQrIban(b.Account); }

            b.Reference = CleanReference(Compact(_in.Reference), qrIban, accountValid);
            b.Creditor = CleanAddress(_in.Creditor, "creditor", true);
            b.Debtor = CleanAddress(_in.Debtor, "debtor", false);

            b.UnstructuredMessage = Clean(_in.UnstructuredMessage, "unstructuredMessage", 140);
            b.BillInformation = Clean(_in.BillInformation, "billInformation", 140);
            if ((b.UnstructuredMessage?.Length ?? 0) + (b.BillInformation?.Length ?? 0) > 140)
                Error("unstructuredMessage", "additional_info_too_long", "140");

            _result.CleanedBill = b;
            return _result;
        }

        private string CleanReference(string reference, bool qrIban, bool accountValid)
        {
            if (reference == null)
            {
                if (qrIban) Error("reference", "qr_iban_requires_qr_reference");
                return null;
            }
            if (reference.StartsWith("RF"))
            {
                if (reference.Length < 5 || reference.Length > 25 || !QRBill.Mod97(reference)) Error("reference", "creditor_reference_invalid");
                else if (qrIban) Error("reference", "qr_iban_requires_qr_reference");
                return reference;
            }
            if (reference.Length > 27 || !reference.All(c => c >= '0' && c <= '9') || reference.Trim('0').Length == 0)
            {
                Error("reference", "qr_reference_invalid");
                return reference;
            }
            reference = reference.PadLeft(27, '0');
            if (QRBill.Mod10(reference.Substring(0, 26)) != reference[26] - '0') Error("reference", "qr_reference_invalid");
            else if (!qrIban && accountValid) Error("reference", "qr_reference_requires_qr_iban");
            return reference;
        }

        private Address CleanAddress(Address a, string field, bool required)
        {
            if (a == null || a.IsEmpty)
            {
                if (required) Error(field + ".name", "field_value_missing");
                return null;
            }
            var c = new Address
            {
                Name = Clean(a.Name, field + ".name", 70),
                Street = Clean(a.Street, field + ".street", 70),
                HouseNo = Clean(a.HouseNo, field + ".houseNo", 16),
                PostalCode = Clean(a.PostalCode, field + ".postalCode", 16),
                Town = Clean(a.Town, field + ".town", 35),
                CountryCode = Clean(a.CountryCode, field + ".countryCode", int.MaxValue)?.ToUpperInvariant(),
            };
            if (c.Name == null) Error(field + ".name", "field_value_missing");
            if (c.PostalCode == null) Error(field + ".postalCode", "field_value_missing");
            if (c.Town == null) Error(field + ".town", "field_value_missing");
            if (c.CountryCode == null) Error(field + ".countryCode", "field_value_missing");
            else if (c.CountryCode.Length != 2 || !c.CountryCode.All(ch => ch >= 'A' && ch <= 'Z'))
                Error(field + ".countryCode", "country_code_invalid");
            return c;
        }

        /// <summary>Trims the value, replaces characters outside the bill's character set and checks the length.</summary>
        private string Clean(string value, string field, int maxLength)
        {
            value = value?.Trim();
            if (string.IsNullOrEmpty(value)) return null;
            var sb = new StringBuilder(value.Length);
            bool replaced = false;
            foreach (var ch in value.Normalize(NormalizationForm.FormC))
            {
                if (Allowed(ch, _in.CharacterSet)) sb.Append(ch);
                else { sb.Append('.'); replaced = true; }
            }
            if (replaced) Warning(field, "replaced_unsupported_characters");
            if (sb.Length > maxLength) Error(field, "field_value_too_long", maxLength.ToString(CultureInfo.InvariantCulture));
            return sb.ToString();
        }

        /// <summary>Latin1Subset: printable Basic Latin and Latin-1 Supplement; ExtendedLatin adds Latin Extended-A,
        /// Ș ș Ț ț and €; FullUnicode takes any character but control characters.</summary>
        internal static bool Allowed(char ch, SpsCharacterSet set)
        {
            if ((ch >= 0x20 && ch <= 0x7E) || (ch >= 0xA0 && ch <= 0xFF)) return true;
            if (set == SpsCharacterSet.FullUnicode) return !char.IsControl(ch);
            return set == SpsCharacterSet.ExtendedLatin && ((ch >= 0x100 && ch <= 0x17F) || (ch >= 0x218 && ch <= 0x21B) || ch == 0x20AC);
        }

        private static string Compact(string value)
        {
            var s = value == null ? "" : new string(value.Where(c => !char.IsWhiteSpace(c)).ToArray()).ToUpperInvariant();
            return s.Length == 0 ? null : s;
        }

        private void Error(string field, string key, params string[] parameters) => Add(ValidationMessage.MessageType.Error, field, key, parameters);
        private void Warning(string field, string key) => Add(ValidationMessage.MessageType.Warning, field, key, new string[0]);

        private void Add(ValidationMessage.MessageType type, string field, string key, string[] parameters) =>
            _result.ValidationMessages.Add(new ValidationMessage { Type = type, Field = field, MessageKey = key, MessageParameters = parameters });
    }
}
