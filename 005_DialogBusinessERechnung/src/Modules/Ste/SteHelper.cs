/*
 * Supplies the database, file and logging helpers for sending tax invoices as e-bills.
 * GetFakturaDataSet reads one tax object's invoice data. GetFileBase64 and DownloadFileFromDb
 * fetch the stored PDF from a separate file database, and the PDF routines rewrite it with
 * PdfSharp before it is embedded. Most queries run on the shared SQLManager.Inst connection, and
 * GetFakturaDataSet expects the caller to have opened it. GetFileBase64 briefly points that
 * connection at the file database and then restores it. Both file readers ask UseDmsBlob whether
 * TbDmsBlob or TbGMXFileVersion holds the file, and logging appends timestamped lines to one file
 * per process.
 */
namespace Dialog.Business.ERechnung.Modules.Ste
{
    using PdfSharp.Pdf;
    using PdfSharp.Pdf.IO;
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Xml.Linq;
    using Helpers;
    using Model;

    /// <summary>
    /// All members are static; the only state is LogFileName, which is fixed once per process.
    /// </summary>
    public static class SteHelper
    {
        /// <summary>
        /// Returns a DataSet whose table "FAKTURA" holds the tax postings (STEUERPOSTEN = 1) of the
        /// given tax object. Callers read only the first row.
        /// </summary>
        public static DataSet GetFakturaDataSet(int steuerObjekt)
        {
            // The inner joins drop a posting that lacks a debtor, person, billing setup or a
            // TbSteSysSte row for its year. StartDateAchievement and EndDateAchievement are built
            // with style 104 (dd.mm.yyyy) as 1 January and 31 December of p.Jahr. For postal
            // accounts ('P') longer than four characters, '010001234' becomes '01-123-4': the
            // first two characters, the middle cast to decimal to drop leading zeros, then the
            // last character. All five amount columns carry the same SALDO.
            var sqlSte = $@"select 
 f.BezStelle,
 f.Adresse1,
 f.EMail,
 f.PLZOrt,
 p.STEUEROBJEKT,
 p.FAKTDAT as DeliveryDate, 
 (select max(ppt.TBDEBPOSTENPOS_ID) from TBDEBPOSTENPOS ppt where ppt.TBDEBPOSTEN_ID = p.TBDEBPOSTEN_ID) as TransactionID, 
 (select max(ppd.TBDEBPOSTENPOS_ID) from TBDEBPOSTENPOS ppd where ppd.TBDEBPOSTEN_ID = p.TBDEBPOSTEN_ID) as DocumentID, 
 FAKTDAT as DocumentDate, 
 (convert(datetime, '01.01.' + cast(p.Jahr as varchar), 104)) as StartDateAchievement, 
 (convert(datetime, '31.12.' + cast(p.Jahr as varchar), 104)) as EndDateAchievement, 
 p.VALUTA as PaymentDueDate, 
 case when SysVesrKontoArt = 'P' 
    then 
    case when len(SysVesrTeilNr) > 4
       then
       CAST(SUBSTRING(SysVesrTeilNr, 1, 2) as varchar) + '-' +
       CAST(CAST(SUBSTRING(SysVesrTeilNr, 3, len(SysVesrTeilNr) - 3) AS decimal(18)) as varchar) + '-' +
       CAST(SUBSTRING(REVERSE(SysVesrTeilNr), 1, 1) as varchar)
    else
       SysVesrTeilNr
    end
 else SysVesrTeilNr end as ESRCustomerNumber, 
 (select IBANKontoQR from TbGmxZahlstellen z where z.ZAHLST_CD = s.SysZaStCd) IBANKontoQR,
(select max(RefNr) from TBDEBPOSTENPOS ppe where TRANSAKTIONSART_CD = 'StSo' AND ppe.TBDEBPOSTEN_ID = p.TBDEBPOSTEN_ID) as ESRReferenceNumber, 
 d.TBADRPERSON_ID as ReceiverParty, 
 a.EBillAccountID as EBillAccountID, 
 p.BETREFF as ProductDescription, 
 p.SALDO as AmountInclusiveTax, 
 p.SALDO as AmountExclusiveTax, 
 p.SALDO as TotalAmountExclusiveTax, 
 p.SALDO as TotalAmountInclusiveTax, 
 p.SALDO as TotalAmountDue 
 from TBDEBPOSTEN p 
 inner 
 join TbSteSysSte s on s.SysJahr = p.JAHR
inner join TBDEBDEBITOR d on d.TBDEBDEBITOR_ID = p.TbDebDebitor_ID_Adr
inner join TBADRPERSON a on d.TBADRPERSON_ID = a.TBADRPERSON_ID
inner join TbFakFaktSetup f on p.TbFakFaktSetup_ID = f.TbFakFaktSetup_ID
where p.STEUERPOSTEN = 1" +
             $@" and p.steuerobjekt = {steuerObjekt}";

            // Callers index the result by the table name "FAKTURA", so it must match.
            return SQLManager.Inst.CreateSqlDataset(sqlSte, "FAKTURA");
        }

