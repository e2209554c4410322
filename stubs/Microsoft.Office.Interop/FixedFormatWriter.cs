// Part of the plain stand-in for the Word and Excel host programs (see Word.cs, Excel.cs): the
// "export as PDF" of an opened file writes a one-page PDF that names the source file. The
// programs' own rendering of documents and workbooks is not rebuilt.
using System;
using System.Globalization;
using System.IO;
using System.Text;
using PdfSharp.Pdf;

namespace Microsoft.Office.Interop
{
    internal static class FixedFormatWriter
    {
        public static void WritePdf(string sourceFile, string pdfFile)
        {
            string name = Path.GetFileName(sourceFile);
            var document = new PdfDocument();
            document.Info.Title = name;
            PdfPage page = document.AddPage();

            var font = new PdfDictionary(document);
            font.Elements.SetName("/Type", "/Font");
            font.Elements.SetName("/Subtype", "/Type1");
            font.Elements.SetName("/BaseFont", "/Helvetica");
            font.Elements.SetName("/Encoding", "/WinAnsiEncoding");
            document.Internals.AddObject(font);
            var fonts = new PdfDictionary(document);
            fonts.Elements.SetReference("/F1", font);
            page.Resources.Elements["/Font"] = fonts;

            string top = (page.Height.Point - 72).ToString(CultureInfo.InvariantCulture);
            string text = $"BT /F1 14 Tf 72 {top} Td ({Escape(name)}) Tj ET";
            page.Contents.AppendContent().CreateStream(Encoding.GetEncoding("ISO-8859-1").GetBytes(text));
            document.Save(pdfFile);
        }

        private static string Escape(string text)
        {
            var result = new StringBuilder();
            foreach (char c in text)
            {
                if (c == '(' || c == ')' || c == '\\')
                    result.Append('\\').Append(c);
                else
                    result.Append(c > 0xFF ? '?' : c);
            }
            return result.ToString();
        }

        public static string CheckedPath(object fileName)
        {
            string path = Convert.ToString(fileName);
            if (!File.Exists(path))
                throw new FileNotFoundException("The file could not be found.", path);
            return path;
        }
    }
}
