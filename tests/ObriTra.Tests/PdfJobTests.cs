/*
 * Calls the PDF methods of ObriTra.Programm through a late-bound object created by ProgID, and
 * checks the files they produce. xUnit builds a new instance for each test, so each test gets its
 * own temporary directory, created in the constructor and deleted with its contents in Dispose.
 * Pdf writes documents with a set number of empty pages, Attachment writes files of other types,
 * and Pages counts pages so merges can be checked by simple sums.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Microsoft.VisualBasic;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using Xunit;

namespace ObriTra.Tests
{
    /// <summary>
    /// The PDF jobs of ObriTra.Programm that need no server, called as the ERP calls them.
    /// </summary>
    public class PdfJobTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "obritra-pdf-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// CreateObject needs ObriTra.Programm to be registered for COM. Because the result is
        /// dynamic, every member call, including out arguments, binds at run time.
        /// </summary>
        private readonly dynamic _programm = Interaction.CreateObject("ObriTra.Programm");

        public PdfJobTests()
        {
            Directory.CreateDirectory(_dir);
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        private string Pdf(string name, int pages)
        {
            string path = Path.Combine(_dir, name);
            var document = new PdfDocument();
            for (int i = 0; i < pages; i++)
                document.AddPage();
            document.Save(path);
            return path;
        }

        private string Attachment(string name)
        {
            string path = Path.Combine(_dir, name);
            // Only names ending in jpg, in any case, get real image bytes, a 40×20 JPEG. Every
            // other name gets a short text file.
            if (name.EndsWith("jpg", StringComparison.OrdinalIgnoreCase))
            {
                using (var bitmap = new Bitmap(40, 20))
                    bitmap.Save(path, ImageFormat.Jpeg);
            }
            else
            {
                File.WriteAllText(path, "attachment " + name);
            }
            return path;
        }

        private static int Pages(string path)
        {
            // Import mode opens the document for reading pages, which is enough to count them.
            return PdfReader.Open(path, PdfDocumentOpenMode.Import).PageCount;
        }

        [Fact]
        public void GetBase64_DecodesToThePdf()
        {
            string invoice = Pdf("invoice.pdf", 1);

            string base64 = _programm.GetBase64(invoice);

            Assert.Equal(File.ReadAllBytes(invoice), Convert.FromBase64String(base64));
        }

        [Fact]
        public void RecreatePdf_WritesANewCopyWithAllPages()
        {
            string invoice = Pdf("invoice.pdf", 3);

            string copy = _programm.RecreatePdf(invoice);

            // The copy must be a new file next to, not over, the input, and it must keep all three
            // pages.
            Assert.NotEqual(invoice, copy);
            Assert.Equal(3, Pages(copy));
            File.Delete(copy);
        }

        [Fact]
        public void MergePdfWithBeilage_PdfAttachment_AppendsItsPagesAndDeletePdfKeepsIt()
        {
            string invoice = Pdf("invoice.pdf", 2);
            string attachment = Pdf("beilage.pdf", 3);
            bool isPdf;

            string used = _programm.MergePdfWithBeilage(invoice, attachment, out isPdf);

            Assert.True(isPdf);
            Assert.Equal(attachment, used);
            // Two invoice pages plus three attachment pages give five, which shows the merge
            // writes into the invoice file itself.
            Assert.Equal(5, Pages(invoice));
            // DeletePdf returns false for an attachment that was already a PDF and leaves it in
            // place.
            Assert.False(_programm.DeletePdf(used));
            Assert.True(File.Exists(attachment));
        }

        [Theory]
        [InlineData("foto.jpg")]
        [InlineData("brief.docx")]
        [InlineData("tabelle.xlsx")]
        public void MergePdfWithBeilage_OtherAttachment_AppendsItsPdfAndDeletePdfRemovesThatPdf(string name)
        {
            string invoice = Pdf("invoice.pdf", 2);
            string attachment = Attachment(name);
            bool isPdf;

            string converted = _programm.MergePdfWithBeilage(invoice, attachment, out isPdf);

            Assert.False(isPdf);
            // A non-PDF attachment is converted to a PDF of the same name with a .pdf extension.
            // Three pages in the invoice (2 + 1) mean each converted file adds exactly one page.
            Assert.Equal(Path.ChangeExtension(attachment, ".pdf"), converted);
            Assert.Equal(3, Pages(invoice));
            Assert.True(_programm.DeletePdf(converted));
            Assert.False(File.Exists(converted));
            Assert.True(File.Exists(attachment));
        }

        [Fact]
        public void MergePdfWithBeilage_UnknownType_NamesTheFormatsAndLeavesTheInvoice()
        {
            string invoice = Pdf("invoice.pdf", 2);
            string attachment = Attachment("notiz.txt");
            bool isPdf;
            string used;

            var dialogs = new DbJobTests.Dialogs();
            using (dialogs)
                used = _programm.MergePdfWithBeilage(invoice, attachment, out isPdf);

            // An unknown type gives an empty string and exactly one message listing the accepted
            // formats, and the invoice keeps its two pages.
            Assert.Equal("", used);
            Assert.Contains("doc, docx, xls, xlsx und jpg", Assert.Single(dialogs.Messages));
            Assert.Equal(2, Pages(invoice));
        }

        [Fact]
        public void MergePdfWithBeilage_UppercaseExtensions_AreTakenLikeLowercase()
        {
            bool jpgIsPdf, pdfIsPdf;
            string attachment = Pdf("BEILAGE.PDF", 1);
            string used;

            // an extension that the merge did not know would end in a message box: it is closed, not waited for
            using (new DbJobTests.Dialogs())
            {
                // SCAN.JPG must be converted like .jpg: first.pdf goes from 1 page to 2.
                _programm.MergePdfWithBeilage(Pdf("first.pdf", 1), Attachment("SCAN.JPG"), out jpgIsPdf);
                used = _programm.MergePdfWithBeilage(Pdf("second.pdf", 1), attachment, out pdfIsPdf);
            }

            Assert.False(jpgIsPdf);
            Assert.Equal(2, Pages(Path.Combine(_dir, "first.pdf")));
            Assert.True(pdfIsPdf);
            Assert.False(_programm.DeletePdf(used));
            Assert.True(File.Exists(attachment));
        }
    }
}
