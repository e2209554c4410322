// Plain stand-in of the e-bill B2B SOAP web services (UploadInvoice, DownloadInvoice, BillerDownloadServices)
// on 127.0.0.1, for the tests and example scripts of 005/006. It is not the real service: it answers the
// operations that 005's proxies call, SOAP 1.1 document/literal, namespace http://ch.swisspost.ebill.b2bservice:
//   ExecutePing, UploadFilesReport, GetRegistrationList, GetRegistration, GetRegistrationProtocolList,
//   GetRegistrationProtocol, GetProcessProtocolList, GetProcessProtocol; anything else gets a SOAP Fault.
// Usage: EBillServer [port=18090] [folder=/tmp/backend-stubs/ebill]. Per biller, under <folder>/<BillerID>/:
//   uploads/        the uploaded invoice XML and PDF files (<TransactionID>.xml / .pdf)
//   registrations/  registration files placed there by hand or by a test: *.csv (registration list:
//                   header line, then EBillAccountID;Name;Vorname;Firma;Adresse;HausNr;PLZ;Ort;Telefon;EMail;
//                   PersNr;Rechnungsnummer;Sprache;Datum;Typ 1/2/3) and *.xml (CustomerRegistrationMessage protocols)
//   protocols/      the process protocols the stand-in writes for each uploaded invoice XML
// Downloaded files (ArchiveData false) move to an archive/ subfolder; ArchiveData true lists that folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Linq;

/// <summary>
/// Answers each SOAP request from the files under the root folder. The first element of the Body
/// names the operation, and Answer checks the BillerID and dispatches on that name. Any exception
/// becomes a Fault with status 500. Requests are handled one after another under Gate, so no two of
/// them touch the folders at the same time.
/// </summary>
static class Program
{
    static readonly XNamespace Ns = "http://ch.swisspost.ebill.b2bservice";
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static string root;
    static readonly object Gate = new object();

    static void Main(string[] args)
    {
        int port = args.Length > 0 ? int.Parse(args[0]) : 18090;
        root = args.Length > 1 ? args[1] : "/tmp/backend-stubs/ebill";
        Directory.CreateDirectory(root);
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        Console.WriteLine($"e-bill stand-in on http://127.0.0.1:{port}/, folder {root}");
        while (true)
        {
            var context = listener.GetContext();
            lock (Gate)
                Handle(context);
        }
    }