        /// <summary>
        /// Returns the latest stored version of a file as a Base64 string read from the file
        /// database, or null when no row matches.
        /// </summary>
        public static string GetFileBase64(int fileId, string connectionString)
        {
            string sqlFile;
            // UseDmsBlob queries the current connection, so it must run before the switch to the
            // file database below.
            if (UseDmsBlob())
            {
                // The XML xs:base64Binary cast encodes the binary column on the server, so the row
                // arrives as text.
                sqlFile = $@"select cast('' as xml).value('xs:base64Binary(sql:column(""TbDmsBlob.Datei""))', 'varchar(max)') base64String from TbDmsBlob" +
                          $@" where TbGmxDatei_ID = {fileId}";
            }
            else
            {
                // Only the row flagged LastVersion = 1 is read.
                sqlFile = $@"select cast('' as xml).value('xs:base64Binary(sql:column(""TbGMXFileVersion.FileObject""))', 'varchar(max)') base64String from TbGMXFileVersion where LastVersion = 1" +
                              $@" and TbGMXFile_ID = {fileId}";
            }

            // The shared connection is swapped to the file database and then reset to its previous
            // string and reopened. Callers that continue querying the main database depend on this
            // restore.
            var previousConnectionString = SQLManager.Inst.Con.ConnectionString;
            SQLManager.Inst.ConSet(connectionString);
            SQLManager.Inst.ConOpen();
            var ds = SQLManager.Inst.CreateSqlDataset(sqlFile, "FILE");
            SQLManager.Inst.ConClose();
            SQLManager.Inst.ConSet(previousConnectionString);
            SQLManager.Inst.ConOpen();
            // FirstOrDefault yields null for an empty result.
            return ds.Tables["FILE"].Rows.Cast<DataRow>().Select(dataRow => SQLManager.Inst.GetFieldValue(dataRow, "base64String")).FirstOrDefault();
        }

        /// <summary>
        /// Loads the stored PDF, copies its pages into a new PdfSharp document and returns the
        /// saved copy as Base64. A null from GetFileBase64 makes Convert.FromBase64String throw
        /// ArgumentNullException.
        /// </summary>
        public static string GetConvertedFileBase64(int fileId, string connectionString)
        {
            var source = Convert.FromBase64String(GetFileBase64(fileId, connectionString));

            using (var ms = new MemoryStream(source))
            {
                // Pages can only be added to another document when the source is opened in Import
                // mode.
                PdfDocument inputDocument = PdfReader.Open(ms, PdfDocumentOpenMode.Import);
                PdfDocument outputDocument = new PdfDocument();
                foreach (PdfPage page in inputDocument.Pages)
                {
                    outputDocument.AddPage(page);
                }

                using (MemoryStream stream = new MemoryStream())
                {
                    outputDocument.Save(stream, false);
                    // Saving leaves the stream position at its end, so it is rewound before the
                    // bytes are read out.
                    byte[] bytes = new byte[stream.Length];
                    stream.Seek(0, SeekOrigin.Begin);
                    stream.Flush();
                    stream.Read(bytes, 0, (int)stream.Length);
                    // Reparsing the saved output makes a result that PdfSharp cannot read throw
                    // here rather than later.
                    PdfDocument testDocument = PdfReader.Open(stream, PdfDocumentOpenMode.Import);
                    return Convert.ToBase64String(bytes);
                }
            }
        }

        /// <summary>
        /// Reads the global parameter KAT_ERechnung_Biller_ID. It throws if the value is blank or
        /// does not parse as a long, for example "12A".
        /// </summary>
        public static long GetBillerId()
        {
            var billerId = MainHelper.GetGlobalValue("KAT_ERechnung_Biller_ID");
            if (string.IsNullOrWhiteSpace(billerId))
            {
                throw new InvalidEnumArgumentException("Die eindeutige Biller-Identifikation 'KAT_ERechnung_Biller_ID' ist nicht vorhanden oder leer.");
            }

            if (long.TryParse(billerId, out long result))
                return result;

            throw new InvalidEnumArgumentException("Die eindeutige Biller-Identifikation 'KAT_ERechnung_Biller_ID' liegt nicht im erwarteten Format vor.");
        }

