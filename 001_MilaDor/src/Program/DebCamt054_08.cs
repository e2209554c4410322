/*
 * Turns a deserialized camt.054 bank-to-customer debit/credit notification into a list of payment
 * records and a text log of what was processed. OpenFileAndGetMsgId must run first: it
 * deserializes the XML into _oCamt054. GetZahlungslist then walks that document from the group
 * header through each notification, entry, entry detail and transaction. GetStatus classifies each
 * entry's bank transaction code. Status 99 makes an oDebEsrZahlung record and any other status
 * makes an oDebBadLsv record; both kinds go into Zahlungslist and add their signed amount to
 * TotalBetrag. Buchungstext, LsvBuchung, LsvValuta and ValutaHerkunft must be set before that
 * walk, because they choose the booking text and the dates in each record.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;
using MilaDor.Camt054_08;
using MilaDor.Interface;

namespace MilaDor.Program
{
    /// <summary>
    /// Keeps parse state across calls: the loaded document, the flags IsPostFinance and isStorno,
    /// and the running totals. Its methods depend on each other's side effects, and one instance
    /// handles one loaded file at a time.
    /// </summary>
    public class DebCamt054_08
    {
        /// <summary>
        /// Set by OpenFileAndGetMsgId; GetZahlungslist dereferences it without a check, so calling
        /// it before a successful load throws NullReferenceException.
        /// </summary>
        private Document _oCamt054;
        /// <summary>
        /// Recreated by each GetNotification run that finds a header, and filled by GetDataForEsr
        /// and GetDataForBadLsv; it stays null until the first such run.
        /// </summary>
        private List<IDebZahlung> Zahlungslist;
        /// <summary>
        /// Set for every notification from its account identifier and read by GetDataForBadLsv to
        /// choose how the valuta and due dates are taken.
        /// </summary>
        private bool IsPostFinance { get; set; }
        private decimal Taxen { get; set; }
        /// <summary>
        /// Shared by GetReportEntries and GetStatus: it is set from the entry's credit/debit
        /// indicator, GetStatus can then force it to true, and the value after that call is what
        /// the record builders receive.
        /// </summary>
        private bool isStorno { get; set; }
        /// <summary>
        /// Page number from the group header pagination, possibly null; GetDataForBadLsv derives
        /// the two-character AuftragsNr from it.
        /// </summary>
        private String AuftragNr { get; set; }
        /// <summary>
        /// Reset to zero per notification and overwritten by every transaction that carries a tax
        /// block, so it holds only the last such total.
        /// </summary>
        private decimal Gebueheren { get; set; }
        /// <summary>
        /// When non-empty, it replaces the default booking text of every ESR record. It must not be
        /// null once an ESR transaction is processed, because its Length is read.
        /// </summary>
        public String Buchungstext { get; set; }
        /// <summary>
        /// Picks BuchDat in GetBuchDatumForLsv: 1 acceptance date or booking date, 2 and 3 booking
        /// date, 4 and any other value (0 included) the current time.
        /// </summary>
        public Int32 LsvBuchung { get; set; }
        /// <summary>
        /// Picks, in GetValutaForLsv, ValutaDatum of LSV records and all three dates of ESR
        /// records; same 1 to 4 scheme as LsvBuchung except that 2 takes the entry's value date.
        /// </summary>
        public Int32 LsvValuta { get; set; }
        /// <summary>
        /// Letter read only when IsPostFinance is set: "T" current time, "F" acceptance date or
        /// booking date, "G" booking date, anything else (null included) the entry's value date.
        /// </summary>
        public String ValutaHerkunft { get; set; }
        /// <summary>
        /// Copied from the group header by GetHeader during GetZahlungslist.
        /// </summary>
        public String DebCamtMsgId { get; set; } 
        /// <summary>
        /// Reset per run and raised once per transaction detail, whether it became an ESR or an LSV
        /// record.
        /// </summary>
        public Int32 AnzahlTxs { get; set; }
        /// <summary>
        /// Sum of the signed record amounts: a 100.00 credit and a 40.00 storno give 60.00.
        /// </summary>
        public Decimal TotalBetrag { get; set; }


        /// <summary>
        /// Returns the same list instance the parser fills. A later run replaces the field with a
        /// new list, so a reference taken earlier keeps the older records.
        /// </summary>
        public List<IDebZahlung> ListOfZahlungen
        {
          get {return Zahlungslist;}
        }


		/// <summary>
		/// Loads the whole document into _oCamt054 and returns the group header's message id, or ""
		/// when the notification or its header is missing.
		/// </summary>
		public string OpenFileAndGetMsgId(string dateiname)
        {
            FileStream filestream = System.IO.File.Open(dateiname, FileMode.Open, FileAccess.Read);
            XmlSerializer ser = new XmlSerializer(typeof(Document));

            // Cleared first so that a failed Deserialize leaves no document from a previous file
            // behind.
            _oCamt054 = null;
            _oCamt054 = (Document)ser.Deserialize(filestream);
            filestream.Close();
            filestream.Dispose();

            if (_oCamt054 != null)
            {
                if (_oCamt054.BkToCstmrDbtCdtNtfctn != null)
                {
                    if (_oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr != null)
                        return _oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId;
                    else 
                        return "";
                }
                else 
                    return "";
            }
            else 
                return "";
        }


   


        /// <summary>
        /// Public entry point: returns the processing log and, as side effects, fills
        /// ListOfZahlungen, AnzahlTxs and TotalBetrag.
        /// </summary>
        public string GetZahlungslist()
        {
            return GetNotification();
        }

        /// <summary>
        /// Writes the header lines from GetHeader, then for each notification its id, creation
        /// time, account and owner, followed by the text of its entries. Without a header it
        /// returns "" and leaves the list and the totals as they were.
        /// </summary>
        private string GetNotification()
        {
            string retValue = string.Empty;

            if (!GetHeader(ref retValue))
            {
                return retValue;
            }

            try
            {
                // Reset on each run, so calling GetZahlungslist twice on the same document does
                // not double the records or totals.
                Zahlungslist = new List<IDebZahlung>();
                AnzahlTxs = 0;
                TotalBetrag = 0M;
                foreach (AccountNotification17 notification in _oCamt054.BkToCstmrDbtCdtNtfctn.Ntfctn)
                {
                    retValue += "CAMT054 Ntfctn-Id " + notification.Id + Environment.NewLine;
                    retValue += "CAMT054 Creation-Time " + notification.CreDtTm.ToString() + Environment.NewLine;

                    CashAccount39 cashAccount = notification.Acct;
					// Goes by the runtime type of Item: a GenericAccountIdentification1 is logged
					// as "Konto" and never sets IsPostFinance; any other identification is logged
					// as IBAN and checked by position.
					if (cashAccount.Id.Item.GetType() == typeof(GenericAccountIdentification1))
					{
						retValue += "CAMT054 Konto " + cashAccount.Id.Item?.ToString() + Environment.NewLine;
						this.IsPostFinance = false;
					}
					else 
					{
						retValue += "CAMT054 IBAN " + cashAccount.Id.Item?.ToString() + Environment.NewLine;
						this.IsPostFinance = false;
						// Compares the five characters from index 4 with "09000"; for
						// "XX12090001234", Substring(4, 5) is "09000" and the flag is set.
						// Identifiers shorter than nine characters make Substring throw.
						if (cashAccount.Id.Item.ToString().Substring(4, 5) == "09000")
							this.IsPostFinance = true;
					}
							
					// The owner-id line repeats the account identifier and has no trailing
					// newline, so the next log text starts on the same line.
					if (cashAccount.Ownr != null)
					{
						retValue += "CAMT054 Ownr-Name " + cashAccount.Ownr.Nm + Environment.NewLine;
						retValue += "CAMT054 Ownr-Id " + cashAccount.Id.Item?.ToString();
					}
				
            	    retValue += GetReportEntries(notification, cashAccount);
                }

                return retValue;
            }
            catch (LannetorIsoException exception)
            {
                // Only LannetorIsoException is rewrapped, with Meldung (when non-empty) and a
                // location tag added, and the original kept as inner exception; other exception
                // types pass through unchanged.
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetNotification", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetNotification", exception);
            }

        }

        /// <summary>
        /// Walks every entry of one notification, classifies each entry once, and passes each of
        /// its transaction details to the ESR or LSV builder; returns their log lines joined
        /// together.
        /// </summary>
        private string GetReportEntries(AccountNotification17 notification, CashAccount39 cashAccount)
        {
            try
            {
                string retValue = string.Empty;
                // Fees and taxes are per notification, so they start from zero here.
                Gebueheren = 0M;
                Taxen = 0M;
                bool isEsrZahlung = false;

                foreach (ReportEntry10 reportEntry in notification.Ntry)
                {
                    // A DBIT indicator marks the entry as a storno, which later negates its
                    // amounts; the check compares the enum's name as text.
                    isStorno = reportEntry.CdtDbtInd.ToString() == "DBIT"; // dann Storno

                    // Uses the entry-level code, so all transactions of one entry take the same
                    // branch. It must follow the line above: for RCDT/CAJT, GetStatus sets
                    // isStorno to true even when the indicator is a credit.
                    isEsrZahlung = GetStatus(reportEntry.BkTxCd) == 99;


                    foreach (EntryDetails9 entryDetail in reportEntry.NtryDtls)
                    {
                        foreach (EntryTransaction10 txdetail in entryDetail.TxDtls)
                        {
                            // Status 99 builds an ESR record; 0, 1 and 2 all build an oDebBadLsv,
                            // whose Status is then recomputed from the transaction's own code.
                            if (isEsrZahlung)
                            {
                                MilaDor.Program.oDebEsrZahlung transact = new MilaDor.Program.oDebEsrZahlung();
                                retValue += GetDataForEsr(txdetail, reportEntry, ref transact, isStorno, cashAccount);
                            }
                            else // LSV
                            {
                                oDebBadLsv transact = new oDebBadLsv();
                                retValue += GetDataForBadLsv(txdetail, reportEntry, ref transact, isStorno);
                            }
                            AnzahlTxs++;

                        }
                    }

                }

                return retValue;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetReportEntries", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetReportEntries", exception);
            }
        }

        /// <summary>
        /// A non-empty Buchungstext wins; otherwise the text depends only on the storno flag.
        /// </summary>
        private string GetEsrZahlungsart(bool isStorno)
        {
            if (Buchungstext.Length > 0)
                return Buchungstext;

            if (isStorno)
                return "Storno";
            else 
                return "Überweisung";

        }

        /// <summary>
        /// Builds one ESR record: reference, signed amount, booking text, participant number,
        /// dates, debtor address and creditor reference. It then appends the record to Zahlungslist
        /// and adds its amount to TotalBetrag. When Refs is missing, the returned log text is just
        /// "CAMT054 Verarbeitung" with no newline.
        /// </summary>
        private string GetDataForEsr(EntryTransaction10 txdetail, ReportEntry10 reportEntry, ref MilaDor.Program.oDebEsrZahlung transact, bool isStorno, CashAccount39 cashAccount)
          {
            try
            {
                transact.FileGroup=1;
                string retValue = "CAMT054 Verarbeitung";

                if (txdetail.Refs != null)
                {
                    retValue += " der der Transaktion : " + (txdetail.Refs?.AcctSvcrRef!=null ? txdetail.Refs?.AcctSvcrRef : "-1") + Environment.NewLine;
                    if (txdetail.Refs?.AcctSvcrRef != null) 
                        transact.MikroFilm = txdetail.Refs?.AcctSvcrRef;

                }

                // GetBetrag yields the unsigned amount; with isStorno, 250.00 becomes -250.00.
                transact.Betrag = GetBetrag(txdetail);
                if (isStorno) 
                    transact.Betrag = transact.Betrag * -1;

                transact.BuchText = GetEsrZahlungsart(isStorno);
                transact.RecordArt = (int)Converter.ZahlungsImportRecordArt.FileRecord;

                // The entry reference is shortened by GetKurzTeilnehmerNr, which falls back to the
                // account identifier when the reference is null.
                transact.TeilnehmerNr = GetKurzTeilnehmerNr(reportEntry.NtryRef, cashAccount);
                // All three dates come from GetValutaForLsv with the booking date as the due-date
                // argument, so LsvValuta decides them together; with LsvValuta 0 or 4 they are all
                // the current time.
                transact.VerabeitungsDatum = GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);
                transact.Gutschriftsdatum = GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);
                transact.EinzahlungsDatum = GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);
                transact.DbtName = "";
                transact.DbtStrasse = "";
                transact.DbtHausNr = "";
                transact.DbtPlz = "";
                transact.DbtOrt = "";
                transact.DbtLand = "";
				transact.DebtAdressLine = "";

				// The direct debtor takes precedence, and the ultimate debtor is used only when
				// Dbtr is null. The cast throws InvalidCastException if the party's Item has
				// another type.
				PartyIdentification135 oDebtor=null;

				if (txdetail.RltdPties != null)
                {
                    if (txdetail.RltdPties.Dbtr != null)
                        oDebtor = (PartyIdentification135)txdetail.RltdPties.Dbtr.Item;
                    else if (txdetail.RltdPties.UltmtDbtr != null)
                        oDebtor = (PartyIdentification135)txdetail.RltdPties.UltmtDbtr.Item;
 
                    if (oDebtor != null)
                    {
						transact.DbtName = oDebtor.Nm ??"";
                        if (oDebtor != null)
                        {
									transact.DbtStrasse = oDebtor.PstlAdr?.StrtNm??"";
									transact.DbtHausNr = oDebtor.PstlAdr?.BldgNb ??"";
									transact.DbtPlz = oDebtor.PstlAdr?.PstCd ??""; 
									transact.DbtOrt = oDebtor.PstlAdr?.TwnNm ??"";
									transact.DbtLand = oDebtor.PstlAdr?.Ctry ??"";
									// Joining with "\r\n" and then replacing it with a space
									// separates the lines by single spaces: ["Postfach 12", "Hof
									// 3"] becomes "Postfach 12 Hof 3". A CRLF inside a line
									// becomes a space too.
									if (oDebtor.PstlAdr?.AdrLine != null)
										transact.DebtAdressLine = string.IsNullOrEmpty(oDebtor.PstlAdr?.AdrLine.ToString()) ? "" : string.Join("\r\n", oDebtor.PstlAdr?.AdrLine).Replace("\r\n", " ");
									
						}
                    }

                }

                if (txdetail.RmtInf != null)
                {
                    RemittanceInformation16 rmtInf = txdetail.RmtInf;

                    // Only the first structured remittance block is read; without a creditor
                    // reference, ReferenzZeile keeps the record's default.
                    if (rmtInf.Strd != null && rmtInf.Strd.Length > 0)
                    {
                        if (rmtInf.Strd[0].CdtrRefInf != null)
                        {
                            transact.ReferenzZeile = rmtInf.Strd[0].CdtrRefInf.Ref;
                        }
                    }

                }

                // Overwrites the same Gebueheren field that the LSV path writes.
                if (txdetail.Tax != null)
                {
                    Gebueheren = txdetail.Tax.TtlTaxAmt.Value;
                }

                // The record is added only after every field is set, so an exception above leaves
                // the list without it.
                Zahlungslist.Add(transact);
                TotalBetrag = TotalBetrag + transact.Betrag;

                return retValue;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetDataForEsr", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetDataForEsr", exception);
            }
        }

        /// <summary>
        /// Derives a short participant number from the entry reference. A null reference returns
        /// the account identifier, and any non-digit character returns the reference unchanged. For
        /// an all-digit string, the first two characters and the last one are dropped and leading
        /// zeros trimmed: "010001234" gives Substring(2, 6) = "000123" and then "123".
        /// </summary>
        private string GetKurzTeilnehmerNr(string tlnr, CashAccount39 cashAccount)
        {
            if (tlnr == null)
            {
                return cashAccount.Id.Item.ToString();
            }

            // char.IsNumber rejects '-' and '/', so a reference containing them returns here as it
            // is; an empty string passes All and goes on.
            if (!tlnr.All(char.IsNumber))
            {
                return tlnr;
            }
            
            string retValue = tlnr.Replace("-", "");
            if(retValue.Contains("/"))
            {
                retValue = retValue.Substring(0, retValue.IndexOf("/"));
            }

            // Needs at least three digits: for shorter strings, the empty one included, Length - 3
            // is negative and Substring throws ArgumentOutOfRangeException. A middle part of only
            // zeros trims to "".
            retValue = retValue.Substring(2, retValue.Length - 3);
            retValue = retValue.TrimStart(new Char[]{'0'});
                
            return retValue;
        }

        /// <summary>
        /// The transaction's own Amt wins. Without it, every amount present in AmtDtls is added up,
        /// so TxAmt 100 and InstdAmt 100 give 200; with neither Amt nor AmtDtls the result is 0.
        /// </summary>
        private decimal GetBetrag(EntryTransaction10 txdetail)
        {
            try
            {
                if (txdetail.Amt != null)
                    return txdetail.Amt.Value;
                else
                {
                    decimal retValue = 0M;
                    if (txdetail.AmtDtls != null)
                    {
                        AmountAndCurrencyExchange3 amtDtls = txdetail.AmtDtls;
                        if (amtDtls.TxAmt != null)
                        {
                            retValue += amtDtls.TxAmt.Amt.Value;
                        }
                        if (amtDtls.PrtryAmt != null)
                        {
                            // Adds all proprietary amounts; an empty array adds 0.
                            retValue += amtDtls.PrtryAmt.Sum(amt => amt.Amt.Value);
                        }
                        if (amtDtls.InstdAmt != null)
                        {
                            retValue += amtDtls.InstdAmt.Amt.Value;
                        }
                        if (amtDtls.CntrValAmt != null)
                        {
                            retValue += amtDtls.CntrValAmt.Amt.Value;
                        }
                        if (amtDtls.AnncdPstngAmt != null)
                        {
                            retValue += amtDtls.AnncdPstngAmt.Amt.Value;
                        }
                    }
                    return retValue;
                }
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetBetrag", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetBetrag", exception);
            }
        }

        /// <summary>
        /// Builds one oDebBadLsv record: status from the transaction's own code, order number,
        /// signed amount, sequence number and item id from the instruction id, dates, remittance
        /// texts, name and account, and debtor address. It then appends the record and adds its
        /// amount to TotalBetrag.
        /// </summary>
        private string GetDataForBadLsv(EntryTransaction10 txdetail, ReportEntry10 reportEntry, ref oDebBadLsv transact, bool isStorno)
          {
            try
            {
                transact.Status = GetStatus(txdetail.BkTxCd);

                // The "00" prefix guarantees at least two characters: AuftragNr "7" gives "007"
                // and AuftragsNr "07", "123" gives "23", and null gives "00".
                string fileNumber = "00" + AuftragNr;
                 

                string retValue = "CAMT054 Verarbeitung der der Transaktion : " + (txdetail.Refs?.AcctSvcrRef != null ? txdetail.Refs?.AcctSvcrRef : "-1") + Environment.NewLine;

                transact.AuftragsNr = fileNumber.Substring(fileNumber.Length - 2, 2);
                transact.Betrag = GetBetrag(txdetail);

                if (isStorno) 
                    transact.Betrag = transact.Betrag * -1;


                if (txdetail.Refs?.InstrId != null)
                {
                    transact.DebPostenId = 0;
					// Splits at the first '-': "ABC1234-0005" has pos 7, so TransLaufNr is "0005"
					// and DebPostenId is parsed from Substring(3, 4) = "1234". A dash at index 1
					// or 2 gives a negative length and Substring throws. Without a dash,
					// TransLaufNr takes AcctSvcrRef, which may be null.
					Int32 pos = txdetail.Refs.InstrId.IndexOf('-'); 
                    if (pos > 0)
                    {
						transact.TransLaufNr = txdetail.Refs.InstrId.Substring(pos + 1);
                        transact.DebPostenId = Converter.TryParseToInt(txdetail.Refs.InstrId.Substring(3, pos - 3));
                    }
                    else transact.TransLaufNr = txdetail.Refs.AcctSvcrRef;
                }
                else
                    transact.TransLaufNr = txdetail.Refs?.AcctSvcrRef==null ? "-1" : txdetail.Refs?.AcctSvcrRef;
            
                // With IsPostFinance, only ValutaDatum is set here and BuchDat keeps the record's
                // default; otherwise LsvValuta and LsvBuchung choose the two dates.
                if (IsPostFinance)
                    transact.ValutaDatum = GetValutaForDebitDirect(reportEntry, txdetail);
                else 
                { 
                    transact.ValutaDatum = GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);
                    transact.BuchDat = GetBuchDatumForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);
                }

                // Due date: the acceptance date when RltdDts exists; otherwise the booking date
                // when IsPostFinance is set, or else the BuchDat chosen above.
                transact.FaelligkeitsDatum =  txdetail.RltdDts == null ? (IsPostFinance ? reportEntry.BookgDt.Item : transact.BuchDat) : txdetail.RltdDts.AccptncDtTm;

                if (txdetail.RmtInf != null)
                {

                    RemittanceInformation16 rmtInf = txdetail.RmtInf;
            
                    // Structured remittance with at least one element is used first; the
                    // unstructured text is read only otherwise. Both fill Mitteilung1 to
                    // Mitteilung4 by splitting their first string at ';'.
                    if (rmtInf.Strd != null || rmtInf.Ustrd != null)
                    {
                        if (rmtInf.Strd != null && rmtInf.Strd.Length > 0)
                        {
                            if (rmtInf.Strd[0].CdtrRefInf != null)
                            {
                                transact.EsrKundenNr = rmtInf.Strd[0].CdtrRefInf.Ref;
                            }

                            if (rmtInf.Strd[0].AddtlRmtInf != null)
                            {
                                int i = 1;
                                // The parts go to Mitteilung1 to Mitteilung4 in order and any
                                // further parts are dropped: "a;b;c;d;e" loses "e", and "a" fills
                                // only Mitteilung1.
                                string[] infos = rmtInf.Strd[0].AddtlRmtInf[0].Split(';');
                                foreach (string info in infos)
                                {
                                    switch (i)
                                    {
                                        case 1:
                                            transact.Mitteilung1 = info;
                                            break;
                                        case 2:
                                            transact.Mitteilung2 = info;
                                            break;
                                        case 3:
                                            transact.Mitteilung3 = info;
                                            break;
                                        case 4:
                                            transact.Mitteilung4 = info;
                                            break;
                                        default:
                                            break;
                                    }
                                    i++;
                                }
                            }
                        }
                        else if (rmtInf.Ustrd.Length > 0)
                        {
                            // Same split, applied to the first unstructured line.
                            int i = 1;
                            string[] infos = rmtInf.Ustrd[0].Split(';');
                            foreach (string info in infos)
                            {
                                switch (i)
                                {
                                    case 1:
                                        transact.Mitteilung1 = info;
                                        break;
                                    case 2:
                                        transact.Mitteilung2 = info;
                                        break;
                                    case 3:
                                        transact.Mitteilung3 = info;
                                        break;
                                    case 4:
                                        transact.Mitteilung4 = info;
                                        break;
                                    default:
                                        break;
                                }
                                i++;
                            }
                        }
                        else
                        {
                            transact.Mitteilung1 = "";
                        }
                    }
                }

                // Only the direct debtor is read here; IbanKonto comes from DbtrAcct and is set
                // only when Dbtr exists as well.
                TransactionParties6 rltdPties = txdetail.RltdPties;
                if (rltdPties != null)
                {
                    if (rltdPties.Dbtr != null)
                    {
                        string name = ((PartyIdentification135)rltdPties.Dbtr.Item).Nm ??"";
                        // Cut to 30 characters, so a 45-character name keeps its first 30.
                        if (name.Length > 30)
                        {
                            name = name.Substring(0, 30);
                        }
                        transact.Name = name;

                        if (rltdPties.DbtrAcct != null)
                        {
                            transact.IbanKonto = rltdPties.DbtrAcct.Id.Item.ToString();
                        }
                    }
                }

                // Overwrites the shared Gebueheren field, as the ESR path does.
                if (txdetail.Tax != null)
                {
                    Gebueheren = txdetail.Tax.TtlTaxAmt.Value;
                }
                transact.DbtName = "";
                transact.DbtStrasse = "";
                transact.DbtHausNr = "";
                transact.DbtPlz = "";
                transact.DbtOrt = "";
                transact.DbtLand = "";
                transact.DebtAdressLine = "";

                // Unlike the ESR path, UltmtDbtr is not read, so without Dbtr the address fields
                // stay empty.
                PartyIdentification135 oDebtor = (PartyIdentification135)txdetail.RltdPties?.Dbtr?.Item;

                if (txdetail.RltdPties != null)
                {
                    if (txdetail.RltdPties.Dbtr != null)
                    {
						transact.DbtName = oDebtor.Nm ?? "";
                        if (oDebtor != null)
                        {
                            transact.DbtStrasse = oDebtor.PstlAdr?.StrtNm??"";
                            transact.DbtHausNr = oDebtor.PstlAdr?.BldgNb??"";
                            transact.DbtPlz = oDebtor.PstlAdr?.PstCd??"";
                            transact.DbtOrt = oDebtor.PstlAdr?.TwnNm??"";
                            transact.DbtLand = oDebtor.PstlAdr?.Ctry??"";
                            if (oDebtor.PstlAdr?.AdrLine != null)
                                transact.DebtAdressLine = string.IsNullOrEmpty(oDebtor.PstlAdr?.AdrLine.ToString()) ? "" : string.Join("\r\n", oDebtor.PstlAdr?.AdrLine).Replace("\r\n", " ");

                        }
                    }

                }


                // Appended only after all fields are set; TotalBetrag takes the signed amount.
                Zahlungslist.Add(transact);
                TotalBetrag = TotalBetrag + transact.Betrag;

                return retValue;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetDataForBadLsv", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetDataForBadLsv", exception);
            }
        }

        /// <summary>
        /// Maps ISO 20022 family/sub-family codes to a status: 1 for IDDT/PMDD, RCDT/ESCT,
        /// RDDT/BBDD and RDDT/ESDD; 2 for IDDT with URDD, RCDD, UPDD or PRDD; 99 for RCDT/VCOM,
        /// RCDT/CAJT, RRCT/ATXN and RRCT/VCOM; 0 for every other or missing code. Codes are
        /// upper-cased before comparing, so lower-case input matches.
        /// </summary>
        private int GetStatus(BankTransactionCodeStructure4 bankTransactionCodeStructure4)
        {
            try
            {

                int retValue = 0;
                // Only the family inside the domain is read; a structure without Domn or Fmly
                // throws NullReferenceException, which the catch does not wrap.
                BankTransactionCodeStructure6 domain = bankTransactionCodeStructure4.Domn.Fmly;

                if (domain.Cd != null)
                {
                    switch (domain.Cd.ToUpper())
                    {
                        case "IDDT":
                            if (domain.SubFmlyCd != null)
                            {
                                switch (domain.SubFmlyCd.ToUpper())
                                {
                                    case "PMDD":
                                        retValue = 1;
                                        break;
                                    case "URDD":
                                        retValue = 2;
                                        break;
                                    case "RCDD":
                                        retValue = 2;
                                        break;
                                    case "UPDD":
                                        retValue = 2;
                                        break;
                                    case "PRDD":
                                        retValue = 2;
                                        break;
                                    default:
                                        break;
                                }
                            }
                            break;
                        case "RCDT":
                            if (domain.SubFmlyCd != null)
                            {
                                switch (domain.SubFmlyCd.ToUpper())
                                {
                                    case "VCOM":
                                        retValue = 99;
                                        break;
                                    case "ESCT":
                                        retValue = 1;
                                        break;
                                    // Besides the status, this sets the shared isStorno field.
                                    // Because GetDataForBadLsv also calls GetStatus, a CAJT code
                                    // on one transaction makes the later transactions of the same
                                    // entry stornos as well.
                                    case "CAJT":
                                        retValue = 99;
                                        isStorno = true;
                                        break;
                                    default:
                                        break;
                                }
                            }
							break;
						case "RRCT":
							if (domain.SubFmlyCd != null)
                            {
                                switch (domain.SubFmlyCd.ToUpper())
                                {
                                    case "ATXN":
                                        retValue = 99;
                                        break;
                                    case "VCOM":
                                        retValue = 99;
                                        break;
                                }
                            }
                            break;
                        case "RDDT":
                            if (domain.SubFmlyCd != null)
                            {
                                switch (domain.SubFmlyCd.ToUpper())
                                {
                                    case "BBDD":
                                        retValue = 1;
                                        break;
                                    case "ESDD":
                                        retValue = 1;
                                        break;
                                    default:
                                        break;
                                }
                            }
                            break;
                        default:
                            break;

                    }
                }
                return retValue;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetReportEntries", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetReportEntries", exception);
            }
        }


        /// <summary>
        /// Chooses BuchDat by LsvBuchung. The caller passes the entry's booking date as
        /// faelligkeitsdatum, so cases 2 and 3 both return the booking date.
        /// </summary>
        private DateTime GetBuchDatumForLsv(DateTime faelligkeitsdatum, ReportEntry10 reportEntry, EntryTransaction10 txdetail)
        {
            switch (LsvBuchung)
            {

                case 1://E_LSV.Belastungsdatum
                    if (txdetail.RltdDts != null)
                        return txdetail.RltdDts.AccptncDtTm;
                    else
                        return faelligkeitsdatum;
                case 2://Valutadatum
                    return reportEntry.BookgDt.Item;
                case 3://Fälligkeitsdatum
                    return faelligkeitsdatum;
                case 4://Einreichedatum
                    return DateTime.Now;
                default:
                    return DateTime.Now;
            }
        }

        /// <summary>
        /// Same scheme as GetBuchDatumForLsv, except that case 2 returns the entry's value date
        /// ValDt; case 1 falls back to the passed booking date when RltdDts is missing.
        /// </summary>
        private DateTime GetValutaForLsv(DateTime faelligkeitsdatum, ReportEntry10 reportEntry, EntryTransaction10 txdetail)
        {
            switch (LsvValuta)
            {
                case 1://LSV_Belastungsdatum
                    if (txdetail.RltdDts != null)
                        return txdetail.RltdDts.AccptncDtTm;
                    else
                        return faelligkeitsdatum;
                case 2://Buchungsdatum
                    return reportEntry.ValDt.Item;
                case 3://Fälligkeitsdatum
                    return faelligkeitsdatum;
                case 4://Einreichedatum
                    return DateTime.Now;
                default:
                    return DateTime.Now;
            }
        }

        /// <summary>
        /// Date source when IsPostFinance is set, chosen by ValutaHerkunft; a null or unknown
        /// letter takes the default branch and returns ValDt.
        /// </summary>
        private DateTime GetValutaForDebitDirect(ReportEntry10 reportEntry, EntryTransaction10 txdetail)
        {
            switch (ValutaHerkunft)
            {
                case "T":// Einreichedatum
                    return DateTime.Now;
                case "F"://Fälligkeitsdatum
                    return txdetail.RltdDts != null ? txdetail.RltdDts.AccptncDtTm : reportEntry.BookgDt.Item;
                case "G":// Gutschriftsdatum
                    return reportEntry.BookgDt.Item;
                default:// Valutadatum gemäss Camt054 Standard
                    return reportEntry.ValDt.Item;
            }
        }

        /// <summary>
        /// Stores AuftragNr and DebCamtMsgId, logs the message id and any additional info, and
        /// returns false when the header is absent, which stops GetNotification with an empty log.
        /// </summary>
        private bool GetHeader(ref string retValue)
        {
            try
            {
                if (_oCamt054.BkToCstmrDbtCdtNtfctn != null && _oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr != null)
                {
                    if (_oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgPgntn != null)
                    {
                        // Not touched when pagination is missing, so a value from an earlier file
                        // on the same instance can remain.
                        AuftragNr = _oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgPgntn.PgNb;
                    }
                    DebCamtMsgId = _oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId;
                    retValue += "CAMT054 MsgId :" + DebCamtMsgId + Environment.NewLine;
                    if (_oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.AddtlInf != null)
                    {
                        retValue += "CAMT054 AddtInfo :" + _oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.AddtlInf + Environment.NewLine;
                    }
                    return true;
                }
                else
                    return false;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length > 0)
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung + " @CAMT054.GetHeader", exception);
                else
                    throw new LannetorIsoException(exception.Message + " @CAMT054.GetHeader", exception);
            }
        }
    }
}
