/*
 * Deserializes an ISO 20022 camt.054 notification file and turns each of its transaction details
 * into an IDebZahlung record, building a text log of what was read along the way. The caller first
 * opens the file with OpenFileAndGetMsgId, which keeps the parsed document in a field, sets the
 * booking-text and date-selection properties, and then calls GetZahlungslist. That call walks the
 * group header, each account notification, its entries and their transaction details in order.
 * GetStatus on each entry's bank transaction code sends the details either to the oDebEsrZahlung
 * path or to the oDebBadLsv path. Both paths append to the shared payment list and add to the
 * running count and total, which the caller reads afterwards.
 */
namespace MilaDor.Program {
    using System;
    using System.Collections.Generic;
    using System.Windows.Forms;
    using MilaDor.Interface;
    using System.IO;
    using System.Xml.Serialization;
    using MilaDor.camt054_04;
    using System.Linq;
    using MilaDor.Program;

    /// <summary>
    /// Holds the parsed document and per-run state between the open call and the conversion call,
    /// so one instance handles one file at a time and its results are overwritten by the next
    /// conversion.
    /// </summary>
    public class DebCamt054_04 {
        /// <summary>
        /// Parsed document from the last OpenFileAndGetMsgId call; GetZahlungslist reads it without
        /// reloading, so the open call must come first.
        /// </summary>
        private MilaDor.camt054_04.Document _oCamt054;

        /// <summary>
        /// Set per account notification in GetNotification and read by GetDataForBadLsv for every
        /// entry of that account, choosing the value-date rule and the fallback due date.
        /// </summary>
        private bool IsPostFinance { get; set; }

        private decimal Taxen { get; set; }

        /// <summary>
        /// Reset from the credit/debit indicator at the start of each entry, and GetStatus can
        /// force it to true afterwards, so it must be read only after both steps.
        /// </summary>
        private bool isStorno { get; set; }

        /// <summary>
        /// Page number from the message pagination; GetHeader leaves it unchanged when the header
        /// has no pagination block, so it can carry over from an earlier file.
        /// </summary>
        private string AuftragNr { get; set; }

        /// <summary>
        /// Reset per account notification and overwritten by every transaction carrying a tax
        /// block, so it ends up holding the last such total tax amount, not a sum.
        /// </summary>
        private decimal Gebueheren { get; set; }

        /// <summary>
        /// When non-empty, replaces the booking text of every ESR payment; it must not be null,
        /// because GetEsrZahlungsart reads its Length.
        /// </summary>
        public string Buchungstext { get; set; }

        /// <summary>
        /// Selects the booking date for non-PostFinance oDebBadLsv records: 1 acceptance date or
        /// booking date, 2 or 3 booking date, anything else the current time.
        /// </summary>
        public int LsvBuchung { get; set; }

        /// <summary>
        /// Selects the value date through GetValutaForLsv: 1 acceptance date or booking date, 2
        /// entry value date, 3 booking date, anything else the current time; ESR records use it for
        /// all three of their dates.
        /// </summary>
        public int LsvValuta { get; set; }

        /// <summary>
        /// Value-date source for PostFinance direct-debit records: "T" current time, "F" acceptance
        /// date or booking date, "G" booking date, any other value including null the entry value
        /// date.
        /// </summary>
        public string ValutaHerkunft { get; set; }

        /// <summary>
        /// Replaced with a new empty list at each successful conversion; stays untouched, possibly
        /// null, when the header check fails.
        /// </summary>
        private List<IDebZahlung> Zahlungslist;

        public string DebCamtMsgId { get; set; }

        /// <summary>
        /// Counts transaction details over all notifications and entries of one conversion,
        /// whichever path handles them.
        /// </summary>
        public int AnzahlTxs { get; set; }

        /// <summary>
        /// Sum of signed payment amounts: a 120.00 credit and a 20.00 storno give 100.00.
        /// </summary>
        public decimal TotalBetrag { get; set; }

        public List<IDebZahlung> ListOfZahlungen {
            get
            {
                return this.Zahlungslist;
            }
        }

