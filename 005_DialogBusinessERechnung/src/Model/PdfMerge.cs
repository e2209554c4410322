/*
 * Appends an attachment to an invoice PDF in place, first converting Word, Excel or JPEG
 * attachments to PDF. MergePdfWithBeilage shows an OpenFileDialog when no attachment path is
 * given, calls ConvertToPdf for non-PDF input and CopyPages for both documents, then saves over
 * the invoice file. The static _pdfpathbeilageOrg records the attachment chosen by the last merge.
 * DeletePdf reads that field, so it gives a meaningful answer only after a merge has run.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Interop.Word;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace Dialog.Business.ERechnung.Model
{
	public class PdfMerge
	{
		static string _pdfpathbeilageOrg = "";

		/// <summary>
		/// Returns the path of the PDF that was appended, which for non-PDF input is the converted
		/// file. If the dialog is cancelled it returns the unchanged null or empty path, and if
		/// conversion rejects the format it returns string.Empty; in both cases the invoice file is
		/// not rewritten. orginaleBeilageIstPdf is true only when the chosen attachment was already
		/// a PDF.
		/// </summary>
		public static string MergePdfWithBeilage(string pdfpathfaktura, string pdfpathbeilage, out bool orginaleBeilageIstPdf )
		{
			PdfDocument inputDocumentBeilage;
			PdfDocument outputFinalDocument = new PdfDocument();
			orginaleBeilageIstPdf = false;

			PdfDocument inputDocumentFaktura = PdfReader.Open(pdfpathfaktura, PdfDocumentOpenMode.Import);


			OpenFileDialog file = new OpenFileDialog
			{
				Filter = "Div Filetypen|*.pdf;*.docx;*.doc;*.xls;*.xlsx;*.jpg"
			};

			if (string.IsNullOrEmpty(pdfpathbeilage))
			{
				if (file.ShowDialog() == DialogResult.OK)
				{
					pdfpathbeilage = file.FileName;	
				}
				else
					return pdfpathbeilage;
			}

			_pdfpathbeilageOrg = pdfpathbeilage;
			// The extension is compared lower-cased, so ".PDF" also counts as a PDF.
			if( Path.GetExtension(pdfpathbeilage).ToLowerInvariant() == ".pdf" )
			{
				orginaleBeilageIstPdf = true;
				inputDocumentBeilage = PdfReader.Open(pdfpathbeilage, PdfDocumentOpenMode.Import);
			}
			else
			{
				pdfpathbeilage = ConvertToPdf( pdfpathbeilage );
				if (pdfpathbeilage == string.Empty)
					return pdfpathbeilage;
				inputDocumentBeilage = PdfReader.Open(pdfpathbeilage, PdfDocumentOpenMode.Import);
			}

			// Invoice pages come first, attachment pages after, each in their original order.
			CopyPages(inputDocumentFaktura, outputFinalDocument);
			CopyPages(inputDocumentBeilage, outputFinalDocument);

			outputFinalDocument.Save(pdfpathfaktura);

			return pdfpathbeilage;
		}

		public static Document WordDocument { get; set; }

		public static Workbook ExcelDocument { get; set; }


		/// <summary>
		/// Writes the PDF next to the input by swapping the extension, e.g. "C:\in\a.docx" becomes
		/// "C:\in\a.pdf", and returns that path. Only .doc, .docx, .xls, .xlsx and .jpg are
		/// handled; anything else, ".jpeg" included, shows a message and returns string.Empty.
		/// </summary>
		public static string ConvertToPdf(string pdfpathbeilage)
		{
			switch (Path.GetExtension(pdfpathbeilage).ToLowerInvariant())
			{
				case ".doc":
				case ".docx":
					var appWord = new Microsoft.Office.Interop.Word.Application();
					var docs = appWord.Documents;
					object fileName = pdfpathbeilage;
					object missing = System.Type.Missing;
					object readOnly = false;
					WordDocument= docs.Open(ref fileName, ref missing, ref missing,
							  ref missing, ref missing, ref missing, ref missing, ref missing, ref missing,
							  ref missing, ref missing, ref readOnly, ref missing, ref missing, ref missing,
							  ref missing);
					WordDocument.ExportAsFixedFormat(pdfpathbeilage.Replace(Path.GetExtension(pdfpathbeilage), ".pdf"),
						WdExportFormat.wdExportFormatPDF, false, WdExportOptimizeFor.wdExportOptimizeForPrint, WdExportRange.wdExportAllDocument, 1, 1,
						WdExportItem.wdExportDocumentContent, false, true, WdExportCreateBookmarks.wdExportCreateNoBookmarks, true,
						true, false, ref missing);

					WordDocument.Close(ref missing, ref missing, ref missing);
					break;

				case ".xls":
				case ".xlsx":
					var appXl = new Microsoft.Office.Interop.Excel.Application();
					ExcelDocument = appXl.Workbooks.Open(pdfpathbeilage, Type.Missing, Type.Missing,
						Type.Missing, Type.Missing, Type.Missing, Type.Missing,
						Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing,
						Type.Missing, Type.Missing);
					ExcelDocument.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF,
						pdfpathbeilage.Replace(Path.GetExtension(pdfpathbeilage), ".pdf"),
						Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
					ExcelDocument.Close(Type.Missing, Type.Missing, Type.Missing);
					break;
				case ".jpg":

					using (FileStream fs = new FileStream(pdfpathbeilage.Replace(Path.GetExtension(pdfpathbeilage), ".pdf"), FileMode.Create, FileAccess.Write, FileShare.None))
					{
						using (iTextSharp.text.Document doc = new iTextSharp.text.Document())
						{
							using (iTextSharp.text.pdf.PdfWriter writer = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, fs))
							{
								doc.Open();

								iTextSharp.text.Image img = iTextSharp.text.Image.GetInstance(pdfpathbeilage);
								img.SetAbsolutePosition(0, 0);

								// The page is sized to the image's width and height with the image
								// at the origin, so one page holds exactly the picture.
								doc.SetPageSize(new iTextSharp.text.Rectangle(0, 0, img.Width, img.Height));
								doc.NewPage();
								writer.DirectContent.AddImage(img, false);
								doc.Close();
							}
						}
					}
					break;
				
				default:
					MessageBox.Show("Bitte ein gülties Format auswählen. Die unterstützen Formate sind: doc, docx, xls, xlsx und jpg.");
					return string.Empty;
			}

			return pdfpathbeilage.Replace(Path.GetExtension(pdfpathbeilage), ".pdf");

		}

		/// <summary>
		/// Appends every page in order. Both sources are opened in Import mode, which PdfSharp
		/// needs for adding their pages to another document.
		/// </summary>
		public static void CopyPages(PdfDocument from, PdfDocument to)
		{
			for (int i = 0; i < from.PageCount; i++)
			{
				to.AddPage(from.Pages[i]);
			}
		}

		/// <summary>
		/// Decides from the attachment path stored by the last merge, not from pdfpath. It deletes
		/// pdfpath and returns true only when that original attachment was not a PDF, so that
		/// pdfpath is the converted copy.
		/// </summary>
		public static bool DeletePdf( string pdfpath )
		{
			if( Path.GetExtension(_pdfpathbeilageOrg).ToLowerInvariant() != ".pdf")
			{
				File.Delete(pdfpath);
				return true;
			}
			return false;
		}
	}
}
