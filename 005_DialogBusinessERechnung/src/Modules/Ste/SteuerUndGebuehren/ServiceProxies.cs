// SOAP client proxies of the e-bill B2B web services (UploadInvoice, DownloadInvoice, BillerDownloadServices),
// with just the operations that Uploader and Downloader call. Their addresses are the settings
// UrlUploadInvoice, UrlDownloadInvoice and UrlBillerDownloadServices.
namespace Dialog.Business.ERechnung.Modules.Ste.SteuerUndGebühren
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Text;
    using System.Xml;
    using System.Xml.Linq;
    using Properties;

    /// <summary>
    /// One upload entry: Uploader sets FileType to EAI.XML or PDF, and ToElement sends Data as
    /// Base64.
    /// </summary>
    public class Invoice
    {
        public string TransactionID { get; set; }
        public string FileType { get; set; }
        public byte[] Data { get; set; }
    }

    /// <summary>
    /// Only ProcessingState is read; Uploader counts the upload as done when there is one result
    /// per invoice and each is OK.
    /// </summary>
    public class ProcessedInvoice
    {
        public string ProcessingState { get; set; }
    }

    /// <summary>
    /// Only CreateDate is read from a listed report; Downloader passes it back to fetch that
    /// report's files.
    /// </summary>
    public class Report
    {
        public DateTime CreateDate { get; set; }
    }

    public class DownloadFile
    {
        public byte[] Data { get; set; }
        public string Filename { get; set; }
    }

    /// <summary>SOAP 1.1 document/literal call of one operation.</summary>
    public abstract class EBillSoapClient
    {
        /// <summary>
        /// Serves as the namespace of all request and result elements and as the start of each
        /// SOAPAction.
        /// </summary>
        public const string Namespace = "http://ch.swisspost.ebill.b2bservice";
        private static readonly XNamespace Ns = Namespace;
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";

        public string Url { get; set; }

        protected XElement Invoke(string operation, params object[] parameters)
        {
            // Parameters alternate name and value: ("BillerID", id, "ArchiveData", false) yields
            // two children in that order, and the i + 1 < Length test ignores a trailing name
            // without a value.
            var request = new XElement(Ns + operation);
            for (int i = 0; i + 1 < parameters.Length; i += 2)
                request.Add(ToElement((string)parameters[i], parameters[i + 1]));
            var envelope = new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", request)));

            var web = (HttpWebRequest)WebRequest.Create(Url);
            web.Method = "POST";
            web.ContentType = "text/xml; charset=utf-8";
            // SOAPAction is the namespace, a slash and the operation, inside double quotes.
            web.Headers.Add("SOAPAction", "\"" + Namespace + "/" + operation + "\"");
            // UTF8Encoding(false) sends no byte order mark, matching the charset given in
            // ContentType.
            byte[] body = new UTF8Encoding(false).GetBytes(envelope.ToString(SaveOptions.DisableFormatting));
            using (var stream = web.GetRequestStream())
                stream.Write(body, 0, body.Length);

            XDocument answer;
            try
            {
                using (var response = web.GetResponse())
                using (var stream = response.GetResponseStream())
                    answer = XDocument.Load(stream);
            }
            catch (WebException ex) when (ex.Response != null)
            {
                // GetResponse throws on an HTTP error status, such as the one a SOAP fault comes
                // with, so the error body is read as well; when that body is not XML, the
                // WebException is thrown again.
                using (var stream = ex.Response.GetResponseStream())
                {
                    try { answer = XDocument.Load(stream); }
                    catch (XmlException) { throw ex; }
                }
            }

            // A Fault anywhere in the answer becomes an Exception carrying its faultstring, or
            // "SOAP Fault" when it has none.
            var fault = answer.Descendants(Soap + "Fault").FirstOrDefault();
            if (fault != null)
                throw new Exception((string)fault.Element("faultstring") ?? "SOAP Fault");
            // For GetRegistrationList, the value is the GetRegistrationListResult element inside
            // GetRegistrationListResponse; when it is missing, the call fails rather than
            // returning nothing.
            var result = answer.Descendants(Ns + operation + "Response").Elements(Ns + operation + "Result").FirstOrDefault();
            if (result == null)
                throw new Exception("Keine Antwort auf " + operation + " von " + Url);
            return result;
        }

        private static XElement ToElement(string name, object value)
        {
            // Values are encoded by type: bytes as Base64, DateTime in round-trip form with its
            // Kind, bool as lowercase true or false, and Invoice arrays as nested Invoice
            // elements. Anything else goes to XElement as content, so a null string gives an empty
            // element.
            if (value is byte[] bytes)
                return new XElement(Ns + name, Convert.ToBase64String(bytes));
            if (value is DateTime date)
                return new XElement(Ns + name, XmlConvert.ToString(date, XmlDateTimeSerializationMode.RoundtripKind));
            if (value is bool flag)
                return new XElement(Ns + name, flag ? "true" : "false");
            if (value is Invoice[] invoices)
                return new XElement(Ns + name, invoices.Select(x => new XElement(Ns + "Invoice",
                    ToElement("TransactionID", x.TransactionID), ToElement("FileType", x.FileType), ToElement("Data", x.Data))));
            return new XElement(Ns + name, value);
        }

        /// <summary>
        /// Returns null when the child is missing, since the explicit string cast of a null
        /// XElement gives null.
        /// </summary>
        protected static string Text(XElement element, string name)
        {
            return (string)element.Element(Ns + name);
        }

        protected static Report[] Reports(XElement result)
        {
            // RoundtripKind keeps the UTC or offset marker, so the same instant goes back
            // unchanged as CreateDate.
            return result.Elements(Ns + "Report").Select(x => new Report
            {
                CreateDate = XmlConvert.ToDateTime(Text(x, "CreateDate"), XmlDateTimeSerializationMode.RoundtripKind)
            }).ToArray();
        }

        protected static DownloadFile[] Files(XElement result)
        {
            // A missing Data element decodes to an empty array through the empty string.
            return result.Elements(Ns + "DownloadFile").Select(x => new DownloadFile
            {
                Filename = Text(x, "Filename"),
                Data = Convert.FromBase64String(Text(x, "Data") ?? "")
            }).ToArray();
        }
    }

    /// <summary>UploadInvoice service: ping and invoice upload.</summary>
    public class UploadInvoice : EBillSoapClient
    {
        public UploadInvoice()
        {
            // Url comes from settings in each constructor and can be replaced before the first
            // call.
            Url = Settings.Default.UrlUploadInvoice;
        }

        public string ExecutePing(string billerId)
        {
            // Value is the concatenated text of the result element.
            return Invoke("ExecutePing", "BillerID", billerId).Value;
        }

        public ProcessedInvoice[] UploadFilesReport(string billerId, Invoice[] invoices)
        {
            // Results are read in document order; nothing matches them to the invoices sent, apart
            // from Uploader's count check.
            return Invoke("UploadFilesReport", "BillerID", billerId, "invoices", invoices)
                .Elements(XName.Get("ProcessedInvoice", Namespace)).Select(x => new ProcessedInvoice
                {
                    ProcessingState = Text(x, "ProcessingState")
                }).ToArray();
        }
    }

    /// <summary>DownloadInvoice service: the biller's registration files.</summary>
    public class DownloadInvoice : EBillSoapClient
    {
        public DownloadInvoice()
        {
            Url = Settings.Default.UrlDownloadInvoice;
        }

        public Report[] GetRegistrationList(string billerId, bool archiveData)
        {
            // ArchiveData is passed to the service as is; Downloader always passes false.
            return Reports(Invoke("GetRegistrationList", "BillerID", billerId, "ArchiveData", archiveData));
        }

        public DownloadFile[] GetRegistration(string billerId, DateTime createDate, bool archiveData)
        {
            // CreateDate selects the report returned by the list call; each returned file keeps
            // its name and bytes.
            return Files(Invoke("GetRegistration", "BillerID", billerId, "CreateDate", createDate, "ArchiveData", archiveData));
        }
    }

    /// <summary>BillerDownloadServices service: registration and process protocols.</summary>
    public class BillerDownloadServices : EBillSoapClient
    {
        public BillerDownloadServices()
        {
            Url = Settings.Default.UrlBillerDownloadServices;
        }

        public Report[] GetRegistrationProtocolList(string billerId, bool archiveData)
        {
            return Reports(Invoke("GetRegistrationProtocolList", "BillerID", billerId, "ArchiveData", archiveData));
        }

        public DownloadFile[] GetRegistrationProtocol(string billerId, DateTime createDate, bool archiveData)
        {
            return Files(Invoke("GetRegistrationProtocol", "BillerID", billerId, "CreateDate", createDate, "ArchiveData", archiveData));
        }

        /// <summary>
        /// This is the same list-then-fetch pair as the registration protocols, applied to the
        /// process protocols.
        /// </summary>
        public Report[] GetProcessProtocolList(string billerId, bool archiveData)
        {
            return Reports(Invoke("GetProcessProtocolList", "BillerID", billerId, "ArchiveData", archiveData));
        }

        public DownloadFile[] GetProcessProtocol(string billerId, DateTime createDate, bool archiveData)
        {
            return Files(Invoke("GetProcessProtocol", "BillerID", billerId, "CreateDate", createDate, "ArchiveData", archiveData));
        }
    }
}
