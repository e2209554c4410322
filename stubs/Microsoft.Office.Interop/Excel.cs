// Plain stand-in for the Excel host program (Microsoft.Office.Interop.Excel, not served), with only
// the members that 005's PdfMerge calls: Workbooks.Open remembers the file, ExportAsFixedFormat
// writes a PDF naming it (FixedFormatWriter), Close forgets it.
using System;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFixedFormatType { xlTypePDF }

    public class Application
    {
        public Workbooks Workbooks { get; } = new Workbooks();
    }

    public class Workbooks
    {
        public Workbook Open(string filename, object a2, object a3, object a4, object a5, object a6, object a7,
            object a8, object a9, object a10, object a11, object a12, object a13, object a14, object a15)
        {
            return new Workbook(FixedFormatWriter.CheckedPath(filename));
        }
    }

    public class Workbook
    {
        private string _fileName;

        internal Workbook(string fileName)
        {
            _fileName = fileName;
        }

        public void ExportAsFixedFormat(XlFixedFormatType formatType, object filename, object quality,
            object includeDocProperties, object ignorePrintAreas, object from, object to,
            object openAfterPublish, object fixedFormatExtClassPtr)
        {
            FixedFormatWriter.WritePdf(_fileName, Convert.ToString(filename));
        }

        public void Close(object saveChanges, object filename, object routeWorkbook)
        {
            _fileName = null;
        }
    }
}