        private static string GetLogPath()
        {
            return MainHelper.GetGlobalValue("KAT_ERechnung_LogPath");
        }

        /// <summary>
        /// Computed once when the type is initialised, from the current date and a new GUID. Every
        /// AddToLogFile call in one process writes to the same file, and each run gets a new file.
        /// </summary>
        private static readonly string LogFileName = $"E-Rechnung-Transfer-STE-{DateTime.Now:yyyyMMdd}-{System.Guid.NewGuid()}.log";

        /// <summary>
        /// Returns true or throws; it never returns false. Directory.Exists also reports false for
        /// a null path or a directory that cannot be accessed.
        /// </summary>
        public static bool CheckLogPath()
        {
            var logPath = GetLogPath();
            var fileHint = $"Das Log-Verzeichnis " + logPath + " für die Protokollierung der Ergebnisse ist nicht vorhanden oder der Zugriff wurde verweigert." + Environment.NewLine +  "Prüfen Sie den fesgelegten globalen Parameter KAT_ERechnung_LogPath";
            if (!Directory.Exists(logPath))
                throw new DirectoryNotFoundException(fileHint);
            // Writing the first entry also creates the log file.
            AddToLogFile("Start");
            return true;
        }

        public static string GetLogFilename()
        {
            return Path.Combine(GetLogPath(), LogFileName);
        }

        /// <summary>
        /// Prefixes the text with the time to milliseconds and appends it with a line break.
        /// File.AppendAllText creates the file if it does not exist yet.
        /// </summary>
        public static void AddToLogFile(string content)
        {
            var info = $"[{DateTime.Now:HH:mm:ss:fff}]: {content}{Environment.NewLine}";
            File.AppendAllText(GetLogFilename(), info);
        }

        /// <summary>
        /// Hands the path to Process.Start so the system opens it with the associated program.
        /// </summary>
        public static void ShowLogFile(string logFilename)
        {
            Process.Start(logFilename);
        }

        /// <summary>
        /// Returns the value of the first TransactionID element anywhere in the file, or null if
        /// there is none. The name has no namespace, so elements inside an XML namespace do not
        /// match.
        /// </summary>
        public static string GetTansactionIdFromXml(string xmlFile)
        {
            XDocument xmlFileContent = XDocument.Load(xmlFile);
            var transactionIds = xmlFileContent.Descendants("TransactionID");

            return transactionIds.FirstOrDefault()?.Value;

        }

        /// <summary>
        /// Resolves the person behind a tax object through TbSteSubjekt and TbSteObjekt and returns
        /// a German status message about that person's e-bill account. It throws when no person is
        /// found, and only the first row is used.
        /// </summary>
        public static string CheckEBillAccountIdForSteuerObjekt(int steuerObjekt)
        {
            var sql = $@"select p.* from TBADRPERSON p inner join TbSteSubjekt s on p.TBADRPERSON_ID = s.StSAdrID 
                           inner join TbSteObjekt o on s.StSID = o.StOStSID" +
                           $@" where o.StOID = {steuerObjekt}";
            SQLManager.Inst.ConOpen();
            var ds = SQLManager.Inst.CreateSqlDataset(sql, "CHECK");
            if (ds.Tables["CHECK"].Rows.Count == 0)
                throw new ArgumentException(
                    $"Für das festgelegten Steuerobjekt {steuerObjekt} kann keine Person ermittelt werden"
                );
            var dataRow = ds.Tables["CHECK"].Rows[0];
            if (dataRow == null)
                throw new ArgumentException(
                    $"Für das festgelegten Steuerobjekt {steuerObjekt} kann keine Person ermittelt werden"
                );
            // Trim applies only to the "(ID: …)" part, giving for example "Vorname Name (ID: 42)".
            var person = SQLManager.Inst.GetFieldValue(dataRow, "Vorname") + " " +
                         SQLManager.Inst.GetFieldValue(dataRow, "Name") + " " +
                         $"(ID: {SQLManager.Inst.GetFieldValue(dataRow, "TBADRPERSON_ID")})".Trim()

                ;
            var eBillAccountId = SQLManager.Inst.GetFieldValue(dataRow, "EBillAccountID");
            if (string.IsNullOrWhiteSpace(eBillAccountId))
            {
                return "Die Person " + person + " hat keinen gültigen E-Bill-Account.";
            }
            else
            {
                // An account counts as valid only if it parses as a long; any other non-blank
                // value yields the invalid message.
                if (long.TryParse(eBillAccountId, out long result))
                {
                    return $"Die Person {person} hat folgenden E-Bill-Account:" + Environment.NewLine
                           + eBillAccountId + ".";
                }
                else
                {
                    return $"Die Person {person} hat einen ungültigen E-Bill-Account:" + Environment.NewLine
                           + eBillAccountId + ".";
                }
            }
        }

