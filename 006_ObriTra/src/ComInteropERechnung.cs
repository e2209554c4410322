/*
 * Exposes one COM-visible entry class through which a COM client drives e-invoice work: it sets
 * the shared database connection, builds invoice XML, uploads and downloads, updates customer
 * records and reports delivery errors. Almost every member hands off to a static helper, so this
 * class mostly adapts arguments and results for COM. State is shared through the singleton
 * SQLManager.Inst, so Init or InitSte has to run before any member that reads or writes the
 * database, such as UpdatePersonFromXML and ErrorHandlingPost. Two events let the object call back
 * into the COM client, and RechnungItem is the COM-visible record that carries invoice data in
 * those callbacks.
 */
using System;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Dialog.Business.ERechnung.Modules.Geb;
using Dialog.Business.ERechnung.Modules.Ste;
using Dialog.Business.ERechnung.Model;
using Dialog.Business.ERechnung.Modules.Ste.SteuerUndGebühren;
using System.Data;
using System.Xml.Serialization;
using Dialog.Business.ERechnung.Properties;
using ObriTra.Interop;

namespace ObriTra
{
    /// <summary>
    /// With ClassInterfaceType.None, COM clients reach this class only through IComInterop, and
    /// IComInteropEvents is the source interface through which its events reach COM subscribers;
    /// ProgId and Guid are the names COM uses to create it.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None),
    ComSourceInterfaces(typeof(IComInteropEvents)),
      Guid("0C216A19-E1B7-4b05-86D3-4C516BDDC041"),
      ComVisible(true),
      ProgId("ObriTra.Programm")]
    public class Programm : IComInterop
    {
        /// <summary>
        /// Sets the connection on the shared SQLManager singleton from separate server, database,
        /// user and password values.
        /// </summary>
        public void Init(string strDbSource, string strDbDatabase, string strDbUser, string strDbPasswort)
        {
            SQLManager.Inst.ConSet(strDbSource, strDbDatabase, strDbUser, strDbPasswort);
        }

        /// <summary>
        /// Takes a full connection string for the same singleton and also runs the log-path check,
        /// so calling InitSte instead of Init changes the log setup as well.
        /// </summary>
        public void InitSte(string connectionString)
        {
            SQLManager.Inst.ConSet(connectionString);
            SteHelper.CheckLogPath();
        }
       
        public string GetBase64(string strPath)
        {
            PdFtoBase64 oPdfToBase64 = new PdFtoBase64();
            return oPdfToBase64.GetBase64FromPdf(strPath);
        }

        /// <summary>
        /// If an exception is thrown, its message is returned in place of the normal result, so the
        /// caller gets a string either way and has to inspect the text to tell the two apart; the
        /// Ste methods below follow the same pattern.
        /// </summary>
        public string CreateXmlFileGeb(string strTbFibSerieId, string strPdfPath, string strBillerId, double dblFaktFaktId)
        {
            try
            {
                return GebXmlCreator.CreateXmlFileInner(strTbFibSerieId, strPdfPath, strBillerId,dblFaktFaktId);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public string CreateXmlFileSte(int steuerObjektId, int fileId, string connectionStringFileDb)
        {
            try
            {
                return SteXmlCreator.CreateXmlFileInner(steuerObjektId, fileId, connectionStringFileDb);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Converts the COM-facing invoice object to its internal form before building the XML, so
        /// any conversion error is also returned as message text.
        /// </summary>
        public string CreateNewXmlFileSte(ISteuerRechnung steuerrechnung)
        {
            try
            {
                return SteXmlCreator.CreateXmlFileInternal(steuerrechnung.GetInternalSteuerRechnung());
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public string DownloadFileFromDb(int fileId, string connectionStringFileDb)
        {
            try
            {
                return SteHelper.DownloadFileFromDb(fileId, connectionStringFileDb);
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        public string CheckEBillAccountIdForSteuerObjekt(int steuerObjektId)
        {
            return SteHelper.CheckEBillAccountIdForSteuerObjekt(steuerObjektId);
        }

        public bool UploadService(string strTransactionId, string strPdfPath, string strBillerId)
        {
            return Uploader.UploadService(strTransactionId, strPdfPath, strBillerId);
        }

        public bool UploadServiceSte(string xmlFile)
        {
            return Uploader.UploadServiceSte(xmlFile);
        }

        public void ShowLogFile(string logFilename)
        {
            SteHelper.ShowLogFile(logFilename);
        }

        public string GetLogFilename()
        {
            return SteHelper.GetLogFilename();
        }

        public void AddToLogFile(string content)
        {
            SteHelper.AddToLogFile(content);
        }

        public int GetRegistrationList()
        {
            return Downloader.GetRegistrationList();
        }

        public int GetRegistrationProtocolList()
        {
            return Downloader.GetRegistrationProtocolList();
        }

        /// <summary>
        /// Static, so it is not part of the COM instance interface.
        /// </summary>
        public static void  UpdatePersonFromCsv(int intCountRecord, string strCsv, string logPath, decimal eBillKonfigurationId)
        {
            UpdatePerson updatePerson = new UpdatePerson();
            // The CSV text goes through WriteStringToTxt first, and the content it hands back in
            // csvContent is what gets parsed, not strCsv itself.
            GebHelper.WriteStringToTxt(strCsv, logPath, out string csvContent);
            try
            {
                // The incoming count plus the number of updated records only decides whether
                // DeleteFile runs; intCountRecord is a value parameter, so the total never goes
                // back to the caller.
                intCountRecord = intCountRecord + updatePerson.UpdatePersonFromCSV(csvContent, logPath,"1", eBillKonfigurationId);
                // For example, 0 passed in and 3 records updated gives 3, so the file is deleted;
                // 0 updated with 0 passed in leaves it in place.
                if (intCountRecord > 0)
                {
                    GebHelper.DeleteFile();
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Fehler beim Updaten der Personen: " + ex.Message);
            }
        }

        public string UpdatePersonFromXML(string xmlFile)
        {
            // Only active configurations are loaded, and each row runs one update pass, so if no
            // rows are active the XML file is never read.
            DataSet ds = SQLManager.Inst.CreateSqlDataset("SELECT * FROM TbEreEBillKonfiguration WHERE Aktiv = 1", "TbEreEBillKonfiguration");

            foreach (DataRow drDataRow in ds.Tables["TbEreEBillKonfiguration"].Rows)
            {
                //Update person here
                UpdatePerson updatePerson = new UpdatePerson();
                // The file is read and deserialized again on every loop pass, so each
                // configuration gets its own CustomerRegistrationMessage instance.
                var sr = new StringReader(File.ReadAllText(xmlFile, Encoding.UTF8));
                XmlSerializer serializer = new XmlSerializer(typeof(ObriTra.CustomerRegistrationMessage));
                CustomerRegistrationMessage result = (CustomerRegistrationMessage)serializer.Deserialize(sr);

                decimal eBillKonfigurationId = Convert.ToDecimal(SQLManager.Inst.GetFieldValue(drDataRow, "TbEreEBillKonfiguration_ID"));
                string logPath = SQLManager.Inst.GetFieldValue(drDataRow, "Log_Pfad_NG");

                updatePerson.UpdatePersonFromXML(result,logPath,"1", eBillKonfigurationId);
            }
            // Always returns an empty string; a failure shows up as a thrown exception, not as
            // return text.
            return "";
        }
        public string ExecutePing(string billderId)
        {
            return Uploader.ExecutePing(billderId);
        }

        public int GetProcessProtocolList()
        {
            return Downloader.GetProcessProtocolList();
        }
        /// <summary>
        /// Turns a postal reason code into German error text, writes code, status and text to the
        /// history row of the invoice whose FaktNr equals transactionId, and then shows a message
        /// box.
        /// </summary>
        public static void ErrorHandlingPost(string errorCode, string transactionId, string reasonText)
        {
            // Starts with a space, so every message carries a leading blank; with an unknown code
            // such as "99" the text is the space followed by reasonText.
            string strFehlertext = " ";
            string status = "NOK";
            switch (errorCode)
            {
                case "13":
                    strFehlertext = strFehlertext + "Das dazugehörige PDF der Rechnung wurde noch nicht eingeliefert";
                    break;
                case "01":
                    strFehlertext = strFehlertext + "ESRReferenceNr Prüfung ist fehlgeschlagen (Syntax).";
                    break;
                case "02":
                    strFehlertext = strFehlertext + "EbillAccountID existiert nicht!";
                    break;
                case "03":
                    strFehlertext = strFehlertext + "EBillAccountID ist formell falsch (Syntax).";
                    break;
                case "04":
                    strFehlertext = strFehlertext + "EBillAccountID ist gelöscht und akzeptiert keine E-Rechnungen mehr.";
                    break;
                case "05":
                    strFehlertext = strFehlertext + "Die Rechnung kann nicht überschrieben werden, da sie bereits signiert oder weitergeleitet ist.";
                    break;
                case "06":
                    strFehlertext = strFehlertext + "Rechnungssteller ist nicht signiert.";
                    break;
                case "07":
                    strFehlertext = strFehlertext + "Die BillerID ist gelöscht.";
                    break;
                case "103":
                    strFehlertext = strFehlertext + "Ungültig aufgrund Stammdateneintrag (SIX Paynet).";
                    break;
                case "25":
                    strFehlertext = strFehlertext + "Der Rechnungsempfänger hat die Rechnung abgelehnt.";
                    // Code "25" is the only case that records status OK, because a rejection by
                    // the recipient still counts as processed; all other codes keep NOK.
                    status = "OK";
                    break;
                default:
                    strFehlertext = strFehlertext + reasonText;
                    break;
            }
            // Single quotes in the text are turned into double quotes, since the text is put into
            // the SQL string between single quotes.
            strFehlertext = strFehlertext.Replace("'","\"");

            // errorCode and transactionId go through EscapeSql, while status can only be "OK" or
            // "NOK", and the text was already cleaned of single quotes on the line above.
            string sql = "ReasonCode = '" + EscapeSql(errorCode) + "', StatusPost = '" + status + "', ReasonText ='" + strFehlertext + "'";
            SQLManager.Inst.Update("TbFakERechnungHistory", sql, "TbFakFakt_ID =" + SQLManager.Inst.GetFieldValue("TbFakFakt", "TbFakFakt_ID", "FaktNr = '" + EscapeSql(transactionId) + "'"));
            MessageBox.Show("Die Rechnung:" + transactionId + " konnte nicht von der Post verarbeitet werden." + Environment.NewLine + "Fehler:" + strFehlertext);
        }

        /// <summary>
        /// Doubles each single quote, so O'Brien becomes O''Brien; null stays null, which adds
        /// nothing when the result is concatenated.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
       
        public delegate void ErrorEventHandler(ErrorMessageArgs eargs);
        public event ErrorEventHandler OnError;
        public void OnErrorEvent(ErrorMessageArgs eargs)
        {
            // The null-conditional call means raising the event with no subscriber does nothing
            // and does not throw.
            OnError?.Invoke(eargs);
        }

        public delegate void RechnungenListEventHandler(RechnungenListEventArgs eargs);
        public event RechnungenListEventHandler OnRechnungenListChanged;
        public void OnRechnungenListChangedEvent(RechnungenListEventArgs eargs)
        {
            OnRechnungenListChanged?.Invoke(eargs);
        }
        public void LoadERechnungCockpit()
        {
            frmERechnungCockpit cockpitForm = new frmERechnungCockpit();
            cockpitForm.Show();
        }
        /// <summary>
        /// The out flag is filled by PdfMerge and passed straight through to the COM caller.
        /// </summary>
        public string MergePdfWithBeilage(string pdfpathfaktura, string pdfpathbeilage, out bool orginaleBeilageIstPdf)
        {
            return (PdfMerge.MergePdfWithBeilage(pdfpathfaktura, pdfpathbeilage, out orginaleBeilageIstPdf));
        }

        public bool DeletePdf(string pdfpath)
        {
            return (PdfMerge.DeletePdf(pdfpath));
        }
        /// <summary>
        /// Returns the whole Settings.Default object so that a COM client can read its values.
        /// </summary>
        public object TestSettings()
        {
            return Settings.Default;
        }
        /// <summary>
        /// Always throws; through COM interop the client sees this as a failed call with an error
        /// result.
        /// </summary>
        public void TestException()
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Builds fixed sample data with two items, one dated now and one dated today at midnight,
        /// so a client can check how it reads event arguments without real invoices.
        /// </summary>
        public RechnungenListEventArgs TestEvents()
        {
            var aArgs = new RechnungenListEventArgs(new RechnungItem[] 
            { 
                new RechnungItem() 
                { 
                    BillerID = "-=BillerID=-", 
                    DeliveryDate = DateTime.Now, 
                    FileType = "-=FileType=-", 
                    TransactionID = "-=TransactionID=-"
                },
                new RechnungItem() 
                { 
                    BillerID = "-=BillerID 1=-", 
                    DeliveryDate = DateTime.Today, 
                    FileType = "-=FileType 2=-", 
                    TransactionID = "-=TransactionID 1=-"
                }
            });
            return aArgs;
        }
        public string RecreatePdf(string filename)
        {
            return SteHelper.RecreatePdf(filename);
        }
    }

    /// <summary>
    /// Exposed to COM only through iRechnungItem, and used as the element type of the item arrays
    /// carried by RechnungenListEventArgs.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None),
     Guid("DA7A8CD4-1A18-450C-B7CD-C829E650B890"),
     ComVisible(true)]
    public class RechnungItem : iRechnungItem
    {
        public string BillerID { get; set; }

        public string TransactionID { get; set; }

        public DateTime DeliveryDate { get; set; }

        public string FileType { get; set; }
    }
}
