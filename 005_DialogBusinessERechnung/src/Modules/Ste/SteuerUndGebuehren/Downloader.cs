namespace Dialog.Business.ERechnung.Modules.Ste.SteuerUndGebühren
{
    using System;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Text;
    using System.Xml.Linq;
    using Geb;
    using Model;

    /// <summary>
    /// Fetches, for each active e-bill configuration (TbEreEBillKonfiguration), the registrations and protocols
    /// that the e-bill B2B services hold for its biller and hands them to the code that books them.
    /// The person and status updates are ObriTra.Programm's (UpdatePersonFromCsv, UpdatePersonFromXML,
    /// ErrorHandlingPost): this library is loaded by it and reaches them late-bound.
    /// </summary>
    public static class Downloader
    {
        /// <summary>Registration files (CSV, one registration a line after the header): persons get their EBillAccountID.</summary>
        public static int GetRegistrationList()
        {
            var service = new DownloadInvoice();
            return ForEachFile(service.GetRegistrationList, service.GetRegistration, (konfig, file) =>
            {
                string csv = Encoding.UTF8.GetString(file.Data);
                CallProgramm(null, "UpdatePersonFromCsv", 0, csv, Convert.ToString(konfig["Log_Pfad_NG"]), Convert.ToDecimal(konfig["TbEreEBillKonfiguration_ID"]));
                return csv.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries)
                          .Select(line => line.Split(';')).Count(fields => fields.Length > 4 && fields[4] != "ADDRESS1");
            });
        }

        /// <summary>Registration protocols (CustomerRegistrationMessage XML), kept in the log folder and booked to the persons.</summary>
        public static int GetRegistrationProtocolList()
        {
            var service = new BillerDownloadServices();
            return ForEachFile(service.GetRegistrationProtocolList, service.GetRegistrationProtocol, (konfig, file) =>
            {
                string path = Path.Combine(Convert.ToString(konfig["Log_Pfad_NG"]), Path.GetFileName(file.Filename));
                File.WriteAllBytes(path, file.Data);
                int count = XDocument.Load(path).Root.Elements("CustomerRegistration").Count();
                CallProgramm(Activator.CreateInstance(ProgrammType()), "UpdatePersonFromXML", path);
                return count;
            });
        }

        /// <summary>
        /// Process protocols: each invoice the service processed is set to OK (history and protocol) or gets
        /// the service's reason code; each protocol is recorded in TbFakERechnungProcessProtocol.
        /// </summary>
        public static int GetProcessProtocolList()
        {
            var service = new BillerDownloadServices();
            return ForEachFile(service.GetProcessProtocolList, service.GetProcessProtocol, (konfig, file) =>
            {
                var invoices = XDocument.Load(new MemoryStream(file.Data)).Root.Elements("Invoice").ToList();
                foreach (var invoice in invoices)
                {
                    string transactionId = (string)invoice.Element("TransactionID");
                    if ((string)invoice.Element("Status") == "OK")
                    {
                        GebHelper.UpdateRechnungAufOk(transactionId);
                        string fakfaktId = Uploader.FakFaktId(transactionId);
                        if (fakfaktId != null)
                            GebHelper.InsertIntoERechnungProtokoll(fakfaktId);
                    }
                    else
                    {
                        CallProgramm(null, "ErrorHandlingPost", (string)invoice.Element("ReasonCode"), transactionId, (string)invoice.Element("ReasonText"));
                    }
                }
                GebHelper.InsertIntoERechnungERechnungProcessProtocol(file.Filename);
                return invoices.Count;
            });
        }

        /// <summary>
        /// For each active e-bill configuration, every file of every report the service lists for its biller,
        /// handed to book; the sum of what book counts.
        /// </summary>
        private static int ForEachFile(Func<string, bool, Report[]> list, Func<string, DateTime, bool, DownloadFile[]> get, Func<DataRow, DownloadFile, int> book)
        {
            int count = 0;
            var konfigurationen = SQLManager.Inst.CreateSqlDataset("SELECT * FROM TbEreEBillKonfiguration WHERE Aktiv = 1", "TbEreEBillKonfiguration");
            foreach (DataRow konfig in konfigurationen.Tables["TbEreEBillKonfiguration"].Rows)
            {
                string billerId = Convert.ToString(konfig["BillerID"]);
                foreach (var report in list(billerId, false))
                    foreach (var file in get(billerId, report.CreateDate, false))
                        count += book(konfig, file);
            }
            return count;
        }

        private static Type ProgrammType()
        {
            return AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType("ObriTra.Programm", false)).FirstOrDefault(t => t != null)
                   ?? throw new InvalidOperationException("ObriTra.Programm ist nicht geladen.");
        }

        private static void CallProgramm(object programm, string method, params object[] args)
        {
            try
            {
                ProgrammType().GetMethod(method).Invoke(programm, args);
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }
    }
}