        /// <summary>
        /// Deserializes the whole file into the document field and returns the group-header message
        /// id, or an empty string when the document, the notification block or its header is
        /// missing; the stream is only read, never written.
        /// </summary>
        public string OpenFileAndGetMsgId(string dateiname) {
            FileStream fs = File.Open(dateiname, FileMode.Open, FileAccess.Read);
            XmlSerializer serializer = new XmlSerializer(typeof(MilaDor.camt054_04.Document));
            // Clears the previous document before deserializing so a failed read cannot leave an
            // older file's document in place.
            this._oCamt054 = null;

            this._oCamt054 = (MilaDor.camt054_04.Document)serializer.Deserialize(fs);

            fs.Close();
            fs.Dispose();

            if (this._oCamt054 != null)
            {
                if (this._oCamt054.BkToCstmrDbtCdtNtfctn != null)
                {
                    if (this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr != null)
                    {
                        return this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId;
                    }
                    else
                    {
                        return string.Empty;
                    }

                }
                else
                {
                    return string.Empty;

                }
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Runs the full conversion of the document loaded by OpenFileAndGetMsgId and returns the
        /// accumulated log text; the payments themselves are read afterwards from ListOfZahlungen.
        /// </summary>
        public string GetZahlungslist() {

            return this.GetNotification();
        }

        /// <summary>
        /// Starts the log with the header lines, resets list, count and total, then appends per
        /// account notification its id, creation time, account identifier and owner before adding
        /// the entry log from GetReportEntries.
        /// </summary>
        private string GetNotification() {
            string retValue = string.Empty;
            // A missing notification block or group header stops the run here, returning only what
            // GetHeader wrote, which is empty in that case, and leaves the payment list, count and
            // total as they were.
            if (!this.GetHeader(ref retValue))
            {
                return retValue;
            }
            try
            {
                Zahlungslist = new List<IDebZahlung>();
                AnzahlTxs = 0;
                TotalBetrag = 0;
                foreach (var accountNotification in this._oCamt054.BkToCstmrDbtCdtNtfctn.Ntfctn)
                {
                    retValue += "CAMT054 " + "Ntfctn-Id " + accountNotification.Id + Environment.NewLine;
                    retValue += "CAMT054 " + "Creation-Time " + accountNotification.CreDtTm.ToString() + Environment.NewLine;
                    CashAccount25 cashAccount = accountNotification.Acct;
                    // A generic account identification is logged as an account number; any other
                    // identification type is logged as an IBAN and checked for the PostFinance
                    // marker.
                    if (cashAccount.Id.Item.GetType() == typeof(GenericAccountIdentification1))
                    {
                        retValue += "CAMT054 Konto " + cashAccount.Id.Item?.ToString() + Environment.NewLine;
                        this.IsPostFinance = false;
                    }
                    else
                    {
                        retValue += "CAMT054 IBAN " + cashAccount.Id.Item?.ToString() + Environment.NewLine;
                        this.IsPostFinance = false;
                        // Characters at positions 5 to 9 of the identifier decide the flag, so an
                        // identifier shorter than nine characters cannot pass this check.
                        if (cashAccount.Id.Item.ToString().Substring(4, 5) == "09000")
                        {
                            this.IsPostFinance = true;
                        }
                    }

                    if (cashAccount.Ownr != null)
                    {

                        retValue += "CAMT054 " + "Ownr-Name " + cashAccount.Ownr.Nm + Environment.NewLine;
                        retValue += "CAMT054 " + "Ownr-Id " + cashAccount.Id.Item?.ToString() + Environment.NewLine;
                    }

                    retValue += this.GetReportEntries(accountNotification, cashAccount);

                }
                return retValue;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetNotification", e);
                }
                throw new LannetorIsoException(e.Message + " @CAMT054.GetNotification", e);
            }
        }

        /// <summary>
        /// Converts every transaction detail of one account notification into a payment record,
        /// choosing the record type per entry, and returns their concatenated log lines; fee and
        /// tax holders are reset here for each notification.
        /// </summary>
        private string GetReportEntries(AccountNotification7 notification, CashAccount25 cashAccount) {
            try
            {
                string retValue = string.Empty;
                Gebueheren = 0;
                Taxen = 0;

                var isEsrZahlung = false;
                // Each entry is classified once, and the same classification applies to all its
                // transaction details.
                foreach (ReportEntry4 reportEntry in notification.Ntry)
                {
                   
                    //Storno 
                    isStorno = reportEntry.CdtDbtInd.ToString() == "DBIT";

                    // GetStatus must run after the storno assignment above because a CAJT
                    // subfamily sets the storno flag to true as a side effect; only status 99
                    // selects the ESR path, every other status, including 0 for unknown codes, the
                    // oDebBadLsv path.
                    isEsrZahlung = this.GetStatus(reportEntry.BkTxCd) == 99;

                    foreach (EntryDetails3 entryDetail in reportEntry.NtryDtls)
                    {
                        foreach (EntryTransaction4 txdetail in entryDetail.TxDtls)
                        {
                           if (isEsrZahlung)
                            {
                                oDebEsrZahlung transact = new oDebEsrZahlung();
                                retValue += this.GetDataForEsr(txdetail, reportEntry, ref transact, isStorno, cashAccount);

                            }
                            else
                            {
                                oDebBadLsv transact = new oDebBadLsv();
                                retValue += this.GetDataForBadLsv(txdetail, reportEntry, ref transact, isStorno);
                            }
                            // Incremented once per transaction detail, after the record has been
                            // added by either path.
                            AnzahlTxs++;
                        }
                    }

                }

                return retValue;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetReportEntries", e);
                }
                throw new LannetorIsoException(e.Message + " @CAMT054.GetReportEntries", e);
            }
        }

