using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using MilaDor.Program;
using Xunit;
using P09 = MilaDor.pain001_009;

namespace MilaDor.Tests
{
    // The pain.001.001.09 final form and the reading of a camt.054.001.04 bank file, which need no database.
    public class ModelTests
    {
        private static string TempFile(string text)
        {
            var path = Path.Combine(Path.GetTempPath(), "milador-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void Pain001V09_WrittenAsFibPain001_09Does_HasSchemaRootAndNoTypeAttribute()
        {
            var strd = new P09.StructuredRemittanceInformation16_pain001_ch
            {
                CdtrRefInf = new P09.CreditorReferenceInformation2
                {
                    Tp = new P09.CreditorReferenceType2 { CdOrPrtry = new P09.CreditorReferenceType1Choice { Item = "QRR" } },
                    Ref = "210000000003139471430009017"
                }
            };
            var doc = new P09.Document
            {
                CstmrCdtTrfInitn = new P09.CustomerCreditTransferInitiationV09_pain001_ch
                {
                    GrpHdr = new P09.GroupHeader85_pain001_ch { MsgId = "M1", CreDtTm = new DateTime(2024, 10, 20, 10, 15, 0), NbOfTxs = "1", CtrlSum = 12.5m, CtrlSumSpecified = true },
                    PmtInf = new[]
                    {
                        new P09.PaymentInstruction30_pain001_ch
                        {
                            PmtInfId = "KRE1", NbOfTxs = "1", CtrlSum = 12.5m,
                            ReqdExctnDt = new P09.DateAndDateTime2Choice { Item = new DateTime(2024, 10, 22) },
                            CdtTrfTxInf = new[]
                            {
                                new P09.CreditTransferTransaction34_pain001_ch
                                {
                                    Amt = new P09.AmountType4Choice { Item = new P09.ActiveOrHistoricCurrencyAndAmount { Ccy = "CHF", Value = 12.5m } },
                                    RmtInf = new P09.RemittanceInformation16_pain001_ch { Strd = new P09.StructuredRemittanceInformation16[] { strd } }
                                }
                            }
                        }
                    }
                }
            };

            // the steps of FibPain001_09.WritePain001
            string xml;
            using (var ms = new MemoryStream())
            {
                var encoding = new UTF8Encoding(false);
                var writer = new NoTypeAttributeXmlWriter(ms, encoding) { Formatting = Formatting.Indented };
                var settings = new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true, Encoding = encoding };
                using (var xmlWriter = XmlWriter.Create(writer, settings))
                {
                    new XmlSerializer(typeof(P09.Document)).Serialize(xmlWriter, doc);
                }
                xml = Encoding.UTF8.GetString(ms.ToArray());
                xml = XmlUtils.AdjustRootAttributes(XmlUtils.RemoveAllXmlNamespace(xml));
            }

            Assert.DoesNotContain("type=", xml);
            Assert.StartsWith("<?xml version=\"1.0\" encoding=\"utf-8\"?>", xml);
            var root = XDocument.Parse(xml).Root;
            XNamespace ns = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.09";
            Assert.Equal(ns + "Document", root.Name);
                        Assert.Equal("<Document xmlns=\"urn:iso:std:iso:20022:tech:xsd:pain.001.001.09\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" "
                + "xsi:schemaLocation=\"urn:iso:std:iso:20022:tech:xsd:pain.001.001.09 pain.001.001.09.ch.03.xsd\">", xml.Split('\n')[1].Trim());
            var pmtInf = root.Descendants(ns + "PmtInf").Single();
            Assert.Equal("2024-10-22", (string)pmtInf.Element(ns + "ReqdExctnDt").Element(ns + "Dt"));
            Assert.Equal(new[] { "PmtInfId", "NbOfTxs", "CtrlSum", "ReqdExctnDt", "CdtTrfTxInf" },
                pmtInf.Elements().Where(e => e.Name.LocalName != "PmtMtd" && e.Name.LocalName != "BtchBookg").Select(e => e.Name.LocalName).ToArray());
            var strdXml = root.Descendants(ns + "Strd").Single();
            Assert.Equal("QRR", (string)strdXml.Element(ns + "CdtrRefInf").Element(ns + "Tp").Element(ns + "CdOrPrtry").Element(ns + "Prtry"));
            Assert.Equal("210000000003139471430009017", (string)strdXml.Element(ns + "CdtrRefInf").Element(ns + "Ref"));
        }

        internal const string Camt04 = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.054.001.04"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">
  <BkToCstmrDbtCdtNtfctn>
    <GrpHdr><MsgId>CAMT04-20240105-1</MsgId><CreDtTm>2024-01-05T20:00:00</CreDtTm><MsgPgntn><PgNb>7</PgNb><LastPgInd>true</LastPgInd></MsgPgntn></GrpHdr>
    <Ntfctn><Id>N1</Id><CreDtTm>2024-01-05T20:00:00</CreDtTm>
      <Acct><Id><IBAN>CH9300762011623852957</IBAN></Id><Ownr><Nm>Muster AG</Nm></Ownr></Acct>
      <Ntry><Amt Ccy=""CHF"">50.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><Sts>BOOK</Sts>
        <BookgDt><Dt>2024-01-04</Dt></BookgDt><ValDt><Dt>2024-01-05</Dt></ValDt>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>IDDT</Cd><SubFmlyCd>PMDD</SubFmlyCd></Fmly></Domn></BkTxCd>
        <NtryDtls><TxDtls><Refs><AcctSvcrRef>LSV-1</AcctSvcrRef><InstrId>DEB123-4</InstrId></Refs><Amt Ccy=""CHF"">50.00</Amt><CdtDbtInd>CRDT</CdtDbtInd>
          <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>IDDT</Cd><SubFmlyCd>PMDD</SubFmlyCd></Fmly></Domn></BkTxCd>
          <RltdPties><Dbtr><Nm>Hans Beispiel</Nm></Dbtr><DbtrAcct><Id><IBAN>CH5604835012345678009</IBAN></Id></DbtrAcct></RltdPties>
          <RmtInf><Strd><CdtrRefInf><Ref>000000000000000000001234567</Ref></CdtrRefInf><AddtlRmtInf>Rechnung 123;Mitglied</AddtlRmtInf></Strd></RmtInf>
          <RltdDts><AccptncDtTm>2024-01-03T00:00:00</AccptncDtTm></RltdDts></TxDtls></NtryDtls></Ntry>
      <Ntry><NtryRef>010001628</NtryRef><Amt Ccy=""CHF"">100.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><Sts>BOOK</Sts>
        <BookgDt><Dt>2024-01-04</Dt></BookgDt><ValDt><Dt>2024-01-05</Dt></ValDt>
        <BkTxCd><Domn><Cd>PMNT</Cd><Fmly><Cd>RCDT</Cd><SubFmlyCd>VCOM</SubFmlyCd></Fmly></Domn></BkTxCd>
        <NtryDtls><TxDtls><Refs><AcctSvcrRef>ESR-1</AcctSvcrRef></Refs>
          <AmtDtls><TxAmt><Amt Ccy=""CHF"">100.00</Amt></TxAmt></AmtDtls>
          <RltdPties><Dbtr><Nm>Peter Muster</Nm><PstlAdr><StrtNm>Bahnhofstrasse</StrtNm><BldgNb>1</BldgNb><PstCd>8000</PstCd><TwnNm>Zuerich</TwnNm><Ctry>CH</Ctry></PstlAdr></Dbtr></RltdPties>
          <RmtInf><Strd><CdtrRefInf><Tp><CdOrPrtry><Prtry>ISR Reference</Prtry></CdOrPrtry></Tp><Ref>210000000003139471430009017</Ref></CdtrRefInf></Strd></RmtInf>
        </TxDtls></NtryDtls></Ntry>
    </Ntfctn>
  </BkToCstmrDbtCdtNtfctn>
</Document>";

        [Fact]
        public void Camt054V04_BankFile_ReadByDebCamt054_04_TellsLsvFromEsrAndReadsTheEsrCredit()
        {
            var file = TempFile(Camt04);
            var camt = new DebCamt054_04 { Buchungstext = "", LsvBuchung = 2, LsvValuta = 2 };
            Assert.Equal("CAMT04-20240105-1", camt.OpenFileAndGetMsgId(file));
            camt.GetZahlungslist();

            Assert.Equal(2, camt.AnzahlTxs);
            Assert.Equal(150.00m, camt.TotalBetrag);
            Assert.Equal(1, camt.ListOfZahlungen.OfType<oDebBadLsv>().Single().Status);
            var esr = camt.ListOfZahlungen.OfType<oDebEsrZahlung>().Single();
            Assert.Equal(100.00m, esr.Betrag);
            Assert.Equal("162", esr.TeilnehmerNr);
            Assert.Equal("210000000003139471430009017", esr.ReferenzZeile);
            Assert.Equal("ESR-1", esr.MikroFilm);
            Assert.Equal("Peter Muster|Bahnhofstrasse|1|8000|Zuerich|CH",
                string.Join("|", esr.DbtName, esr.DbtStrasse, esr.DbtHausNr, esr.DbtPlz, esr.DbtOrt, esr.DbtLand));
            Assert.Equal(new DateTime(2024, 1, 5), esr.Gutschriftsdatum);
        }
    }
}
