/*
 * Drives the payment-file jobs of Programm against the MilaDorPayments database and parses the XML
 * they return. Each test builds its rows from Common plus its own, loads them with Seed, calls one
 * job, and checks header counts, control sums and each transaction in order. Errors are gathered
 * from OnError in the list that Job returns. The last test checks the empty result and the
 * messages for a missing data source and for a series with no posts.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Xml.Linq;
using MilaDor.Interface;
using MilaDor.Program;
using Xunit;

namespace MilaDor.Tests
{
    /// <summary>
    /// The payment-file jobs (pain.001 for the creditor proposal and for debtor refunds, pain.008) as the ERP calls
    /// them, against the SQL Server stand-in (stubs/start.sh); each test seeds its own rows.
    /// </summary>
    public class PaymentJobTests
    {
        const string Source = "127.0.0.1,14330", Db = "MilaDorPayments";
        /// <summary>
        /// QrIban and Iban1 are creditor or debtor accounts; OwnIban is the account of payment
        /// office 7, which pays and collects.
        /// </summary>
        const string QrIban = "CH4431999123000889012", Iban1 = "CH9300762011623852957", OwnIban = "CH5604835012345678009";
        static readonly XNamespace P001 = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";
        static readonly XNamespace P008 = "http://www.six-interbank-clearing.com/de/pain.008.001.02.ch.03.xsd";

        static SqlConnection Connect()
        {
            var c = new SqlConnection("Data Source=" + Source + ";database=" + Db + ";User id=sa;Password=x;Connect Timeout=60");
            c.Open();
            return c;
        }

        /// <summary>Empties the tables, then inserts the rows: (table, anonymous object whose properties are the columns).</summary>
        static void Seed(params (string table, object row)[] rows)
        {
            using (var c = Connect())
            {
                // Every named table is emptied once before any insert, so a table listed many
                // times keeps all its rows, and tables not listed keep theirs.
                foreach (var t in rows.Select(r => r.table).Distinct())
                    new SqlCommand("DELETE FROM " + t, c).ExecuteNonQuery();
                foreach (var (table, row) in rows)
                {
                    // The anonymous object's properties are the column names. Column list and
                    // VALUES list come from the same array, so they always line up.
                    var props = row.GetType().GetProperties();
                    var cmd = new SqlCommand("INSERT INTO " + table + " (" + string.Join(", ", props.Select(p => p.Name)) + ") VALUES ("
                        + string.Join(", ", props.Select(p => "@" + p.Name)) + ")", c);
                    // A null property is sent as DBNull.Value so that the column gets SQL NULL.
                    foreach (var p in props) cmd.Parameters.AddWithValue("@" + p.Name, p.GetValue(row) ?? DBNull.Value);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Rows every test needs: country CH, currency CHF with id 1, and payment office 7 with the
        /// given bank clearing number, which the pain.008 theory varies. It also adds three
        /// persons, each linked to its own MAIN address; person 2 has an empty first name.
        /// </summary>
        static IEnumerable<(string, object)> Common(string bclNr)
        {
            yield return ("TBGMXCODE", new { CODEART = "TB112", CODEKEY = "CH", FFTXT1 = "CH Schweiz", FFTXT2 = "CH" });
            yield return ("TBFIBWRG", new { TBFIBWRG_ID = 1, ISOCODE = "CHF" });
            yield return ("TbGmxZahlStellen", new { TbGmxZahlStellen_ID = 7, ABSENDER1 = "Gemeinde Muster", ABSENDER2 = "Finanzen", ABSENDERPLZ = "3000",
                ABSENDERORT = "Bern", AKTIVCODE = true, DEFAULTWERT = false, BClNr = bclNr, IBANKonto = OwnIban, ESRCODE = "010001628", TBFIBWRG_ID = 1, BIC = "" });
            for (int p = 1; p <= 3; p++)
            {
                yield return ("TBADRPERSON", new { TbAdrPerson_ID = p, Name = "Name" + p, Vorname = p == 2 ? "" : "Vor" + p });
                yield return ("TBADRADRESS", new { TBADRADRESS_ID = p, Strasse = "Weg " + p, HausNr = p.ToString(), PLZ = "300" + p, Ort = "Bern", Land = "CH" });
                yield return ("TBADRART", new { TBADRART_ID = p, TBADRPERSON_ID = p, TBADRADRESS_ID = p, ADRESSART = "MAIN" });
            }
        }

        /// <summary>
        /// An empty source lets the last test reach the missing-connection path.
        /// </summary>
        static (Programm job, List<string> errors) Job(string source = Source)
        {
            var job = new Programm();
            var errors = new List<string>();
            job.OnError += e => errors.Add(e.Error);
            job.OpenConnection(source, Db, "sa", "x");
            return (job, errors);
        }

        /// <summary>
        /// Collects every descendant of that name in the namespace, in document order.
        /// </summary>
        static XElement[] Txs(XElement doc, XNamespace ns, string name) => doc.Descendants(ns + name).ToArray();

        [Fact]
        public void Pain001ForFibuKreditor_WritesTheProposalOfTheSeries()
        {
            var rows = Common("700").ToList();
            rows.Add(("TbFibKonto", new { TbFibKonto_ID = 1, KontoNr = "2000" }));
            // Period 1 belongs to year 1 (2025) of accounting 3; series 11 lies in period 1, and
            // TBKRESETUP sorts the proposal by BelegNr.
            rows.Add(("tbfibperiode", new { TBFIBPERIODE_ID = 1 }));
            rows.Add(("TbFibPerJahr", new { TbFibPeriode_ID = 1, TbFibJahr_ID = 1 }));
            rows.Add(("TBFIBJAHR", new { TBFIBJAHR_ID = 1, Jahr = 2025, TbFibBuchhaltung_ID = 3 }));
            rows.Add(("TbFibSerie", new { TbFibSerie_ID = 11, bez = "Zahlungen", TBFIBPERIODE_ID = 1 }));
            rows.Add(("TBKRESETUP", new { TbFibBuchhaltung_ID = 3, SortZahlvorschlag = "TbKrePosten.BelegNr" }));
            // QR reference, IBAN with a message, IBAN with a creditor reference; a post of another series and one with Netto 0 stay out
            var posts = new[] { (id: 1, art: "Q", iban: QrIban, refNr: "210000000003139471430009017", msg: "", netto: 120.50m, serie: 11),
                                (id: 2, art: "I", iban: Iban1, refNr: "", msg: "Rechnung 4711", netto: 80.00m, serie: 11),
                                (id: 3, art: "I", iban: Iban1, refNr: "RF18539007547034", msg: "", netto: 19.45m, serie: 11),
                                (id: 4, art: "I", iban: Iban1, refNr: "", msg: "andere Serie", netto: 5m, serie: 12),
                                (id: 5, art: "I", iban: Iban1, refNr: "", msg: "null", netto: 0m, serie: 11) };
            // Each post has its own creditor; posts 4 and 5 reuse person 1. TbFibSerie_ID_Zahl
            // decides the series of payment.
            foreach (var p in posts)
            {
                rows.Add(("TbKreKreditoren", new { TbKreKreditoren_ID = p.id, TbAdrPerson_Id = p.id > 3 ? 1 : p.id }));
                rows.Add(("TbKrePosten", new { TbKrePosten_ID = p.id, TbKreKreditoren_ID = p.id, BelegNrFak = "F-" + p.id, BelegNr = p.id, BelegDatum = new DateTime(2025, 1, 2),
                    SkontoVerfall = new DateTime(2025, 1, 20), EndVerfall = new DateTime(2025, 1, 31), ZWegArt_Cd = p.art, Brutto = p.netto, Netto = p.netto, Saldo = p.netto,
                    TbFibSerie_ID_Zahl = p.serie, TbFibKonto_ID = 1, TbFibSerie_ID = 11, TBFIBWRG_ID = 1 }));
                rows.Add(("TbKrePostenZweg", new { TbKrePosten_ID = p.id, BClNr = "", IBAN = p.iban, REFERENZNR = p.refNr, Mitteilung1 = p.msg, Beg_Adr1 = "Name" + p.id }));
            }
            Seed(rows.ToArray());

            var (job, errors) = Job();
            job.SetDetailanzeige("TRXD");
            job.SetBatchbooking(true);
            var xml = job.GetPain001ForFibuKreditor(3, 11, new DateTime(2025, 1, 31), 7);

            Assert.Empty(errors);
            Assert.DoesNotContain("xsi:type", xml);
            // The schema location pairs the ISO namespace with the ch.03 schema file.
            Assert.Contains("xsi:schemaLocation=\"urn:iso:std:iso:20022:tech:xsd:pain.001.001.09 pain.001.001.09.ch.03.xsd\"", xml);
            var doc = XElement.Parse(xml);
            Assert.Equal(P001 + "Document", doc.Name);
            var hdr = doc.Descendants(P001 + "GrpHdr").Single();
            Assert.Equal("3", (string)hdr.Element(P001 + "NbOfTxs"));
            // Only posts 1 to 3 count: 120.50 + 80.00 + 19.45 = 219.95. Post 4 is paid from series
            // 12 and post 5 has Netto 0.
            Assert.Equal(219.95m, (decimal)hdr.Element(P001 + "CtrlSum"));
            var pmt = doc.Descendants(P001 + "PmtInf").Single();
            Assert.Equal("true", (string)pmt.Element(P001 + "BtchBookg"));
            Assert.Equal(OwnIban, (string)pmt.Element(P001 + "DbtrAcct").Descendants(P001 + "IBAN").Single());
            // The value given to SetDetailanzeige appears as the proprietary code of the debtor
            // account.
            Assert.Equal("TRXD", (string)pmt.Element(P001 + "DbtrAcct").Descendants(P001 + "Prtry").Single());
            var tx = Txs(doc, P001, "CdtTrfTxInf");
            // FIB is followed by 1 to 3, which here equals both the post id and the BelegNr.
            Assert.Equal(new[] { "FIB1", "FIB2", "FIB3" }, tx.Select(t => (string)t.Descendants(P001 + "InstrId").Single()));
            Assert.Equal(new[] { 120.50m, 80.00m, 19.45m }, tx.Select(t => (decimal)t.Descendants(P001 + "InstdAmt").Single()));
            Assert.Equal(new[] { QrIban, Iban1, Iban1 }, tx.Select(t => (string)t.Element(P001 + "CdtrAcct").Descendants(P001 + "IBAN").Single()));
            // The creditor name is first name then surname. With an empty first name only the
            // surname remains, with no leading space.
            Assert.Equal("Vor1 Name1", (string)tx[0].Element(P001 + "Cdtr").Element(P001 + "Nm"));
            Assert.Equal("Name2", (string)tx[1].Element(P001 + "Cdtr").Element(P001 + "Nm"));
            Assert.Equal("QRR", (string)tx[0].Descendants(P001 + "CdOrPrtry").Single().Elements().Single());
            Assert.Equal("210000000003139471430009017", (string)tx[0].Descendants(P001 + "Ref").Single());
            Assert.Equal("Rechnung 4711", (string)tx[1].Descendants(P001 + "Ustrd").Single());
            Assert.Equal("SCOR", (string)tx[2].Descendants(P001 + "CdOrPrtry").Single().Elements().Single());
            Assert.Equal("RF18539007547034", (string)tx[2].Descendants(P001 + "Ref").Single());
            Assert.Equal("219.95", job.GetTotalBetrag());
            Assert.Equal(3, job.GetAnzahlBelege());
        }

        [Fact]
        public void Pain001ForDebitor_WritesTheRefundsOfTheRun()
        {
            var rows = Common("700").ToList();
            // Run 5 pays from office 7; its AusfuehrDatum becomes the requested execution date.
            rows.Add(("TbDebRueckZahlung", new { TbDebRueckZahlung_ID = 5, AusfuehrDatum = new DateTime(2025, 3, 10), TbGmxZahlStellen_ID = 7 }));
            for (int d = 1; d <= 3; d++)
            {
                rows.Add(("TbDebDebitor", new { TbDebDebitor_ID = d, TBADRPERSON_ID = d }));
                rows.Add(("TbDebZahlVerb", new { TbDebZahlVerb_ID = d, TbDebDebitor_ID = d, TbGmxSachgebiete_ID = 1, ZahlungAnVertreter = false, Betreff = "Rueckzahlung",
                    IBANKonto = d == 3 ? "ch9300762011623852957" : Iban1, BclNr = "762", Zahl_CD = "I", aktiv = d != 2 }));
                rows.Add(("TbDebPosten", new { TbDebPosten_ID = d, TbDebDebitor_ID_Adr = d, TbGmxSachgebiete_ID = 1, Betreff = "Steuern 2024", FAKTDAT = new DateTime(2025, 1, 5),
                    FAKTNR = d == 1 ? "" : "R-" + d, TbDebZahlVerb_ID = d }));
                rows.Add(("TbDebRueckZahlungDetail", new { TbDebRueckZahlungDetail_ID = d, TbDebRueckZahlung_ID = 5, TbDebPosten_ID = d, Saldo = 10m * d, Rueckzahlung = 10m * d }));
            }
            Seed(rows.ToArray());

            var (job, errors) = Job();
            var xml = job.GetPain001ForDebitor(5);

            Assert.Empty(errors);
            var doc = XElement.Parse(xml);
            Assert.Equal(P001 + "Document", doc.Name);
            Assert.Equal("2", (string)doc.Descendants(P001 + "GrpHdr").Single().Element(P001 + "NbOfTxs"));
            // Debtor 2's 20.00 is left out, so 10 + 30 = 40.
            Assert.Equal(40m, (decimal)doc.Descendants(P001 + "GrpHdr").Single().Element(P001 + "CtrlSum"));
            // The execution date is a choice element in this schema, hence the single child.
            Assert.Equal("2025-03-10", (string)doc.Descendants(P001 + "ReqdExctnDt").Single().Elements().Single());
            var tx = Txs(doc, P001, "CdtTrfTxInf");
            Assert.Equal(new[] { "DEB1", "DEB3" }, tx.Select(t => (string)t.Descendants(P001 + "InstrId").Single()));
            Assert.Equal(new[] { 10m, 30m }, tx.Select(t => (decimal)t.Descendants(P001 + "InstdAmt").Single()));
            // Debtor 3's lower-case IBAN comes out upper-cased, equal to Iban1.
            Assert.Equal(new[] { Iban1, Iban1 }, tx.Select(t => (string)t.Element(P001 + "CdtrAcct").Descendants(P001 + "IBAN").Single()));
            // The remittance text joins the payment link's Betreff and the post's Betreff with a
            // space.
            Assert.Equal("Rueckzahlung Steuern 2024", (string)tx[0].Descendants(P001 + "Ustrd").Single());
            // debtor 1 has no invoice number
            Assert.Equal(new[] { "NOTPROVIDED", "R-3" }, tx.Select(t => (string)t.Descendants(P001 + "EndToEndId").Single()));
            Assert.All(tx, t => Assert.Equal("00762", (string)t.Element(P001 + "CdtrAgt").Descendants(P001 + "MmbId").Single()));

            // no rows for the run: OnError and ""
            Assert.Equal("", job.GetPain001ForDebitor(99));
            // The first call raised nothing, so the one error comes from run 99.
            Assert.Single(errors);
        }

        /// <summary>
        /// The office's clearing number picks the scheme: 9000 gives CHDD/DDCOR1 and 700 gives
        /// CHTA/LSV+.
        /// </summary>
        [Theory]
        [InlineData("9000", "CHDD", "DDCOR1")]
        [InlineData("700", "CHTA", "LSV+")]
        public void Pain008_WritesTheDirectDebitsOfTheOrder(string bclNr, string svcLvl, string lclInstrm)
        {
            var rows = Common(bclNr).ToList();
            for (int d = 1; d <= 3; d++)
            {
                rows.Add(("TbDebDebitor", new { TbDebDebitor_ID = d, TBADRPERSON_ID = d }));
                rows.Add(("TbDebZahlVerb", new { TbDebZahlVerb_ID = d, TbDebDebitor_ID = d, ZahlungAnVertreter = false, IBANKonto = Iban1, BClNr = "762", BIC = "" }));
                rows.Add(("TbDebPosten", new { TbDebPosten_ID = d, TbDebDebitor_ID_Adr = d, FAKTDAT = new DateTime(2025, 1, 5), FAKTNR = "L-" + d, TbDebZahlVerb_ID = d }));
                // Order number "042" is used by debtors 1 and 2 and "43" by debtor 3. Amounts are
                // 51 to 53, and RefZeileK is d as 26 digits followed by "7", 27 characters.
                rows.Add(("TbDebBADLSV", new { TbDebBADLSV_ID = d, TbDebPosten_ID = d, TbGmxZahlStellen_ID = 7, FaelligkeitsDatum = new DateTime(2025, 1, 31),
                    AuftragsNr = d == 3 ? "43" : "042", TransLaufNr = (4 - d).ToString(), Betrag = 50m + d, Mitteilung1 = "Rechnung L-" + d,
                    RefZeileK = d.ToString("D26") + "7" }));
            }
            Seed(rows.ToArray());

            var (job, errors) = Job();
            // Order 42 picks the two "042" rows and leaves "43" out; the date matches their
            // FaelligkeitsDatum.
            var xml = job.GetPain008(42, new DateTime(2025, 1, 31), "ABC1W");

            Assert.Empty(errors);
            var doc = XElement.Parse(xml);
            Assert.Equal(P008 + "Document", doc.Name);
            var hdr = doc.Descendants(P008 + "GrpHdr").Single();
            Assert.Equal("2", (string)hdr.Element(P008 + "NbOfTxs"));
            // 51 + 52 = 103; the 53 of order "43" is not included.
            Assert.Equal(103m, (decimal)hdr.Element(P008 + "CtrlSum"));
            Assert.Equal("ABC1W", (string)hdr.Element(P008 + "InitgPty").Element(P008 + "Id").Descendants(P008 + "Id").Single());
            Assert.Equal(svcLvl, (string)doc.Descendants(P008 + "SvcLvl").Single().Elements().Single());
            Assert.Equal(lclInstrm, (string)doc.Descendants(P008 + "LclInstrm").Single().Elements().Single());
            var tx = Txs(doc, P008, "DrctDbtTxInf");
            Assert.Equal(new[] { 51m, 52m }, tx.Select(t => (decimal)t.Element(P008 + "InstdAmt")));
            // Unlike the pain.001 creditor name, the debtor name is surname then first name, and
            // "Name2" alone when the first name is empty.
            Assert.Equal(new[] { "Name1 Vor1", "Name2" }, tx.Select(t => (string)t.Element(P008 + "Dbtr").Element(P008 + "Nm")));
            Assert.Equal(new[] { "Rechnung L-1", "Rechnung L-2" }, tx.Select(t => (string)t.Descendants(P008 + "Ustrd").Single()));
            Assert.All(tx, t => Assert.Equal("762", (string)t.Element(P008 + "DbtrAgt").Descendants(P008 + "MmbId").Single()));
            Assert.All(tx, t => Assert.Equal(Iban1, (string)t.Element(P008 + "DbtrAcct").Descendants(P008 + "IBAN").Single()));
            var refs = tx.Select(t => (string)t.Descendants(P008 + "Ref").SingleOrDefault()).ToArray();
            // Under 9000 no reference is written; under 700 each transaction carries its
            // RefZeileK.
            Assert.Equal(bclNr == "9000" ? new string[] { null, null } : new[] { 1.ToString("D26") + "7", 2.ToString("D26") + "7" }, refs);
        }

        [Fact]
        public void Jobs_WithoutDataSourceOrRows_ReportAnErrorAndReturnNothing()
        {
            // With an empty data source each job call reports the missing connection once and
            // returns "".
            var (job, errors) = Job("");
            Assert.Equal("", job.GetPain001ForFibuKreditor(3, 11, DateTime.Today, 7));
            Assert.Equal("", job.GetPain008(42, DateTime.Today, "ABC1W"));
            Assert.Equal(new[] { "Die Datenverbindung wurde nicht angegeben", "Die Datenverbindung wurde nicht angegeben" }, errors);

            (job, errors) = Job();
            Assert.Equal("", job.GetPain001ForFibuKreditor(3, 999, DateTime.Today, 7));
            Assert.Contains("keine Zahlungsdaten", Assert.Single(errors));
        }
    }
}
