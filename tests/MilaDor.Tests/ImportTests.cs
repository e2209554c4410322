/*
 * Runs the import jobs of Programm against the MilaDorImport database and checks both the rows
 * they write and what they do to the files on disk. Each test clears its tables with Exec, writes
 * XML into a fresh folder from NewFolder, and builds a job through Job so that every OnError
 * message lands in a list. It then reads the stored rows back with Rows. The pain.002 test drives
 * GetPain002 over a whole folder. The camt import calls GetCamtDateiUnique first, then the
 * setters, then GetDebCamtKontoAuszug, and the returns it reads land in a global temporary table.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using MilaDor.Program;
using Xunit;

namespace MilaDor.Tests
{
    /// <summary>
    /// The import jobs (pain.002 status files, camt.054 notifications) as the ERP calls them, against the SQL Server
    /// stand-in (stubs/start.sh); each test empties and fills the tables it uses.
    /// </summary>
    public class ImportTests
    {
        /// <summary>
        /// Source uses the SqlClient "host,port" form of a data source; every test in this class
        /// works in the one database Db.
        /// </summary>
        const string Source = "127.0.0.1,14330", Db = "MilaDorImport";

        /// <summary>
        /// Opens a new connection on each call; the caller owns it and disposes it, as Exec and
        /// Rows do with using.
        /// </summary>
        static SqlConnection Connect()
        {
            var c = new SqlConnection("Data Source=" + Source + ";database=" + Db + ";User id=sa;Password=x;Connect Timeout=60");
            c.Open();
            return c;
        }

        /// <summary>
        /// The parameters are typed from their values by AddWithValue. One sql string may hold
        /// several statements separated by semicolons, as the setup lines of the tests pass.
        /// </summary>
        static void Exec(string sql, params (string name, object value)[] args)
        {
            using (var c = Connect())
            {
                var cmd = new SqlCommand(sql, c);
                foreach (var (name, value) in args) cmd.Parameters.AddWithValue(name, value);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// The DataTable is disconnected, so the returned rows stay readable after the connection
        /// is disposed; tests index their columns by name.
        /// </summary>
        static DataRow[] Rows(string sql)
        {
            using (var c = Connect())
            {
                var t = new DataTable();
                new SqlDataAdapter(sql, c).Fill(t);
                return t.Rows.Cast<DataRow>().ToArray();
            }
        }

        /// <summary>
        /// OnError is hooked before OpenConnection, so an error raised while opening is collected
        /// too; tests compare this list with the returned log or expect it empty.
        /// </summary>
        static (Programm job, List<string> errors) Job()
        {
            var job = new Programm();
            var errors = new List<string>();
            job.OnError += e => errors.Add(e.Error);
            job.OpenConnection(Source, Db, "sa", "x");
            return (job, errors);
        }

        /// <summary>
        /// The 32-digit GUID ("N" format) keeps each call's folder apart, so the Gelesen subfolder
        /// and leftover files of one test never meet another's.
        /// </summary>
        static string NewFolder()
        {
            var dir = Path.Combine(Path.GetTempPath(), "milador-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Placeholders are {0} MsgId, {1} OrgnlMsgId and {2} GrpSts. CstmrPmtStsRpt and Document
        /// are left open, so each file appends its payment blocks and then the closing tags.
        /// </summary>
        const string Pain002Head = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<Document xmlns=""http://www.six-interbank-clearing.com/de/pain.002.001.03.ch.02.xsd"">
<CstmrPmtStsRpt><GrpHdr><MsgId>{0}</MsgId><CreDtTm>2024-10-21T10:15:00</CreDtTm><InitgPty><Nm>Muster Bank AG</Nm><Id><OrgId><BICOrBEI>MUSTCHZZ80A</BICOrBEI></OrgId></Id></InitgPty></GrpHdr>
<OrgnlGrpInfAndSts><OrgnlMsgId>{1}</OrgnlMsgId><OrgnlMsgNmId>pain.001.001.09.ch.03</OrgnlMsgNmId><GrpSts>{2}</GrpSts></OrgnlGrpInfAndSts>";

        [Fact]
        public void GetPain002_StoresEachStatusFileWithItsTransactions_AndMovesItToGelesen()
        {
            // Transactions go first; each carries the TbGmxPain2Kopf_ID of its head.
            Exec("DELETE FROM TbGmxPain2InfAndSts; DELETE FROM TbGmxPain2Kopf");
            var dir = NewFolder();
            // A report with a group status only, and no payment block, must still give a head,
            // with an empty OrgnPmtInfId and no transactions.
            File.WriteAllText(Path.Combine(dir, "accepted.xml"), string.Format(Pain002Head, "STS-1", "MSG-A", "ACCP") + "</CstmrPmtStsRpt></Document>");
            // Holds two payment blocks, KRE17 and KRE18, with five transactions. The one head
            // stored for this file keeps only the first block's id, KRE17, yet all five
            // transactions hang on it.
            File.WriteAllText(Path.Combine(dir, "partly.xml"), string.Format(Pain002Head, "STS-2", "MSG-B", "PART") + @"
<OrgnlPmtInfAndSts><OrgnlPmtInfId>KRE17</OrgnlPmtInfId><PmtInfSts>PART</PmtInfSts>
<TxInfAndSts><StsId>1</StsId><OrgnlInstrId>KRE4711</OrgnlInstrId><OrgnlEndToEndId>F-1</OrgnlEndToEndId><TxSts>RJCT</TxSts>
<StsRsnInf><Rsn><Cd>AC01</Cd></Rsn><AddtlInf>IBAN ungueltig</AddtlInf></StsRsnInf>
<OrgnlTxRef><RmtInf><Strd><CdtrRefInf><Ref>210000000003139471430009017</Ref></CdtrRefInf></Strd></RmtInf></OrgnlTxRef></TxInfAndSts>
<TxInfAndSts><StsId>2</StsId><OrgnlInstrId>KRE4712</OrgnlInstrId><OrgnlEndToEndId>F-2</OrgnlEndToEndId><TxSts>ACCP</TxSts></TxInfAndSts>
<TxInfAndSts><StsId>3</StsId><OrgnlInstrId>KRE4713</OrgnlInstrId><OrgnlEndToEndId>F-3</OrgnlEndToEndId><TxSts>ACCP</TxSts><OrgnlTxRef><RmtInf><Ustrd>Rechnung 3</Ustrd></RmtInf></OrgnlTxRef></TxInfAndSts>
</OrgnlPmtInfAndSts>
<OrgnlPmtInfAndSts><OrgnlPmtInfId>KRE18</OrgnlPmtInfId><PmtInfSts>RJCT</PmtInfSts>
<TxInfAndSts><StsId>4</StsId><OrgnlEndToEndId>F-4</OrgnlEndToEndId><TxSts>RJCT</TxSts><StsRsnInf><Rsn><Cd>AM04</Cd></Rsn></StsRsnInf><OrgnlTxRef><RmtInf><Ustrd>Rechnung 4</Ustrd></RmtInf></OrgnlTxRef></TxInfAndSts>
<TxInfAndSts><StsId>5</StsId><OrgnlEndToEndId>F-5</OrgnlEndToEndId><TxSts>RJCT</TxSts></TxInfAndSts>
</OrgnlPmtInfAndSts></CstmrPmtStsRpt></Document>");
            // a later report on an instruction of the first one
            File.WriteAllText(Path.Combine(dir, "later.xml"), string.Format(Pain002Head, "STS-3", "MSG-C", "RJCT") + @"
<OrgnlPmtInfAndSts><OrgnlPmtInfId>KRE17</OrgnlPmtInfId><PmtInfSts>RJCT</PmtInfSts>
<TxInfAndSts><StsId>6</StsId><OrgnlInstrId>KRE4712</OrgnlInstrId><OrgnlEndToEndId>F-2</OrgnlEndToEndId><TxSts>RJCT</TxSts></TxInfAndSts>
</OrgnlPmtInfAndSts></CstmrPmtStsRpt></Document>");
            // A camt.054 file in the same folder is not a status report; it must fail and stay
            // where it is.
            File.WriteAllText(Path.Combine(dir, "other.xml"), ModelTests.Camt04);
            var (job, errors) = Job();

            var log = job.GetPain002(dir, "TST");

            // When a file fails, the job raises one error whose text is the whole returned log.
            Assert.Equal(new[] { log }, errors);
            // Exactly one log line carries FileLesen.Error, and it names the rejected file.
            Assert.Contains("other.xml", log.Split('\n').Single(l => l.Contains("FileLesen.Error")));
            // Each file that was read is moved away, so only the rejected file is left in the
            // folder.
            Assert.Equal(new[] { "other.xml" }, Directory.GetFiles(dir, "*.xml").Select(Path.GetFileName).ToArray());
            // Both spellings of the moved file's path are accepted, so the check holds whether the
            // job builds the Gelesen path with Path.Combine or with backslashes.
            Assert.True(File.Exists(Path.Combine(dir, "Gelesen", "partly.xml")) || File.Exists(dir + "\\Gelesen\\partly.xml"));
            var heads = Rows("SELECT * FROM TbGmxPain2Kopf ORDER BY OrgnMsgId");
            // Visum is the second argument of GetPain002, and ValidationsId holds the BICOrBEI of
            // the initiating party.
            Assert.Equal(new[] { "MSG-A|ACCP||TST|MUSTCHZZ80A", "MSG-B|PART|KRE17|TST|MUSTCHZZ80A", "MSG-C|RJCT|KRE17|TST|MUSTCHZZ80A" },
                heads.Select(r => string.Join("|", r["OrgnMsgId"], r["ValidationStatus"], r["OrgnPmtInfId"], r["Visum"], r["ValidationsId"])).ToArray());
            // Erfassungsdatum is the date part of CreDtTm 2024-10-21T10:15:00; the time is
            // dropped.
            Assert.Equal(new DateTime(2024, 10, 21), heads[1]["Erfassungsdatum"]);
            // Dokument keeps the file as UTF-8 bytes, so the original XML can be searched again.
            Assert.Contains("<OrgnlMsgId>MSG-B</OrgnlMsgId>", System.Text.Encoding.UTF8.GetString((byte[])heads[1]["Dokument"]));
            var txs = Rows("SELECT * FROM TbGmxPain2InfAndSts ORDER BY StatusId");
            // OrgnlInstrId maps to OrgnTableId (empty when absent) and OrgnlEndToEndId maps to
            // OrgnBelegNr. AddtlInf is stored with a trailing ';', and only a structured Ref
            // reaches OrgnReferenz, so "Rechnung 3" and "Rechnung 4" leave it empty.
            Assert.Equal(new[] { "KRE4711|F-1|RJCT|AC01|IBAN ungueltig;|210000000003139471430009017", "KRE4712|F-2|ACCP|||", "KRE4713|F-3|ACCP|||",
                    "|F-4|RJCT|AM04||", "|F-5|RJCT|||", "KRE4712|F-2|RJCT|||" },
                txs.Select(r => string.Join("|", r["OrgnTableId"], r["OrgnBelegNr"], r["TxStatus"], r["StatusReasonCd"], r["StatusReasonTxt"], r["OrgnReferenz"])).ToArray());
            // Each transaction's head id is mapped to its position in heads: the five of
            // partly.xml point to MSG-B (1), the later one to MSG-C (2), and none to MSG-A.
            Assert.Equal(new[] { 1, 1, 1, 1, 1, 2 }, txs.Select(r => Array.FindIndex(heads, h => h["TbGmxPain2Kopf_ID"].Equals(r["TbGmxPain2Kopf_ID"]))));

            // a file read again (same name and original message) adds no head and no transaction
            File.WriteAllText(Path.Combine(dir, "partly.xml"), File.ReadAllText(Path.Combine(dir, "Gelesen", "partly.xml")).Replace("KRE4713", "KRE4799"));
            // other.xml still lies in the folder and fails again; this run's log is not checked.
            job.GetPain002(dir, "TST");
            // Still three heads, and no KRE4799 row: a repeated name and original message is
            // skipped whatever the file now holds.
            Assert.Equal(3, Rows("SELECT * FROM TbGmxPain2Kopf").Length);
            Assert.Empty(Rows("SELECT * FROM TbGmxPain2InfAndSts WHERE OrgnTableId = 'KRE4799'"));
        }

        /// <summary>
        /// One camt entry with the same amount, indicator and bank transaction code at entry and
        /// transaction level. Booking 2025-02-03 and value 2025-02-04 are fixed. refs, party and
        /// rmtInf are raw XML fragments, and party sits inside Dbtr/Pty.
        /// </summary>
        static string Entry(string fmly, string sub, string cdtDbt, decimal amount, string refs, string party, string rmtInf) =>
            $@"<Ntry><NtryRef>010001628</NtryRef><Amt Ccy=""CHF"">{amount:0.00}</Amt><CdtDbtInd>{cdtDbt}</CdtDbtInd><Sts><Cd>BOOK</Cd></Sts>
<BookgDt><Dt>2025-02-03</Dt></BookgDt><ValDt><Dt>2025-02-04</Dt></ValDt>
<BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>{fmly}</Cd><SubFmlyCd>{sub}</SubFmlyCd></Fmly></Domn></BkTxCd>
<NtryDtls><TxDtls><Refs>{refs}</Refs><Amt Ccy=""CHF"">{amount:0.00}</Amt><CdtDbtInd>{cdtDbt}</CdtDbtInd>
<BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>{fmly}</Cd><SubFmlyCd>{sub}</SubFmlyCd></Fmly></Domn></BkTxCd>
<RltdPties><Dbtr><Pty>{party}</Pty></Dbtr></RltdPties><RmtInf>{rmtInf}</RmtInf></TxDtls></NtryDtls></Ntry>";

        static string Camt08(string msgId, params (string iban, string entries)[] notifications) => $@"<?xml version=""1.0"" encoding=""UTF-8""?>
<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.054.001.08""><BkToCstmrDbtCdtNtfctn>
<GrpHdr><MsgId>{msgId}</MsgId><CreDtTm>2025-02-04T06:00:00</CreDtTm><MsgPgntn><PgNb>3</PgNb><LastPgInd>true</LastPgInd></MsgPgntn></GrpHdr>"
            + string.Concat(notifications.Select((n, i) => $@"<Ntfctn><Id>N{i}</Id><CreDtTm>2025-02-04T06:00:00</CreDtTm>
<Acct><Id><IBAN>{n.iban}</IBAN></Id></Acct>{n.entries}</Ntfctn>")) + "</BkToCstmrDbtCdtNtfctn></Document>";

        [Fact]
        public void CamtImport_Zahl_WritesCreditsAndTotalOfEveryNotification_AndTheReturnsToTheTempTable()
        {
            Exec("DELETE FROM TbDebZaImport; DELETE FROM TbDebZaLauf; DELETE FROM TBGMXGLOBAL");
            Exec("INSERT INTO TbDebZaLauf (TbDebZaLauf_ID, CamtMsgID) VALUES (1, 'CAMT08-OLD')");
            // A structured postal address used as the party of the QR credit; its street, postcode
            // and town must reappear in CamtStrasse, CamtPlz and camtOrt.
            const string qr = "<Nm>Anna Beispiel</Nm><PstlAdr><StrtNm>Hauptgasse</StrtNm><BldgNb>4</BldgNb><PstCd>3011</PstCd><TwnNm>Bern</TwnNm><Ctry>CH</Ctry></PstlAdr>";
            var file = Path.Combine(NewFolder(), "camt08.xml");
            // a PostFinance account's notification, then the bank's with an LSV return (unstructured message)
            File.WriteAllText(file, Camt08("CAMT08-NEW",
                ("CH4409000000123456789", Entry("RCDT", "VCOM", "CRDT", 9.50m, "<AcctSvcrRef>QR-2</AcctSvcrRef>", "<Nm>Beat Muster</Nm>", "<Ustrd>ohne Referenz</Ustrd>")),
                ("CH9300762011623852957", Entry("RCDT", "VCOM", "CRDT", 120.50m, "<AcctSvcrRef>QR-1</AcctSvcrRef>", qr,
                    "<Strd><CdtrRefInf><Ref>210000000003139471430009017</Ref></CdtrRefInf></Strd>")
                + Entry("IDDT", "UPDD", "DBIT", 40m, "<AcctSvcrRef>LSV-9</AcctSvcrRef><InstrId>DEB123-4</InstrId>", "<Nm>Hans Meier</Nm>", "<Ustrd>Rechnung 9;Beitrag</Ustrd>"))));
            var (job, errors) = Job();
            // Under ZAHL, credits go to TbDebZaImport and returns go to the temporary table.
            job.SetSource("ZAHL");

            Assert.False(job.GetCamtDateiUnique(file, "TST"));
            // The run id 5 reappears as TbDebZaLauf_ID in every imported row.
            job.SetZahlungslaufId(5);
            job.SetLsvBuchung(2);
            job.SetLsvValuta(2);
            job.SetValutaHerkunft("");
            // A "##" global temporary table is visible to other sessions while the one that
            // created it lives, so Rows can read it over its own connection.
            job.SetNameOfTempTable("##CamtLsvTest");
            job.SetZahlungOrLastSchriftEinzeln(false);
            var log = job.GetDebCamtKontoAuszug();

            Assert.Empty(errors);
            Assert.Contains("(ZAHLUNG) wurden eingelesen", log);
            Assert.Contains("(LASTSCHRIFT) wurden eingelesen", log);
            Assert.Equal("CAMT08-NEW", job.GetCamtMsgId());
            // Three documents: the two credits and the one return.
            Assert.Equal(3, job.GetAnzahlBelege());
            // 120.50 + 9.50 - 40.00 = 90.00; the debit counts negative in the total.
            Assert.Equal("90.00", job.GetTotalBetrag());
            var rows = Rows("SELECT * FROM TbDebZaImport ORDER BY RecordArt, Betrag DESC");
            // RecordArt 2 is one row per credit. RecordArt 3 is a single total of both
            // notifications' credits, 120.50 + 9.50 = 130.00, with the return left out. The credit
            // without a structured reference has an empty RefZeile, and its name-only party leaves
            // the address columns empty.
            Assert.Equal(new[] { "2|120.50|TST|5|210000000003139471430009017|QR-1|Anna Beispiel|Hauptgasse|3011|Bern", "2|9.50|TST|5||QR-2|Beat Muster|||",
                    "3|130.00|TST|5||2||||" },
                rows.Select(r => string.Join("|", r["RecordArt"], ((decimal)r["Betrag"]).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture),
                    r["Visum"], r["TbDebZaLauf_ID"], r["RefZeile"], r["Mikrofilm"], r["CamtName"], r["CamtStrasse"], r["CamtPlz"], r["camtOrt"])).ToArray());
            // GutDat is the value date 2025-02-04, not the booking date.
            Assert.Equal(new DateTime(2025, 2, 4), rows[0]["GutDat"]);
            var lsv = Rows("SELECT * FROM ##CamtLsvTest").Single();
            // The DBIT amount is stored negative (-40.00). Mitteilung1 keeps the unstructured text
            // up to its ';' ("Rechnung 9"), and TbDebPosten_ID 123 is taken from the InstrId
            // DEB123-4.
            Assert.Equal("4|03|-40.00|Hans Meier|Rechnung 9|123", string.Join("|", lsv["TransLaufNr"], lsv["AuftragsNr"],
                ((decimal)lsv["Betrag"]).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture), lsv["Name"], lsv["Mitteilung1"], lsv["TbDebPosten_ID"]));
            Assert.Equal(new DateTime(2025, 2, 4), lsv["ValutaDatum"]);
            Assert.Equal(new DateTime(2025, 2, 3), lsv["BuchDat"]);

            // A header-only document whose MsgId is the one seeded in TbDebZaLauf.
            File.WriteAllText(file, Camt08("CAMT08-OLD"));
            Assert.True(job.GetCamtDateiUnique(file, "TST"));
            // The status of the earlier record: 0 here, 2 from TbDebDtaFile.FileStatus in the next
            // test, and -1 when no file was accepted.
            Assert.Equal(0, job.GetCamtStatus());
        }

        [Fact]
        public void CamtImport_Last_Camt04ReturnsGoToTheTempTableOnly_AndAReadFileReportsItsStatus()
        {
            Exec("DELETE FROM TbDebZaImport; DELETE FROM TbDebDtaFile; DELETE FROM TBGMXGLOBAL");
            Exec("INSERT INTO TbDebDtaFile (TbDebDtaFile_ID, FileStatus, CamtMsgID) VALUES (1, 2, 'CAMT04-OLD')");
            Exec("INSERT INTO TBGMXGLOBAL (CODEKEY, Inhalt) VALUES ('DEB_ESR_BuchungstextOpt', 'ESR-Gutschrift')");
            var file = Path.Combine(NewFolder(), "camt04.xml");
            // Hour 24 is put into both creation timestamps of the fixture.
            File.WriteAllText(file, ModelTests.Camt04.Replace("T20:00:00", "T24:00:00"));
            var (job, errors) = Job();
            job.SetSource("LAST");

            Assert.False(job.GetCamtDateiUnique(file, "TST"));
            // The check rewrites the file on disk and leaves no T24:00:00 in it.
            Assert.DoesNotContain("T24:00:00", File.ReadAllText(file));
            job.SetLsvBuchung(2);
            job.SetLsvValuta(2);
            job.SetValutaHerkunft("G");
            job.SetNameOfTempTable("##CamtLsv04");
            // Unlike the ZAHL test, this one passes true here and "G" as valuta source.
            job.SetZahlungOrLastSchriftEinzeln(true);
            var log = job.GetDebCamtKontoAuszug();

            Assert.Empty(errors);
            Assert.Contains("(LASTSCHRIFT) wurden eingelesen", log);
            // Under LAST the ESR credit of the fixture is not imported, so no ZAHLUNG line appears
            // and TbDebZaImport stays empty.
            Assert.DoesNotContain("(ZAHLUNG)", log);
            Assert.Empty(Rows("SELECT * FROM TbDebZaImport"));
            var lsv = Rows("SELECT * FROM ##CamtLsv04").Single();
            // The credit of 50.00 stays positive. IbanKonto is the debtor's account and
            // ESRKundenNr the creditor reference of the entry.
            Assert.Equal("4|07|50.00|Hans Beispiel|CH5604835012345678009|000000000000000000001234567", string.Join("|", lsv["TransLaufNr"], lsv["AuftragsNr"],
                ((decimal)lsv["Betrag"]).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture), lsv["Name"], lsv["IbanKonto"], lsv["ESRKundenNr"]));
            // The due date comes from the date part of AccptncDtTm 2024-01-03, not from the
            // booking or value date.
            Assert.Equal(new DateTime(2024, 1, 3), lsv["FaelligkeitsDatum"]);

            File.WriteAllText(file, ModelTests.Camt04.Replace("CAMT04-20240105-1", "CAMT04-OLD"));
            Assert.True(job.GetCamtDateiUnique(file, "TST"));
            Assert.Equal(2, job.GetCamtStatus());

            // a PostFinance return without related dates, valuta from the due date: its due date is the booking date
            File.WriteAllText(file, Camt08("CAMT08-PF", ("CH4409000000123456789", Entry("IDDT", "UPDD", "DBIT", 40m, "<AcctSvcrRef>LSV-9</AcctSvcrRef>", "<Nm>Hans Meier</Nm>", "<Ustrd>Rechnung 9</Ustrd>"))));
            (job, errors) = Job();
            // A fresh job per file, so no state from the previous import carries over.
            job.SetSource("LAST");
            Assert.False(job.GetCamtDateiUnique(file, "TST"));
            job.SetLsvBuchung(2);
            job.SetLsvValuta(2);
            job.SetValutaHerkunft("F");
            job.SetNameOfTempTable("##CamtLsvPf");
            job.GetDebCamtKontoAuszug();
            Assert.Empty(errors);
            // Single also proves that the one return gives exactly one row.
            lsv = Rows("SELECT * FROM ##CamtLsvPf").Single();
            Assert.Equal((new DateTime(2025, 2, 3), new DateTime(2025, 2, 3)), (lsv["ValutaDatum"], lsv["FaelligkeitsDatum"]));
        }

        [Fact]
        public void CamtImport_Camt053OrMissingFile_IsRefused()
        {
            var file = Path.Combine(NewFolder(), "camt053.xml");
            // A camt.053 statement, which the camt import must refuse.
            File.WriteAllText(file, "<?xml version=\"1.0\"?>\n<Document xmlns=\"urn:iso:std:iso:20022:tech:xsd:camt.053.001.04\"><BkToCstmrStmt/></Document>");
            var (job, _) = Job();
            job.SetSource("ZAHL");

            // The refusal is a thrown LannetorIsoException, not an OnError message, and its text
            // names the type CAMT053.
            Assert.Contains("CAMT053", Assert.Throws<LannetorIsoException>(() => job.GetCamtDateiUnique(file, "TST")).Message);
            Assert.Contains("nicht gefunden", Assert.Throws<LannetorIsoException>(() => job.GetCamtDateiUnique(file + ".fehlt", "TST")).Message);
            // After both checks threw, no file is open: status is -1 and the import returns an
            // empty string.
            Assert.Equal(-1, job.GetCamtStatus());
            Assert.Equal("", job.GetDebCamtKontoAuszug());
        }
    }
}
