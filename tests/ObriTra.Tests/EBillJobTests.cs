/*
 * Runs the e-bill jobs of Programm against a local e-bill web service and SQL Server database, and
 * checks what they leave behind. Each test makes a fresh biller ID. Most tests then wipe and seed
 * the job tables through Seed, write invoice XML or registration files to disk, and call one job.
 * Afterwards they look in the service's per-biller folder for uploaded files and query the rows
 * the job wrote, through Scalar. The static constructor redirects the service URLs before any job
 * runs. Seed empties shared tables, so these tests belong to a named xUnit collection, which does
 * not run its tests in parallel.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using Xunit;

namespace ObriTra.Tests
{
    /// <summary>
    /// The e-bill service jobs of ObriTra.Programm (ping, upload, registration and protocol downloads) against the
    /// e-bill stand-in (127.0.0.1:18090, folder /tmp/backend-stubs/ebill)
    /// and the SQL Server stand-in (stubs/start.sh). Each test takes a biller of its own and seeds its own rows.
    /// </summary>
    [Collection("ObriTra database")]
    public class EBillJobTests
    {
        /// <summary>
        /// Source is a host and port in SQL Server connection-string form, and Db is the database
        /// that Scalar and Job both use. EBillFolder is the root where the service keeps one folder
        /// per biller, holding uploads and registrations; the tests read and write these files
        /// directly.
        /// </summary>
        const string Source = "127.0.0.1,14330", Db = "ObriTraEBill", EBillFolder = "/tmp/backend-stubs/ebill";
        /// <summary>
        /// The header of the registration CSV has fifteen semicolon-separated columns. Each data
        /// row in these tests has fifteen fields in this order, with empty fields left between the
        /// semicolons.
        /// </summary>
        const string CsvHeader = "EBILLACCOUNTID;NAME;GIVENNAME;COMPANY;ADDRESS1;ADDRESS2;ZIP;CITY;PHONE;EMAIL;PERSNR;INVOICENR;LANGUAGE;DATE;TYPE";
        /// <summary>
        /// NewBiller increments this counter, so two IDs made within the same millisecond still
        /// differ.
        /// </summary>
        static int lastBiller;

        /// <summary>Points 005's e-bill service settings at the stand-in, as Host.exe.config does for the host (the test
        /// runner under Mono does not read this assembly's config file).</summary>
        static EBillJobTests()
        {
            // Settings.Default is a single instance for the process, so the URLs set here, under
            // keys such as UrlUploadInvoice, stay in force for the whole test run.
            var settings = Dialog.Business.ERechnung.Properties.Settings.Default;
            foreach (var service in new[] { "UploadInvoice", "DownloadInvoice", "BillerDownloadServices" })
                settings["Url" + service] = "http://127.0.0.1:18090/B2BWebServices/" + service + ".asmx";
        }

        /// <summary>
        /// Ticks / 10000 is milliseconds, and % 10000000000 keeps the last ten digits. The counter
        /// is added and D10 pads to ten digits. For example, 1234567890 plus a counter of 1 gives
        /// "41101001234567891".
        /// </summary>
        static string NewBiller() => "4110100" + (DateTime.UtcNow.Ticks / 10000 % 10000000000 + ++lastBiller).ToString("D10");

        static string NewFolder()
        {
            // The "N" format gives 32 hex digits without dashes, so each call gets a new
            // directory. The trailing slash lets tests build file paths by plain concatenation, as
            // in folder + "2025-0003.pdf".
            string path = Path.Combine(Path.GetTempPath(), "ebill-" + Guid.NewGuid().ToString("N")) + "/";
            Directory.CreateDirectory(path);
            return path;
        }

        static object Scalar(string sql, params object[] values)
        {
            // Each call opens its own connection with a 60-second connect timeout. Nothing is
            // shared between calls, and the connection is closed when the using block ends.
            using (var c = new SqlConnection("Data Source=" + Source + ";database=" + Db + ";User id=sa;Password=x;Connect Timeout=60"))
            {
                c.Open();
                var command = new SqlCommand(sql, c);
                // Values bind by position to @p0, @p1 and so on, so a SQL text must name its
                // parameters in that order.
                for (int i = 0; i < values.Length; i++)
                    command.Parameters.AddWithValue("@p" + i, values[i]);
                // ExecuteScalar returns the first column of the first row, null when there are no
                // rows, and DBNull for a SQL NULL. The tests convert COUNT(*) results with
                // Convert.ToInt32.
                return command.ExecuteScalar();
            }
        }

        /// <summary>Empties the tables the jobs touch, configures the biller (ID 1, XML and log folder), then runs the inserts.</summary>
        static void Seed(string billerId, string folder, params string[] inserts)
        {
            // Every listed table is emptied first, so COUNT(*) checks such as the zero-row asserts
            // see only this test's rows.
            foreach (var table in new[] { "TbEreEBillKonfiguration", "TbFakFakt", "TbFakERechnungHistory", "TbFakERechnungProtokoll", "TbFakERechnungProcessProtocol",
                                          "TBADRPERSON", "TBADRADRESS", "TBADRART", "TbEreAdrPersonEBillKonfiguration", "TbKatPersonPendentEBillAccount" })
                Scalar("DELETE FROM " + table);
            // The configuration row always gets ID 1, which the registration test expects in its
            // link row. @p1 is used twice, so XML and log paths both point at the test's folder,
            // where the job's files are then looked for.
            Scalar("INSERT INTO TbEreEBillKonfiguration (TbEreEBillKonfiguration_ID, BillerID, XML_Pfad_NG, Log_Pfad_NG, Aktiv) VALUES (1, @p0, @p1, @p1, 1)", billerId, folder);
            // Extra inserts are literal SQL without parameters, and each runs on its own
            // connection after the configuration row exists.
            foreach (var sql in inserts)
                Scalar(sql);
        }

        static Programm Job()
        {
            var job = new Programm();
            // Init hands the job its server, database and login. The ping and UploadServiceSte
            // tests call a bare new Programm without Init, since they touch no table.
            job.Init(Source, Db, "sa", "x");
            return job;
        }

        /// <summary>An e-bill invoice XML as CreateXmlFileGeb/-Ste write it, with the parts the service reads.</summary>
        static string InvoiceXml(string folder, string billerId, string transactionId, string account)
        {
            // The file is named BillerID_TransactionID.xml. UploadService gets only the invoice
            // number and biller, so this name, in the configured folder, is what ties the XML to
            // them.
            string path = Path.Combine(folder, billerId + "_" + transactionId + ".xml");
            File.WriteAllText(path, "<?xml version=\"1.0\" encoding=\"utf-8\"?><Envelope type=\"String\"><Header><Version>2.0</Version></Header><Body>"
                + $"<DeliveryInfo><BillerID>{billerId}</BillerID><eBillAccountID>{account}</eBillAccountID><DeliveryDate>2025-03-01</DeliveryDate>"
                + $"<TransactionID>{transactionId}</TransactionID><BillDetailsType>PDFAppendix</BillDetailsType></DeliveryInfo>"
                + "<Appendix><Document MimeType=\"x-application/pdf\">JVBERi0xLjQK</Document></Appendix></Body></Envelope>");
            return path;
        }

        static void PlaceRegistration(string billerId, string name, string content)
        {
            // Registrations are placed under the biller's registrations folder, which is created
            // if missing. The download jobs are then expected to find them there.
            string folder = Path.Combine(EBillFolder, billerId, "registrations");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, name), content);
        }

        [Fact]
        public void ExecutePing_TheServiceAnswersForTheBiller()
        {
            Assert.Equal("OK", new Programm().ExecutePing(NewBiller()));
        }

        [Fact]
        public void ExecutePing_GivesTheServiceFaultForAnInvalidBillerId()
        {
            // The service's fault text comes back as the returned string rather than as an
            // exception, so the test matches part of it.
            Assert.Contains("Ungültige BillerID 'kein-biller'", new Programm().ExecutePing("kein-biller"));
        }

        [Fact]
        public void UploadServiceSte_TheServiceHoldsTheTaxInvoice()
        {
            string billerId = NewBiller();
            string xml = InvoiceXml(NewFolder(), billerId, "4711", "41100000000000009");

            Assert.True(new Programm().UploadServiceSte(xml));

            // The service stores the upload under its transaction ID alone, not under the
            // BillerID_ file name, and the bytes must match exactly.
            Assert.Equal(File.ReadAllBytes(xml), File.ReadAllBytes(Path.Combine(EBillFolder, billerId, "uploads", "4711.xml")));
        }

        [Fact]
        public void UploadService_UploadsTheFeeInvoiceAndItsPdfAndRecordsTheUpload()
        {
            string billerId = NewBiller(), folder = NewFolder();
            // Invoice ID 3 carries the number used as transaction ID. The protocol row checked
            // later is keyed by ID 3, so the job must map the number to that row.
            Seed(billerId, folder, "INSERT INTO TbFakFakt (TbFakFakt_ID, FaktNr) VALUES (3, '2025-0003')");
            InvoiceXml(folder, billerId, "2025-0003", "41100000000000009");
            File.WriteAllText(folder + "2025-0003.pdf", "%PDF-1.4\n%%EOF\n");

            Assert.True(Job().UploadService("2025-0003", folder + "2025-0003.pdf", billerId));

            Assert.True(File.Exists(Path.Combine(EBillFolder, billerId, "uploads", "2025-0003.xml")));
            Assert.True(File.Exists(Path.Combine(EBillFolder, billerId, "uploads", "2025-0003.pdf")));
            Assert.Equal("Rechnung an Post übermittelt", Scalar("SELECT Aktion FROM TbFakERechnungProtokoll WHERE TbFakFakt_ID = 3 AND Status = 'OK'"));
        }

        [Fact]
        public void UploadService_FileRejectedByTheService_GivesFalseAndNoProtocol()
        {
            string billerId = NewBiller(), folder = NewFolder();
            Seed(billerId, folder, "INSERT INTO TbFakFakt (TbFakFakt_ID, FaktNr) VALUES (3, '2025-0003')");
            InvoiceXml(folder, billerId, "2025-0003", "41100000000000009");
            // This content is not a PDF, and the service refuses it. Because Seed emptied the
            // protocol table, a count of zero shows the job wrote no row at all.
            File.WriteAllText(folder + "scan.pdf", "kein PDF");

            Assert.False(Job().UploadService("2025-0003", folder + "scan.pdf", billerId));

            Assert.Equal(0, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM TbFakERechnungProtokoll")));
        }

        [Fact]
        public void GetRegistrationList_SignsUpThePersonOfTheRegistration()
        {
            string billerId = NewBiller(), folder = NewFolder();
            Seed(billerId, folder,
                "INSERT INTO TBADRPERSON (TbAdrPerson_ID, PersNr, Name, Vorname) VALUES (5, 1005, 'Muster', 'Hans')",
                "INSERT INTO TBADRADRESS (TBADRADRESS_ID, Strasse, HausNr, PLZ, Ort) VALUES (5, 'Dorfstrasse', '5', '3000', 'Bern')",
                "INSERT INTO TBADRART (TBADRART_ID, TBADRPERSON_ID, TBADRADRESS_ID, ADRESSART) VALUES (5, 5, 5, 'MAIN')");
            // The row's PERSNR 1005 matches the seeded person. After the job, the person must hold
            // the account ID, be linked to configuration 1, have the e-mail in its address, and
            // have no pending account row.
            PlaceRegistration(billerId, "registrierungen.csv", CsvHeader + "\r\n"
                + "41100000000000005;Muster;Hans;;Dorfstrasse 5;;3000;Bern;031 123 45 67;hans@example.ch;1005;;de;01.03.2025;1\r\n");
            var job = Job();

            // The Dialogs wrapper from DbJobTests closes any message box the job opens instead of
            // waiting on it, as in the PDF tests.
            using (new DbJobTests.Dialogs())
                Assert.Equal(1, job.GetRegistrationList());

            Assert.Equal("41100000000000005", Scalar("SELECT EBillAccountID FROM TBADRPERSON WHERE TbAdrPerson_ID = 5"));
            Assert.Equal(1, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM TbEreAdrPersonEBillKonfiguration WHERE TbAdrPerson_ID = 5 AND TbEreEBillKonfiguration_ID = 1")));
            Assert.Equal("hans@example.ch", Scalar("SELECT EMail FROM TBADRADRESS WHERE TBADRADRESS_ID = 5"));
            Assert.Equal(0, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM TbKatPersonPendentEBillAccount")));
        }

        [Fact]
        public void GetRegistrationProtocolList_BooksTheRegistrationOfTheInvoiceNumber()
        {
            string billerId = NewBiller(), folder = NewFolder();
            Seed(billerId, folder,
                "INSERT INTO TBADRPERSON (TbAdrPerson_ID, PersNr, Name, Vorname) VALUES (6, 1006, 'Beispiel', 'Anna')",
                "INSERT INTO TbFakFakt (TbFakFakt_ID, FaktNr, TbAdrPerson_ID_Adr, TbAdrPerson_ID_Versand) VALUES (6, '2025-0006', 6, 6)");
            // The INVOICENBR form field carries invoice number 2025-0006, which leads to invoice 6
            // and its person 6. The RecipientID is the account ID expected on that person
            // afterwards.
            PlaceRegistration(billerId, "CustomerRegistration.xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?><CustomerRegistrationMessage version=\"2.0\"><CustomerRegistration>"
                + $"<SubscriptionType>1</SubscriptionType><BillerID>{billerId}</BillerID><RecipientID>41100000000000006</RecipientID><RecipientType>PRIVATE</RecipientType>"
                + "<Language>de</Language><CustomerNameAddress><NamePrivate><GivenName>Anna</GivenName><FamilyName>Beispiel</FamilyName></NamePrivate>"
                + "<Address>Seeweg 3</Address><Zip>8000</Zip><City>Zürich</City><Country>CH</Country></CustomerNameAddress><Email>anna@example.ch</Email>"
                + "<CustomerSubscriptionFormField><TechnicalID>INVOICENBR</TechnicalID><Value>2025-0006</Value></CustomerSubscriptionFormField>"
                + "</CustomerRegistration></CustomerRegistrationMessage>");
            var job = Job();

            using (new DbJobTests.Dialogs())
                Assert.Equal(1, job.GetRegistrationProtocolList());

            // The downloaded message must also be saved in the configured XML folder.
            Assert.True(File.Exists(folder + "CustomerRegistration.xml"));
            Assert.Equal("41100000000000006", Scalar("SELECT EBillAccountID FROM TBADRPERSON WHERE TbAdrPerson_ID = 6"));
        }

        [Fact]
        public void GetProcessProtocolList_SetsTheStatusOfEachProcessedInvoice()
        {
            string billerId = NewBiller(), folder = NewFolder();
            Seed(billerId, folder,
                "INSERT INTO TbFakFakt (TbFakFakt_ID, FaktNr) VALUES (1, '2025-0001')",
                "INSERT INTO TbFakFakt (TbFakFakt_ID, FaktNr) VALUES (2, '2025-0002')",
                "INSERT INTO TbFakERechnungHistory (TbFakFakt_ID, ErstellungsModul, StatusIntern) VALUES (1, 'GEB', 1)",
                "INSERT INTO TbFakERechnungHistory (TbFakFakt_ID, ErstellungsModul, StatusIntern) VALUES (2, 'GEB', 1)");
            PlaceRegistration(billerId, "registrierungen.csv", CsvHeader + "\r\n"
                + "41100000000000001;Muster;Hans;;Dorfstrasse 5;;3000;Bern;;;1001;;de;01.03.2025;1\r\n");
            // The second account has only a deregistration message (SubscriptionType 3). The test
            // expects its invoice to come back NOK with reason code 02, while the first account's
            // invoice comes back OK.
            PlaceRegistration(billerId, "Abmeldung.xml", "<CustomerRegistrationMessage version=\"2.0\"><CustomerRegistration><SubscriptionType>3</SubscriptionType>"
                + $"<BillerID>{billerId}</BillerID><RecipientID>41100000000000002</RecipientID></CustomerRegistration></CustomerRegistrationMessage>");
            var job = Job();
            // Both invoices are uploaded first, so the service has processing results to report
            // for them.
            Assert.True(job.UploadServiceSte(InvoiceXml(folder, billerId, "2025-0001", "41100000000000001")));
            Assert.True(job.UploadServiceSte(InvoiceXml(folder, billerId, "2025-0002", "41100000000000002")));

            using (new DbJobTests.Dialogs())
                Assert.Equal(2, job.GetProcessProtocolList());

            Assert.Equal("OK", Scalar("SELECT StatusPost FROM TbFakERechnungHistory WHERE TbFakFakt_ID = 1"));
            Assert.Equal("Rechnung von Post verarbeitet", Scalar("SELECT Aktion FROM TbFakERechnungProtokoll WHERE TbFakFakt_ID = 1"));
            Assert.Equal("NOK", Scalar("SELECT StatusPost FROM TbFakERechnungHistory WHERE TbFakFakt_ID = 2"));
            Assert.Equal("02", Scalar("SELECT ReasonCode FROM TbFakERechnungHistory WHERE TbFakFakt_ID = 2"));
            Assert.Equal(2, Convert.ToInt32(Scalar("SELECT COUNT(*) FROM TbFakERechnungProcessProtocol WHERE BEZ LIKE 'ProcessProtocol_%'")));
        }
    }
}