    static void Handle(HttpListenerContext context)
    {
        XElement answer;
        int status = 200;
        try
        {
            var request = XDocument.Load(context.Request.InputStream).Descendants(Soap + "Body").Elements().First();
            string operation = request.Name.LocalName;
            answer = new XElement(Ns + (operation + "Response"), new XElement(Ns + (operation + "Result"), Answer(operation, request)));
        }
        catch (Exception ex)
        {
            status = 500;
            answer = new XElement(Soap + "Fault", new XElement("faultcode", "soap:Client"), new XElement("faultstring", ex.Message));
        }
        Console.WriteLine($"{DateTime.Now:s} {context.Request.Url.AbsolutePath} {answer.Name.LocalName} {status}");
        var doc = new XDocument(new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", answer)));
        byte[] body = new UTF8Encoding(false).GetBytes(doc.ToString(SaveOptions.DisableFormatting));
        context.Response.StatusCode = status;
        context.Response.ContentType = "text/xml; charset=utf-8";
        context.Response.OutputStream.Write(body, 0, body.Length);
        context.Response.Close();
    }

    static object Answer(string operation, XElement request)
    {
        string billerId = Param(request, "BillerID");
        if (string.IsNullOrEmpty(billerId) || !billerId.All(char.IsDigit))
            throw new Exception($"Ungültige BillerID '{billerId}'.");
        bool archive = Param(request, "ArchiveData") == "true";
        DateTime createDate = Param(request, "CreateDate") is string d ? XmlConvert.ToDateTime(d, XmlDateTimeSerializationMode.RoundtripKind) : DateTime.MinValue;
        switch (operation)
        {
            case "ExecutePing":
                return "OK";
            case "UploadFilesReport":
                return Upload(billerId, request.Descendants(Ns + "Invoice").ToList());
            case "GetRegistrationList":
                return List(Folder(billerId, "registrations"), "*.csv", archive);
            case "GetRegistration":
                return Download(Folder(billerId, "registrations"), "*.csv", createDate, archive);
            case "GetRegistrationProtocolList":
                return List(Folder(billerId, "registrations"), "*.xml", archive);
            case "GetRegistrationProtocol":
                return Download(Folder(billerId, "registrations"), "*.xml", createDate, archive);
            case "GetProcessProtocolList":
                return List(Folder(billerId, "protocols"), "*.xml", archive);
            case "GetProcessProtocol":
                return Download(Folder(billerId, "protocols"), "*.xml", createDate, archive);
            default:
                throw new Exception($"Unbekannte Operation '{operation}'.");
        }
    }

    static string Param(XElement request, string name) => (string)request.Element(Ns + name);

    static string Folder(string billerId, string name)
    {
        string path = Path.Combine(root, billerId, name);
        Directory.CreateDirectory(Path.Combine(path, "archive"));
        return path;
    }

    // One report per day on which files were placed or written.
    static IEnumerable<XElement> List(string folder, string pattern, bool archive)
    {
        return Directory.GetFiles(archive ? Path.Combine(folder, "archive") : folder, pattern)
            .GroupBy(f => File.GetLastWriteTime(f).Date).OrderBy(g => g.Key)
            .Select(g => new XElement(Ns + "Report",
                new XElement(Ns + "CreateDate", XmlConvert.ToString(g.Key, XmlDateTimeSerializationMode.Unspecified)),
                new XElement(Ns + "FileType", pattern.Substring(2).ToUpperInvariant()),
                new XElement(Ns + "Count", g.Count())));
    }

    static IEnumerable<XElement> Download(string folder, string pattern, DateTime createDate, bool archive)
    {
        var files = Directory.GetFiles(archive ? Path.Combine(folder, "archive") : folder, pattern)
            .Where(f => File.GetLastWriteTime(f).Date == createDate.Date).OrderBy(f => f).ToList();
        var result = files.Select(f => new XElement(Ns + "DownloadFile",
            new XElement(Ns + "Data", Convert.ToBase64String(File.ReadAllBytes(f))),
            new XElement(Ns + "Filename", Path.GetFileName(f)))).ToList();
        if (!archive)
        {
            foreach (var f in files)
            {
                string target = Path.Combine(folder, "archive", Path.GetFileName(f));
                File.Delete(target);
                File.Move(f, target);
            }
        }
        return result;
    }

    // Keeps each file; an invoice XML is then processed as the service would and gets a process protocol entry.
    static IEnumerable<XElement> Upload(string billerId, List<XElement> invoices)
    {
        string uploads = Folder(billerId, "uploads");
        var answers = new List<XElement>();
        var processed = new List<(string TransactionId, XDocument Xml)>();
        foreach (var invoice in invoices)
        {
            string transactionId = Param(invoice, "TransactionID") ?? "";
            string fileType = Param(invoice, "FileType") ?? "";
            byte[] data = Convert.FromBase64String(Param(invoice, "Data") ?? "");
            string state = "NOK";
            if (transactionId.Length > 0 && transactionId.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && data.Length > 0)
            {
                if (fileType.EndsWith("XML", StringComparison.OrdinalIgnoreCase))
                {
                    XDocument xml = null;
                    try { xml = XDocument.Load(new MemoryStream(data)); } catch (XmlException) { }
                    if (xml != null && Value(xml, "BillerID") == billerId && Value(xml, "TransactionID") == transactionId)
                    {
                        File.WriteAllBytes(Path.Combine(uploads, transactionId + ".xml"), data);
                        processed.Add((transactionId, xml));
                        state = "OK";
                    }
                }
                else if (fileType.EndsWith("PDF", StringComparison.OrdinalIgnoreCase) && Encoding.ASCII.GetString(data, 0, Math.Min(4, data.Length)) == "%PDF")
                {
                    File.WriteAllBytes(Path.Combine(uploads, transactionId + ".pdf"), data);
                    state = "OK";
                }
            }
            answers.Add(new XElement(Ns + "ProcessedInvoice",
                new XElement(Ns + "FileType", fileType),
                new XElement(Ns + "SubmitDate", XmlConvert.ToString(DateTime.Now, XmlDateTimeSerializationMode.Local)),
                new XElement(Ns + "TransactionID", transactionId),
                new XElement(Ns + "ProcessingState", state)));
        }
        if (processed.Count > 0)
        {
            var registered = RegisteredAccounts(billerId);
            var protocol = new XElement("ProcessProtocol", new XAttribute("BillerID", billerId), new XAttribute("CreateDate", XmlConvert.ToString(DateTime.Now, XmlDateTimeSerializationMode.Local)),
                processed.Select(p => Process(p.TransactionId, p.Xml, registered, File.Exists(Path.Combine(uploads, p.TransactionId + ".pdf")))));
            protocol.Save(Path.Combine(Folder(billerId, "protocols"), $"ProcessProtocol_{billerId}_{DateTime.Now:yyyyMMddHHmmssfff}.xml"));
        }
        return answers;
    }

    static XElement Process(string transactionId, XDocument xml, HashSet<string> registered, bool pdfUploaded)
    {
        string account = Value(xml, "EBillAccountID") ?? "";
        string esr = (Value(xml, "ESRReferenceNumber") ?? "").Replace(" ", "");
        string code = null, text = null;
        if (account.Length == 0 || !account.All(char.IsDigit))
            (code, text) = ("03", $"EBillAccountID '{account}' ist formell falsch.");
        else if (!registered.Contains(account))
            (code, text) = ("02", $"EBillAccountID {account} ist beim Rechnungssteller nicht angemeldet.");
        else if (esr.Length > 0 && (!esr.All(char.IsDigit) || Mod10(esr.Substring(0, esr.Length - 1)) != esr[esr.Length - 1] - '0'))
            (code, text) = ("01", $"ESR-Referenz {esr} hat eine falsche Prüfziffer.");
        else if (Value(xml, "BillDetailsType") == "PDFAppendix" && !xml.Descendants("Document").Any(e => e.Value.Length > 0) && !pdfUploaded)
            (code, text) = ("13", "Die Rechnung enthält kein PDF und es wurde keines eingeliefert.");
        return new XElement("Invoice",
            new XElement("TransactionID", transactionId),
            new XElement("FileType", "EAI.XML"),
            new XElement("Status", code == null ? "OK" : "NOK"),
            new XElement("ReasonCode", code ?? ""),
            new XElement("ReasonText", text ?? ""));
    }

    // Accounts signed up for the biller by the registration files (also those already downloaded); type 3 signs off.
    static HashSet<string> RegisteredAccounts(string billerId)
    {
        string folder = Folder(billerId, "registrations");
        var accounts = new HashSet<string>();
        foreach (var file in Directory.GetFiles(folder).Concat(Directory.GetFiles(Path.Combine(folder, "archive"))).OrderBy(File.GetLastWriteTime))
        {
            if (file.EndsWith(".csv", StringComparison.OrdinalIgnoreCase))
            {
                foreach (var words in File.ReadAllLines(file).Select(l => l.Split(';')).Where(w => w.Length > 14 && w[4] != "ADDRESS1"))
                {
                    if (words[14] == "3") accounts.Remove(words[0]); else accounts.Add(words[0]);
                }
            }
            else if (file.EndsWith(".xml", StringComparison.OrdinalIgnoreCase))
            {
                foreach (var reg in XDocument.Load(file).Descendants("CustomerRegistration"))
                {
                    string id = (string)reg.Element("RecipientID");
                    if ((string)reg.Element("SubscriptionType") == "3") accounts.Remove(id); else accounts.Add(id);
                }
            }
        }
        return accounts;
    }

    static string Value(XDocument xml, string name) =>
        xml.Descendants().FirstOrDefault(e => string.Equals(e.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))?.Value;

    // Modulo 10, recursive: the check digit of the Swiss ESR / QR reference.
    static int Mod10(string digits)
    {
        int[] table = { 0, 9, 4, 6, 8, 2, 7, 1, 3, 5 };
        int carry = 0;
        foreach (char c in digits)
            carry = table[(carry + c - '0') % 10];
        return (10 - carry) % 10;
    }
}
