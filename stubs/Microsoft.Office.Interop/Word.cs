// Plain stand-in for the Word host program (Microsoft.Office.Interop.Word, not served), with only
// the members that 005's PdfMerge calls: Documents.Open remembers the file, ExportAsFixedFormat
// writes a PDF naming it (FixedFormatWriter), Close forgets it.
namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// Every export option except the output path is ignored, and a missing file gives a
    /// FileNotFoundException, where Word raises a COMException.
    /// </summary>
    public enum WdExportFormat { wdExportFormatPDF }

    public enum WdExportOptimizeFor { wdExportOptimizeForPrint }

    public enum WdExportRange { wdExportAllDocument }

    public enum WdExportItem { wdExportDocumentContent }

    public enum WdExportCreateBookmarks { wdExportCreateNoBookmarks }

    public class Application
    {
        public Documents Documents { get; } = new Documents();
    }

    public class Documents
    {
        public Document Open(ref object fileName, ref object a2, ref object a3, ref object a4, ref object a5,
            ref object a6, ref object a7, ref object a8, ref object a9, ref object a10, ref object a11,
            ref object a12, ref object a13, ref object a14, ref object a15, ref object a16)
        {
            return new Document(FixedFormatWriter.CheckedPath(fileName));
        }
    }

    public class Document
    {
        private string _fileName;

        internal Document(string fileName)
        {
            _fileName = fileName;
        }

        public void ExportAsFixedFormat(string outputFileName, WdExportFormat exportFormat, bool openAfterExport,
            WdExportOptimizeFor optimizeFor, WdExportRange range, int from, int to, WdExportItem item,
            bool includeDocProps, bool keepIrm, WdExportCreateBookmarks createBookmarks, bool docStructureTags,
            bool bitmapMissingFonts, bool useIso19005, ref object fixedFormatExtClassPtr)
        {
            FixedFormatWriter.WritePdf(_fileName, outputFileName);
        }

        public void Close(ref object saveChanges, ref object originalFormat, ref object routeDocument)
        {
            _fileName = null;
        }
    }
}
