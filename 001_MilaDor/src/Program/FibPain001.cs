/*
 * Builds a Swiss ISO 20022 pain.001 credit-transfer XML document from a list of payment records
 * and a paying account, and returns it as a string. Two instance entry points load the records and
 * paying account through lannetorIsoFunction, and a static salary entry point takes both from the
 * caller. Every path fills _listOfPain, _ausfuehrungsdatum and _zahlStelle, then calls
 * WritePain001, which serializes the Document built by GetDocument. GetPmtInfo turns each record
 * into one transaction and accumulates the count and control sum, which GetXmlHeader then reads.
 * Failures of type LannetorIsoException are re-thrown wrapped, with an "@FibPain001.Method" tag
 * added at each level.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using MilaDor.Interface;
using MilaDor.Pain001;
using MilaDor.Program;

namespace MilaDor.Program
{
    /// <summary>
    /// One instance holds the state for one generated document. WritePain001 and the methods below
    /// it read the fields that an entry point has set.
    /// </summary>
    public class FibPain001
    {
        /// <summary>
        /// Payment records for the document, one transaction each. The first record also supplies
        /// the Source, LaufId and Bic used for the payment block header.
        /// </summary>
        private List<IFibPain001> _listOfPain;
        /// <summary>
        /// Requested execution date written to ReqdExctnDt. It is taken from the caller or from the
        /// first record's Valuta.
        /// </summary>
        private DateTime _ausfuehrungsdatum;
        /// <summary>
        /// Counts the transactions written so far. GetPmtInfo also uses it as the next free index
        /// into the transaction array.
        /// </summary>
        private int _anzahlTransaktionen;
        /// <summary>
        /// Running sum of Netto over all transactions. Only WritePain001 resets it, so it must run
        /// before GetPmtInfo adds to it.
        /// </summary>
        private decimal _controlSumme;
        private oPain001 _pain001;
        /// <summary>
        /// Detail setting for the debtor account. Null leaves the account type unset and lets
        /// BatchBooking alone decide batch booking; an empty string or another value changes both,
        /// as shown in GetZahlStellenInfo and GetDebitorenDetails.
        /// </summary>
        public string DetailAnzeige { get; set; }
        /// <summary>
        /// Asks for batch booking. GetZahlStellenInfo combines it with DetailAnzeige.
        /// </summary>
        public bool BatchBooking { get; set; }
        /// <summary>
        /// When set, the payment block carries category purpose SALA and transactions get no
        /// PmtTpInf of their own.
        /// </summary>
        public bool SetSalaryCd
        { get; set; }

        /// <summary>
        /// When set, the debtor account type becomes "CND", overriding any value derived from
        /// DetailAnzeige.
        /// </summary>
        public bool SetCndCd
        { get; set; }

        /// <summary>
        /// Banker's rounding to two places through decimal.Round's default midpoint rule, for
        /// example 10.005 gives 10.00 and 10.015 gives 10.02.
        /// </summary>
        public decimal ControlSumme
        {
            get { return decimal.Round(_controlSumme, 2);  }
           
        }
        /// <summary>
        /// Only valid after a document has been written, because GetPmtInfo fills it.
        /// </summary>
        public int AnzahlTransaktionen
        {
            get { return _anzahlTransaktionen; }
        }

        /// <summary>
        /// Source of records, the paying account, messages, the database name and string checks. It
        /// is created from the constructor's connection parameters.
        /// </summary>
        private LannetorIsoFunction lannetorIsoFunction;
        /// <summary>
        /// Paying account. It supplies the debtor IBAN, BIC, clearing number and sender name and
        /// address lines.
        /// </summary>
        public oZahlStelle _zahlStelle;
        /// <summary>
        /// Salary mode. Set only by GetPain001ForLohn, it makes an empty creditor name or an empty
        /// Swiss clearing number throw.
        /// </summary>
        public bool CheckForLohn;

        /// <summary>
        /// Static, so it is shared by all instances in the process. It holds the last message ID
        /// and its time, so a later header never reuses an ID or goes back in time.
        /// </summary>
        private static string lstId;
        private static DateTime lstNow;



        /// <summary>
        /// Passes the four connection parameters to LannetorIsoFunction. GetPain001ForLohn passes
        /// four nulls and sets the record list and paying account itself.
        /// </summary>
        public FibPain001(string datasource, string database, string username, string password)
        {
            lannetorIsoFunction = new LannetorIsoFunction(datasource, database, username, password);
        }

        /// <summary>
        /// Needs _listOfPain, _zahlStelle and _ausfuehrungsdatum to be set by an entry point first.
        /// Other exception types pass through unwrapped.
        /// </summary>
        public string WritePain001()
        {
            try
            {
                 XmlSerializer serializer = new XmlSerializer(typeof(Document));
                // Both counters start from zero for each document, because GetPmtInfo only adds to
                // _controlSumme.
                _anzahlTransaktionen = 0;
                _controlSumme = 0m;
                using (var memoryStream = new MemoryStream())
                {
                    // UTF-8 without a byte order mark, so the returned string starts directly with
                    // the XML declaration.
                    var utf8 = new UTF8Encoding(false);
                    var xSettings = new XmlWriterSettings() { Indent = true, Encoding = utf8 };
                    using (var xw = XmlWriter.Create(memoryStream, xSettings))
                    {
                        // Disposing the writer before ToArray flushes all of the buffered XML into
                        // the stream.
                        serializer.Serialize(xw, GetDocument());
                    }
                    return Encoding.UTF8.GetString(memoryStream.ToArray());
                }
            }

            catch (LannetorIsoException ex)
            {
                throw new LannetorIsoException("@FibPain001.WritePain001", ex, _pain001);
            }
        }


        /// <summary>
        /// Builds the document for one repayment. Records come from the database by repayment id,
        /// and the execution date is the first record's Valuta.
        /// </summary>
        public string GetPain001ForDebitor(int rueckzahlungId)
        {
            try
            {
                _listOfPain = lannetorIsoFunction.GetFibPain001(rueckzahlungId);
                // An empty selection throws here, before any XML is built.
                if (_listOfPain.Count == 0)
                {
                    throw new LannetorIsoException(
                        "Die Selektion mit der RückzahlungsId " + rueckzahlungId +
                        " hat keine Daten zurückgeliefert" + " @FibPain001.GetPain001ForDebitor", null, null);
                }
                _ausfuehrungsdatum = _listOfPain[0].Valuta;
                // The paying account must have an IBAN. GetDebitorenDetails would otherwise fall
                // back to LastKonto.
                _zahlStelle = lannetorIsoFunction.GetCurrentZahlstelle();
                if (_zahlStelle.IbanKonto.Length == 0)
                {
                    throw new LannetorIsoException("CH006 Das Iban-Konto des Absenders in der mitgegeben ZahlStelle fehlt. @FibPain001.GetPain001ForDebitor" ,null, null );
                }
                // Closes the connection once the records and paying account are loaded and before
                // serialization starts.
                lannetorIsoFunction.CloseConnection();
                return WritePain001();
            }
            catch (LannetorIsoException exception)
            {
                // The inner Meldung text, when present, is added on a new line of the new message.
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetPain001ForDebitor", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetPain001ForDebitor", exception, null);
            }
        }

        /// <summary>
        /// Builds the document for creditor payments of one accounting and series, limited to the
        /// given paying-account number. The execution date comes from the caller instead of the
        /// records.
        /// </summary>
        public string GetPain001ForFibuKreditor(int buchhaltungId, int fibserieId, DateTime ausfuehrungsdatum, int ZahlStelle)
        {
            // Sets the invariant culture on the calling thread, and it stays set after this method
            // returns.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture;
            try
            {
                _listOfPain = lannetorIsoFunction.GetFibPain001(fibserieId, buchhaltungId, ZahlStelle);
                if (_listOfPain.Count == 0)
                {
                    throw new LannetorIsoException(
                        "Es wurde keine Zahlungsdaten gefunden @FibPain001.GetPain001ForFibuKreditor", null, null);
                }

                _ausfuehrungsdatum = ausfuehrungsdatum;
                _zahlStelle = lannetorIsoFunction.GetCurrentZahlstelle();
                if (_zahlStelle.IbanKonto.Length == 0)
                {
                    throw new LannetorIsoException("CH006 Das Iban-Konto des Absenders in der mitgegeben ZahlStelle fehlt. @FibPain001.GetPain001ForFibuKreditor" ,null, null );
                }
                lannetorIsoFunction.CloseConnection();
                return WritePain001();
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetPain001ForFibuKreditor", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetPain001ForFibuKreditor", exception, null);
            }
        }

        /// <summary>
        /// Static salary entry point. It builds its own instance in salary mode, takes the options
        /// from eIsoParameter, and uses the records and paying account passed in instead of
        /// database data.
        /// </summary>
        public static string GetPain001ForLohn(IEnumerable<IFibPain001> listOfLohnZahlungenEnm,
            IZahlStelle ZahlStelle,
            Converter.EIsoParameter eIsoParameter)
        {

            try
            {
                // Passing null for all four connection parameters means this path does not load
                // data through the database.
                FibPain001 fibPain = new FibPain001(null, null, null, null) {CheckForLohn = true};
                fibPain.SetSalaryCd = Converter.IsSalary(eIsoParameter);
                fibPain.BatchBooking = Converter.IsBatch(eIsoParameter);
                fibPain.DetailAnzeige = Converter.WhatDetail(eIsoParameter);
                // The list is copied once, so the enumerable is walked a single time and then
                // cleaned record by record.
                var lohnZahlungen = listOfLohnZahlungenEnm.ToList();
                lohnZahlungen.ForEach(l => { Converter.ReplaceUnwalidChars(l); });

                fibPain._listOfPain = lohnZahlungen;
                if (fibPain._listOfPain.Count == 0)
                {
                    throw new LannetorIsoException(
                        "Es wurde keine Zahlungsdaten gefunden @FibPain001.GetPain001ForLohn", null, null);
                }

                // A document has a single execution date, so every record must have the same
                // Valuta as the first one.
                DateTime ausfuehrungsdatum = fibPain._listOfPain.First().Valuta;
                if (lohnZahlungen.Count(ad => ad.Valuta == ausfuehrungsdatum) != lohnZahlungen.Count())
                {
                    throw new LannetorIsoException(
                        "CH006 Alle Valuta Felder müssen die selben angaben haben. @FibPain001.GetPain001ForLohn",
                        null, lohnZahlungen.First());
                }
                fibPain._ausfuehrungsdatum = ausfuehrungsdatum;
                Converter.ReplaceUnwalidChars(ZahlStelle);
                // The cast throws InvalidCastException for any IZahlStelle that is not an
                // oZahlStelle. That exception is not caught by the LannetorIsoException handler
                // below.
                fibPain._zahlStelle = (oZahlStelle) ZahlStelle;
                // Checks for null before the Length check that follows.
                if (ZahlStelle.IbanKonto == null || fibPain._zahlStelle.IbanKonto.Length == 0)
                {
                    throw new LannetorIsoException(
                        "CH006 Die gelieferte ZahlStelle verfügt über kein IBAN Konto. @FibPain001.GetPain001ForLohn",
                        null, lohnZahlungen.First());
                }
                if (fibPain._zahlStelle.IbanKonto.Length == 0)
                {
                    throw new LannetorIsoException("CH006 Das Iban-Konto des Absenders in der mitgegeben ZahlStelle fehlt. @FibPain001.GetPain001ForLohn" ,null, lohnZahlungen.First());
                }
                return fibPain.WritePain001();
            }
            catch (LannetorIsoException exception)
            {
                // Only the location tag is added here. The inner exception keeps the detailed
                // message.
                throw new LannetorIsoException("@FibPain001.GetPain001ForLohn", exception, null);
            }
        }


        /// <summary>
        /// Object initializers run in the order they are written. GetPmtInfo therefore runs before
        /// GetXmlHeader, and the header sees the final transaction count and control sum.
        /// </summary>
        private Document GetDocument()
        {
            try
            {

                var document = new Document
                {
                    CstmrCdtTrfInitn = new CustomerCreditTransferInitiationV03CH
                    {
                        PmtInf = GetPmtInfo(),
                        GrpHdr = GetXmlHeader()
                    }

                };

                return document;

            }
            catch (LannetorIsoException exception)
            {
                throw new LannetorIsoException("@FibPain001.GetDocument", exception, null);
            }
        }

        /// <summary>
        /// Builds one payment block for all records. Each record becomes one transaction, and its
        /// type, account, agent and remittance data are chosen from its country and ZahlungsArt.
        /// </summary>
        private PaymentInstructionInformation3CH[] GetPmtInfo()
        {
            try
            {


                // Always exactly one payment block. Its header data comes from the first record.
                PaymentInstructionInformation3CH[] pmtInfo = new PaymentInstructionInformation3CH[1];
                _anzahlTransaktionen = 0;
                pmtInfo[0] = GetZahlStellenInfo(_listOfPain[0]);

                // Sized to the record count. Each loop pass fills the next slot.
                var cdtTrfTxInf = new CreditTransferTransactionInformation10CH[_listOfPain.Count];
                // For payment types Q and I, no transaction-level PmtTpInf is written.
                List<string> zahlungsArtenOhnePmtTpInf = new List<string>()
                {
                    "Q",
                    "I"
                };
                // Pattern for identifier fields. It allows letters, digits, a few punctuation
                // characters and space separators.
                const string singlChrs = "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*";
                // Pattern for name and free-text fields. It also allows common symbols and
                // accented letters.
                const string charPttrn =
                    "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";

                foreach (var fibPain001 in _listOfPain)
                {
                    // The country comes from the first two letters of the IBAN, upper-cased, for
                    // example "de89…" gives "DE". Without an IBAN the payment counts as Swiss.
                    string pmtLand = "CH";
                    if (fibPain001.Iban.Length != 0)
                    {
                        pmtLand = fibPain001.Iban.Substring(0, 2).ToUpper();
                    }
                    var cdtTrfTx = new CreditTransferTransactionInformation10CH();
                    // The instruction ID joins Source and PostenId, for example Source "K" and
                    // PostenId 42 give "K42".
                    var pmtId = new PaymentIdentification1
                    {
                        InstrId = fibPain001.Source + Convert.ToString(fibPain001.PostenId)
                    };
                    if (fibPain001.BelegNrFaktura.Trim().Length != 0)
                    {
                        // The invoice number is checked against the pattern with a 35-character
                        // limit. Spaces and slashes are then removed, so "RE 12/15" becomes
                        // "RE1215".
                        var endToEndIdTmp = Converter.ValidateValueAndPattern(fibPain001.BelegNrFaktura, singlChrs, 35);
                        var endToEndId = endToEndIdTmp.Replace(" ", "").Replace("/", "");
                        pmtId.EndToEndId = endToEndId;
                    }
                    else
                    {
                        // A blank invoice number gives the literal EndToEndId "NOTPROVIDED".
                        pmtId.EndToEndId = "NOTPROVIDED";
                    }

                    cdtTrfTx.PmtId = pmtId;

                    // Two spaces stand in for a missing reference, so Substring(0, 2) below has
                    // enough characters.
                    var refNr = string.IsNullOrEmpty(fibPain001.ReferenzNr) ? "  " : fibPain001.ReferenzNr;
                    string zahlungsArt = "";
                    // Maps the record's type to the proprietary local instrument: I, Q and B give
                    // CH03, V gives CH01, P gives CH02. Any other value leaves it empty, so no
                    // local instrument is written.
                    switch (fibPain001.ZahlungsArt)
                    {
                        case "I":
                            zahlungsArt = "CH03";
                            // For type I, a reference that does not start with "RF" is cleared on
                            // the record itself. Only RF references reach the SCOR branch further
                            // down.
                            if (refNr.Substring(0, 2) != "RF") fibPain001.ReferenzNr = string.Empty;
                            break;
                        case "Q":
                            zahlungsArt = "CH03";
                            break;
                        case "B":
                            zahlungsArt = "CH03";
                            break;
                        case "V":
                            zahlungsArt = "CH01";
                            break;
                        case "P":
                            zahlungsArt = "CH02";
                            break;
                    }
                    // A transaction-level PmtTpInf with priority NORM is written only outside
                    // salary mode, without a creditor BIC, for CH or LI, and for types other than
                    // Q and I.
                    if (!SetSalaryCd && string.IsNullOrEmpty(fibPain001.Bic))
                    {
                        if (pmtLand == "CH" || pmtLand == "LI")
                        {
                            if (!zahlungsArtenOhnePmtTpInf.Contains(fibPain001.ZahlungsArt))
                            {
                                if (fibPain001.ZahlungsArt != "I" || string.IsNullOrEmpty(fibPain001.ReferenzNr))
                                {
                                    var pmtTpInf = new PaymentTypeInformation19CH
                                    {
                                        InstrPrty = Priority2Code.NORM
                                    };
                                    cdtTrfTx.PmtTpInf = pmtTpInf;
                                    if (zahlungsArt.Length != 0)
                                    {
                                        pmtTpInf.LclInstrm = new LocalInstrument2Choice
                                        {
                                            ItemElementName = ItemChoiceType5.Prtry,
                                            Item = zahlungsArt
                                        };
                                    }
                                }   
                            }
                        }
                    }
                    // The currency code is upper-cased, and the amount is the record's Netto
                    // value.
                    var amt = new AmountType3Choice();
                    var instd = new ActiveOrHistoricCurrencyAndAmount
                    {
                        Ccy = fibPain001.Waehrungscode.ToUpper(),
                        
                        Value = fibPain001.Netto
                    };
                    amt.Item = instd;
                    cdtTrfTx.Amt = amt;
                    var creditor = GetKreditorenInfos(fibPain001);
                    cdtTrfTx.Cdtr = creditor;
                    // Swiss and Liechtenstein payments carry a creditor agent only for CH03. For
                    // the account they use the IBAN when present, otherwise a generic ID.
                    if (pmtLand == "CH" || pmtLand == "LI")
                    {
                        if (zahlungsArt == "CH03")
                        {
                            cdtTrfTx.CdtrAgt = GetCashAccount(fibPain001, pmtLand);
                        }
                        var cdtrAcct = new CashAccount16CH_Id();
                        var cdtrAcctId = new AccountIdentification4ChoiceCH();
                        if (fibPain001.Iban.Length != 0)
                        {
                                cdtrAcctId.Item = fibPain001.Iban.ToUpper();
                                
                            
                        }
                        else
                        {
                            GenericAccountIdentification1CH creditorAccountIdentification1Ch =
                                new GenericAccountIdentification1CH
                                {
                                    Id = zahlungsArt == "CH03" ? fibPain001.KontoNr : fibPain001.Teilnehmer
                                };
                            cdtrAcctId.Item = creditorAccountIdentification1Ch;
                        }
                        cdtrAcct.Id = cdtrAcctId;
                        cdtTrfTx.CdtrAcct = cdtrAcct;
                    }
                    else
                    {
                        // Payments to other countries always get a creditor agent and always use
                        // the IBAN as the account.
                        var cdtrAcct = new CashAccount16CH_Id();
                        var cdtrAcctId = new AccountIdentification4ChoiceCH();
                        cdtTrfTx.CdtrAgt = GetCashAccount(fibPain001, pmtLand);
                        cdtrAcctId.Item = fibPain001.Iban.ToUpper();
                        cdtrAcct.Id = cdtrAcctId;
                        cdtTrfTx.CdtrAcct = cdtrAcct;
                    }
                    var remittanceInformation5CH = new RemittanceInformation5CH();
                    var structured = new StructuredRemittanceInformation7();
                    var creditorReferenceInformation2 = new CreditorReferenceInformation2();
                    // CH01 sends the reference number as structured remittance with no reference
                    // type.
                    if (zahlungsArt == "CH01")
                    {
                        creditorReferenceInformation2.Ref = fibPain001.ReferenzNr;
                        structured.CdtrRefInf = creditorReferenceInformation2;
                        remittanceInformation5CH.Strd = structured;
                        // Convert.ToInt32 throws FormatException for a non-numeric BclNr. When it
                        // is 9000, the creditor name, up to 35 characters, is added as additional
                        // remittance information.
                        if (Convert.ToInt32(_zahlStelle.BclNr) == 9000 && fibPain001.KreditorName.Length != 0)
                        {
                            var addtlRmtInf = new string[1];
                            var addtlRmtInfTmp = Converter.ValidateValueAndPattern(fibPain001.KreditorName, charPttrn, 35);
                            if (addtlRmtInfTmp.Trim().Length != 0)
                            {
                                addtlRmtInf[0] = addtlRmtInfTmp;
                                structured.AddtlRmtInf = addtlRmtInf;
                            }
                        }
                        cdtTrfTx.RmtInf = remittanceInformation5CH;
                    }
                    else if (zahlungsArt == "CH03" && fibPain001.ZahlungsArt == "Q")
                    {
                        CreditorReferenceType2 creditorReferenceType2 = new CreditorReferenceType2();
                        CreditorReferenceType1Choice creditorReferenceType1Choice = new CreditorReferenceType1Choice();
                        creditorReferenceType1Choice.Item = "QRR";
                        creditorReferenceType2.CdOrPrtry = creditorReferenceType1Choice;
                        creditorReferenceInformation2.Tp = creditorReferenceType2;
                        if (!string.IsNullOrEmpty(fibPain001.ReferenzNr))
                        {
                            creditorReferenceInformation2.Ref = fibPain001.ReferenzNr;
                            structured.CdtrRefInf = creditorReferenceInformation2;
                            remittanceInformation5CH.Strd = structured;
                            cdtTrfTx.RmtInf = remittanceInformation5CH;
                        }
                    }
                    else if (zahlungsArt == "CH03" && fibPain001.ZahlungsArt == "I" &&
                             !string.IsNullOrEmpty(fibPain001.ReferenzNr))
                    {
                        CreditorReferenceType2 creditorReferenceType2 = new CreditorReferenceType2();
                        CreditorReferenceType1Choice creditorReferenceType1Choice = new CreditorReferenceType1Choice();
                        creditorReferenceType1Choice.Item = DocumentType3Code.SCOR;
                        creditorReferenceType2.CdOrPrtry = creditorReferenceType1Choice;
                        creditorReferenceInformation2.Tp = creditorReferenceType2;
                        if (!string.IsNullOrEmpty(fibPain001.ReferenzNr))
                        {
                            creditorReferenceInformation2.Ref = fibPain001.ReferenzNr.Replace(" ", "").Replace(Environment.NewLine, "");
                            structured.CdtrRefInf = creditorReferenceInformation2;
                            remittanceInformation5CH.Strd = structured;
                            cdtTrfTx.RmtInf = remittanceInformation5CH;
                        }
                    }
                    else
                    {
                        var message = lannetorIsoFunction.GetMessageString(fibPain001);
                        if (message != null && message.Replace(" ", "").Length != 0)
                        {
                            remittanceInformation5CH.Ustrd = Converter.ValidateValueAndPattern(message, charPttrn, 140);
                            cdtTrfTx.RmtInf = remittanceInformation5CH;
                        }
                    }

                    // The transaction is stored, then its amount is added and the count goes up.
                    // The count is the array index, so these three steps stay in this order.
                    cdtTrfTxInf[_anzahlTransaktionen] = cdtTrfTx;
                    _controlSumme += fibPain001.Netto;
                    _anzahlTransaktionen++;
                }
                pmtInfo[0].NbOfTxs = Convert.ToString(_anzahlTransaktionen);
                pmtInfo[0].CtrlSum = Convert.ToDecimal(_controlSumme.ToString("0.##"));
                // The payment block carries the unrounded running sum. The group header rounds it
                // to two places separately.
                pmtInfo[0].CtrlSum = _controlSumme;
                pmtInfo[0].CdtTrfTxInf = cdtTrfTxInf;


                return pmtInfo;
            }
            catch (LannetorIsoException exception)
            {
                throw new LannetorIsoException("@FibPain001.GetPmtInfo", exception, null);
            }
        }

        /// <summary>
        /// Builds a creditor agent. A BIC is used when present. Without a BIC, CH and LI use Swiss
        /// clearing system "CHBCC" with the bank clearing number. Any other country gets an agent
        /// with no identification.
        /// </summary>
        private BranchAndFinancialInstitutionIdentification4CH GetCashAccount(IFibPain001 fibPain001, string land)
        {
            try
            {
                var agent = new BranchAndFinancialInstitutionIdentification4CH();
                var financialInstitutionIdentification7Ch = new FinancialInstitutionIdentification7CH();
                var clearingSystemMemberIdentification2 = new ClearingSystemMemberIdentification2();
                var clearingSystemIdentification2Choice = new ClearingSystemIdentification2Choice();
                if (string.IsNullOrEmpty(fibPain001.Bic))
                {
                    if (land == "CH" || land == "LI")
                    {
                        clearingSystemIdentification2Choice.Item = "CHBCC";
                        clearingSystemMemberIdentification2.ClrSysId = clearingSystemIdentification2Choice;
                        var bankClearingNr = fibPain001.BankClearingNr;
                        // In salary mode a Swiss or Liechtenstein payment without BIC must have a
                        // clearing number.
                        if (CheckForLohn && string.IsNullOrEmpty(bankClearingNr))
                        {
                            throw new LannetorIsoException("@fibPain001.BankClearingNr not Valid", null, fibPain001);
                        }
                        clearingSystemMemberIdentification2.MmbId = bankClearingNr;
                        financialInstitutionIdentification7Ch.ClrSysMmbId = clearingSystemMemberIdentification2;
                    }
                }
                else
                {
                    financialInstitutionIdentification7Ch.BIC = fibPain001.Bic.ToUpper();
                }

                agent.FinInstnId = financialInstitutionIdentification7Ch;
                return agent;
            }
            catch (LannetorIsoException exception)
            {
                throw new LannetorIsoException("@FibPain001.GetCashAccount", exception, null);
            }
        }

        /// <summary>
        /// Returns null when no part is filled. With type "S" each filled part goes into its own
        /// field through ConvertToSwift; any other type builds up to two free address lines plus
        /// the country.
        /// </summary>
        private PostalAddress6CH GetAdresse(string strasse, string hausNummer, string plz, string ort, string land,
            string adresstyp)
        {
            try
            {
                int anzahlAngaben = 0;
                bool isStructured = adresstyp == "S";
                var postalAddress6Ch = new PostalAddress6CH();
                if (isStructured)
                {
                    // ChkStringLaenge decides whether a part counts. Each part that passes adds
                    // one to anzahlAngaben.
                    if (lannetorIsoFunction.ChkStringLaenge(strasse))
                    {
                        postalAddress6Ch.StrtNm = Converter.ConvertToSwift(strasse);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(hausNummer))
                    {
                        postalAddress6Ch.BldgNb = Converter.ConvertToSwift(hausNummer);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(plz))
                    {
                        postalAddress6Ch.PstCd = Converter.ConvertToSwift(plz);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(ort))
                    {
                        postalAddress6Ch.TwnNm = Converter.ConvertToSwift(ort);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(land))
                    {
                        postalAddress6Ch.Ctry = Converter.ConvertToSwift(land);
                        anzahlAngaben++;
                    }
                    return anzahlAngaben != 0 ? postalAddress6Ch : null;
                }
                // The line array grows with Array.Resize as lines are added. lineCount always
                // points one past the last filled line.
                int lineCount = 1;
                var adrLine1 = new string[lineCount];
                const string charPttrn =
                    "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
                var tmpAdr = string.Empty;
                var adr = "";
                if (lannetorIsoFunction.ChkStringLaenge(strasse))
                {
                    Array.Resize(ref adrLine1, lineCount);
                    // First line: street and house number, up to 70 characters. For type "K" it is
                    // the street alone. Example: "Bahnhofstr" and "5" give "Bahnhofstr 5".
                    adr = strasse + " " + hausNummer;
                    if (adresstyp == "K") adr = strasse;
                    if (lannetorIsoFunction.ChkStringLaenge(adr))
                    {
                        adrLine1[lineCount - 1] = Converter.ValidateValueAndPattern(adr, charPttrn, 70);
                        tmpAdr = adrLine1[lineCount - 1];
                        lineCount++;
                        anzahlAngaben++;
                    }
                }
                // Second line: postcode and town, up to 35 characters. For type "K" it is
                // hausNummer alone. Without a first line this lands in slot zero.
                adr = plz + " " + ort;
                if (adresstyp == "K") adr = hausNummer;
                if (lannetorIsoFunction.ChkStringLaenge(adr))
                {
                    Array.Resize(ref adrLine1, lineCount);
                    adrLine1[lineCount - 1] = Converter.ValidateValueAndPattern(adr, charPttrn, 35);
                    tmpAdr = tmpAdr + adrLine1[lineCount - 1];
                    anzahlAngaben++;
                }
                if (lannetorIsoFunction.ChkStringLaenge(land))
                {
                    // Country is copied as given, with no conversion.
                    postalAddress6Ch.Ctry = land;
                }
                // Address lines are attached only when at least one line holds text.
                if (tmpAdr.Length != 0)
                {
                    postalAddress6Ch.AdrLine = adrLine1;
                }
                return anzahlAngaben != 0 ? postalAddress6Ch : null;
            }
            catch (LannetorIsoException exception)
            {
                throw new LannetorIsoException("@FibPain001.GetAdresse", exception, null);
            }
        }

        /// <summary>
        /// Fills the header of the single payment block from the first record and the paying
        /// account: ID, method, salary category, batch flag, date, debtor, debtor account and
        /// debtor agent.
        /// </summary>
        private PaymentInstructionInformation3CH GetZahlStellenInfo(IFibPain001 fibPain001)
        {
            try
            {
                var paymentInstructionInformation3Ch = new PaymentInstructionInformation3CH();
                var valueAndPattern =
                    Converter.ValidateValueAndPattern(fibPain001.Source, "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*", 35);
                // The payment info ID is the checked Source, limited to 35 characters and encoded,
                // followed by the record's LaufId.
                paymentInstructionInformation3Ch.PmtInfId = Converter.EncodeStringToUTF8(valueAndPattern) + fibPain001.LaufId;
                paymentInstructionInformation3Ch.PmtMtd = PaymentMethod3Code.TRF;
                if (SetSalaryCd)
                {
                    var paymentTypeInformation19Ch = new PaymentTypeInformation19CH()
                    {
                        InstrPrty = Priority2Code.NORM,
                    };
                    var ctgyPurp = new CategoryPurpose1CH_Code();
                    ctgyPurp.Cd = "SALA";
                    paymentTypeInformation19Ch.CtgyPurp = ctgyPurp;
                    paymentInstructionInformation3Ch.PmtTpInf = paymentTypeInformation19Ch;
                }
                // The batch-booking element is always written. With a non-null DetailAnzeige it is
                // true only if DetailAnzeige is non-empty and BatchBooking is set; with a null
                // DetailAnzeige it follows BatchBooking.
                paymentInstructionInformation3Ch.BtchBookgSpecified = true;
                if (DetailAnzeige != null)
                {
                    paymentInstructionInformation3Ch.BtchBookg = DetailAnzeige.Length != 0 && BatchBooking;
                }
                else
                {
                    paymentInstructionInformation3Ch.BtchBookg = BatchBooking;
                }

                paymentInstructionInformation3Ch.ReqdExctnDt = _ausfuehrungsdatum;
                paymentInstructionInformation3Ch.Dbtr = GetDebitorInfo();
                paymentInstructionInformation3Ch.DbtrAcct = GetDebitorenDetails();
                // The first record's creditor BIC decides whether the debtor agent is given by BIC
                // or by clearing number.
                paymentInstructionInformation3Ch.DbtrAgt = GetBicInfo(fibPain001.Bic);

                return paymentInstructionInformation3Ch;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetZahlStellenInfo", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetZahlStellenInfo", exception, null);
            }
        }

        /// <summary>
        /// Uses the paying account's BIC only when both the given creditor BIC and the paying
        /// account's BIC are non-empty. Otherwise the debtor agent is the paying account's clearing
        /// number BclNr under "CHBCC".
        /// </summary>
        private BranchAndFinancialInstitutionIdentification4CH_BicOrClrId GetBicInfo(string bicOfKreditor)
        {
            try
            {
                var financialInstitutionIdentification4ChBicOrClrId =
                    new BranchAndFinancialInstitutionIdentification4CH_BicOrClrId();
                var financialInstitutionIdentification7ChBicOrClrId =
                    new FinancialInstitutionIdentification7CH_BicOrClrId();
                if (string.IsNullOrEmpty(bicOfKreditor) || string.IsNullOrEmpty(_zahlStelle.BIC))
                {
                    var clearingSystem = new ClearingSystemMemberIdentification2
                    {
                        MmbId = _zahlStelle.BclNr,
                        ClrSysId = new ClearingSystemIdentification2Choice
                        {
                            Item = "CHBCC",
                        }

                    };
                    financialInstitutionIdentification7ChBicOrClrId.ClrSysMmbId = clearingSystem;
                    financialInstitutionIdentification4ChBicOrClrId.FinInstnId =
                        financialInstitutionIdentification7ChBicOrClrId;
                }
                else
                {
                    financialInstitutionIdentification7ChBicOrClrId.BIC = _zahlStelle.BIC.ToUpper();
                    financialInstitutionIdentification4ChBicOrClrId.FinInstnId =
                        financialInstitutionIdentification7ChBicOrClrId;
                }
                return financialInstitutionIdentification4ChBicOrClrId;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetBicInfo", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetBicInfo", exception, null);
            }
        }

        /// <summary>
        /// Builds the creditor name (up to 70 characters) and a structured address. It has no
        /// handler of its own, so its exceptions are wrapped by GetPmtInfo.
        /// </summary>
        private PartyIdentification32CH_Name GetKreditorenInfos(IFibPain001 fibPain001)
        {

            var partyIdentification32ChName = new PartyIdentification32CH_Name();
            var kreditorName = fibPain001.KreditorName;
            if (CheckForLohn && string.IsNullOrEmpty(kreditorName))
            {
                throw new LannetorIsoException(" @fibPain001.getKreditorenInfos: KreditorName is Empty", null, null);
            }
            const string charPttrn =
                "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
            partyIdentification32ChName.Nm = Converter.ValidateValueAndPattern(kreditorName, charPttrn, 70);
            partyIdentification32ChName.PstlAdr = GetAdresse(fibPain001.KreditorStrasse,
                fibPain001.KreditorHausNr, fibPain001.KreditorPlz, fibPain001.KreditorOrt, fibPain001.KreditorLand, "S");

            return partyIdentification32ChName;
        }

        /// <summary>
        /// Debtor account: the upper-cased IBAN, or LastKonto as a generic ID when the IBAN is
        /// empty.
        /// </summary>
        private CashAccount16CH_IdTpCcy GetDebitorenDetails()
        {
            try
            {
                var cashAccount16ChIdTpCcy = new CashAccount16CH_IdTpCcy();
                var accountAndId = new AccountIdentification4ChoiceCH();
                if (_zahlStelle.IbanKonto.Length > 0)
                {
                    accountAndId.Item = _zahlStelle.IbanKonto.ToUpper();
                }
                else
                {
                    GenericAccountIdentification1CH accountIdentification1Ch =
                        new GenericAccountIdentification1CH
                        {
                            Id = _zahlStelle.LastKonto
                        };
                    accountAndId.Item = accountIdentification1Ch;
                }
                var cash = new CashAccountType2();
                // With a non-null DetailAnzeige, the account type is "SIA" when it is empty and
                // batch booking is off, "CWD" when it is empty and batch booking is on, and
                // otherwise DetailAnzeige itself. With a null DetailAnzeige no type is set unless
                // SetCndCd applies.
                if (DetailAnzeige != null)
                {
                    if (DetailAnzeige.Length == 0 && !BatchBooking) cash.Item = "SIA";
                    else
                        cash.Item = DetailAnzeige.Length == 0 ? "CWD" : DetailAnzeige;
                    cashAccount16ChIdTpCcy.Tp = cash;
                }
                if (SetCndCd)
                {
                    cash.Item = "CND";
                    cashAccount16ChIdTpCcy.Tp = cash;
                }
                cashAccount16ChIdTpCcy.Id = accountAndId;
                return cashAccount16ChIdTpCcy;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetDebitorenDetails", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetDebitorenDetails", exception, null);
            }
        }

        /// <summary>
        /// Debtor name from the paying account's first sender line through Converter.GetAbsender,
        /// limited to 70 characters.
        /// </summary>
        private PartyIdentification32CH GetDebitorInfo()
        {
            try
            {
                const string charPttrn =
                    "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
                var partyIdentification32Ch = new PartyIdentification32CH();
                partyIdentification32Ch.Nm = Converter.ValidateValueAndPattern(Converter.GetAbsender(_zahlStelle.Absender1), charPttrn,
                    70);
                return partyIdentification32Ch;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetDebitorInfo", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetDebitorInfo", exception, null);
            }
        }

        /// <summary>
        /// Builds the group header. It must run after GetPmtInfo, because it reads the transaction
        /// count and control sum that GetPmtInfo produced.
        /// </summary>
        private GroupHeader32CH GetXmlHeader()
        {
            try
            {
                GroupHeader32CH gHeader = new GroupHeader32CH();
                string dbName = lannetorIsoFunction.GetDatabaseName();
                // Database names longer than seven characters are replaced by the first six
                // characters of their converted form.
                if (dbName.Length > 7)
                {
                    dbName = Converter.ConvertToSwift(dbName).Substring(0, 6);
                }
                // The time is never taken earlier than the last ID's time, so IDs do not go
                // backwards when the clock is set back.
                DateTime curTime = DateTime.Now;
                if (curTime < lstNow) curTime = lstNow;
                string curId = @"LANNETOR-ISO20022-" + dbName + "-" + curTime.ToString(@"yyyyMMddHHmmss");
                // Steps forward one second at a time until the ID differs from the last one. Two
                // documents made within the same second at 10:15:30 get 101530 and 101531.
                for (int i = 0; curId == lstId; i++)
                {
                    curTime += TimeSpan.FromSeconds(1);
                    curId = @"LANNETOR-ISO20022-" + dbName + "-" + curTime.ToString(@"yyyyMMddHHmmss");
                };
                gHeader.MsgId = curId;
                // Stored in static fields, so the next header in this process, from any instance,
                // continues from here.
                lstNow = curTime;
                lstId = curId;
                // Formatting and parsing again drops the fraction of a second from the creation
                // time.
                gHeader.CreDtTm = DateTime.ParseExact(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                    "yyyy-MM-dd HH:mm:ss", null);
                gHeader.NbOfTxs = _anzahlTransaktionen.ToString(CultureInfo.InvariantCulture);
                gHeader.CtrlSumSpecified = true;
                // Rounded with decimal.Round to two places, the same as the ControlSumme property.
                gHeader.CtrlSum = decimal.Round(_controlSumme, 2);
                gHeader.InitgPty = GetInitgPty();
                return gHeader;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetXmlHeader", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetXmlHeader", exception, null);
            }
        }

        /// <summary>
        /// Initiating party: the four sender fields joined with ", ", plus fixed contact details
        /// with the executing assembly's version.
        /// </summary>
        private PartyIdentification32CH_NameAndId GetInitgPty()
        {
            try
            {
                string initPty = Converter.ConvertToSwift(_zahlStelle.Absender1) + ", " +
                                 Converter.ConvertToSwift(_zahlStelle.Absender2) + ", " +
                                 Converter.ConvertToSwift(_zahlStelle.AbsenderPlz) + ", " +
                                 Converter.ConvertToSwift(_zahlStelle.AbsenderOrt);
                var partyIdentification32ChNameAndId = new PartyIdentification32CH_NameAndId()
                {
                    Nm = (initPty.Length > 70) ? initPty.Substring(0, 69) : initPty,
                    CtctDtls = new ContactDetails2CH()
                    {
                        Nm = "Obvavo-LANNETOR-ISO20022",
                        Othr = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                    }
                };
                return partyIdentification32ChNameAndId;
            }
            catch (LannetorIsoException exception)
            {
                if (exception.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(exception.Message + Environment.NewLine + exception.Meldung +
                                              " @FibPain001.GetInitgPty", exception, null);
                }
                throw new LannetorIsoException(exception.Message + " @FibPain001.GetInitgPty", exception, null);
            }
        }
    }
}
