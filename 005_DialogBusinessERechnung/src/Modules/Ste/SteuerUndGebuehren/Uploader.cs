namespace Dialog.Business.ERechnung.Modules.Ste.SteuerUndGebühren
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.IO;
    using System.Linq;
    using System.Xml.Linq;
    using Geb;
    using Model;

    /// <summary>
    /// Hands the e-bill XML files (and the invoice PDF) to the e-bill B2B upload service.
    /// </summary>
    public static class Uploader
    {
        public const string FileTypeXml = "EAI.XML";
        public const string FileTypePdf = "PDF";

        /// <summary>
        /// Uploads the fee invoice {billerId}_{transactionId}.xml from the biller's XML_Pfad_NG (written by
        /// CreateXmlFileGeb) and, where given, its PDF; on success the invoice's protocol records the upload.
        /// </summary>
        public static bool UploadService(string transactionId, string pdfPath, string billerId)
        {
            string xmlPath = Convert.ToString(Query("SELECT XML_Pfad_NG FROM TbEreEBillKonfiguration WHERE BillerID = @billerId",
                "@billerId", billerId).Rows[0]["XML_Pfad_NG"]);
            string xmlFile = Path.Combine(xmlPath, $"{billerId}_{transactionId}.xml");

            var invoices = new[] { new Invoice { TransactionID = transactionId, FileType = FileTypeXml, Data = File.ReadAllBytes(xmlFile) } }.ToList();
            if (!string.IsNullOrEmpty(pdfPath) && File.Exists(pdfPath))
                invoices.Add(new Invoice { TransactionID = transactionId, FileType = FileTypePdf, Data = File.ReadAllBytes(pdfPath) });

            if (!Upload(billerId, invoices.ToArray()))
                return false;

            string fakfaktId = FakFaktId(transactionId);
            if (fakfaktId != null)
                GebHelper.InsertIntoERechnungProtokoll(fakfaktId, "Rechnung an Post übermittelt");
            return true;
        }

        /// <summary>
        /// Uploads a tax invoice XML (written by CreateXmlFileSte / CreateNewXmlFileSte); biller and transaction come from the file.
        /// </summary>
        public static bool UploadServiceSte(string xmlFile)
        {
            string billerId = XDocument.Load(xmlFile).Descendants().First(e => e.Name.LocalName == "BillerID").Value;
            string transactionId = SteHelper.GetTansactionIdFromXml(xmlFile);
            return Upload(billerId, new[] { new Invoice { TransactionID = transactionId, FileType = FileTypeXml, Data = File.ReadAllBytes(xmlFile) } });
        }

        /// <summary>
        /// Tests the connection to the e-bill service for the biller: the service's answer, or why it failed.
        /// </summary>
        public static string ExecutePing(string billerId)
        {
            try
            {
                return new UploadInvoice().ExecutePing(billerId);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        private static bool Upload(string billerId, Invoice[] invoices)
        {
            var report = new UploadInvoice().UploadFilesReport(billerId, invoices);
            return report.Length == invoices.Length && report.All(x => x.ProcessingState == "OK");
        }

        /// <summary>The TbFakFakt_ID of the invoice number, or null.</summary>
        internal static string FakFaktId(string transactionId)
        {
            var rows = Query("SELECT TbFakFakt_ID FROM TbFakFakt WHERE FaktNr = @faktNr", "@faktNr", transactionId).Rows;
            return rows.Count > 0 ? Convert.ToString(rows[0][0]) : null;
        }

        private static DataTable Query(string sql, params object[] parameters)
        {
            var command = new SqlCommand(sql, SQLManager.Inst.Con);
            for (int i = 0; i + 1 < parameters.Length; i += 2)
                command.Parameters.AddWithValue((string)parameters[i], parameters[i + 1]);
            var table = new DataTable();
            new SqlDataAdapter(command).Fill(table);
            return table;
        }
    }
}