        /// <summary>
        /// Opens the shared connection if needed and reads the global flag
        /// GMX_DMSTABLENAME_ISGMXDATEI. It returns true only for the exact text "1"; a NULL value
        /// becomes '0', and a missing row gives null, so both return false.
        /// </summary>
        public static bool UseDmsBlob()
        {
            if (SQLManager.Inst.Con.State != ConnectionState.Open)
            {
                SQLManager.Inst.ConOpen();
            }

            var sql = $@"select cast(isnull(INHALT, '0') as varchar(max)) INHALT from TBGMXGLOBAL where CODEKEY = 'GMX_DMSTABLENAME_ISGMXDATEI'";

            var usedmsBlob = SQLManager.Inst
                                       .CreateSqlDataset(sql, "GLOBAL")
                                       .Tables["GLOBAL"]
                                       .Rows.Cast<DataRow>().Select(dataRow => SQLManager.Inst.GetFieldValue(dataRow, "INHALT"))
                                       .FirstOrDefault();
            if (usedmsBlob == "1")
                return true;

            return false;
        }

        /// <summary>
        /// Writes the latest stored version of a file to a new temp file and returns its path, or
        /// null when no row exists.
        /// </summary>
        public static string DownloadFileFromDb(int fileId, string connectionString)
        {
            string filename = null;
            string query;
            if (UseDmsBlob())
            {
                query = $"select Datei FileObject, DateiTyp FileType from TbDmsBlob " +
                        $" where TbGmxDatei_ID = {fileId}";
            }
            else
            {
                query = $"select FileObject, FileType from TbGMXFileVersion where LastVersion = 1" +
                        $" and TbGMXFile_ID = {fileId}";
            }
            // This read uses its own SqlConnection on the checked file-database string and leaves
            // the shared connection untouched.
            using (var connection = new System.Data.SqlClient.SqlConnection(SQLManager.GetCheckedConnectionString(connectionString)))
            {
                connection.Open();
                using (var command = new System.Data.SqlClient.SqlCommand(query, connection))
                {
                    using (var reader = command.ExecuteReader())
                    {
                        if (reader.HasRows)
                        {
                            reader.Read();
                            // Passing a null buffer makes GetBytes return the field's total
                            // length, which sizes the buffer for the second call.
                            var size = reader.GetBytes(0, 0, null, 0, int.MaxValue);
                            byte[] buffer = new byte[size];
                            reader.GetBytes(0, 0, buffer, 0, buffer.Length);
                            var fileType = reader["FileType"];
                            // A stored type such as "pdf" becomes ".pdf", while ".pdf" is kept as
                            // it is.
                            if (!fileType.ToString().StartsWith("."))
                            {
                                fileType = $".{fileType}";
                            }

                            // The GUID name avoids clashes in the temp folder; the caller owns the
                            // file afterwards.
                            filename = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}{fileType}");
                            using (var fileWriter = new FileStream(filename, FileMode.Create, FileAccess.Write))
                            {
                                fileWriter.Write(buffer, 0, buffer.Length);
                                fileWriter.Flush();
                                fileWriter.Close();
                            }
                        }
                        reader.Close();
                    }
                }

                connection.Close();
            }

            return filename;
        }

        /// <summary>
        /// Copies every page of a PDF on disk into a new document saved under a GUID name in the
        /// temp folder, and returns that path.
        /// </summary>
        public static string RecreatePdf(string filename)
        {
            PdfDocument inputDocument = PdfReader.Open(filename, PdfDocumentOpenMode.Import);
            PdfDocument outputDocument = new PdfDocument();
            foreach (PdfPage page in inputDocument.Pages)
            {
                outputDocument.AddPage(page);
            }

            var tempFileName = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.pdf");
            outputDocument.Save(tempFileName);
            try
            {
                // Reopening the saved file checks that PdfSharp can read what it just wrote.
                PdfDocument testDocument = PdfReader.Open(tempFileName);
            }
            catch (Exception e)
            {
                // The rethrown exception carries only the original message, not the original type
                // or stack trace.
                throw new Exception(e.Message);
            }

            return tempFileName;
        }
    }
}
