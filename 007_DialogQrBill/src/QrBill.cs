/*
 * The COM entry class. Generate and Draw pass the wrapped library bill to the library, and
 * Validate wraps the library's result. Generate may first lower the bill's character set, and Draw
 * overwrites the bill's graphics format and resolution, so both leave their changes on the
 * caller's bill. The remaining methods forward to Output, Convert or File.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Codecrete.SwissQRBill.Generator;

namespace Dialog.QrBill {
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("6A226917-892F-4181-8D5A-B2D2D146346A")]
    [ComVisible(true)]
    public class QrBill : IQrBill {

        public byte[] Generate(IBill bill) {
            // This must run before generation because it can change the character set the library
            // uses.
            CheckAndSetCharacterSetForPDF(bill);

            return Codecrete.SwissQRBill.Generator.QRBill.Generate(bill.InternalBill);
        }


        private void CheckAndSetCharacterSetForPDF(IBill bill) {
            // Only PDF output with ExtendedLatin is adjusted; every other combination passes
            // through unchanged. Only the debtor's text is checked.
            if (bill.Format.GraphicsFormat == GraphicsFormat.PDF && bill.CharacterSet == CharacterSet.ExtendedLatin) {

                // debtor data can't be verified at this stage, so nothing to do
                if (bill.Debtor == null) {
                    return;
                }

                // if any characters are extended 
                if (bill.Debtor.HasExtendedCharacters()) {
                    // The change is written into the caller's bill, so Latin1Subset stays in
                    // effect after this call.
                    bill.CharacterSet = CharacterSet.Latin1Subset;
                }
            }
        }


        public byte[] Draw(IBill bill, double width, double height, int resolution) {
            // These settings are written into the bill's own format, so later Generate calls also
            // produce PNG at this resolution.
            bill.InternalBill.Format.GraphicsFormat = Codecrete.SwissQRBill.Generator.GraphicsFormat.PNG;
            bill.InternalBill.Format.Resolution = resolution;

            return Codecrete.SwissQRBill.Generator.QRBill.Generate(bill.InternalBill);
        }


        public ValidationResult Validate(IBill bill) {
            return new ValidationResult(Codecrete.SwissQRBill.Generator.QRBill.Validate(bill.InternalBill));
        }


        public byte[] SvgToEmf(ref byte[] svg) {
            return Output.SvgToEmf(ref svg);
        }


        public byte[] SvgToPng(ref byte[] svg, int desiredWith) {
            return Output.SvgToPng(ref svg, desiredWith);
        }


        public string BytesToBase64(ref byte[] bytes) {
            // Encodes the whole array.
            return Convert.ToBase64String(bytes, 0, bytes.Length);
        }


        public void SaveBytes(ref byte[] bytes, string filename) {
            // Creates the file, or overwrites it if it already exists.
            File.WriteAllBytes(filename, bytes);
        }


        public IntPtr GetMetafile(string base64) {
            return Output.GetMetafile(base64);
        }


        public byte[] Base64ToBytes(string base64) {
            return Convert.FromBase64String(base64);
        }


        public IntPtr GetMetafileFromPng(string base64, int resolution) {
            return Output.GetMetaFileFromPng(base64, resolution);
        }


        public void PlayMetafile(IntPtr hdc, int left, int top, int right, int bottom, string base64, bool proportional, int resolution, double factor) {
            Output.PlayMetaFile(hdc, left, top, right, bottom, base64, proportional, resolution, factor);
        }


        public string LibraryVersion() {
            return Codecrete.SwissQRBill.Generator.QRBill.LibraryVersion;
        }
    }
}
