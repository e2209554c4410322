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
            int count = 0;
            foreach (DataRow konfig in GetActiveKonfigurationen())
            {
                string billerId = Convert.ToString(konfig["BillerID"]);
                var service = new DownloadInvoice();
                foreach (var report in service.GetRegistrationList(billerId, false))
                {
                    foreach (var file in service.GetRegistration(billerId, report.CreateDate, false))
                    {
                        string csv = Encoding.UTF8.GetString(file.Data);
                        count += csv.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries)
                                    .Count(line => line.Split(';').Length > 4 && line.Split(';')[4] != "ADDRESS1");
                        CallProgramm(null, "UpdatePersonFromCsv", 0, csv, Convert.ToString(konfig["Log_Pfad_NG"]), Convert.ToDecimal(konfig["TbEreEBillKonfiguration_ID"]));
                    }
                }
            }
            return count;
        }

        /// <summary>Registration protocols (CustomerRegistrationMessage XML), kept in the log folder and booked to the persons.</summary>
        public static int GetRegistrationProtocolList()
        {
            int count = 0;
            foreach (DataRow konfig in GetActiveKonfigurationen())
            {
                string billerId = Convert.ToString(konfig["BillerID"]);
                var service = new BillerDownloadServices();
                foreach (var report in service.GetRegistrationProtocolList(billerId, false))
                {
                    foreach (var file in service.GetRegistrationProtocol(billerId, report.CreateDate, false))
                    {
                        string path = Path.Combine(Convert.ToString(konfig["Log_Pfad_NG"]), Path.GetFileName(file.Filename));
                        File.WriteAllBytes(path, file.Data);
                        count += XDocument.Load(path).Root.Elements("CustomerRegistration").Count();
                        CallProgramm(Activator.CreateInstance(ProgrammType()), "UpdatePersonFromXML", path);
                    }
                }
            }
            return count;
        }

        /// <summary>
        /// Process protocols: each invoice the service processed is set to OK (history and protocol) or gets
        /// the service's reason code; each protocol is recorded in TbFakERechnungProcessProtocol.
        /// </summary>
        public static int GetProcessProtocolList()
        {
            int count = 0;
            foreach (DataRow konfig in GetActiveKonfigurationen())
            {
                string billerId = Convert.ToString(konfig["BillerID"]);
                var service = new BillerDownloadServices();
                foreach (var report in service.GetProcessProtocolList(billerId, false))
                {
                    foreach (var file in service.GetProcessProtocol(billerId, report.CreateDate, false))
                    {
                        var protocol = XDocument.Load(new MemoryStream(file.Data));
                        foreach (var invoice in protocol.Root.Elements("Invoice"))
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
                            count++;
                        }
                        GebHelper.InsertIntoERechnungERechnungProcessProtocol(file.Filename);
                    }
                }
            }
            return count;
        }

        private static DataRowCollection GetActiveKonfigurationen()
        {
            return Uploader.Query("SELECT TbEreEBillKonfiguration_ID, BillerID, Log_Pfad_NG FROM TbEreEBillKonfiguration WHERE Aktiv = 1").Rows;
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
