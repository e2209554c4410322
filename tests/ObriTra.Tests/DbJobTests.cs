/*
 * Runs the database jobs of ObriTra.Programm end to end on a SQL Server database. Each test seeds
 * its own rows through positional-parameter helpers, opens a Programm on the same database, calls
 * one job, then checks the generated e-bill XML, the files written, the changed rows or the
 * WinForms controls. Seed clears a key range before inserting, so a rerun starts from the same
 * rows. SeedBase lays down the persons, addresses, biller configurations and globals most jobs
 * read, and SeedTaxInvoice adds a tax invoice on top. Modal windows the jobs open are read,
 * clicked or closed by a Dialogs timer.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Serialization;
using Dialog.Business.ERechnung.Generated;
using PdfSharp.Pdf;
using Xunit;

// The jobs share ObriTra's one SQLManager connection and open WinForms dialogs: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ObriTra.Tests
{
    /// <summary>The database jobs of ObriTra.Programm against the SQL Server stand-in; each test seeds its own rows.</summary>
    public class DbJobTests
    {
        /// <summary>
        /// Open passes this same server and database to Programm.Init, so the job and the helpers
        /// read and write the same rows.
        /// </summary>
        private const string Source = "127.0.0.1,14330", Database = "ObriTraJobs", BillerId = "41101000001234567";
        /// <summary>
        /// Main and Dms name two databases on one server; the DMS connection string is handed to
        /// the file jobs as an argument instead of being derived by Programm.
        /// </summary>
        private static readonly string Main = $"Data Source={Source};Database={Database};User id=sa;Password=secret;";
        private static readonly string Dms = $"Data Source={Source};Database=ObriTraDms;User id=sa;Password=secret;";

        /// <summary>
        /// Lets a seeded row be written as a comma list; params packs the values into the object[]
        /// that Seed takes per row.
        /// </summary>
        private static object[] Row(params object[] values) => values;

        private static void ExecIn(string db, string sql, params object[] values)
        {
            using (var con = new SqlConnection(db))
            {
                con.Open();
                var cmd = new SqlCommand(sql, con);
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                cmd.ExecuteNonQuery();
            }
        }

        private static void Exec(string sql, params object[] values) => ExecIn(Main, sql, values);

        /// <summary>
        /// Returns the first column of every result row, in result order. SqlDataAdapter.Fill opens
        /// and closes the connection itself, so the connection is never opened here.
        /// </summary>
        private static object[] Column(string sql, params object[] values)
        {
            var table = new DataTable();
            using (var con = new SqlConnection(Main))
            {
                var cmd = new SqlCommand(sql, con);
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, values[i]);
                new SqlDataAdapter(cmd).Fill(table);
            }
            return table.Rows.Cast<DataRow>().Select(r => r[0]).ToArray();
        }

        /// <summary>Deletes the rows of the key range, then inserts the rows (first column: the key).</summary>
        private static void Seed(string db, string table, string columns, params object[][] rows)
        {
            // The key column is the text before the first comma, so every Seed call must list its
            // key column first.
            var key = columns.Split(',')[0];
            // Deletes from the smallest to the largest key of the rows given. For example, rows
            // 9001 and 9002 clear 9001 to 9002, along with any row that falls between them. Min
            // and Max compare the boxed values, so all keys of one call need one comparable type.
            ExecIn(db, $"DELETE FROM {table} WHERE {key} BETWEEN @p0 AND @p1", rows.Min(r => r[0]), rows.Max(r => r[0]));
            foreach (var row in rows)
                ExecIn(db, $"INSERT INTO {table} ({columns}) VALUES ({string.Join(", ", row.Select((v, i) => "@p" + i))})", row);
        }

        private static void Seed(string table, string columns, params object[][] rows) => Seed(Main, table, columns, rows);

        /// <summary>
        /// A single row makes the delete range one key, so this replaces that global's value or
        /// creates it.
        /// </summary>
        private static void SetGlobal(string key, string value) => Seed("TbGmxGlobal", "CODEKEY, INHALT", Row(key, value));

        private static string NewDir()
        {
            // A GUID in "N" format keeps every directory unique, so tests never share output
            // folders.
            var dir = Path.Combine(Path.GetTempPath(), "obritra-db-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Saves a PdfSharp document with the given number of blank pages, each PDF in its own new
        /// directory.
        /// </summary>
        private static string NewPdf(int pages)
        {
            var doc = new PdfDocument();
            for (int i = 0; i < pages; i++) doc.AddPage();
            var path = Path.Combine(NewDir(), "rechnung.pdf");
            doc.Save(path);
            return path;
        }

        /// <summary>
        /// Deserializes an invoice file into the generated Envelope type; a file that does not fit
        /// that schema type throws here.
        /// </summary>
        private static Envelope Read(string path)
        {
            using (var reader = new StreamReader(path))
                return (Envelope)new XmlSerializer(typeof(Envelope)).Deserialize(reader);
        }

        /// <summary>
        /// Init takes the same server, database and credentials as Main.
        /// </summary>
        private static Programm Open()
        {
            var programm = new Programm();
            programm.Init(Source, Database, "sa", "secret");
            return programm;
        }

        // Persons 9001 Hans Muster (MAIN Bern, STE with PO box), 9002 Muster AG (MAIN, FAK); globals; configuration 9001.
        private static void SeedBase(string xmlDir)
        {
            // Person 9002 has no title, no given name and no account, which shapes the company
            // cases further down.
            Seed("TBADRPERSON", "TBADRPERSON_ID, PersNr, Anrede, Name, Vorname, EBillAccountID",
                Row(9001, 90001m, "Herr", "Muster", "Hans", "41100000000000001"), Row(9002, 90002m, null, "Muster AG", null, null));
            // Address 9001 carries a house-number suffix and 9002 a PO box. Person 9001 gets MAIN
            // 9001 and STE 9002, and person 9002 gets MAIN 9003 and FAK 9004, so each job's choice
            // of address type can be told apart.
            Seed("TBADRADRESS", "TBADRADRESS_ID, Strasse, HausNr, HausNrZusatz, Postfach, PLZ, Ort", Row(9001, "Bahnhofstrasse", "12", "a", null, "3000", "Bern"),
                Row(9002, "Seeweg", "3", null, "Postfach 9", "8000", "Zuerich"), Row(9003, "Industrieweg", "4", null, null, "4000", "Basel"), Row(9004, "Fakturaweg", "1", null, null, "4001", "Basel"));
            Seed("TBADRART", "TBADRART_ID, TBADRPERSON_ID, TBADRADRESS_ID, ADRESSART",
                Row(9001, 9001, 9001, "MAIN"), Row(9002, 9001, 9002, "STE"), Row(9003, 9002, 9003, "MAIN"), Row(9004, 9002, 9004, "FAK"));
            // The whole configuration table is emptied first, so only 9001 (active, with BillerId)
            // and 9002 (inactive) exist. Both point their XML and log paths at xmlDir.
            Exec("DELETE FROM TbEreEBillKonfiguration");
            Seed("TbEreEBillKonfiguration", "TbEreEBillKonfiguration_ID, BillerID, XML_Pfad_NG, Log_Pfad_NG, Aktiv",
                Row(9001, long.Parse(BillerId), xmlDir, xmlDir, true), Row(9002, 41101000000000002L, xmlDir, xmlDir, false));
            // Going by the assertions further down, KAT_DBUPDATE 723 comes back as SoftwareVersion
            // "7.23", and the two community-name globals form Header.From. The biller global
            // equals BillerId.
            foreach (var (key, value) in new[] { ("KAT_DBUPDATE", "723"), ("KAT_Gemeindename", "Gemeinde Muster"), ("EWK_GEMEINDENAME", "Musterdorf"),
                ("EWK_GEMEINDEPLZ", "3999"), ("KAT_ERechnung_Biller_ID", BillerId), ("GMX_DMSTABLENAME_ISGMXDATEI", "1") })
                SetGlobal(key, value);
        }

        // Tax invoice of tax object 9201 (debtor item 9201, 2025, person 9001) with its PDF as DMS file 9201; object 9202: person 9002.
        private static void SeedTaxInvoice(byte[] pdf)
        {
            Seed("TbGmxZahlStellen", "TbGmxZahlStellen_ID, ZAHLST_CD", Row(9201, "Z9201"));
            Seed("TbFakFaktSetup", "TbFakFaktSetup_ID, BezStelle, Adresse1, PLZOrt, EMail", Row(9201, "Steueramt Muster", "Dorfplatz 2", "3999 Musterdorf", "st@muster.example"));
            // Tax year 2025 is tied to paying office Z9201. The tax test expects its participant
            // number back as ESR customer number "01-12345-6".
            Seed("TbSteSysSte", "SysJahr, SysVesrKontoArt, SysVesrTeilNr, SysZaStCd", Row(2025, "P", "010123456", "Z9201"));
            Seed("TbDebDebitor", "TbDebDebitor_ID, TBADRPERSON_ID", Row(9201, 9001));
            Seed("TbDebPosten", "TbDebPosten_ID, TbDebDebitor_ID_Adr, TbFakFaktSetup_ID, STEUEROBJEKT, STEUERPOSTEN, JAHR, FAKTDAT, VALUTA, BETREFF, SALDO",
                Row(9201, 9201, 9201, 9201, true, 2025, new DateTime(2025, 3, 1), new DateTime(2025, 4, 30), "Steuern 2025", 1234.5m));
            // Position 920101 holds the reference that the tax invoice must show as its ESR
            // reference. The interest position has none.
            Seed("TBDEBPOSTENPOS", "TBDEBPOSTENPOS_ID, TBDEBPOSTEN_ID, TRANSAKTIONSART_CD, RefNr",
                Row(920101, 9201, "StSo", "000000000000000000092010118"), Row(920102, 9201, "Zins", null));
            Seed("TbSteSubjekt", "StSID, StSAdrID", Row(9201, 9001), Row(9202, 9002));
            Seed("TbSteObjekt", "StOID, StOStSID", Row(9201, 9201), Row(9202, 9202));
            // The PDF goes into the DMS database under file id 9201, the id that the tax jobs
            // receive as their DMS file argument.
            Seed(Dms, "TbDmsBlob", "TbGmxDatei_ID, Datei, DateiTyp", Row(9201, pdf, "pdf"));
        }

        [Fact]
        public void CreateXmlFileGeb_WritesTheFeeInvoiceWithItsPositionsAndVatRates()
        {
            var xmlDir = NewDir();
            SeedBase(xmlDir);
            // IBANKontoQR starts out null, so the first run must produce ESR payment information;
            // the IBAN case is switched on later by an UPDATE.
            Seed("TbGmxZahlStellen", "TbGmxZahlStellen_ID, ZAHLST_CD, IBANKontoQR", Row(9101, "Z9101", null));
            Seed("TbFakFaktSetup", "TbFakFaktSetup_ID, BezStelle, Adresse1, PLZOrt", Row(9101, "Gemeindeverwaltung Muster", "Dorfplatz 1", "3999 Musterdorf am See"));
            Seed("TbFakRechenart", "TbFakRechenart_ID, BEZ", Row(9101, "Menge"), Row(9102, "Betrag"));
            Seed("TbFakGrundtarif", "TbFakGrundtarif_ID, TARIFNR, TbFakRechenart_ID", Row(9101, "T9101", 9101), Row(9102, "T9102", 9102));
            Seed("TbFakFakt", "TbFakFakt_ID, TbFibSerie_ID, TbFakFaktSetup_ID, TbGMXZahlStellen_ID, TbAdrPerson_ID_Adr, TbAdrPerson_ID_Versand, EBillAcountID, FaktNr, FaktDatum, FaelligkeitsDatum, VESRRefNr, TeilnehmerNr",
                Row(9101, 9101, 9101, 9101, 9001, 9002, "41100000000000001", "G-9101", new DateTime(2025, 3, 1), new DateTime(2025, 3, 31),
                    "0100000149356>210000000000000000000091013+ 010001234>", "01-1234-5"));
            // a text line (no line item), VAT on top (8.1%), VAT included (2.5%, amount tariff: quantity 1), a credit without VAT
            Seed("TbFakFaktPos", "TbFakFaktPos_ID, TbFakFakt_ID, Zeile, Zeilenart, TarifNr, Positionstext, Menge, Ansatz, Betrag, MwstBerechnungsart, MWST_Ansatz, MWST_Betrag",
                Row(9101, 9101, 1, 2, null, "Ablesung", null, null, 0m, 1, 0m, 0m), Row(9102, 9101, 2, 1, "T9101", "Wasser", 2m, 50m, 100m, 1, 8.1m, 8.1m),
                Row(9103, 9101, 3, 1, "T9102", "Grundgebuehr", 4m, 12m, 51.25m, 0, 2.5m, 1.25m), Row(9104, 9101, 4, 9, "T9101", "Gutschrift", 1m, 10m, 10m, 1, 0m, 0m));
            var pdf = NewPdf(1);
            var programm = Open();

            // The job reports success as the string "Erfolgreich" rather than through an exception
            // or a bool.
            Assert.Equal("Erfolgreich", programm.CreateXmlFileGeb("9101", pdf, BillerId, 9101));

            // The file name is the biller id, an underscore and FaktNr, written into the active
            // configuration's XML path.
            var envelope = Read(Path.Combine(xmlDir, BillerId + "_G-9101.xml"));
            Assert.Equal(("Gemeinde Muster, 3999 Musterdorf", "7.23"), (envelope.Header.From, envelope.Header.SoftwareVersion));
            var delivery = envelope.Body.DeliveryInfo;
            Assert.Equal((41101000001234567L, 41100000000000001L, "G-9101"), (delivery.BillerID, delivery.Item, delivery.TransactionID));
            var bill = envelope.Body.Bill;
            // Worked numbers. Row 2 has quantity 2 at 50, so 100 net; 8.1% on top gives 108.10 and
            // a unit price of 54.05. Row 3 includes its VAT: 51.25 holds 1.25 tax, leaving 50 net,
            // and its amount tariff makes the quantity 1. Credit row 4 becomes -10 on both sides.
            // Text row 1 produces no line item.
            Assert.Equal(new[] { ("2", 2m, 54.05m, 100m, 108.10m), ("3", 1m, 51.25m, 50m, 51.25m), ("4", 1m, 10m, -10m, -10m) },
                bill.LineItems.Select(l => (l.LineItemID, l.Quantity, l.PriceInclusiveTax, l.AmountExclusiveTax, l.AmountInclusiveTax)));
            // Totals follow from the rows: 108.10 + 51.25 - 10 = 149.35 gross, 100 + 50 - 10 = 140
            // net, and 8.10 + 1.25 = 9.35 tax.
            Assert.Equal((149.35m, 140m, 9.35m), (bill.Summary.TotalAmountInclusiveTax, bill.Summary.TotalAmountExclusiveTax, bill.Summary.Tax.TotalTax));
            // One tax detail per rate, in line order, each carrying the net base of its line. The
            // credit appears as the 0% base of -10.
            Assert.Equal(new[] { (8.1m, 100m), (2.5m, 50m), (0m, -10m) }, bill.Summary.Tax.TaxDetail.Select(t => (t.Rate, t.BaseAmountExclusiveTax)));
            var header = bill.Header;
            var esr = header.PaymentInformation.ESR;
            // The expected ESR reference is the 27-digit part of VESRRefNr between '>' and '+',
            // and the customer number is TeilnehmerNr unchanged.
            Assert.Equal((BillHeaderTypePaymentInformationPaymentType.ESR, "01-1234-5", "210000000000000000000091013"), (header.PaymentInformation.PaymentType, esr.ESRCustomerNumber, esr.ESRReferenceNumber));
            var sender = header.SenderParty.PartyType.Address;
            Assert.Equal(("Gemeindeverwaltung Muster", "3999", "Musterdorf am See"), (sender.CompanyName, sender.ZIP, sender.City));
            var to = header.ReceiverParty.PartyType.Address;
            // The receiver is TbAdrPerson_ID_Adr (person 9001) with its MAIN address. Street,
            // number and suffix are joined, so number 12 with suffix a ends in "12a". The PO box
            // stays null because the MAIN address has none.
            Assert.Equal(("Herr", "Muster", "Hans", "Bahnhofstrasse 12a", null, "3000", "Bern"), (to.Title, to.FamilyName, to.GivenName, to.Address1, to.POBox, to.ZIP, to.City));
            var place = header.DeliveryPlace.Address;
            // The delivery place is TbAdrPerson_ID_Versand (person 9002), and its FAK address 9004
            // wins over MAIN 9003. With no given name, Name becomes CompanyName and FamilyName
            // stays empty.
            Assert.Equal(("Muster AG", null, "Fakturaweg 1", "4001"), (place.CompanyName, place.FamilyName, place.Address1, place.ZIP));
            // The appendix holds the PDF as base64, byte for byte.
            Assert.Equal(File.ReadAllBytes(pdf), Convert.FromBase64String(envelope.Body.Appendix.Document[0].Value));

            // a QR-IBAN on the paying office: IBAN payment with the reference as creditor reference
            Exec("UPDATE TbGmxZahlStellen SET IBANKontoQR = @p0 WHERE TbGmxZahlStellen_ID = @p1", "CH4431999123000889012", 9101);
            // Once the paying office has a QR-IBAN, the same invoice is written as IBAN payment,
            // and the extracted reference becomes the creditor reference.
            Assert.Equal("Erfolgreich", programm.CreateXmlFileGeb("9101", pdf, BillerId, 9101));
            var payment = Read(Path.Combine(xmlDir, BillerId + "_G-9101.xml")).Body.Bill.Header.PaymentInformation;
            Assert.Equal((BillHeaderTypePaymentInformationPaymentType.IBAN, "CH4431999123000889012", "210000000000000000000091013"), (payment.PaymentType, payment.IBAN.IBAN, payment.IBAN.CreditorReference));
            // a reference shorter than a QR reference
            Exec("UPDATE TbFakFakt SET VESRRefNr = @p0 WHERE TbFakFakt_ID = @p1", "RF18539007547034", 9101);
            // A reference without the code-line markers passes through unchanged as creditor
            // reference.
            Assert.Equal("Erfolgreich", programm.CreateXmlFileGeb("9101", pdf, BillerId, 9101));
            Assert.Equal("RF18539007547034", Read(Path.Combine(xmlDir, BillerId + "_G-9101.xml")).Body.Bill.Header.PaymentInformation.IBAN.CreditorReference);

            // Once the configured XML path is gone, the job returns the message text instead of
            // throwing.
            Directory.Delete(xmlDir, true);
            Assert.Equal($"Directory [{xmlDir}] ist nicht vorhanden", programm.CreateXmlFileGeb("9101", pdf, BillerId, 9101));
        }

        [Fact]
        public void CreateXmlFileSte_WritesTheTaxInvoiceWithThePdfFromTheDmsDatabase()
        {
            SeedBase(NewDir());
            SeedTaxInvoice(File.ReadAllBytes(NewPdf(2)));
            var programm = Open();

            // Arguments are the tax object, the DMS file id and the DMS connection string; the
            // result is the path of the written file.
            string path = programm.CreateXmlFileSte(9201, 9201, Dms);

            // Unlike the fee job, the file goes to the system temp path, named after the biller id
            // and 920102.
            Assert.Equal(Path.Combine(Path.GetTempPath(), BillerId + "_920102.xml"), path);
            var envelope = Read(path);
            Assert.Equal(("920102", 41100000000000001L), (envelope.Body.DeliveryInfo.TransactionID, envelope.Body.DeliveryInfo.Item));
            var header = envelope.Body.Bill.Header;
            // The achievement period is the whole of JAHR 2025, and the due date is the item's
            // VALUTA.
            Assert.Equal((new DateTime(2025, 1, 1), new DateTime(2025, 12, 31), new DateTime(2025, 4, 30)),
                (header.AchievementDate.StartDateAchievement, header.AchievementDate.EndDateAchievement, header.PaymentInformation.PaymentDueDate));
            Assert.Equal(("01-12345-6", "000000000000000000092010118"), (header.PaymentInformation.ESR.ESRCustomerNumber, header.PaymentInformation.ESR.ESRReferenceNumber));
            // The receiver uses person 9001's MAIN address and the delivery place its STE address
            // with the PO box. The sender is the BezStelle of the invoice setup.
            Assert.Equal(("Bahnhofstrasse 12a", "Seeweg 3", "Postfach 9", "Steueramt Muster"),
                (header.ReceiverParty.PartyType.Address.Address1, header.DeliveryPlace.Address.Address1, header.DeliveryPlace.Address.POBox, header.SenderParty.PartyType.Address.CompanyName));
            // A tax invoice has a single line item: BETREFF is its description and SALDO the
            // amount due.
            Assert.Equal(("Steuern 2025", 1234.5m), (envelope.Body.Bill.LineItems.Single().ProductDescription, envelope.Body.Bill.Summary.TotalAmountDue));
            using (var stream = new MemoryStream(Convert.FromBase64String(envelope.Body.Appendix.Document[0].Value)))
                Assert.Equal(2, PdfSharp.Pdf.IO.PdfReader.Open(stream, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount);

            // For an unknown tax object the job returns text naming the id rather than a file path
            // or an exception.
            Assert.Contains("9299", programm.CreateXmlFileSte(9299, 9201, Dms));
        }

        [Fact]
        public void CreateNewXmlFileSte_TakesInstalmentsCreditsAndTheFixedAmountFromTheCaller()
        {
            SeedBase(NewDir());
            SeedTaxInvoice(File.ReadAllBytes(NewPdf(1)));
            var programm = Open();
            // Builds a caller-side invoice for tax object 9201 whose amount and overwrite flag
            // vary by case. Every other field, including the reference and the DMS file, stays
            // fixed.
            SteuerRechnung Rechnung(double betrag, bool ueberschreibbar) => new SteuerRechnung
            {
                SteuerObjektId = 9201, DmsFileId = 9201, ConnectionStringToFileDB = Dms, Betrag = betrag, BetragtUeberschreibbar = ueberschreibbar,
                Von = new DateTime(2025, 1, 1), Bis = new DateTime(2025, 6, 30), Datum = new DateTime(2025, 2, 1), Valuta = new DateTime(2025, 3, 31),
                RefNr = "000000000000000000092010118", Betreff = "Steuern 1. Halbjahr 2025"
            };

            var instalments = Rechnung(600, true);
            // Three rates go in, but the one with amount 0 is expected to be dropped, leaving two
            // instalments that carry the invoice's reference.
            instalments.AddRate(new Rate { Betrag = 300, Valuta = new DateTime(2025, 3, 31), Bezeichnung = "1. Rate" });
            instalments.AddRate(new Rate { Betrag = 0, Valuta = new DateTime(2025, 4, 30), Bezeichnung = "leer" });
            instalments.AddRate(new Rate { Betrag = 300, Valuta = new DateTime(2025, 5, 31), Bezeichnung = "2. Rate" });
            var payment = Read(programm.CreateNewXmlFileSte(instalments)).Body.Bill.Header.PaymentInformation;
            // An amount the recipient may overwrite is written as fixAmount No.
            Assert.Equal(BillHeaderTypePaymentInformationFixAmount.No, payment.fixAmount);
            var rates = payment.Instalments.Single().Instalment;
            Assert.Equal(new[] { ("1. Rate", 300m), ("2. Rate", 300m) }, rates.Select(r => (r.Description, r.Amount)));
            Assert.All(rates, r => Assert.Equal((ItemChoiceType.ESRReferenceNr, "000000000000000000092010118"), (r.ItemElementName, r.Item)));

            var envelope = Read(programm.CreateNewXmlFileSte(Rechnung(250, false)));
            // A fixed amount without rates yields fixAmount Yes, no instalments element, and the
            // caller's 250 as the amount due.
            Assert.Equal((BillHeaderTypePaymentInformationFixAmount.Yes, null, 250m),
                (envelope.Body.Bill.Header.PaymentInformation.fixAmount, envelope.Body.Bill.Header.PaymentInformation.Instalments, envelope.Body.Bill.Summary.TotalAmountDue));

            var credit = Read(programm.CreateNewXmlFileSte(Rechnung(-80, false))).Body.Bill.Header.PaymentInformation;
            // A negative amount turns the payment type to CREDIT and leaves out the ESR block.
            Assert.Equal((BillHeaderTypePaymentInformationPaymentType.CREDIT, null), (credit.PaymentType, credit.ESR));
        }

        [Fact]
        public void DownloadFileFromDb_WritesTheFileByteForByte()
        {
            // i * 7 wraps when cast to byte, giving 5000 varied bytes, so any dropped, reordered
            // or truncated chunk shows up in the comparison.
            var blob = Enumerable.Range(0, 5000).Select(i => (byte)(i * 7)).ToArray();
            var latest = Enumerable.Range(0, 300).Select(i => (byte)(255 - i)).ToArray();
            Seed(Dms, "TbDmsBlob", "TbGmxDatei_ID, Datei, DateiTyp", Row(9301, blob, "docx"));
            Seed(Dms, "TbGMXFileVersion", "TbGMXFileVersion_ID, TbGMXFile_ID, FileObject, FileType, LastVersion",
                Row(9301, 9301, new byte[] { 1, 2, 3 }, ".pdf", false), Row(9302, 9301, latest, ".pdf", true));
            var programm = Open();

            // The global is set after Open and still changes the result, so the job reads it on
            // each call. With "1" the file comes from TbDmsBlob and its DateiTyp gives the
            // extension.
            SetGlobal("GMX_DMSTABLENAME_ISGMXDATEI", "1");
            var file = programm.DownloadFileFromDb(9301, Dms);
            Assert.Equal(".docx", Path.GetExtension(file));
            Assert.Equal(blob, File.ReadAllBytes(file));

            SetGlobal("GMX_DMSTABLENAME_ISGMXDATEI", "0");
            // With "0" the file comes from TbGMXFileVersion. Only the row flagged LastVersion is
            // written, and its FileType already carries the dot.
            file = programm.DownloadFileFromDb(9301, Dms);
            Assert.Equal(".pdf", Path.GetExtension(file));
            Assert.Equal(latest, File.ReadAllBytes(file));

            // An id with no row in the DMS database yields null, not an exception.
            Assert.Null(programm.DownloadFileFromDb(9399, Dms));
        }

        [Fact]
        public void CheckEBillAccountIdForSteuerObjekt_NamesThePersonAndItsAccount()
        {
            SeedBase(NewDir());
            SeedTaxInvoice(new byte[] { 1 });
            var programm = Open();

            // The message joins given name and name with the person id, and puts the account on a
            // new line ending with a period.
            Assert.Equal("Die Person Hans Muster (ID: 9001) hat folgenden E-Bill-Account:" + Environment.NewLine + "41100000000000001.",
                programm.CheckEBillAccountIdForSteuerObjekt(9201));
            // Person 9002 has no given name, so the name part starts with a double space. No
            // account counts as no valid account.
            Assert.Equal("Die Person  Muster AG (ID: 9002) hat keinen gültigen E-Bill-Account.", programm.CheckEBillAccountIdForSteuerObjekt(9202));
            Exec("UPDATE TBADRPERSON SET EBillAccountID = @p0 WHERE TBADRPERSON_ID = @p1", "41-X", 9002);
            // A malformed value such as "41-X" is reported as an invalid account instead of a
            // missing one.
            Assert.Contains("hat einen ungültigen E-Bill-Account:", programm.CheckEBillAccountIdForSteuerObjekt(9202));
            // A tax object with no subject row throws ArgumentException.
            Assert.Throws<ArgumentException>(() => programm.CheckEBillAccountIdForSteuerObjekt(9299));
        }

        [Fact]
        public void InitSte_StartsTheLogThatAddToLogFileWritesTo()
        {
            var logDir = NewDir();
            // The log directory comes from the global KAT_ERechnung_LogPath, which InitSte reads.
            SetGlobal("KAT_ERechnung_LogPath", logDir);
            var programm = new Programm();

            // the ERP's connection string may name a key twice
            programm.InitSte(Main + $"Database={Database}");
            programm.AddToLogFile("Rechnung 9201 erstellt");

            var log = programm.GetLogFilename();
            Assert.Equal(logDir, Path.GetDirectoryName(log));
            var lines = File.ReadAllLines(log);
            // InitSte writes a "Start" entry, and AddToLogFile appends after it; both entries end
            // with "]: " and the text after a bracketed prefix.
            Assert.EndsWith("]: Start", lines[lines.Length - 2]);
            Assert.EndsWith("]: Rechnung 9201 erstellt", lines[lines.Length - 1]);

            SetGlobal("KAT_ERechnung_LogPath", Path.Combine(logDir, "fehlt"));
            // Pointing the global at a missing directory makes a later InitSte throw
            // DirectoryNotFoundException.
            Assert.Throws<DirectoryNotFoundException>(() => programm.InitSte(Main));
        }

        /// <summary>Closes each modal window that shows: a message box (keeping its text), a dialog after look (false: it closes itself).</summary>
        internal sealed class Dialogs : IDisposable
        {
            /// <summary>
            /// A WinForms timer ticks on the message loop of the creating thread. A modal dialog's
            /// ShowDialog keeps that loop pumping, so the ticks fire while the job under test
            /// blocks in its dialog.
            /// </summary>
            private readonly Timer _timer = new Timer { Interval = 50 };
            /// <summary>
            /// Add returns false for a form already handled. Each form is therefore looked at once,
            /// and one whose look returned false is left to close itself on later ticks.
            /// </summary>
            private readonly HashSet<Form> _seen = new HashSet<Form>();
            /// <summary>
            /// Text of each message box, in the order they appeared; it stays readable after
            /// Dispose.
            /// </summary>
            public readonly List<string> Messages = new List<string>();

            public Dialogs(Func<Form, bool> look = null)
            {
                _timer.Tick += (s, e) =>
                {
                    // Only modal forms are taken. ToList snapshots OpenForms, because closing a
                    // form changes that collection during the loop.
                    foreach (var form in Application.OpenForms.Cast<Form>().Where(f => f.Modal && _seen.Add(f)).ToList())
                    {
                        bool close = true;
                        // The message box is recognised by type name, and its text is read from a
                        // private field through reflection, which depends on the WinForms
                        // implementation in use.
                        if (form.GetType().Name == "MessageBoxForm")
                            Messages.Add((string)form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form));
                        else if (look != null)
                            close = look(form);
                        // look may already have closed or disposed the form, so Close is called
                        // only on a form still alive.
                        if (close && !form.IsDisposed) form.Close();
                    }
                };
                _timer.Start();
            }

            /// <summary>
            /// Dispose only stops the timer; Messages keeps its entries.
            /// </summary>
            public void Dispose() => _timer.Dispose();
        }

        /// <summary>
        /// Finds a control by name in every nested container. Single throws when none or several
        /// match.
        /// </summary>
        private static T Find<T>(Control parent, string name) where T : Control => (T)parent.Controls.Find(name, true).Single();

        /// <summary>
        /// Builds one CustomerRegistration element for a private recipient. The values are inserted
        /// unescaped, so they must contain no XML special characters. A null invoiceNr leaves out
        /// the INVOICENBR form field.
        /// </summary>
        private static string Registration(string type, string accountId, string family, string given, string address, string zip, string email, string invoiceNr) =>
            $"<CustomerRegistration><SubscriptionType>{type}</SubscriptionType><RecipientID>{accountId}</RecipientID><RecipientType>PRIVATE</RecipientType>" +
            $"<CustomerNameAddress><NamePrivate><GivenName>{given}</GivenName><FamilyName>{family}</FamilyName></NamePrivate><Address>{address}</Address>" +
            $"<Zip>{zip}</Zip></CustomerNameAddress><Email>{email}</Email>" + (invoiceNr == null ? "" :
            $"<CustomerSubscriptionFormField><TechnicalID>INVOICENBR</TechnicalID><Value>{invoiceNr}</Value></CustomerSubscriptionFormField>") + "</CustomerRegistration>";

        [Fact]
        public void UpdatePersonFromXML_SignsMatchedPersonsUpOrOffAndQueuesTheRest()
        {
            // 9401 Anna Meier (invoice R-9401 went to her), 9402 Beat Keller (Dorfstrasse 7b), 9412 Eva Weber (registered)
            var logDir = NewDir();
            SeedBase(logDir);
            // The pending queue is emptied, and links for persons 9400 to 9499 are removed, so
            // only this run's results are counted.
            Exec("DELETE FROM TbKatPersonPendentEBillAccount");
            Exec("DELETE FROM TbEreAdrPersonEBillKonfiguration WHERE TbAdrPerson_ID BETWEEN @p0 AND @p1", 9400, 9499);
            Seed("TBADRPERSON", "TBADRPERSON_ID, PersNr, Name, Vorname, EBillAccountID",
                Row(9401, 94010m, "Meier", "Anna", null), Row(9402, 94020m, "Keller", "Beat", null), Row(9412, 94120m, "Weber", "Eva", "41100000000009412"));
            Seed("TBADRADRESS", "TBADRADRESS_ID, Strasse, HausNr, HausNrZusatz, PLZ, EMail",
                Row(9401, "Musterweg", "5", null, "3000", "alt@example.ch"), Row(9402, "Dorfstrasse", "7", "b", "3600", null), Row(9412, "Weg", "2", null, "3000", null));
            Seed("TBADRART", "TBADRART_ID, TBADRPERSON_ID, TBADRADRESS_ID, ADRESSART", Row(9401, 9401, 9401, "MAIN"), Row(9402, 9402, 9402, "MAIN"), Row(9412, 9412, 9412, "MAIN"));
            Seed("TbFakFakt", "TbFakFakt_ID, TbAdrPerson_ID_Adr, TbAdrPerson_ID_Versand, FaktNr", Row(9401, 9401, 9401, "R-9401"));
            // A positional insert links person 9412 to configuration 9001, so her type "3"
            // registration has a subscription to end.
            Exec("INSERT INTO TbEreAdrPersonEBillKonfiguration VALUES (@p0, @p1, GETDATE(), null, @p2, null)", 9412, 9001, "test");
            var xml = Path.Combine(logDir, "registrierungen.xml");
            // There are four registrations: 9401 carries invoice number R-9401, which was sent to
            // her; 9402 matches by name, zip and joined street "Dorfstrasse 7b"; 9412 is a type
            // "3" entry; and 9403 matches nobody.
            File.WriteAllText(xml, "<?xml version=\"1.0\" encoding=\"utf-8\"?><CustomerRegistrationMessage version=\"2.0\">" +
                Registration("1", "41100000000009401", "Meier", "Anna", "Musterweg 5", "3000", "anna@example.ch", "R-9401") +
                Registration("1", "41100000000009402", "Keller", "Beat", "Dorfstrasse 7b", "3600", "", null) +
                Registration("3", "41100000000009412", "Weber", "Eva", "Weg 2", "3000", "", null) +
                Registration("1", "41100000000009403", "Niemand", "Nora", "Nirgendweg 1", "9999", "", null) + "</CustomerRegistrationMessage>");
            var programm = Open();

            var dialogs = new Dialogs();
            using (dialogs)
                Assert.Equal("", programm.UpdatePersonFromXML(xml));

            // Both matched sign-ups now hold their account, and the sign-off cleared 9412's
            // account to NULL.
            Assert.Equal(new object[] { "41100000000009401", "41100000000009402", DBNull.Value }, Column("SELECT EBillAccountID FROM TBADRPERSON WHERE TBADRPERSON_ID IN (@p0, @p1, @p2) ORDER BY TBADRPERSON_ID", 9401, 9402, 9412));
            // Only the two signed-up persons remain linked to configuration 9001.
            Assert.Equal(new object[] { 9401, 9402 }, Column("SELECT TbAdrPerson_ID FROM TbEreAdrPersonEBillKonfiguration WHERE TbEreEBillKonfiguration_ID = @p0 AND TbAdrPerson_ID IN (@p1, @p2, @p3) ORDER BY 1", 9001, 9401, 9402, 9412));
            // A sign-up with an e-mail replaces the stored one; Keller's empty e-mail is not
            // checked here.
            Assert.Equal(new object[] { "anna@example.ch" }, Column("SELECT EMail FROM TBADRADRESS WHERE TBADRADRESS_ID = @p0", 9401));
            // The unknown registration is queued with its account, name, status 1 and the active
            // configuration 9001.
            Assert.Equal(new object[] { "41100000000009403 Niemand 1 9001" },
                Column("SELECT EBillAccountID + @p0 + Name + @p0 + Status + @p0 + CAST(TbEreEBillKonfiguration_ID AS varchar) FROM TbKatPersonPendentEBillAccount", " "));
            Assert.Equal(2, dialogs.Messages.Count(m => m.StartsWith("Folgende Person wurde als ERechnungsempfänger angemeldet")));
            Assert.Contains("Die Person Niemand Nora konnte nicht gefunden werden.", dialogs.Messages);
            Assert.Contains(dialogs.Messages, m => m.StartsWith("Folgende Person wurde als ERechnungsempfänger abgemeldet"));
            // The success CSV lands in the configuration's log path, named with today's date as
            // dd.MM.yyyy, one semicolon-separated line per person.
            var ok = File.ReadAllText(Path.Combine(logDir, $"RegistrierdatenOK-ERechnung_{DateTime.Now:dd.MM.yyyy}.csv"));
            Assert.Contains("Registrierung OK:;41100000000009401;Meier;Anna;", ok);
            Assert.Contains("Registrierung OK:;41100000000009402;Keller;Beat;", ok);

            // two persons of the same name and address get nothing; a company without invoice number (no given name) is queued like an unknown person
            Seed("TBADRPERSON", "TBADRPERSON_ID, PersNr, Name, Vorname", Row(9421, 94210m, "Graf", "Urs"), Row(9422, 94220m, "Graf", "Urs"));
            Seed("TBADRADRESS", "TBADRADRESS_ID, Strasse, HausNr, PLZ", Row(9421, "Ringweg", "1", "3000"), Row(9422, "Ringweg", "1", "3000"));
            Seed("TBADRART", "TBADRART_ID, TBADRPERSON_ID, TBADRADRESS_ID, ADRESSART", Row(9421, 9421, 9421, "MAIN"), Row(9422, 9422, 9422, "MAIN"));
            File.WriteAllText(xml, "<?xml version=\"1.0\" encoding=\"utf-8\"?><CustomerRegistrationMessage version=\"2.0\">" +
                Registration("1", "41100000000009421", "Graf", "Urs", "Ringweg 1", "3000", "", null) + "<CustomerRegistration><SubscriptionType>1</SubscriptionType>" +
                "<RecipientID>41100000000009404</RecipientID><RecipientType>COMPANY</RecipientType><CustomerNameAddress><NameCompany><CompanyName>Firma AG</CompanyName></NameCompany>" +
                "<Address>Werkstrasse 1</Address><Zip>3000</Zip></CustomerNameAddress><Email></Email></CustomerRegistration></CustomerRegistrationMessage>");
            using (new Dialogs())
                Assert.Equal("", programm.UpdatePersonFromXML(xml));
            // The company entry is queued under its CompanyName.
            Assert.Equal(new object[] { "Firma AG" }, Column("SELECT Name FROM TbKatPersonPendentEBillAccount WHERE EBillAccountID = @p0", "41100000000009404"));
            // Neither duplicate person receives the account, and the duplicate is reported in the
            // error CSV.
            Assert.Equal(new object[] { DBNull.Value, DBNull.Value }, Column("SELECT EBillAccountID FROM TBADRPERSON WHERE TBADRPERSON_ID IN (@p0, @p1)", 9421, 9422));
            Assert.Contains("Fehler - Person kommt doppelt vor:;41100000000009421;Graf;Urs;",
                File.ReadAllText(Path.Combine(logDir, $"RegistrierdatenFehler-ERechnung_{DateTime.Now:dd.MM.yyyy}.csv")));
        }

        [Fact]
        public void LoadERechnungCockpit_ListsTheHistoryAndOpensAnInvoicesProtocol()
        {
            SeedBase(NewDir());
            // Clears all history, so the grid shows only the four invoices seeded here.
            Exec("DELETE FROM TbFakERechnungHistory");
            Exec("DELETE FROM TbFakERechnungProtokoll WHERE TbFakFakt_ID BETWEEN @p0 AND @p1", 9500, 9599);
            Seed("TbFibSerie", "TbFibSerie_ID, BEZ", Row(9501, "Gebühren 2025"));
            Seed("TbFakFaktSetup", "TbFakFaktSetup_ID, Code, BEZ", Row(9501, "WA", "Wasser"));
            Seed("TbFakFakt", "TbFakFakt_ID, TbFibSerie_ID, TbFakFaktSetup_ID, TbAdrPerson_ID_Adr, FaktNr, FaktDatum, StornoSerie_ID",
                Row(9501, 9501, 9501, 9001, "C-9501", new DateTime(2025, 3, 1), null), Row(9502, 9501, 9501, 9002, "C-9502", new DateTime(2025, 3, 2), null),
                Row(9503, 9501, 9501, 9001, "C-9503", new DateTime(2025, 3, 3), 7), Row(9504, 9501, 9501, 9002, "C-9504", new DateTime(2025, 3, 4), null));
            // Invoice 9503 is cancelled through StornoSerie_ID. The histories hold OK, NOK with a
            // reason, and "Nicht OK" with internal status 0.
            foreach (var row in new[] { Row(9501, "GEB", 3, "OK", null, false), Row(9502, "STE", 1, "NOK", " EbillAccountID existiert nicht!", false), Row(9503, "GEB", 3, "OK", null, false), Row(9504, "DEB", 0, "Nicht OK", null, false) })
                Exec("INSERT INTO TbFakERechnungHistory (TbFakFakt_ID, ErstellungsModul, StatusIntern, StatusPost, ReasonText, FehlerGelesen) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", row);
            // The protocol rows of 9501 are inserted newest first, so the later ordering check
            // shows a sort by ErfDatum.
            foreach (var row in new[] { Row(9501, "Rechnung von Post verarbeitet", new DateTime(2025, 3, 2), "OK"), Row(9501, "Rechnung erstellt", new DateTime(2025, 3, 1), "OK"), Row(9502, "Rechnung erstellt", new DateTime(2025, 3, 2), "OK") })
                Exec("INSERT INTO TbFakERechnungProtokoll (TbFakFakt_ID, Aktion, ErfDatum, Status) VALUES (@p0, @p1, @p2, @p3)", row);
            var programm = Open();

            // The cockpit is shown non-modal, since the call returns and the form is then found in
            // OpenForms.
            programm.LoadERechnungCockpit();
            var cockpit = Application.OpenForms.OfType<frmERechnungCockpit>().Single();
            try
            {
                var rows = Find<DataGridView>(cockpit, "ADGVFakturen").Rows.Cast<DataGridViewRow>().ToList();
                // The latest invoice comes first.
                Assert.Equal(new[] { "C-9504", "C-9503", "C-9502", "C-9501" }, rows.Select(r => r.Cells["FaktNr"].Value));
                // The recipient shows name and given name; a missing given name leaves the name
                // alone.
                Assert.Equal(new[] { "Muster AG", "Muster Hans", "Muster AG", "Muster Hans" }, rows.Select(r => r.Cells["Rechnungsempfänger"].Value));
                // An OK history shows "Abgeschlossen", and a NOK one shows its ReasonText as the
                // invoice status.
                Assert.Equal(new[] { "Abgeschlossen", " EbillAccountID existiert nicht!" }, rows.Skip(1).Take(2).Select(r => r.Cells["StatusRechnung"].Value));
                // Row colours follow the data: "Nicht OK" orange, cancelled purple, NOK tomato, OK
                // green.
                Assert.Equal(new[] { Color.Orange, Color.MediumPurple, Color.Tomato, Color.LightGreen }, rows.Select(r => r.DefaultCellStyle.BackColor));

                string title = null;
                object[] protocol = null;
                using (new Dialogs(form =>
                {
                    title = form.Text;
                    protocol = Find<DataGridView>(form, "dGvERechnungProtokoll").Rows.Cast<DataGridViewRow>().Where(r => !r.IsNewRow).Select(r => r.Cells["Aktion"].Value).ToArray();
                    return true;
                }))
                    cockpit.LoadFrmERechnungProtokoll(3);
                Assert.Equal("Protokoll zu Rechnung C-9501", title);
                Assert.Equal(new object[] { "Rechnung erstellt", "Rechnung von Post verarbeitet" }, protocol);

                // One click marks every history row as read, not only the selected one.
                Find<Button>(cockpit, "btn_fehlergelesen").PerformClick();
                Assert.All(Column("SELECT FehlerGelesen FROM TbFakERechnungHistory"), v => Assert.Equal(true, v));
            }
            finally
            {
                // Closing in finally keeps the cockpit out of OpenForms for later tests even when
                // an assertion fails.
                cockpit.Close();
            }
        }

        [Fact]
        public void ShowPendenteRegistrierungen_AssignsOneRegistrationToAPersonAndDeletesTheOther()
        {
            SeedBase(NewDir());
            // Person 9001 starts without an account or link, so the assignment below is the only
            // thing that can set them.
            Exec("UPDATE TBADRPERSON SET EBillAccountID = NULL WHERE TBADRPERSON_ID = @p0", 9001);
            Exec("DELETE FROM TbEreAdrPersonEBillKonfiguration WHERE TbAdrPerson_ID = @p0", 9001);
            Exec("DELETE FROM TbKatPersonPendentEBillAccount");
            // Entry 9601 carries 9001's name, street, number and zip; entry 9602 matches nobody.
            foreach (var row in new[] { Row("41100000000009601", "Muster", "Hans", "Bahnhofstrasse", "12", "3000", "Bern", "1", 9001), Row("41100000000009602", "Unbekannt", "Ida", "Irgendweg", "1", "9999", "Nirgends", "1", 9001) })
                Exec("INSERT INTO TbKatPersonPendentEBillAccount (EBillAccountID, Name, Vorname, Strasse, HausNr, PLZ, Ort, Status, TbEreEBillKonfiguration_ID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", row);
            // The Programm is not kept; Init only opens the shared connection that UpdatePerson
            // then uses.
            Open();
            var shown = new List<string[]>();
            object[] preselected = null;

            using (new Dialogs(form =>
            {
                // One dialog appears per pending entry, and its first line shows the entry's name.
                shown.Add(Find<RichTextBox>(form, "rTbGesuchtePerson").Lines);
                if (shown.Last()[0].EndsWith("Unbekannt"))
                {
                    // Delete removes the entry, and the form closes itself, hence false.
                    Find<Button>(form, "btnDelete").PerformClick();
                    return false;
                }
                // Before the search, the preselected hits already list person 9001 by id.
                preselected = Find<ListView>(form, "lvVorselektierteTreffer").Items.Cast<ListViewItem>().Select(i => (object)i.Text).ToArray();
                Find<Button>(form, "btnAnzeigen").PerformClick();
                var grid = Find<DataGridView>(form, "ADGVMoeglicheTreffer");
                grid.ClearSelection();
                // Exactly the grid row of person 9001 is selected, so the handler assigns the
                // account to that person.
                grid.Rows.Cast<DataGridViewRow>().Single(r => Equals(r.Cells["TbAdrPerson_ID"].Value, 9001)).Cells[0].Selected = true;
                var doubleClick = typeof(FrmUpdatePerson).GetMethod("ADGVMoeglicheTreffer_MouseDoubleClick", BindingFlags.Instance | BindingFlags.NonPublic);
                // The private double-click handler is called through reflection. BeginInvoke posts
                // it to the message loop so it runs after this tick returns.
                form.BeginInvoke((Action)(() => doubleClick.Invoke(form, new object[] { grid, new MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0) })));
                return false;
            }))
                new UpdatePerson().ShowPendenteRegistrierungen();

            // Both pending entries were shown, in the order they were inserted.
            Assert.Equal(new[] { "Name:             Muster", "Name:             Unbekannt" }, shown.Select(lines => lines[0]));
            // Status 1 is shown as "Anmeldung" on the tenth line.
            Assert.Equal("Status:           Anmeldung", shown[0][9]);
            Assert.Equal(new object[] { "9001" }, preselected);
            Assert.Equal(new object[] { "41100000000009601" }, Column("SELECT EBillAccountID FROM TBADRPERSON WHERE TBADRPERSON_ID = @p0", 9001));
            Assert.Equal(new object[] { 9001 }, Column("SELECT TbEreEBillKonfiguration_ID FROM TbEreAdrPersonEBillKonfiguration WHERE TbAdrPerson_ID = @p0", 9001));
            // Assigning one entry and deleting the other leaves the queue empty.
            Assert.Empty(Column("SELECT * FROM TbKatPersonPendentEBillAccount"));
        }
    }
}