        /// <summary>
        /// Returns the configured booking text when one is set, otherwise "Storno" for reversed
        /// entries and "Überweisung" for the rest.
        /// </summary>
        private string GetEsrZahlungsart(bool isStorno) {
            if (this.Buchungstext.Length != 0)
            {
                return this.Buchungstext;
            }

            if (isStorno)
            {
                return "Storno";
            }

            return "Überweisung";
        }

        /// <summary>
        /// Fills an oDebEsrZahlung from one transaction detail and its entry, adds it to the shared
        /// list and total, and returns one log line; the account is passed in only as fallback for
        /// the participant number.
        /// </summary>
        private string GetDataForEsr(EntryTransaction4 txdetail,ReportEntry4 reportEntry, ref oDebEsrZahlung transact, bool isStorno, CashAccount25 cashAccount)
        {
            try
            {
                transact.FileGroup = 1;
               
                string retValue = "CAMT054 " + "Verarbeitung";
                // Without a references block the log line ends without a reference or line break,
                // and the microfilm field keeps its default.
                if (txdetail.Refs != null)
                {
                    retValue += " der der Transaktion : " + txdetail.Refs.AcctSvcrRef + Environment.NewLine;

                    if (txdetail.Refs.AcctSvcrRef != null)
                    {
                        transact.MikroFilm = txdetail.Refs.AcctSvcrRef;
                    }
                }
               
                // Amount is taken unsigned from GetBetrag and negated for stornos, so a storno of
                // 50.00 is stored as -50.00.
                transact.Betrag = this.GetBetrag(txdetail);
                if (isStorno)
                {
                    transact.Betrag = transact.Betrag * -1;
                }

                transact.BuchText = this.GetEsrZahlungsart(isStorno);
                
                transact.RecordArt = (int)Converter.ZahlungsImportRecordArt.FileRecord;
                //Kurze Teilnehmenummer holen
                transact.TeilnehmerNr = this.GetKurzTeilnehmerNr(reportEntry.NtryRef, cashAccount);
       
                // All three dates come from the same value-date rule with the entry booking date
                // as fallback, so they are always equal for one ESR record; LsvBuchung has no
                // effect on this path.
                transact.VerabeitungsDatum = this.GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);
     
                transact.Gutschriftsdatum = this.GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);

                transact.EinzahlungsDatum = this.GetValutaForLsv(reportEntry.BookgDt.Item, reportEntry, txdetail);

                // Address fields start empty so that a record without related parties still holds
                // empty strings, never null, for every debtor field.
                transact.DbtName = "";
                transact.DbtStrasse = "";
                transact.DbtHausNr = "";
                transact.DbtPlz = "";
                transact.DbtOrt = "";
                transact.DbtLand = "";
                transact.DebtAdressLine = "";

