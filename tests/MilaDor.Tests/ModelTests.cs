/*
 * Reads the shared camt.054.001.04 fixture straight through DebCamt054_04, with no database, and
 * checks how its two entries are split and what the ESR credit carries. Camt04 is internal so that
 * ImportTests can reuse it, as the file the pain.002 import must reject and as the input of the
 * LAST import.
 */
using System;
using System.IO;
using System.Linq;
using MilaDor.Program;
using Xunit;

namespace MilaDor.Tests
{
    // The reading of a camt.054.001.04 bank file (its ESR credits), which needs no database.
    public class ModelTests
    {
        /// <summary>
        /// Each call writes a new uniquely named .xml file in the temp folder; the file is not
        /// removed afterwards.
        /// </summary>
        private static string TempFile(string text)
        {
            var path = Path.Combine(Path.GetTempPath(), "milador-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>
        /// Holds two CRDT entries. The first is IDDT/PMDD for 50.00, with related dates and the
        /// debtor's IBAN but no NtryRef. The second is RCDT/VCOM for 100.00, with a structured
        /// reference and the debtor's postal address.
        /// </summary>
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
            // LsvBuchung and LsvValuta take the same value 2 that the import tests pass through
            // the job's setters.
            var camt = new DebCamt054_04 { Buchungstext = "", LsvBuchung = 2, LsvValuta = 2 };
            // Opening the file yields the group header's MsgId and must come before
            // GetZahlungslist, which reads the entries.
            Assert.Equal("CAMT04-20240105-1", camt.OpenFileAndGetMsgId(file));
            camt.GetZahlungslist();

            // Both entries count, the direct debit included: 50.00 + 100.00 = 150.00.
            Assert.Equal(2, camt.AnzahlTxs);
            Assert.Equal(150.00m, camt.TotalBetrag);
            // The IDDT entry becomes the only oDebBadLsv, with Status 1, and the RCDT entry
            // becomes the only oDebEsrZahlung.
            Assert.Equal(1, camt.ListOfZahlungen.OfType<oDebBadLsv>().Single().Status);
            var esr = camt.ListOfZahlungen.OfType<oDebEsrZahlung>().Single();
            Assert.Equal(100.00m, esr.Betrag);
            Assert.Equal("162", esr.TeilnehmerNr);
            // The reference line comes from CdtrRefInf/Ref and the microfilm from AcctSvcrRef.
            Assert.Equal("210000000003139471430009017", esr.ReferenzZeile);
            Assert.Equal("ESR-1", esr.MikroFilm);
            // The address is split field by field: BldgNb goes to DbtHausNr and Ctry to DbtLand.
            Assert.Equal("Peter Muster|Bahnhofstrasse|1|8000|Zuerich|CH",
                string.Join("|", esr.DbtName, esr.DbtStrasse, esr.DbtHausNr, esr.DbtPlz, esr.DbtOrt, esr.DbtLand));
            // The credit date is the value date 2024-01-05, not the booking date 2024-01-04.
            Assert.Equal(new DateTime(2024, 1, 5), esr.Gutschriftsdatum);
        }
    }
}
