/*
 * Builds an ISO 20022 pain.001 credit-transfer initiation as an XML string from a list of payment
 * records and one paying office (ZahlStelle). Each of the three public entry points fills the
 * instance fields: the records, the execution date, the paying office and flags. Each then calls
 * WritePain001, which serializes the Document that GetDocument assembles. GetPmtInfo builds a
 * single PmtInf block with one CdtTrfTxInf per record and accumulates the transaction count and
 * control sum, which GetXmlHeader later copies into the group header. Debtor-side data comes from
 * _zahlStelle and creditor-side data from each record; two static fields keep message ids distinct
 * across instances in the process.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using MilaDor.Interface;
using MilaDor.pain001_009;
using MilaDor.Program;
using AccountIdentification4Choice = MilaDor.pain001_009.AccountIdentification4Choice_pain001_ch;
using AmountType4Choice = MilaDor.pain001_009.AmountType4Choice;
using ClearingSystemIdentification2Choice = MilaDor.pain001_009.ClearingSystemIdentification2Choice_pain001_ch;
using ClearingSystemMemberIdentification2 = MilaDor.pain001_009.ClearingSystemMemberIdentification2_pain001_ch;
using CreditTransferTransaction34 = MilaDor.pain001_009.CreditTransferTransaction34_pain001_ch;
using CreditorReferenceInformation2 = MilaDor.pain001_009.CreditorReferenceInformation2;
using DateAndDateTime2Choice = MilaDor.pain001_009.DateAndDateTime2Choice;
using Document = MilaDor.pain001_009.Document;
using Contact4 = MilaDor.pain001_009.Contact4_pain001_ch;
using DocumentType3Code = MilaDor.pain001_009.DocumentType3Code;
using FinancialInstitutionIdentification18 = MilaDor.pain001_009.FinancialInstitutionIdentification18_pain001_ch_4;

// ReSharper disable InconsistentNaming

namespace MilaDor.Program
{
    /// <summary>
    /// Erzeugung eines XML-Dokuments Pain001 (Version 09) für Zahlungsaufträge
    /// </summary>
    public class FibPain001_09
    {
        
        /// <summary>
        /// Records to serialize, one transaction each; the first record alone also supplies Source,
        /// LaufId and the BIC switch for the PmtInf block.
        /// </summary>
        private List<IFibPain001> _listOfPain;
        /// <summary>
        /// Requested execution date written to ReqdExctnDt; the entry points set it before
        /// WritePain001 runs.
        /// </summary>
        private DateTime _ausfuehrungsdatum;
        /// <summary>
        /// Used as the running array index in GetPmtInfo and read afterwards by GetXmlHeader, so
        /// its value is only meaningful once the PmtInf block has been built.
        /// </summary>
        private int _anzahlTransaktionen;
        /// <summary>
        /// Unrounded sum of the Netto amounts; the header and ControlSumme round it to two
        /// decimals, the PmtInf block does not.
        /// </summary>
        private decimal _controlSumme;

        private oPain001 _pain001;

        /// <summary>
        /// Last issued message id, static so that every instance in the process compares against
        /// it.
        /// </summary>
        private static string lstId;
        /// <summary>
        /// Timestamp behind lstId; GetXmlHeader never issues a time earlier than this, so ids keep
        /// moving forward even if two files fall into the same second.
        /// </summary>
        private static DateTime lstNow;
        /// <summary>
        /// object of the ZahlStelle
        /// </summary>
        public oZahlStelle _zahlStelle;

        /// <summary>
        /// Three states matter: null leaves BtchBookg equal to BatchBooking and omits the debtor
        /// account type, empty and non-empty strings select different account type codes in
        /// GetDebitorenDetails.
        /// </summary>
        public string DetailAnzeige { get; set; }

        /// <summary>
        /// Only reaches the XML through the DetailAnzeige rules in GetZahlStellenInfo and
        /// GetDebitorenDetails.
        /// </summary>
        public bool BatchBooking { get; set; }

        /// <summary>
        /// When true, a missing creditor name or bank clearing number throws instead of producing
        /// an empty element.
        /// </summary>
        public bool CheckForLohn;

        /// <summary>
        /// Data helper created in the constructor; besides loading records it supplies the database
        /// name, the message text and the string-length checks used during building.
        /// </summary>
        private LannetorIsoFunction lannetorIsoFunction;

        /// <summary>
        /// Adds the SALA category purpose to the PmtInf block and suppresses the per-transaction
        /// PmtTpInf.
        /// </summary>
        public bool SetSalaryCd { get; set; }
        /// <summary>
        /// Applied after the DetailAnzeige logic, so it overrides the debtor account type code with
        /// CND.
        /// </summary>
        public bool SetCndCd { get; set; }

        /// <summary>
        /// Kontrollsumme der Zahlungen
        /// </summary>
        public decimal ControlSumme
        {
            // Decimal.Round uses banker's rounding by default, e.g. 10.005 gives 10.00 while
            // 10.015 gives 10.02.
            get { return Decimal.Round(_controlSumme, 2); }
        }

        /// <summary>
        /// Anzahl Transaktionen der Zahlungen
        /// </summary>
        public int AnzahlTransaktionen
        {
            // Stays 0 until WritePain001 has run, and reflects the latest run on this instance.
            get { return _anzahlTransaktionen; }
        }

        public FibPain001_09(string datasource, string database, string username, string password)
        {
            // The static salary entry point passes four nulls here, yet GetDatabaseName,
            // GetMessageString and ChkStringLaenge are still called on this instance during
            // building.
            lannetorIsoFunction = new LannetorIsoFunction(datasource, database, username, password);
        }

        #region

        /// <summary>
        /// Erzeugt eine Pain001-XML-datei für ein Betrag oder nichts wenn die where bedinung nicht erfolgt ist.
        /// </summary>
        /// <returns>string</returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        public string WritePain001()
        {
            string strRueckgabe;
            try
            {
                var objSerializer = new XmlSerializer(typeof(Document));
                // Reset so that a second call on the same instance does not add to the previous
                // run's totals.
                _anzahlTransaktionen = 0;
                _controlSumme = 0;
                using (var ms = new MemoryStream())
                {
                    // Passing false suppresses the byte order mark, so the stream holds only the
                    // XML text.
                    var encoding = new UTF8Encoding(false);
                    // The custom writer wraps the stream and XmlWriter.Create layers the indent
                    // and omitted-declaration settings on top of it.
                    var writer = new NoTypeAttributeXmlWriter(ms, encoding) { Formatting = Formatting.Indented };
                    var xmlWriterSettings = new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true, Encoding = encoding };
                    // Disposing this writer flushes everything into ms; reading ms.ToArray before
                    // this block ends could yield truncated XML.
                    using (var xmlWriter = XmlWriter.Create(writer, xmlWriterSettings))
                    {
                        // GetDocument builds the whole object graph here, so any build error
                        // surfaces from this call.
                        objSerializer.Serialize(xmlWriter, GetDocument());
                    }
                    // Decoding with UTF-8 matches the encoding written above, and with no byte
                    // order mark nothing precedes the root element.
                    strRueckgabe = Encoding.UTF8.GetString(ms.ToArray());
                    // The serializer's namespace declarations are removed from the text and the
                    // root attributes rewritten afterwards, so the returned string is not exactly
                    // what the serializer produced.
                    strRueckgabe = XmlUtils.RemoveAllXmlNamespace(strRueckgabe);
                    strRueckgabe = XmlUtils.AdjustRootAttributes(strRueckgabe);
                }
            }
            // ReSharper disable CatchAllClause
            catch (LannetorIsoException e)
            {
                // Only the project exception type is wrapped; any other exception passes out
                // unchanged.
                throw new LannetorIsoException("@FibPain001_09.WritePain001", e,_pain001);
            }
            // ReSharper restore CatchAllClause
            return strRueckgabe;
        }
        #endregion

        #region Ausserhalb
        /// <summary>
        /// Start Funktion PAIN für .Net Programme
        /// </summary>
        /// <param name="rueckzahlungId">Die Id der Rückzahlung</param>
        /// <returns>string Pain001</returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        public string GetPain001ForDebitor(int rueckzahlungId)
        {
            try
            {
                // Loads the payments for one repayment id and keeps them in _listOfPain for
                // GetPmtInfo.
                _listOfPain = lannetorIsoFunction.GetFibPain001(rueckzahlungId);
                if (_listOfPain.Count != 0)
                {
                    // The execution date comes from the first record's Valuta; unlike the salary
                    // path, the other records' dates are not compared.
                    _ausfuehrungsdatum = _listOfPain[0].Valuta;
                    // The paying office is fetched from the same helper before its connection is
                    // closed below.
                    _zahlStelle = lannetorIsoFunction.GetCurrentZahlstelle();
                    // An empty sender IBAN aborts with the CH006 message; the check reads Length,
                    // so it expects a non-null string.
                    if (_zahlStelle.IbanKonto.Length == 0)
                    {
                        throw new LannetorIsoException("CH006 Das Iban-Konto des Absenders in der mitgegeben ZahlStelle fehlt. @FibPain001_09.GetPain001ForDebitor", null, null);
                    }
                    // The connection is closed before serialization, although WritePain001 still
                    // calls GetMessageString and GetDatabaseName on this helper.
                    lannetorIsoFunction.CloseConnection();
                    return WritePain001();
                }
                // Reached only when the selection returned no rows; this throw, like the one
                // above, is caught by the handler below and wrapped again.
                throw new LannetorIsoException(String.Format("Die Selektion mit der RückzahlungsId {0} hat keine Daten zurückgeliefert", rueckzahlungId) + " @FibPain001.GetPain001ForDebitor", null, null);
            }
            catch (LannetorIsoException e)
            {
                // The inner Message and Meldung are joined with a line break and a location marker
                // is appended, e.g. "X" and "Y" become "X", newline, "Y
                // @FibPain001_09.GetPain001ForDebitor".
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetPain001ForDebitor", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetPain001ForDebitor", e, null);
            }
        }

        /// <summary>
        /// Get Pain001 for KreditorPayment
        ///  all logic should be in the database - not in that code
        /// </summary>
        /// <param name="buchhaltungId">the Id of the KreditorPosten</param>
        /// <param name="fibserieId">the Id of the KreditorSerie</param>
        /// <param name="ausfuehrungsdatum"> The Date of Processing</param>
        /// <returns>string Pain001</returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        public string GetPain001ForFibuKreditor(int buchhaltungId, int fibserieId, DateTime ausfuehrungsdatum, int ZahlStelle)
        {
            // The calling thread switches to the invariant culture and keeps it after this method
            // returns, which affects number and date formatting for later code on that thread too.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture;
            try
            {
                // Selects the payments by series, posting and paying-office id.
                _listOfPain = lannetorIsoFunction.GetFibPain001(fibserieId, buchhaltungId, ZahlStelle);

                if (_listOfPain.Count != 0)
                {
                    // Here the execution date is taken from the caller instead of from the
                    // records.
                    _ausfuehrungsdatum = ausfuehrungsdatum;
                    _zahlStelle = lannetorIsoFunction.GetCurrentZahlstelle();
                    if (_zahlStelle.IbanKonto.Length == 0)
                    {
                        throw new LannetorIsoException("CH006 Das Iban-Konto des Absenders in der mitgegeben ZahlStelle fehlt. @FibPain001_09.GetPain001ForFibuKreditor", null, null);
                    }
                    lannetorIsoFunction.CloseConnection();
                    return WritePain001();
                }
                throw new LannetorIsoException("Es wurde keine Zahlungsdaten gefunden @FibPain001_09.GetPain001ForFibuKreditor", null,null);
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetPain001ForFibuKreditor", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetPain001ForFibuKreditor", e, null);
            }
        }

        /// <summary>
        /// Get Pain001 for Lohnzahlungen
        /// </summary>
        /// <param name="listOfLohnZahlungenEnm">All Lohnzahlungen</param>
        /// <param name="ZahlStelle">The ZahlStelle info</param>
        /// <param name="eIsoParameter">which message we send</param>
        public static string GetPain001ForLohn(IEnumerable<IFibPain001> listOfLohnZahlungenEnm, IZahlStelle ZahlStelle, Converter.EIsoParameter eIsoParameter)
        {
            try
            {
                // A fresh instance with no connection settings, with strict checks on creditor
                // name and clearing number turned on.
                var fibPain = new FibPain001_09(null, null, null, null) { CheckForLohn = true };  

                // The salary, batch and detail flags are all derived from the single message-type
                // parameter.
                fibPain.SetSalaryCd = Converter.IsSalary(eIsoParameter);
                fibPain.BatchBooking = Converter.IsBatch(eIsoParameter);
                fibPain.DetailAnzeige = Converter.WhatDetail(eIsoParameter);

                // Materializes the sequence once so that it is enumerated a single time and can be
                // counted and indexed.
                var listOfLohnZahlungen = listOfLohnZahlungenEnm.ToList();
                // Each record passes through ReplaceUnwalidChars before any value is copied into
                // the XML objects.
                listOfLohnZahlungen.ForEach(l => Converter.ReplaceUnwalidChars(l));
                fibPain._listOfPain = listOfLohnZahlungen;
                if (fibPain._listOfPain.Count == 0)
                {
                    throw new LannetorIsoException("Es wurde keine Zahlungsdaten gefunden @FibPain001_09.GetPain001ForLohn", null,null);
                }
                var ausfuehrungsdatum = fibPain._listOfPain.First().Valuta;
                // Every record must share the first record's Valuta because the single PmtInf
                // block has one ReqdExctnDt, e.g. three records with dates A, A, B give a count of
                // 2 against 3 and throw.
                if (listOfLohnZahlungen.Count(ad => ad.Valuta == ausfuehrungsdatum) != listOfLohnZahlungen.Count())
                {
                    throw new LannetorIsoException("CH006 Alle Valuta Felder müssen die selben angaben haben. @FibPain001_09.GetPain001ForLohn", null, fibPain._listOfPain.First());
                }
                fibPain._ausfuehrungsdatum = ausfuehrungsdatum;
                Converter.ReplaceUnwalidChars(ZahlStelle);
                // A direct cast, so an IZahlStelle that is not an oZahlStelle throws
                // InvalidCastException, which the handler below does not catch.
                fibPain._zahlStelle = (oZahlStelle)ZahlStelle;
                // Checks for null before the Length test, so a missing IBAN yields the CH006
                // message rather than a NullReferenceException.
                if (ZahlStelle.IbanKonto == null || fibPain._zahlStelle.IbanKonto.Length == 0)
                {
                    throw new LannetorIsoException("CH006 Die gelieferte ZahlStelle verfügt über kein IBAN Konto. @FibPain001_09.GetPain001ForLohn", null, fibPain._listOfPain.First());
                }
                if (fibPain._zahlStelle.IbanKonto.Length == 0)
                {
                    throw new LannetorIsoException("CH006 Das Iban-Konto des Absenders in der mitgegeben ZahlStelle fehlt. @FibPain001_09.GetPain001ForLohn", null, fibPain._listOfPain.First());
                }
                return fibPain.WritePain001();
            }
            catch (LannetorIsoException e)
            {
                // Unlike the other entry points, this wrapper does not copy the inner Message or
                // Meldung into its own text.
                throw new LannetorIsoException("@FibPain001_09.GetPain001ForLohn", e, null);
            }
        }
        #endregion

        #region private
        private Document GetDocument()
        {
            try
            {
                // The initializer assigns PmtInf before GrpHdr, so GetPmtInfo has already filled
                // the count and sum by the time GetXmlHeader reads them; reversing the two would
                // produce a header with 0 transactions and a zero control sum.
                var doc = new Document
                {
                    CstmrCdtTrfInitn = new CustomerCreditTransferInitiationV09_pain001_ch
                    {
                        PmtInf = GetPmtInfo(),
                        GrpHdr = GetXmlHeader()
                    }
                };
                return doc;
            }
            catch (LannetorIsoException e)
            {
                throw new LannetorIsoException("@FibPain001_09.GetDocument", e, null);
            }
        }

        /// <summary>
        /// Erstellt das Objekt für den PmtInf-Abschnitt des PAIN Files
        /// </summary>
        /// <returns>Objekt für den PmtInf-Abschnitt</returns>
        private PaymentInstruction30_pain001_ch[] GetPmtInfo()
        {
            try
            {
                // The file always carries exactly one payment information block.
                var pmtInf = new PaymentInstruction30_pain001_ch[1];
                // Reset because it serves as the write index into cdtTrfTxInf.
                _anzahlTransaktionen = 0;
                // The block-level data (PmtInfId, debtor agent switch) comes from the first record
                // only.
                pmtInf[0] = GetZahlStellenInfo(_listOfPain[0]);
                // Sized to the record count and filled in order, so each record takes exactly one
                // slot.
                var cdtTrfTxInf = new CreditTransferTransaction34[_listOfPain.Count];
                // QR and ISR payments never get a per-transaction PmtTpInf.
                var zahlungsArtenOhnePmtTpInf = new List<string>() { "Q", "I" };
                foreach (var fibPain001 in _listOfPain)
                {
                    // The country comes from the IBAN's first two letters, uppercased, and
                    // defaults to CH when the IBAN is empty, e.g. "de89..." gives "DE".
                    var land = "CH";
                    if (fibPain001.Iban.Length != 0)
                    {
                        land = fibPain001.Iban.Substring(0, 2).ToUpper();
                    }
                    var cdtTrfTxInfSingle = new CreditTransferTransaction34();
                    // InstrId is Source followed by PostenId, e.g. Source "FIB" and PostenId 42
                    // give "FIB42".
                    var pmtId = new PaymentIdentification6_pain001_ch
                    {
                        InstrId = fibPain001.Source + Convert.ToString(fibPain001.PostenId)
                    };
                    // Allowed characters for the end-to-end id: letters, digits, a few punctuation
                    // marks and spaces.
                    var validAddrRegex = "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*";
                    if (fibPain001.BelegNrFaktura.Trim().Length != 0)
                    {
                        // The invoice number is checked against the pattern and limited to 35
                        // characters, then spaces and slashes are removed, e.g. "RE 12/17" becomes
                        // "RE1217".
                        var endToEndId = Converter.ValidateValueAndPattern(fibPain001.BelegNrFaktura, validAddrRegex, 35).Replace(" ", "").Replace("/", "");
                        pmtId.EndToEndId = endToEndId;
                    }
                    else
                    {
                        // A blank invoice number yields the literal NOTPROVIDED.
                        pmtId.EndToEndId = "NOTPROVIDED";
                    }
                    cdtTrfTxInfSingle.PmtId = pmtId;
                    // Two spaces stand in for a missing reference so that Substring(0, 2) below
                    // has two characters to read.
                    var refNr = string.IsNullOrEmpty(fibPain001.ReferenzNr) ? "  " : fibPain001.ReferenzNr;

                    var lclInstrm = "";
                    // Only I (ISR) and Q (QR) set the local instrument CH03; every other payment
                    // type leaves it empty.
                    switch (fibPain001.ZahlungsArt)
                    {
                        case "I" : //ESR
                            lclInstrm = "CH03";
                            // For ISR payments only a reference starting with RF is kept; any
                            // other reference is cleared on the record itself, which sends the
                            // payment to the unstructured-message branch further down.
                            if (refNr.Substring(0, 2) != "RF")
                            {
                                fibPain001.ReferenzNr = String.Empty;
                            }
                            break;
                        case "Q" : // QR
                            lclInstrm = "CH03";
                            break;
                    }

                    // The type information is written only when no salary code is set, the record
                    // has no BIC, the country is CH or LI and the payment type is not Q or I.
                    if (!(SetSalaryCd || (!string.IsNullOrEmpty(fibPain001.Bic))))
                    {
                        if (land == "CH" || land == "LI")
                        {
                            if (!zahlungsArtenOhnePmtTpInf.Contains(fibPain001.ZahlungsArt))
                            {
                                if (fibPain001.ZahlungsArt != "I" || string.IsNullOrEmpty(fibPain001.ReferenzNr))
                                { 
                                    // Normal priority is the only priority this code writes.
                                    var pmtTpInf = new PaymentTypeInformation26_pain001_ch{ InstrPrty = Priority2Code.NORM };
                                    cdtTrfTxInfSingle.PmtTpInf = pmtTpInf;

                                    var lclInstrmInfo = new LocalInstrument2Choice{ItemElementName = ItemChoiceType5.Prtry, Item = lclInstrm };

                                    // LclInstrm is attached only when a local instrument code was
                                    // chosen above.
                                    if (lclInstrm.Length != 0)
                                    {
                                        pmtTpInf.LclInstrm = lclInstrmInfo;
                                    }
                                }
                            }
                        }
                    }
                    var amt = new AmountType4Choice();
                    // The currency code is uppercased and the amount is taken as Netto without
                    // rounding.
                    var instdAmt = new ActiveOrHistoricCurrencyAndAmount
                    {
                        Ccy = fibPain001.Waehrungscode.ToUpper(),
                        Value = fibPain001.Netto
                    };
                    amt.Item = instdAmt;
                    cdtTrfTxInfSingle.Amt = amt;

                    var cdtr = GetKreditorenInfos(fibPain001);
                    cdtTrfTxInfSingle.Cdtr = cdtr;

                    // For CH and LI, the creditor agent is written only for CH03 payments; other
                    // domestic payments identify the creditor by IBAN alone.
                    if (land == "CH" || land == "LI")
                    {
                        if (lclInstrm == "CH03")
                        {
                            cdtTrfTxInfSingle.CdtrAgt = GetCashAccount(fibPain001, land);
                        }
                        var creditAccIdentification = new CashAccount38_pain001_ch_4();
                        var accIdentification4Choice = new AccountIdentification4Choice { Item = fibPain001.Iban.ToUpper() };
                        creditAccIdentification.Id = accIdentification4Choice;
                        cdtTrfTxInfSingle.CdtrAcct = creditAccIdentification;
                    }
                    else
                    {
                        // Foreign payments always get a creditor agent; without a BIC,
                        // GetCashAccount returns an agent whose institution id is empty, because
                        // the clearing branch there is limited to CH and LI.
                        var creditAccIdentification = new CashAccount38_pain001_ch_4();
                        var accIdentification4Choice = new AccountIdentification4Choice();
                        cdtTrfTxInfSingle.CdtrAgt = GetCashAccount(fibPain001, land);
                        accIdentification4Choice.Item = fibPain001.Iban.ToUpper();
                        creditAccIdentification.Id = accIdentification4Choice;
                        cdtTrfTxInfSingle.CdtrAcct = creditAccIdentification;
                    }

                    var rmtInf = new RemittanceInformation16_pain001_ch();
                    var rmt = new StructuredRemittanceInformation16_pain001_ch();
                    var cdtrRefInf = new CreditorReferenceInformation2();
                    // This wider set, including accented letters, is used for free-text remittance
                    // information.
                    validAddrRegex = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
                    // A QR payment gets a QRR-typed reference, and RmtInf only if a reference
                    // exists; a QR payment without a reference carries no remittance information
                    // at all.
                    if (lclInstrm == "CH03" && fibPain001.ZahlungsArt == "Q") //CH 03 QR IBAN-Zahlung 3-stufig 
                    {
                        var cdTyp = new CreditorReferenceType2();
                        var cdOrPrtry = new CreditorReferenceType1Choice{ Item = "QRR" };
                        cdTyp.CdOrPrtry = cdOrPrtry;
                        cdtrRefInf.Tp = cdTyp;
                        if (!string.IsNullOrEmpty(fibPain001.ReferenzNr))
                        {
                            cdtrRefInf.Ref = fibPain001.ReferenzNr;
                            rmt.CdtrRefInf = cdtrRefInf;
                            rmtInf.Strd= new StructuredRemittanceInformation16[] { rmt };
                            cdtTrfTxInfSingle.RmtInf = rmtInf;
                        }
                    }
                    else if (lclInstrm == "CH03" && fibPain001.ZahlungsArt == "I" && !string.IsNullOrEmpty(fibPain001.ReferenzNr))
                    {
                        //ISR - 1  Strd (structured)
                        var cdTyp = new CreditorReferenceType2();
                        // An ISR payment with an RF reference is written as an SCOR creditor
                        // reference.
                        var cdOrPrtry = new CreditorReferenceType1Choice { Item = DocumentType3Code.SCOR };
                        cdTyp.CdOrPrtry = cdOrPrtry;
                        cdtrRefInf.Tp = cdTyp;
                        if (!string.IsNullOrEmpty(fibPain001.ReferenzNr))
                        {
                            // Spaces and line breaks are removed, e.g. "RF18 5390 0754" becomes
                            // "RF1853900754".
                            cdtrRefInf.Ref = fibPain001.ReferenzNr.Replace(" ", "").Replace(Environment.NewLine, "");
                            rmt.CdtrRefInf = cdtrRefInf;
                            rmtInf.Strd = new StructuredRemittanceInformation16[] { rmt };
                            cdtTrfTxInfSingle.RmtInf = rmtInf;
                        }
                    }
                    else
                    {
                        // All other payments use the helper's message text as unstructured
                        // remittance, limited to 140 characters; a null or all-space message
                        // leaves RmtInf out.
                        var message = lannetorIsoFunction.GetMessageString(fibPain001);
                        if (message != null && message.Replace(" ", "").Length != 0)
                        {
                            //Unstructured
                            rmtInf.Ustrd = new[] { Converter.ValidateValueAndPattern(message, validAddrRegex, 140) };
                            cdtTrfTxInfSingle.RmtInf = rmtInf;
                        }
                    }

                    // The running count is the slot index, so the array is filled in record order.
                    cdtTrfTxInf[_anzahlTransaktionen] = cdtTrfTxInfSingle;
                    _controlSumme = _controlSumme + fibPain001.Netto;
                    _anzahlTransaktionen++;
                }
                // NbOfTxs matches the header's count because both come from the same counter,
                // whereas the block's CtrlSum ends up as the unrounded sum and the header's is
                // rounded.
                pmtInf[0].NbOfTxs = Convert.ToString(_anzahlTransaktionen);
                pmtInf[0].CtrlSum = Convert.ToDecimal(_controlSumme.ToString("0.##"));
                pmtInf[0].CtrlSum = _controlSumme;

                pmtInf[0].CdtTrfTxInf = cdtTrfTxInf;
                return pmtInf;
            }
            catch (LannetorIsoException e)
            {
                throw new LannetorIsoException("@FibPain001.GetPmtInfo", e, null);
            }
        }

        /// <summary>
        /// get the creditor agent (BIC or bank clearing number)
        /// </summary>
        /// <param name="fibPain001">FibPain001</param>
        /// <param name="land">Landcode</param>
        /// <returns>BranchAndFinancialInstitutionIdentification6</returns>
        private BranchAndFinancialInstitutionIdentification6_pain001_ch_4 GetCashAccount(IFibPain001 fibPain001, string land)
        {
            try
            {
                // Builds the creditor agent from the record's BIC or, for CH and LI, from its bank
                // clearing number.
                var cashAccount = new BranchAndFinancialInstitutionIdentification6_pain001_ch_4();
                var finanIdent = new FinancialInstitutionIdentification18();
                var clearingSysMemberId = new ClearingSystemMemberIdentification2();
                var clearingSysId = new ClearingSystemIdentification2Choice();
                
                // Without a BIC, CH and LI use the CHBCC clearing system with the bank clearing
                // number; for other countries FinInstnId stays empty.
                if (string.IsNullOrEmpty(fibPain001.Bic))
                {
                    if(land == "CH" || land == "LI")
                    { //CH 03 QR IBAN-Zahlung 2-stufig BK lastZahlart Q
                        clearingSysId.Item = "CHBCC";
                        clearingSysMemberId.ClrSysId = clearingSysId;
                        var bankClearingNr = fibPain001.BankClearingNr;
                        // In salary mode a missing clearing number aborts the whole file.
                        if (CheckForLohn && string.IsNullOrEmpty(bankClearingNr))
                        {
                            throw new LannetorIsoException("@fibPain001_09.BankClearingNr not Valid",null ,fibPain001);
                        }
                        clearingSysMemberId.MmbId = bankClearingNr;
                        finanIdent.ClrSysMmbId = clearingSysMemberId;
                    }
                }
                else
                {
                    // When a BIC is present it is used uppercased, and the clearing number is
                    // ignored.
                    finanIdent.BICFI = fibPain001.Bic.ToUpper();
                }
                cashAccount.FinInstnId = finanIdent;
                return cashAccount;
            }
            catch (LannetorIsoException e)
            {
                throw new LannetorIsoException("@FibPain001_09.GetCashAccount", e, null);
            }
        }

        /// <summary>
        /// Get Object for the adress
        /// </summary>
        /// <returns>PostalAddress24 or null if no part of the address is set</returns>
        private PostalAddress24_pain001_ch_3 GetAdresse(string strasse, string hausNummer, string plz, string ort, string land, string adresstyp)
        {
            try
            {
                // Counts the parts actually written; a count of zero returns null so that no empty
                // PstlAdr element is produced.
                var anzahlAngaben = 0;
                // Type S builds a structured address; any other type builds address lines, and
                // type K rearranges which fields go on which line.
                var isStructured = adresstyp == "S";
                var adresse = new PostalAddress24_pain001_ch_3();
                if (isStructured)
                {
                    // Each part is written only if ChkStringLaenge accepts it, and is passed
                    // through ConvertToSwift before use.
                    if (lannetorIsoFunction.ChkStringLaenge(strasse))
                    {
                        adresse.StrtNm = Converter.ConvertToSwift(strasse);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(hausNummer))
                    {
                        adresse.BldgNb = Converter.ConvertToSwift(hausNummer);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(plz))
                    {
                        adresse.PstCd = Converter.ConvertToSwift(plz);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(ort))
                    {
                        adresse.TwnNm = Converter.ConvertToSwift(ort);
                        anzahlAngaben++;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(land))
                    {
                        adresse.Ctry = Converter.ConvertToSwift(land);
                        anzahlAngaben++;
                    }
                    return anzahlAngaben == 0 ? null : adresse;
                }
                // The unstructured form builds at most two address lines, growing the array one
                // slot at a time.
                var adrLineOccurence = 1;
                var adrLine = new string[adrLineOccurence];
                var validAddrRegex = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
                var adrLines = string.Empty;
                var buffer = "";
                if (lannetorIsoFunction.ChkStringLaenge(strasse))
                {
                    Array.Resize(ref adrLine, adrLineOccurence);
                    // Line one is street plus house number, or the street alone for type K.
                    buffer = strasse + " " + hausNummer;
                    if (adresstyp == "K")
                    {
                        buffer = strasse;
                    }
                    if (lannetorIsoFunction.ChkStringLaenge(buffer))
                    {
                        // Line one is checked against the pattern and limited to 70 characters.
                        adrLine[adrLineOccurence - 1] = Converter.ValidateValueAndPattern(buffer, validAddrRegex, 70);
                        adrLines = adrLine[adrLineOccurence - 1];
                        adrLineOccurence++;
                        anzahlAngaben++;
                    }
                }
                // Line two is postal code and town, e.g. "8000" and "Zürich" give "8000 Zürich",
                // or only the house number for type K.
                buffer = plz + " " + ort;
                if (adresstyp == "K")
                {
                    buffer = hausNummer;
                }
                if (lannetorIsoFunction.ChkStringLaenge(buffer))
                {
                    // Without an accepted street the index is still 1, so this line lands in slot
                    // 0 and the array holds a single line.
                    Array.Resize(ref adrLine, adrLineOccurence);
                    // Line two is limited to 35 characters.
                    adrLine[adrLineOccurence - 1] = Converter.ValidateValueAndPattern(buffer, validAddrRegex, 35);
                    adrLines = adrLines + adrLine[adrLineOccurence - 1];
                    anzahlAngaben++;
                }
                if (lannetorIsoFunction.ChkStringLaenge(land))
                {
                    // The country is copied unconverted and does not count as a part, so an
                    // address that has only a country returns null.
                    adresse.Ctry = land;
                }
                // Address lines are attached only when at least one line produced text.
                if (adrLines.Length != 0)
                {
                    adresse.AdrLine = adrLine;
                }
                return anzahlAngaben == 0 ? null : adresse;
            }
            catch (LannetorIsoException e)
            {
                throw new LannetorIsoException("@FibPain001.GetAdresse", e, null);
            }
        }

        /// <summary>
        /// Erstellt das Objekt für einen ZahlungsInfo-Abschnitt des PAIN-XML
        /// </summary>
        /// <returns>Objekt für einen ZahlungsInfo-Abschnitt</returns>
        private PaymentInstruction30_pain001_ch GetZahlStellenInfo(IFibPain001 fibPain001)
        {
            try
            {
                var pmtInf = new PaymentInstruction30_pain001_ch();
                // PmtInfId is the sanitized Source, limited to 35 characters, followed by LaufId,
                // e.g. "FIB" and 7 give "FIB7".
                var prefix = Converter.ValidateValueAndPattern(fibPain001.Source, "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*", 35);
                prefix = Converter.EncodeStringToUTF8(prefix);
                pmtInf.PmtInfId = prefix + Convert.ToString(fibPain001.LaufId);
                pmtInf.PmtMtd = PaymentMethod3Code.TRF;

                // For salary files the category purpose SALA is set once for the whole block.
                if (SetSalaryCd)
                {
                    var pmtTpInf = new PaymentTypeInformation26_pain001_ch();
                    pmtTpInf.InstrPrty = Priority2Code.NORM;
                    var ctgyPurp = new CategoryPurpose1Choice_pain001_ch();
                    ctgyPurp.Item = "SALA";
                    pmtTpInf.CtgyPurp = ctgyPurp;
                    pmtInf.PmtTpInf = pmtTpInf;
                }

                //batchbooking ist optional 
                pmtInf.BtchBookgSpecified = true;
                //2 Werte nur [true|false] und DetailAnzeige='CRDT' oder DetailAnzeige='DBIT' oder DetailAnzeige="TRXD"

               //if no DetailAnzeige is set we take the batchBooking status - else batchBooking only applies together with a DetailAnzeige
                if (DetailAnzeige != null)
                {
                    pmtInf.BtchBookg = DetailAnzeige.Length != 0 && BatchBooking;
                }
                else
                {
                    pmtInf.BtchBookg = BatchBooking;
                }

                // All transactions share this single execution date.
                var reqdExctnDt = new DateAndDateTime2Choice {Item = _ausfuehrungsdatum};
                pmtInf.ReqdExctnDt = reqdExctnDt;
                pmtInf.Dbtr = GetDebitorInfo();
                pmtInf.DbtrAcct = GetDebitorenDetails();
                // The record's BIC only decides between BIC and clearing-number form; the value
                // written comes from the paying office.
                pmtInf.DbtrAgt = GetBicInfo(fibPain001.Bic);
                return pmtInf;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetZahlStellenInfo", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetZahlStellenInfo", e, null);
            }
        }

        /// <summary>
        /// Ermittelung der BIC-Information
        /// </summary>
        /// <returns>BIC-Information</returns>
        private BranchAndFinancialInstitutionIdentification6_pain001_ch_2 GetBicInfo(string bicOfKreditor)
        {
            try
            {
                var bicInfo = new BranchAndFinancialInstitutionIdentification6_pain001_ch_2();
                var finInstnId = new FinancialInstitutionIdentification18_pain001_ch_2();
                // If either the first record's BIC or the paying office's BIC is missing, the
                // debtor agent is given as CHBCC with the office's bank clearing number.
                if (string.IsNullOrEmpty(bicOfKreditor) || string.IsNullOrEmpty(_zahlStelle.BIC))
                {
                    var csmi = new ClearingSystemMemberIdentification2{ MmbId = _zahlStelle.BclNr, ClrSysId = new ClearingSystemIdentification2Choice { Item = "CHBCC" } };
                    finInstnId.ClrSysMmbId = csmi;
                    bicInfo.FinInstnId = finInstnId;
                }
                else
                {
                    finInstnId.BICFI = _zahlStelle.BIC.ToUpper();
                    bicInfo.FinInstnId = finInstnId;
                }

                return bicInfo;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetBicInfo", e, null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetBicInfo", e, null);
            }
        }

        /// <summary>
        /// Ermittelt die Daten des Kreditoren einer Zahlung
        /// </summary>
        /// <returns>Kreditoren-Informationen</returns>
        private PartyIdentification135_pain001_ch_4 GetKreditorenInfos(IFibPain001 fibPain001)
        {
            var cdtr = new PartyIdentification135_pain001_ch_4();
            var kreditorName = fibPain001.KreditorName;
            // In salary mode a missing creditor name aborts the file; otherwise an empty name goes
            // on to validation.
            if (CheckForLohn && string.IsNullOrEmpty(kreditorName))
            {
                throw new LannetorIsoException(" @fibPain001.getKreditorenInfos: KreditorName is Empty",null,null); 
            }
            const string validAddrRegex = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
            // The creditor name is checked against the free-text pattern and limited to 70
            // characters.
            cdtr.Nm = Converter.ValidateValueAndPattern(kreditorName, validAddrRegex, 70);
            // Creditor addresses are always requested in structured form (S).
            cdtr.PstlAdr = GetAdresse(fibPain001.KreditorStrasse, fibPain001.KreditorHausNr, fibPain001.KreditorPlz, fibPain001.KreditorOrt, fibPain001.KreditorLand, "S");
            
            return cdtr;
        }

        /// <summary>
        /// Get Debitor Details of the SenderInfo
        /// </summary>
        /// <returns>Data for the Sender</returns>
        private CashAccount38_pain001_ch_2 GetDebitorenDetails()
        {
            try
            {
                var dbtrAcct = new CashAccount38_pain001_ch_2();
                AccountIdentification4Choice dbtrAcctId = null;
                // Uses the sender IBAN uppercased when present, otherwise a generic account id
                // from LastKonto; the Length test expects a non-null IBAN.
                if (_zahlStelle.IbanKonto.Length > 0)
                {
                    dbtrAcctId = new AccountIdentification4Choice {Item = _zahlStelle.IbanKonto.ToUpper()};

                }
                else //kEINE iBAN
                {
                    dbtrAcctId = new AccountIdentification4Choice
                    {
                        Item = new GenericAccountIdentification1_pain001_ch{Id = _zahlStelle.LastKonto}
                    };
                }
                var cashAccountType2 = new CashAccountType2Choice();
                // With DetailAnzeige null no type is written unless SetCndCd is set; an empty
                // value without batch booking gives SIA, an empty value with batch booking gives
                // proprietary CWD, and any other value is written as proprietary itself.
                if (DetailAnzeige != null)
                {
                    if (DetailAnzeige.Length == 0 && !BatchBooking)
                    {
                        cashAccountType2.Item = "SIA";
                    }
                    else
                    {
                        cashAccountType2.ItemElementName = ItemChoiceType9.Prtry;
                        cashAccountType2.Item = (DetailAnzeige.Length == 0) ? "CWD" : DetailAnzeige;
                    }
                    dbtrAcct.Tp = cashAccountType2;
                }
                if (SetCndCd)
                {
                    // Only the code is replaced; the element name chosen above, if any, is kept.
                    cashAccountType2.Item = "CND";
                    dbtrAcct.Tp = cashAccountType2;
                }

                if (dbtrAcctId != null) dbtrAcct.Id = dbtrAcctId;
                return dbtrAcct;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetDebitorenDetails", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetDebitorenDetails", e, null);
            }
        }

        /// <summary>
        /// Erstellt die Absender-Informationen
        /// </summary>
        /// <returns>Objekt für die Absender-Informationen</returns>
        private PartyIdentification135_pain001_ch_2 GetDebitorInfo()
        {
            try
            {
                const string validAddrRegex = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";
                // The debtor name comes from the office's first sender line via GetAbsender,
                // checked and limited to 70 characters.
                return new PartyIdentification135_pain001_ch_2 { Nm = Converter.ValidateValueAndPattern(Converter.GetAbsender(_zahlStelle.Absender1), validAddrRegex, 70) };
            }
            catch (LannetorIsoException e)
            {
                
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetDebitorInfo", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetDebitorInfo", e, null);
            }
        }
        /// <summary>
        /// Erstellt das Objekt für den XML-Kopf der XML-Datei
        /// </summary>
        /// <returns>Objekt für den XML-Kopf</returns>
        private GroupHeader85_pain001_ch GetXmlHeader()
        {
            try
            {
                var grpHdr = new GroupHeader85_pain001_ch();

                var dbName = lannetorIsoFunction.GetDatabaseName();
                // Names longer than seven characters are converted and cut to six, e.g. an
                // eight-character name keeps its first six, while a seven-character name stays
                // unconverted at seven.
                if (dbName.Length > 7)
                {
                    dbName = Converter.ConvertToSwift(dbName).Substring(0, 6);
                }

                var now = DateTime.Now;
                // The clock is not allowed to go back behind the last issued timestamp, so ids
                // keep rising after a clock change.
                if (now < lstNow)
                {
                    now = lstNow;
                }
                //msgID must be unique that's the result of two steps
                var msgId = "LANNETOR-ISO20022-" + dbName + "-" + now.ToString("yyyyMMddHHmmss");
                // If the id repeats the last one, the time moves forward one second at a time,
                // e.g. two files in the same second ending in 05 give 05 and 06.
                while (msgId == lstId)
                {
                    now = now + TimeSpan.FromSeconds(1);
                    msgId = "LANNETOR-ISO20022-" + dbName + "-" + now.ToString("yyyyMMddHHmmss");
                }
                grpHdr.MsgId = msgId;
                lstNow = now;
                lstId = msgId;

                // The format and parse round trip drops fractions of a second; it uses the current
                // clock, not the adjusted time above, and the null provider means the thread's
                // current culture.
                grpHdr.CreDtTm = DateTime.ParseExact(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), "yyyy-MM-dd HH:mm:ss", null);
               
                // Read after GetPmtInfo has run, so it holds the final transaction count.
                grpHdr.NbOfTxs = _anzahlTransaktionen.ToString(CultureInfo.InvariantCulture);
                grpHdr.CtrlSumSpecified = true;
                // Header control sum rounded to two decimals with banker's rounding.
                grpHdr.CtrlSum = Decimal.Round(_controlSumme, 2);
                grpHdr.InitgPty = GetInitgPty();
                return grpHdr;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetXmlHeader", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetXmlHeader", e, null);
            }
        }

        /// <summary>
        /// Ermittelt die ZahlStellen-Informationen
        /// </summary>
        /// <returns>Objekt für die ZahlStellen-Informationen</returns>
        private PartyIdentification135_pain001_ch GetInitgPty()
        {
            try
            {
                // The four sender fields are joined with comma and space and cut to 69 characters
                // if longer than 70, e.g. 75 characters become 69.
                var initPty = Converter.ConvertToSwift(_zahlStelle.Absender1) + ", " + Converter.ConvertToSwift(_zahlStelle.Absender2) + ", " + Converter.ConvertToSwift(_zahlStelle.AbsenderPlz) + ", " + Converter.ConvertToSwift(_zahlStelle.AbsenderOrt);
                var initgPty = new PartyIdentification135_pain001_ch
                {
                    Nm = (initPty.Length > 70) ? initPty.Substring(0, 69) : initPty
                };
                // The contact details carry the software identification entries built below.
                var contactInfo = new Contact4
                {
                    Othr = GetSoftwareInformation()
                };
                initgPty.CtctDtls = contactInfo;
                return initgPty;
            }
            catch (LannetorIsoException e)
            {
                if (e.Meldung.Length != 0)
                {
                    throw new LannetorIsoException(e.Message + Environment.NewLine + e.Meldung + " @FibPain001_09.GetInitgPty", e,null);
                }
                throw new LannetorIsoException(e.Message + " @FibPain001_09.GetInitgPty", e, null);
            }
        }

        /// <summary>
        /// Ermittelt die Software-Informationen
        /// </summary>
        /// <returns>Objekt für die Software-Informationen</returns>
        private static OtherContact1_pain001_ch[] GetSoftwareInformation()
        {
            // Four fixed entries give the software name, the provider, the version and a fixed
            // value of 1.
            var other = new OtherContact1_pain001_ch[4];
            var temp = new OtherContact1_pain001_ch
            {
                ChanlTp = "NAME",
                Id = "LANNETOR-ISO20022"
            };

            other[0] = temp;
            temp = new OtherContact1_pain001_ch
            {
                ChanlTp = "PRVD",
                Id = "Muster Informatik AG"
            };
            other[1] = temp;
            temp = new OtherContact1_pain001_ch
            {
                ChanlTp = "VRSN",
                Id = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            };
            other[2] = temp;
            temp = new OtherContact1_pain001_ch
            {
                ChanlTp = "SPSV",
                Id = "1"
            };
            other[3] = temp;
            return other;
        }

        #endregion
    }
}