                if (txdetail.RltdPties != null)
                {
                    // The direct debtor takes precedence; the ultimate debtor is used only when no
                    // direct debtor is present, never merged with it.
                    if (txdetail.RltdPties.Dbtr != null)
                    {
                        transact.DbtName = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.Nm) ? "" : txdetail.RltdPties.Dbtr.Nm;
                        if (txdetail.RltdPties.Dbtr.PstlAdr != null)
                        {
                            transact.DbtStrasse = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.StrtNm) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.StrtNm;
                            transact.DbtHausNr = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.BldgNb) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.BldgNb;
                            transact.DbtPlz = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.PstCd) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.PstCd;
                            transact.DbtOrt = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.TwnNm) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.TwnNm;
                            transact.DbtLand = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.Ctry) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.Ctry;
                            if (txdetail.RltdPties.Dbtr.PstlAdr.AdrLine != null)
                            {
                                // The address lines are joined with single spaces, for example
                                // "Hauptstr 1" and "Postfach 12" become "Hauptstr 1 Postfach 12";
                                // any line break inside a line also becomes a space.
                                transact.DebtAdressLine = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.AdrLine.ToString()) ? "" : string.Join("\r\n", txdetail.RltdPties.Dbtr.PstlAdr.AdrLine).Replace("\r\n", " ");
                            }

                        }
                    }
                    else if (txdetail.RltdPties.UltmtDbtr != null)
                    {
                        transact.DbtName = string.IsNullOrEmpty(txdetail.RltdPties.UltmtDbtr.Nm) ? "" : txdetail.RltdPties.UltmtDbtr.Nm;
                        if (txdetail.RltdPties.UltmtDbtr.PstlAdr != null)
                        {
                            transact.DbtStrasse = string.IsNullOrEmpty(txdetail.RltdPties.UltmtDbtr.PstlAdr.StrtNm) ? "" : txdetail.RltdPties.UltmtDbtr.PstlAdr.StrtNm;
                            transact.DbtHausNr =string.IsNullOrEmpty( txdetail.RltdPties.UltmtDbtr.PstlAdr.BldgNb) ? "" : txdetail.RltdPties.UltmtDbtr.PstlAdr.BldgNb;
                            transact.DbtPlz = string.IsNullOrEmpty(txdetail.RltdPties.UltmtDbtr.PstlAdr.PstCd) ? "" : txdetail.RltdPties.UltmtDbtr.PstlAdr.PstCd;
                            transact.DbtOrt = string.IsNullOrEmpty(txdetail.RltdPties.UltmtDbtr.PstlAdr.TwnNm) ? "" : txdetail.RltdPties.UltmtDbtr.PstlAdr.TwnNm;
                            transact.DbtLand = string.IsNullOrEmpty(txdetail.RltdPties.UltmtDbtr.PstlAdr.Ctry) ? "" : txdetail.RltdPties.UltmtDbtr.PstlAdr.Ctry;
                            if (txdetail.RltdPties.UltmtDbtr.PstlAdr.AdrLine != null)
                            {
                                transact.DebtAdressLine = string.IsNullOrEmpty(txdetail.RltdPties.UltmtDbtr.PstlAdr.AdrLine.ToString()) ? "" : string.Join("\r\n", txdetail.RltdPties.UltmtDbtr.PstlAdr.AdrLine).Replace("\r\n", " ");
                            }

                        }
                    }
                }

                if (txdetail.RmtInf != null)
                {
                    var rmtInf = txdetail.RmtInf;
                    // Only the first structured remittance block is read, and its creditor
                    // reference becomes the reference line.
                    if (rmtInf.Strd != null && rmtInf.Strd.Length != 0)
                    {
                        if (rmtInf.Strd[0].CdtrRefInf != null)
                        {
                            transact.ReferenzZeile = rmtInf.Strd[0].CdtrRefInf.Ref;
                        }
                    }
                }

                if (txdetail.Tax != null)
                {
                    // Only the last taxed transaction's total is kept, because each one overwrites
                    // the field.
                    this.Gebueheren = txdetail.Tax.TtlTaxAmt.Value;
                }

                this.Zahlungslist.Add(transact);
                this.TotalBetrag += transact.Betrag;

                return retValue;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetDataForEsr", e);
                }
                throw new LannetorIsoException(e.Message + " @CAMT054.GetDataForEsr", e);
            }
        }

        /// <summary>
        /// Derives the short participant number from the entry reference: null falls back to the
        /// account identifier, and a reference with any non-digit character is returned unchanged.
        /// </summary>
        private string GetKurzTeilnehmerNr(string tlnr, CashAccount25 cashAccount)
        {
            if (tlnr == null)
            {
                return cashAccount.Id.Item.ToString();
            }
            if (!tlnr.All(Char.IsNumber))
            {
                return tlnr;
            }
            // Only all-digit references reach this point, so the hyphen and slash steps leave them
            // as they are.
            var kurzTlnr = tlnr.Replace("-", "");
            if (kurzTlnr.Contains("/"))
            {
                kurzTlnr = kurzTlnr.Substring(0, kurzTlnr.IndexOf("/"));
            }
            // Drops the first two and the last character, then leading zeros: "010123456" becomes
            // "012345" and then "12345".
            kurzTlnr = kurzTlnr.Substring(2, kurzTlnr.Length - 3);
            kurzTlnr = kurzTlnr.TrimStart(new Char[] { '0' });
            return kurzTlnr;
        }

        /// <summary>
        /// Uses the transaction amount when present; otherwise sums every amount-detail figure that
        /// is present, and returns 0 when neither exists.
        /// </summary>
        private decimal GetBetrag(EntryTransaction4 txdetail)
        {
            try
            {
                if (txdetail.Amt != null)
                {
                    return txdetail.Amt.Value;
                }
                else
                {
                    decimal retValue = 0;
                    if (txdetail.AmtDtls != null)
                    {
                        var amtDtls = txdetail.AmtDtls;

                        retValue = 0;
                        if (amtDtls.TxAmt != null)
                        {
                            // Parts add up rather than one being chosen: a transaction amount of
                            // 50.00 and proprietary amounts of 2.00 and 3.00 give 55.00.
                            retValue += amtDtls.TxAmt.Amt.Value;
                        }
                        if (amtDtls.PrtryAmt != null)
                        {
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
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetBetrag", e);
                }
                throw new LannetorIsoException(e.Message + " @CAMT054.GetBetrag", e);
            }
        }

        /// <summary>
        /// Fills an oDebBadLsv from one transaction detail and its entry: status, order number,
        /// signed amount, running and item numbers, dates, messages, debtor data and address, then
        /// adds it to the shared list and total.
        /// </summary>
        private string GetDataForBadLsv(EntryTransaction4 txdetail,ReportEntry4 reportEntry,ref oDebBadLsv transact,  bool isStorno)
        {
            try
            {
                // The status here comes from the transaction detail's own bank transaction code,
                // not the entry's, and any storno side effect of GetStatus does not reach this
                // record, whose storno flag was passed in already.
                transact.Status = this.GetStatus(txdetail.BkTxCd);

                // Keeps the last two characters of the zero-padded page number: "7" gives "07",
                // "123" gives "23", and a null page number gives "00".
                string fileNumber = "00" + this.AuftragNr;
                string retValue = "CAMT054 " + "Verarbeitung der der Transaktion : " + txdetail.Refs.AcctSvcrRef;
                transact.AuftragsNr = fileNumber.Substring(fileNumber.Length - 2, 2);

                transact.Betrag = this.GetBetrag(txdetail);
                if (isStorno)
                {
                    transact.Betrag = transact.Betrag * -1;
                }

                if (txdetail.Refs.InstrId != null)
                {
                    transact.DebPostenId = 0;
                    // An instruction id with a hyphen after its first character splits into the
                    // running number after the hyphen and an item id taken from the fourth
                    // character up to the hyphen: "ABC12345-678" gives "678" and 12345.
                    var pos = txdetail.Refs.InstrId.IndexOf('-');
                    if (pos > 0)
                    {
                        transact.TransLaufNr = txdetail.Refs.InstrId.Substring(pos + 1);
                        transact.DebPostenId = Converter.TryParseToInt(txdetail.Refs.InstrId.Substring(3, pos - 3));
                    }
                    else
                    {
                        // Without a usable hyphen the account servicer reference serves as the
                        // running number, and the item id stays 0.
                        transact.TransLaufNr = txdetail.Refs.AcctSvcrRef;
                    }
                }
                else
                {
                    transact.TransLaufNr = txdetail.Refs.AcctSvcrRef;
                }

                if (this.IsPostFinance)
                {
                    // PostFinance records get only a value date here and keep the default booking
                    // date, which is why the due-date fallback below uses the booking date for
                    // them instead.
                    transact.ValutaDatum = this.GetValutaForDebitDirect(reportEntry,txdetail);
                }
                else
                {
                    transact.ValutaDatum = this.GetValutaForLsv(reportEntry.BookgDt.Item,reportEntry,txdetail);
                    transact.BuchDat = GetBuchDatumForLsv(reportEntry.BookgDt.Item,reportEntry,txdetail);
                }

                // The acceptance date is the due date whenever related dates exist; otherwise
                // PostFinance records use the entry booking date and others the booking date
                // chosen just above.
                transact.FaelligkeitsDatum = txdetail.RltdDts == null ? (IsPostFinance ? reportEntry.BookgDt.Item : transact.BuchDat) : txdetail.RltdDts.AccptncDtTm;

                if (txdetail.RmtInf != null)
                {
                    var rmtInf = txdetail.RmtInf;
                    // Structured remittance wins over unstructured; unstructured text is read only
                    // when the structured array is null or empty.
                    if (rmtInf.Strd != null || rmtInf.Ustrd != null)
                    {
                        if (rmtInf.Strd != null && rmtInf.Strd.Length != 0)
                        {
                            if (rmtInf.Strd[0].CdtrRefInf != null)
                            {
                                transact.EsrKundenNr =rmtInf.Strd[0].CdtrRefInf.Ref;
                            }
                            if (rmtInf.Strd[0].AddtlRmtInf != null)
                            {
                                var lineNr = 1;
                                // Only the first additional remittance line is used, split at
                                // semicolons into up to four message fields: "a;b;c;d;e" fills
                                // them with "a" to "d" and drops "e".
                                var mitteilungen = rmtInf.Strd[0].AddtlRmtInf[0].Split(';');
                                foreach (var mitteilung in mitteilungen)
                                {
                                    switch (lineNr)
                                    {
                                        case 1:
                                            transact.Mitteilung1 = mitteilung;
                                            break;
                                        case 2:
                                            transact.Mitteilung2 = mitteilung;
                                            break;
                                        case 3:
                                            transact.Mitteilung3 = mitteilung;
                                            break;
                                        case 4:
                                            transact.Mitteilung4 = mitteilung;
                                            break;
                                        default:
                                            break;
                                    }

                                    lineNr++;
                                }

                            }

                        }
                        else if(rmtInf.Ustrd.Length != 0)
                        {
                            var lineNr = 1;
                            var mitteilungen = rmtInf.Ustrd[0].Split(';');
                            foreach(var mitteilung in mitteilungen)
                            {
                                switch (lineNr)
                                {
                                    case 1:
                                        transact.Mitteilung1 = mitteilung;
                                        break;
                                    case 2:
                                        transact.Mitteilung2 = mitteilung;
                                        break;
                                    case 3:
                                        transact.Mitteilung3 = mitteilung;
                                        break;
                                    case 4:
                                        transact.Mitteilung4 = mitteilung;
                                        break;
                                    default:
                                        break;
                                }
                                lineNr++;

                            }
                        }
                        else
                        {
                            transact.Mitteilung1 = "";
                        }

                    }
                }

                var rltdPties = txdetail.RltdPties;
                if (rltdPties != null)
                {
                    if (rltdPties.Dbtr != null)
                    {
                        var nm = rltdPties.Dbtr.Nm;
                        // The name field is cut to its first 30 characters, while DbtName below
                        // keeps the full debtor name.
                        if (nm != null && nm.Length > 30)
                        {
                            nm = nm.Substring(0, 30);
                        }
                        transact.Name = nm;

                        if (rltdPties.DbtrAcct != null)
                        {
                            // The debtor account is read only when a direct debtor exists; an
                            // account given with an ultimate debtor alone is ignored.
                            transact.IbanKonto =rltdPties.DbtrAcct.Id.Item.ToString();
                        }
                    }
                }

                if (txdetail.Tax != null)
                {
                    this.Gebueheren = txdetail.Tax.TtlTaxAmt.Value;
                }

                transact.DbtName = "";
                transact.DbtStrasse = "";
                transact.DbtHausNr = "";
                transact.DbtPlz = "";
                transact.DbtOrt = "";
                transact.DbtLand = "";
                transact.DebtAdressLine = "";

                // Unlike the ESR path, only the direct debtor fills the address here; an ultimate
                // debtor alone leaves every address field empty.
                if (txdetail.RltdPties != null)
                {
                    if (txdetail.RltdPties.Dbtr != null)
                    {
                        transact.DbtName = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.Nm) ? "" : txdetail.RltdPties.Dbtr.Nm;
                        if (txdetail.RltdPties.Dbtr.PstlAdr != null)
                        {
                            transact.DbtStrasse = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.StrtNm) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.StrtNm;
                            transact.DbtHausNr = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.BldgNb) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.BldgNb;
                            transact.DbtPlz = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.PstCd) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.PstCd;
                            transact.DbtOrt = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.TwnNm) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.TwnNm;
                            transact.DbtLand = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.Ctry) ? "" : txdetail.RltdPties.Dbtr.PstlAdr.Ctry;
                            if (txdetail.RltdPties.Dbtr.PstlAdr.AdrLine != null)
                            {
                                transact.DebtAdressLine = string.IsNullOrEmpty(txdetail.RltdPties.Dbtr.PstlAdr.AdrLine.ToString()) ? "" : string.Join("\r\n", txdetail.RltdPties.Dbtr.PstlAdr.AdrLine).Replace("\r\n", " ");
                            }
                        }
                    }
                }

                this.Zahlungslist.Add(transact);
                this.TotalBetrag += transact.Betrag;

                return retValue;

            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetDataForBadLsv", e);
                }

                throw new LannetorIsoException(e.Message + " @CAMT054.GetDataForBadLsv", e);
            }
        }

        /// <summary>
        /// Maps the bank transaction code's family and subfamily, compared case-insensitively, to a
        /// status: 1 and 2 for the listed direct-debit and credit codes, 99 for codes handled on
        /// the ESR path, and 0 for any other or missing code.
        /// </summary>
        private int GetStatus(BankTransactionCodeStructure4 bankTransactionCodeStructure4)
        {
            try
            {
                int returnesStatus = 0;
                var nachrichtTyp = bankTransactionCodeStructure4.Domn.Fmly;
                if (nachrichtTyp.Cd != null)
                {
                    switch (nachrichtTyp.Cd.ToUpper())
                    {
                        case "IDDT":
                            if (nachrichtTyp.SubFmlyCd != null)
                            {
                                switch (nachrichtTyp.SubFmlyCd.ToUpper())
                                {
                                    case "PMDD":
                                        returnesStatus = 1;
                                        break;
                                    case "URDD":
                                        returnesStatus = 2;
                                        break;
                                    case "RCDD":
                                        returnesStatus = 2;
                                        break;

                                    case "UPDD":
                                        returnesStatus = 2;
                                        break;
                                    case "PRDD":
                                        returnesStatus = 2;
                                        break;
                                    default:
                                        break;
                                }
                            }
                            break;
                        case "RCDT":
                            if (nachrichtTyp.SubFmlyCd != null)
                            {
                                switch (nachrichtTyp.SubFmlyCd.ToUpper())
                                {
                                    case "VCOM":
                                        returnesStatus = 99;
                                        break;
                                    case "ESCT":
                                        returnesStatus = 1;
                                        break;
                                    case "CAJT":
                                        returnesStatus = 99;
                                        // Besides returning 99, this code marks the current entry
                                        // as storno, overriding the credit indicator read just
                                        // before.
                                        this.isStorno = true;
                                        break;
                                    default:
                                        
                                        break;
                                }
                            }
                            break;
                        case "RRCT":
                            if (nachrichtTyp.SubFmlyCd != null)
                            {
                                switch (nachrichtTyp.SubFmlyCd.ToUpper())
                                {
                                    case "ATXN":
                                        returnesStatus = 99;
                                        break;
                                    case "VCOM":
                                        returnesStatus = 99;
                                        break;
                                    default:
                                        break;
                                }
                            }
                            break;
                        case "RDDT":
                            if (nachrichtTyp.SubFmlyCd != null)
                            {
                                switch (nachrichtTyp.SubFmlyCd.ToUpper())
                                {
                                    case "BBDD":
                                        returnesStatus = 1;
                                        break;
                                    case "ESDD":
                                        returnesStatus = 1;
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


                return returnesStatus;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetReportEntries", e);
                }
                throw new LannetorIsoException(e.Message + " @CAMT054.GetReportEntries", e);
            }
        }

        /// <summary>
        /// Chooses a booking date by LsvBuchung; both callers pass the entry booking date as the
        /// first argument, so modes 2 and 3 return the same date.
        /// </summary>
        private DateTime GetBuchDatumForLsv(DateTime faelligkeitsdatum, ReportEntry4 reportEntry,EntryTransaction4 txdetail)
        {
            switch (this.LsvBuchung)
            {
                case 1:
                    if (txdetail.RltdDts != null)
                    {
                        return txdetail.RltdDts.AccptncDtTm;
                    }
                    else
                    {
                        return faelligkeitsdatum;
                    }
                case 2:
                    return reportEntry.BookgDt.Item;
                case 3:
                    return faelligkeitsdatum;
                case 4:
                    // Mode 4 and any unknown mode use the current local date and time, including
                    // its time of day.
                    return DateTime.Now;
                default:
                    return DateTime.Now;
            }
        }

        /// <summary>
        /// Same selection as GetBuchDatumForLsv driven by LsvValuta, except that mode 2 takes the
        /// entry value date rather than the booking date.
        /// </summary>
        private DateTime GetValutaForLsv(DateTime faelligkeitsdatum, ReportEntry4 reportEntry, EntryTransaction4 txdetail)
        {
            switch (this.LsvValuta)
            {
                case 1:
                    if (txdetail.RltdDts != null)
                    {
                        return txdetail.RltdDts.AccptncDtTm;
                    }
                    else
                    {
                        return faelligkeitsdatum;
                    }
                case 2:
                    return reportEntry.ValDt.Item;
                case 3:
                    return faelligkeitsdatum;
                case 4:
                    return DateTime.Now;
                default:
                    return DateTime.Now;
            }
        }

        /// <summary>
        /// Value date for PostFinance direct-debit records, chosen by the one-letter ValutaHerkunft
        /// code; a null or unknown code falls to the entry value date.
        /// </summary>
        private DateTime GetValutaForDebitDirect(ReportEntry4 reportEntry, EntryTransaction4 txdetail)
        {
            switch (this.ValutaHerkunft)
            {
                case "T":
                    return DateTime.Now;
                case "F":
                    return txdetail.RltdDts != null ? txdetail.RltdDts.AccptncDtTm : reportEntry.BookgDt.Item;
                case "G":
                    return reportEntry.BookgDt.Item;
                default:
                    return reportEntry.ValDt.Item;
            }
        }

        /// <summary>
        /// Writes message id and additional info to the log and stores page number and message id;
        /// returns false only when the notification block or its group header is missing, which
        /// stops the conversion.
        /// </summary>
        private bool GetHeader(ref string retValue) {
            try
            {
                if (this._oCamt054.BkToCstmrDbtCdtNtfctn != null && this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr != null)
                {
                    if (this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgPgntn != null)
                    {
                        this.AuftragNr = this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgPgntn.PgNb;
                    }
                    // The message id is stored in the public property so the caller can read it
                    // after the conversion, as well as logged.
                    this.DebCamtMsgId = this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.MsgId;
                    retValue += "CAMT054 " + "MsgId :" + this.DebCamtMsgId + Environment.NewLine;
                    if (this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.AddtlInf != null)
                    {
                        retValue += "CAMT054 " + "AddtInfo :" + this._oCamt054.BkToCstmrDbtCdtNtfctn.GrpHdr.AddtlInf + Environment.NewLine;
                    }
                    return true;
                }

                return false;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @CAMT054.GetHeader", e);
                }
                throw new LannetorIsoException(e.Message + " @CAMT054.GetHeader", e);
            }
        }
    }
}
