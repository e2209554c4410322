/*
 * Drives the QR bill library as a COM caller would, creating Bill and QrBill from their ProgIDs
 * and setting properties one by one, though some tests construct QrBill directly. Most tests build
 * one sample bill with NewBill, change one setting, and check the SVG, PNG or PDF bytes that
 * Generate returns or the result of Validate. PNG output is opened with System.Drawing to check
 * its pixel size, and its QR code is read back with ZXing. A wrong check digit must give one error
 * and make Generate throw.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using Dialog.QrBill;
using Microsoft.VisualBasic;
using Xunit;

namespace Dialog.QrBill.Tests
{
    public class QrBillTests
    {
        /// <summary>
        /// Account and reference are kept in their printed, space-grouped form; the cleaned bill
        /// from Validate and the QR payload carry them with the spaces removed.
        /// </summary>
        private const string QrIban = "CH44 3199 9123 0008 8901 2";
        private const string QrReference = "21 00000 00003 13947 14300 09017";

        private static Address NewAddress(string name, string street, string houseNo, string postalCode, string town, string country) =>
            new Address { Name = name, Street = street, HouseNo = houseNo, PostalCode = postalCode, Town = town, CountryCode = country };

        // A bill as the ERP fills it: creatable COM classes, properties set one by one.
        private static Bill NewBill(GraphicsFormat format)
        {
            // CreateObject resolves the ProgID through COM, so these tests need the classes
            // registered; the cast to Bill lets properties be set with static types.
            var bill = (Bill)Interaction.CreateObject("Dialog.QrBill.Bill");
            bill.Account = QrIban;
            bill.Reference = QrReference;
            // The SVG shows this amount as 1 949.75, with a space grouping the thousands, and the
            // payload shows it as 1949.75.
            bill.Amount = 1949.75;
            bill.Currency = "CHF";
            bill.UnstructuredMessage = "Order of 15 June 2020";
            bill.Creditor = NewAddress("Robert Schneider AG", "Rue du Lac", "1268", "2501", "Biel", "CH");
            bill.Debtor = NewAddress("Pia-Maria Rutschmann-Schnyder", "Grosse Marktgasse", "28", "9400", "Rorschach", "CH");
            // English is chosen so the SVG test can find the labels Payment part and Receipt.
            bill.Format.GraphicsFormat = format;
            bill.Format.Language = Language.EN;
            return bill;
        }

        private static dynamic NewQrBill() => Interaction.CreateObject("Dialog.QrBill.QrBill");

        [Fact]
        public void Generate_Svg_DrawsPaymentPartWithAmountAndAccount()
        {
            byte[] svg = NewQrBill().Generate(NewBill(GraphicsFormat.SVG));

            var root = XDocument.Parse(Encoding.UTF8.GetString(svg)).Root;
            Assert.Equal("svg", root.Name.LocalName);
            Assert.Equal("210mm", (string)root.Attribute("width"));
            var texts = root.Descendants().Where(e => e.Name.LocalName == "text").Select(e => e.Value).ToList();
            Assert.Contains("Payment part", texts);
            Assert.Contains("Receipt", texts);
            Assert.Contains("1 949.75", texts);
            Assert.Contains(QrIban, texts);
            Assert.Contains(QrReference, texts);
        }

        [Fact]
        public void Generate_Png_QrCodeDecodesToSwissPayload()
        {
            var bill = NewBill(GraphicsFormat.PNG);
            // At 300 dpi, 210 mm is 210 / 25.4 × 300 ≈ 2480.3 pixels, which the width check
            // expects as 2480.
            bill.Format.Resolution = 300;
            byte[] png = NewQrBill().Generate(bill);

            using (var image = new Bitmap(new MemoryStream(png)))
            {
                Assert.Equal(2480, image.Width); // 210 mm at 300 dpi
                var reader = new ZXing.BarcodeReader { Options = { TryHarder = true, PossibleFormats = new[] { ZXing.BarcodeFormat.QR_CODE } } };
                var result = reader.Decode(image);
                Assert.NotNull(result);
                // Lines are joined with newlines, and account and reference appear without their
                // spaces, unlike the printed bill.
                var expected = string.Join("\n", "SPC", "0200", "1", "CH4431999123000889012",
                    "S", "Robert Schneider AG", "Rue du Lac", "1268", "2501", "Biel", "CH",
                    "", "", "", "", "", "", "", "1949.75", "CHF",
                    "S", "Pia-Maria Rutschmann-Schnyder", "Grosse Marktgasse", "28", "9400", "Rorschach", "CH",
                    "QRR", "210000000003139471430009017", "Order of 15 June 2020", "EPD");
                Assert.Equal(expected, result.Text);
            }
        }

        [Fact]
        public void Generate_Pdf_WritesOnePageOfBillSize()
        {
            var bill = NewBill(GraphicsFormat.PDF);
            // A4 portrait is 210 × 297 mm, which at 72 points per inch is 595.276 × 841.89 points,
            // the MediaBox the test expects.
            bill.Format.OutputSize = OutputSize.A4PortraitSheet;
            byte[] pdf = NewQrBill().Generate(bill);

            var text = Encoding.ASCII.GetString(pdf);
            Assert.StartsWith("%PDF-", text);
            // Removing the space before a bracket lets the check accept both /MediaBox [ and
            // /MediaBox[.
            Assert.Contains("/MediaBox[0 0 595.276 841.89", text.Replace(" [", "["));
        }

        [Fact]
        public void Generate_Pdf_ExtendedDebtorCharacters_FallBackToLatin1Subset()
        {
            var bill = NewBill(GraphicsFormat.PDF);
            bill.CharacterSet = CharacterSet.ExtendedLatin;
            bill.Debtor.Name = "Łukasz Żółć";
            var qrBill = new QrBill();

            Assert.StartsWith("%PDF-", Encoding.ASCII.GetString(qrBill.Generate(bill), 0, 5));
            // Generating PDF changed the bill itself: its character set was lowered to
            // Latin1Subset because the debtor name holds letters outside Latin-1.
            Assert.Equal(CharacterSet.Latin1Subset, bill.CharacterSet);
            // Validate sees the bill already lowered to Latin1Subset; its only message is a
            // warning on the debtor name, not an error.
            var warning = Assert.Single(qrBill.Validate(bill).ValidationMessages);
            Assert.Equal(MessageType.Warning, warning.Type);
            Assert.Equal("debtor.name", warning.Field);

            // SVG keeps the extended set, and so does PDF for a debtor within Latin-1
            var svgBill = NewBill(GraphicsFormat.SVG);
            svgBill.CharacterSet = CharacterSet.ExtendedLatin;
            svgBill.Debtor.Name = "Łukasz Żółć";
            qrBill.Generate(svgBill);
            Assert.Equal(CharacterSet.ExtendedLatin, svgBill.CharacterSet);
            // This bill keeps the default debtor, whose name is within Latin-1, so PDF generation
            // leaves the extended set in place.
            var latinBill = NewBill(GraphicsFormat.PDF);
            latinBill.CharacterSet = CharacterSet.ExtendedLatin;
            qrBill.Generate(latinBill);
            Assert.Equal(CharacterSet.ExtendedLatin, latinBill.CharacterSet);
        }

        [Fact]
        public void Draw_GivesPngAtResolution()
        {
            var bill = NewBill(GraphicsFormat.SVG);
            // Draw takes the size in millimetres and a resolution in dpi: 210 × 100 / 25.4 ≈ 826.8
            // and 105 × 100 / 25.4 ≈ 413.4, which the asserts expect as 827 and 413.
            byte[] png = NewQrBill().Draw(bill, 210.0, 105.0, 100);

            // Draw switches the passed bill's format to PNG, even though the bill was built for
            // SVG.
            Assert.Equal(GraphicsFormat.PNG, bill.Format.GraphicsFormat);
            using (var image = new Bitmap(new MemoryStream(png)))
            {
                Assert.Equal(827, image.Width);
                Assert.Equal(413, image.Height);
            }
        }

        [Fact]
        public void Validate_ValidBill_IsValidWithoutMessages()
        {
            ValidationResult result = NewQrBill().Validate(NewBill(GraphicsFormat.SVG));

            Assert.True(result.IsValid);
            Assert.False(result.HasMessages);
            Assert.Equal("CH4431999123000889012", result.CleanedBill.Account);
            Assert.Equal("210000000003139471430009017", result.CleanedBill.Reference);
        }

        /// <summary>
        /// Each case changes only the last digit of a valid value, so its check digit fails.
        /// </summary>
        [Theory]
        [InlineData("CH44 3199 9123 0008 8901 3", QrReference, "account", "account_iban_invalid")]
        [InlineData(QrIban, "21 00000 00003 13947 14300 09018", "reference", "qr_reference_invalid")]
        public void Validate_InvalidIbanOrReferenceCheckDigit_GivesErrorWithField(string account, string reference, string field, string key)
        {
            var bill = NewBill(GraphicsFormat.SVG);
            bill.Account = account;
            bill.Reference = reference;

            var result = new QrBill().Validate(bill);

            Assert.False(result.IsValid);
            var error = Assert.Single(result.ValidationMessages);
            Assert.Equal(MessageType.Error, error.Type);
            Assert.Equal(field, error.Field);
            Assert.Equal(key, error.MessageKey);
            Assert.Throws<ArgumentException>(() => new QrBill().Generate(bill));
        }

        [Fact]
        public void SvgToPng_RendersSvgAtWidth()
        {
            var qrBill = new QrBill();
            var svg = qrBill.Generate(NewBill(GraphicsFormat.SVG));

            // The bill is twice as wide as it is high, so 800 pixels wide gives 400 high, about
            // 3.81 pixels per millimetre (800 / 210).
            var png = qrBill.SvgToPng(ref svg, 800);

            using (var image = new Bitmap(new MemoryStream(png)))
            {
                Assert.Equal(800, image.Width);
                Assert.Equal(400, image.Height);
                Assert.True(image.GetPixel(256, 66).R < 128);  // top left corner of the QR code at (67 mm, 17 mm)
                Assert.True(image.GetPixel(400, 390).R > 200); // blank paper below the amount
            }
        }

        [Fact]
        public void Base64AndSaveBytes_RoundTrip()
        {
            dynamic qrBill = NewQrBill();
            var bytes = new byte[] { 0, 1, 2, 250, 251, 255 };
            var file = Path.Combine(Path.GetTempPath(), "qrbill-test-" + Guid.NewGuid() + ".bin");

            // Byte arrays are passed by ref, as the COM signatures take them; 0, 1, 2 encode to
            // AAEC and 250, 251, 255 to +vv/.
            string base64 = qrBill.BytesToBase64(ref bytes);
            byte[] back = qrBill.Base64ToBytes(base64);
            qrBill.SaveBytes(ref back, file);

            Assert.Equal("AAEC+vv/", base64);
            Assert.Equal(bytes, File.ReadAllBytes(file));
            File.Delete(file);
        }
    }
}
