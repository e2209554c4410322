/*
 * Being dual, the interface can be bound early through its vtable or late through IDispatch. Its
 * members take connection data (Init, InitSte), build e-bill XML from ids or a filled
 * ISteuerRechnung, upload, read registration and protocol lists as counts, keep a log file, handle
 * PDFs and expose test calls.
 */
using System.Runtime.InteropServices;

namespace ObriTra.Interop
{
    /// <summary>
    /// The COM interface of ObriTra.Programm: its public methods as the ERP calls them.
    /// </summary>
    [ComVisible(true)]
    [Guid("7C8040E2-AFD6-4F38-9EBA-AE5A06D55E3F")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IComInterop
    {
        void Init(string strDbSource, string strDbDatabase, string strDbUser, string strDbPasswort);
        void InitSte(string connectionString);
        string GetBase64(string strPath);
        string CreateXmlFileGeb(string strTbFibSerieId, string strPdfPath, string strBillerId, double dblFaktFaktId);
        string CreateXmlFileSte(int steuerObjektId, int fileId, string connectionStringFileDb);
        string CreateNewXmlFileSte(ISteuerRechnung steuerrechnung);
        string DownloadFileFromDb(int fileId, string connectionStringFileDb);
        string CheckEBillAccountIdForSteuerObjekt(int steuerObjektId);
        bool UploadService(string strTransactionId, string strPdfPath, string strBillerId);
        bool UploadServiceSte(string xmlFile);
        void ShowLogFile(string logFilename);
        string GetLogFilename();
        void AddToLogFile(string content);
        int GetRegistrationList();
        int GetRegistrationProtocolList();
        string UpdatePersonFromXML(string xmlFile);
        string ExecutePing(string billderId);
        int GetProcessProtocolList();
        /// <summary>
        /// These two take the same argument types that OnError and OnRechnungenListChanged of
        /// IComInteropEvents deliver to COM sinks.
        /// </summary>
        void OnErrorEvent(ErrorMessageArgs eargs);
        void OnRechnungenListChangedEvent(RechnungenListEventArgs eargs);
        void LoadERechnungCockpit();
        /// <summary>
        /// This is the only member that returns a second value; COM callers receive the out flag as
        /// a by-reference parameter.
        /// </summary>
        string MergePdfWithBeilage(string pdfpathfaktura, string pdfpathbeilage, out bool orginaleBeilageIstPdf);
        bool DeletePdf(string pdfpath);
        object TestSettings();
        void TestException();
        RechnungenListEventArgs TestEvents();
        string RecreatePdf(string filename);
    }
}
