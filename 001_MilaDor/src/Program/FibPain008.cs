/*
 * Builds a Swiss pain.008 direct-debit XML message from the items that LannetorIsoFunction loads
 * for one order and due date. GetPain008 loads the items and the current paying agent, then
 * chooses between the CHDD direct-debit variant and the LSV+ variant from the agent's clearing
 * number. WritePain008 then serializes the object tree that GetDocument_Pain008 assembles: one
 * group header and a single payment information block with one transaction per item. The builders
 * share state through instance fields (item list, paying agent, contract number, variant flag,
 * counters). GetPmtInfo must run before GetXmlHeader, because the header copies the count and sum
 * that GetPmtInfo accumulates.
 */
using MilaDor.Interface;
using MilaDor.Pain008;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;

namespace MilaDor.Program
{
    /// <summary>
    /// An instance keeps one database-backed LannetorIsoFunction, and each GetPain008 call
    /// overwrites all the shared fields below.
    /// </summary>
    public class FibPain008
    {
        #region Variablen
        /// <summary>
        /// Items loaded for the current call. GetPmtInfo turns each one into a transaction and
        /// takes the batch-wide values from element 0.
        /// </summary>
        private List<IFibPain008> _listOfPain;
        /// <summary>
        /// Transaction counter, reset in WritePain008 and GetPmtInfo and incremented once per item.
        /// GetXmlHeader writes it as NbOfTxs, and GetPmtInfo also uses it as the array write index.
        /// </summary>
        private int _anzahlTransaktionen;
        /// <summary>
        /// Running total of item Netto amounts. Only WritePain008 resets it, before GetPmtInfo adds
        /// to it. GetXmlHeader rounds it into CtrlSum.
        /// </summary>
        private decimal _controlSumme;
        /// <summary>
        /// Paying agent read once per GetPain008 call. It supplies the clearing number, IBAN,
        /// sender name and address, and ESR data for the creditor-side elements.
        /// </summary>
        private oZahlStelle ZahlStelle;
        private LannetorIsoFunction lannetorIsoFunction;
        /// <summary>
        /// True when the agent's BclNr is 9000 or 09000. In that case the output uses CHDD/DDCOR1
        /// instead of CHTA/LSV+ and scheme CHDD instead of CHLS, and it omits the ESR
        /// creditor-agent id and structured remittance reference.
        /// </summary>
        private bool debitDirect { get; set; }
        #endregion

        #region Properties
        /// <summary>
        /// After GetPain008 this holds the unrounded total of the last run. A value set beforehand
        /// is lost, because WritePain008 resets the field to 0.
        /// </summary>
        public decimal ControlSumme { get => _controlSumme; set => _controlSumme = value; }
        /// <summary>
        /// After GetPain008 this holds the number of transactions written. Like ControlSumme, it is
        /// reset at the start of each serialization.
        /// </summary>
        public int AnzahlTransaktionen { get => _anzahlTransaktionen; set => _anzahlTransaktionen = value; }
        /// <summary>
        /// Contract number after ConvertToSwift. It is used unchanged as the initiating party id,
        /// and checked against the ID pattern with a 35 limit as the creditor scheme id.
        /// </summary>
        private string Vertragsnummer { get; set; }
        #endregion

        #region Konstruktors
        /// <summary>
        /// Only creates the data-access object from the connection parts; nothing is loaded until
        /// GetPain008 runs.
        /// </summary>
        public FibPain008(string datasource, string database, string username, string password)
        {
            lannetorIsoFunction = new LannetorIsoFunction(datasource, database, username, password);
        }
        #endregion

        #region Methoden

        /// <summary>
        /// Pain008-XML wird hier zusammengebaut
        /// </summary>
        /// <param name="auftragsnummer">Auftragsnummer</param>
        /// <param name="faelligkeitsdatum">Fälligkeitsdatum</param>
        /// <param name="vertragsnummer">Vertragsnummer BC</param>
        /// <returns></returns>
        public string GetPain008(int auftragsnummer, DateTime faelligkeitsdatum, string vertragsnummer)
        {
            // This conversion runs outside the try block, so an exception from it is not rewrapped
            // below.
            Vertragsnummer = Converter.ConvertToSwift(vertragsnummer);

            try
            {
                _listOfPain = lannetorIsoFunction.GetFibPain008(auftragsnummer, faelligkeitsdatum);

                // An empty item list returns an empty string instead of XML. Skipping WritePain008
                // here also keeps GetPmtInfo from indexing _listOfPain[0] on an empty list.
                if (_listOfPain.Count > 0)
                {
                    ZahlStelle = lannetorIsoFunction.GetCurrentZahlstelle();
                    // Reset on every call, so a flag from a previous agent does not carry over.
                    debitDirect = false;

                    // Both spellings count as direct debit. The four-digit form is padded to 09000
                    // on the agent object itself, so GetCdtrAgt emits 09000 in either case.
                    if (ZahlStelle.BclNr == "9000" || ZahlStelle.BclNr == "09000")
                    {
                        debitDirect = true;
                        if (ZahlStelle.BclNr == "9000")
                        {
                            ZahlStelle.BclNr = "09000";
                        }
                    }

                    return WritePain008();
                }
                else
                {
                    return string.Empty;
                }
            }
            catch (LannetorIsoException ex)
            {
                // Only LannetorIsoException is caught. It is rethrown as a new one whose message
                // has Meldung appended on a new line when Meldung is non-empty, with the original
                // as inner exception. Each builder below does the same, so an error from a nested
                // builder is wrapped again at each level it passes, and other exception types pass
                // through unchanged.
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Serializes the assembled document to UTF-8 text with indentation, then strips xsi:type
        /// attributes from the result.
        /// </summary>
        private string WritePain008()
        {
            try
            {
                var m_serializer = new XmlSerializer(typeof(Document_CH_pain008));

                // zähler anzahl zahlungen
                _anzahlTransaktionen = 0;

                // controle summe
                _controlSumme = 0;

                using (var memoryStream = new MemoryStream())
                {

                    // false suppresses the byte-order mark, so the bytes decoded below begin
                    // directly with the XML declaration.
                    var encoding = new UTF8Encoding(false);
                    var settings = new XmlWriterSettings { Indent = true, Encoding = encoding };

                    string xmlString;
                    // The writer must be disposed, which flushes it, before memoryStream.ToArray
                    // runs; otherwise buffered output would be missing.
                    using (var xmlWriter = XmlWriter.Create(memoryStream, settings))
                    {
                        // GetDocument_Pain008 runs only here, so the counters reset just above are
                        // filled during this call.
                        m_serializer.Serialize(xmlWriter, GetDocument_Pain008());
                    }

                    xmlString = UTF8Encoding.UTF8.GetString(memoryStream.ToArray());

                    // Removes the xsi:type attributes XmlSerializer writes when a member's runtime
                    // type differs from its declared type. The .* is greedy and . does not cross
                    // line ends, so on a given line everything from the first ` xsi:type="` up to
                    // that line's last quote is removed.
                    var regex = new Regex(" xsi:type=\"(?:.*)\"");
                    return regex.Replace(xmlString, string.Empty);
                }
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }

        }

        /// <summary>
        /// Assembles the root document from the payment block and the group header.
        /// </summary>
        private Document_CH_pain008 GetDocument_Pain008()
        {
            try
            {
                //document for Document sctructere
                Document_CH_pain008 xmlLSV = new Document_CH_pain008();

                #region CustomerDirectDebitInitiationV02

                // PmtInf is assigned before GrpHdr because GetPmtInfo fills the count and control
                // sum that GetXmlHeader copies. In the opposite order NbOfTxs would be "0" and
                // CtrlSum 0.
                CustomerDirectDebitInitiationV02_CH_pain008 CstmrDrctDbtInitn = new CustomerDirectDebitInitiationV02_CH_pain008();

                #endregion

                // PmtInf
                CstmrDrctDbtInitn.PmtInf = GetPmtInfo();

                // GroupHeader
                CstmrDrctDbtInitn.GrpHdr = GetXmlHeader();

                // Document
                xmlLSV.CstmrDrctDbtInitn = CstmrDrctDbtInitn;

                return xmlLSV;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Builds the group header: message id, creation time, transaction count, control sum and
        /// initiating party.
        /// </summary>
        private GroupHeader39_CH_pain008 GetXmlHeader()
        {
            try
            {
                GroupHeader39_CH_pain008 grpHdr = new GroupHeader39_CH_pain008();

                // get database name to append business process number
                string dbName = lannetorIsoFunction.GetDatabaseName();

                // Ersten 8 Zeichen müssen eindeutig sein
                // cut dbName to 8 char
                if (dbName.Length > 8)
                {
                    // Only names longer than 8 characters are converted and cut to their first 8;
                    // shorter names are used unchanged.
                    dbName = Converter.ConvertToSwift(dbName).Substring(0, 8);
                }

                // Example: an 8-character database name gives 9 + 8 + 1 + 14 = 32 characters. With
                // dbName at most 8 long, the 35-character cut below leaves the id unchanged.
                string strmsgId = "DLGDDLSV-" + dbName + "-" + DateTime.Now.ToString("yyyyMMddHHmmss");
                string pattern = "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*";//<xs:pattern value="([A-Za-z0-9]|[+|\?|/|\-|:|\(|\)|\.|,|']|\p{Zs})*"/>

                // cut a value if its too long
                if (strmsgId.Length > 35)
                {
                    strmsgId = strmsgId.Substring(0, 35);
                }

                grpHdr.MsgId = Converter.ValidateValueAndPattern(strmsgId, pattern, 35);
                // DateTime.Now is read again here, so CreDtTm can lie slightly after the timestamp
                // inside MsgId.
                grpHdr.CreDtTm = DateTime.Now;
                // The count is written as invariant-culture text, so 3 items give "3".
                grpHdr.NbOfTxs = _anzahlTransaktionen.ToString(CultureInfo.InvariantCulture);
                grpHdr.CtrlSumSpecified = true;
                // decimal.Round without a mode rounds midpoints to even: 10.125 becomes 10.12 and
                // 10.135 becomes 10.14.
                grpHdr.CtrlSum = decimal.Round(_controlSumme, 2);
                grpHdr.InitgPty = GetInitgPty();

                return grpHdr;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Builds the initiating party from the paying agent's sender data and the contract number,
        /// plus contact details.
        /// </summary>
        private PartyIdentification32_CH_pain008 GetInitgPty()
        {
            try
            {
                PartyIdentification32_CH_pain008 initgPty = new PartyIdentification32_CH_pain008();
                string pattern = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";//<xs:pattern value="([a-zA-Z0-9\.,;:'\+\-/\(\)?\*\[\]\{\}\\`´~ ]|[!&quot;#%&amp;&lt;&gt;÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*"/>
                string tmpBuffer = Converter.ValidateValueAndPattern(Converter.ConvertToSwift(ZahlStelle.Absender1) + ", " + Converter.ConvertToSwift(ZahlStelle.Absender2) + ", " + Converter.ConvertToSwift(ZahlStelle.AbsenderPlz) + ", " + Converter.ConvertToSwift(ZahlStelle.AbsenderOrt), pattern, 70);

                // If the checked text is still longer than 70, only its first 69 characters are
                // kept.
                initgPty.Nm = tmpBuffer.Length > 70 ? tmpBuffer.Substring(0, 69) : tmpBuffer;

                Party6Choice_CH_pain008 id = new Party6Choice_CH_pain008();

                OrganisationIdentification4_CH_pain008 orgId = new OrganisationIdentification4_CH_pain008();

                // The contract number serves as the initiating party's organisation id.
                GenericOrganisationIdentification1_CH_pain008 othr = new GenericOrganisationIdentification1_CH_pain008
                {
                    Id = Vertragsnummer
                };

                orgId.Othr = othr;

                id.Item = orgId;

                initgPty.Id = id;

                // Contact details carry a fixed software name and the executing assembly's version
                // as Version.ToString, for example 1.2.3.4.
                ContactDetails2_CH_pain008 ctctDtls = new ContactDetails2_CH_pain008
                {
                    Nm = "Obvavo-LANNETOR-ISO20022",
                    Othr = Assembly.GetExecutingAssembly().GetName().Version.ToString()
                };

                initgPty.CtctDtls = ctctDtls;

                return initgPty;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Builds the only payment information block. All transactions share its collection date,
        /// payment type, creditor, creditor account, creditor agent and scheme id, taken from the
        /// agent and from the first item.
        /// </summary>
        private PaymentInstructionInformation4_CH_pain008[] GetPmtInfo()
        {
            try
            {
                PaymentInstructionInformation4_CH_pain008[] pmtInf = new PaymentInstructionInformation4_CH_pain008[1];

                PaymentInstructionInformation4_CH_pain008 PmtInfo = new PaymentInstructionInformation4_CH_pain008();

                // Reset here as well because it also serves as the write index into the array
                // below.
                _anzahlTransaktionen = 0;
                DirectDebitTransactionInformation9_CH_pain008[] itemsDirectDebitTransactionInformation9 =
                    new DirectDebitTransactionInformation9_CH_pain008[_listOfPain.Count];

                // LaufId uses format "000", which pads to at least three digits: 7 gives "007",
                // while 1234 stays "1234".
                PmtInfo.PmtInfId = "GMDEBDDLSV-" + DateTime.Now.ToString("yyyyMMdd") + _listOfPain[0].LaufId.ToString("000");
                PmtInfo.PmtMtd = GetPaymentMethode();
                PmtInfo.PmtTpInf = GetPaymentTypInfo(_listOfPain[0]);
                // The first item's Valuta becomes the requested collection date for every
                // transaction in the block.
                PmtInfo.ReqdColltnDt = _listOfPain[0].Valuta;
                PmtInfo.Cdtr = GetCdtrDetails();
                PmtInfo.CdtrAcct = GetCdtrAccount();
                PmtInfo.CdtrAgt = GetCdtrAgt();
                PmtInfo.CdtrSchmeId = GetVertragsInformationen(debitDirect);

                // The array is sized to the list count and the counter starts at 0, so index and
                // count stay in step. Example: Netto amounts 10.50 and 4.25 give a count of 2 and
                // a control sum of 14.75.
                foreach (var fibPain008 in _listOfPain)
                {
                    itemsDirectDebitTransactionInformation9[_anzahlTransaktionen] = GetZahlungsInformation(fibPain008);
                    _controlSumme += fibPain008.Netto;
                    _anzahlTransaktionen += 1;
                }

                PmtInfo.DrctDbtTxInf = itemsDirectDebitTransactionInformation9;
                pmtInf[0] = PmtInfo;

                return pmtInf;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Builds one transaction from one item: ids, amount, debtor agent, debtor, debtor account
        /// and remittance information.
        /// </summary>
        private DirectDebitTransactionInformation9_CH_pain008 GetZahlungsInformation(IFibPain008 fibPain008)
        {
            try
            {
                DirectDebitTransactionInformation9_CH_pain008 drctDbtTxInf = new DirectDebitTransactionInformation9_CH_pain008();
                string pattern = "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*";//<xs:pattern value="([A-Za-z0-9]|[+|\?|/|\-|:|\(|\)|\.|,|']|\p{Zs})*"/>

                // InstrId joins Source, PostenId, "-" and LaufNr without any pattern or length
                // check. EndToEndId is BelegNrFaktura checked against the ID pattern with a 35
                // limit.
                PaymentIdentification1_CH_pain008 PmtId = new PaymentIdentification1_CH_pain008
                {
                    InstrId = fibPain008.Source + fibPain008.PostenId.ToString() + "-" + fibPain008.LaufNr,
                    EndToEndId = Converter.ValidateValueAndPattern(fibPain008.BelegNrFaktura, pattern, 35)
                };

                drctDbtTxInf.PmtId = PmtId;

                // The amount is the item's unrounded Netto in the item's own currency code.
                ActiveOrHistoricCurrencyAndAmount InstdAmt = new ActiveOrHistoricCurrencyAndAmount
                {
                    Ccy = fibPain008.Waehrungscode,
                    Value = fibPain008.Netto
                };

                drctDbtTxInf.InstdAmt = InstdAmt;

                drctDbtTxInf.DbtrAgt = GetDbtrAgt(fibPain008);
                // The item is passed here as an IFibPain001, so debtor data comes from the members
                // of that interface.
                drctDbtTxInf.Dbtr = GetDebitorenDetails(fibPain008);
                drctDbtTxInf.DbtrAcct = GetDbtrAccount(fibPain008);
                drctDbtTxInf.RmtInf = GetRechnungsDetails(fibPain008);

                return drctDbtTxInf;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Builds remittance information: unstructured text from the message lines and, for LSV
        /// only, a structured ESR reference.
        /// </summary>
        private RemittanceInformation5_CH_pain008 GetRechnungsDetails(IFibPain008 fibPain008)
        {
            try
            {
                RemittanceInformation5_CH_pain008 remInf = new RemittanceInformation5_CH_pain008();

                string rechnungsinformation = GetMitteilung(fibPain008);
                string pattern = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";//<xs:pattern value="([a-zA-Z0-9\.,;:'\+\-/\(\)?\*\[\]\{\}\\`´~ ]|[!&quot;#%&amp;&lt;&gt;÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*"/>

                // Ustrd is set only when the joined message is non-empty, checked against the text
                // pattern with a 140 limit.
                if (rechnungsinformation.Length != 0)
                {
                    remInf.Ustrd = Converter.ValidateValueAndPattern(rechnungsinformation, pattern, 140);
                }

                // For LSV (debitDirect false) a creditor reference of proprietary type "ESR"
                // carries ReferenzNr as it is, without a pattern check.
                if (!debitDirect)
                {
                    StructuredRemittanceInformation7_CH_pain008 sRemInf = new StructuredRemittanceInformation7_CH_pain008();

                    CreditorReferenceInformation2_CH_pain008 creditorReferenceInformation = new CreditorReferenceInformation2_CH_pain008();

                    CreditorReferenceType2 tp = new CreditorReferenceType2();
                    CreditorReferenceType1Choice cdOrPrtry = new CreditorReferenceType1Choice
                    {
                        Item = "ESR"
                    };
                    tp.CdOrPrtry = cdOrPrtry;
                    creditorReferenceInformation.Tp = tp;
                    sRemInf.CdtrRefInf = creditorReferenceInformation;

                    creditorReferenceInformation.Ref = fibPain008.ReferenzNr;
                    remInf.Strd = sRemInf;
                }

                return remInf;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        private string GetMitteilung(IFibPain008 fibPain008)
        {
            try
            {
                string mitteilung = string.Empty;

                if (fibPain008.Mitteilung1.Length != 0)
                {
                    mitteilung = fibPain008.Mitteilung1;
                }

                if (fibPain008.Mitteilung2.Length != 0)
                {
                    if (mitteilung.Length != 0)
                    {
                        mitteilung += ";" + fibPain008.Mitteilung2;
                    }
                    else
                    {
                        mitteilung = fibPain008.Mitteilung2;
                    }
                }

                if (fibPain008.Mitteilung3.Length != 0)
                {
                    if (mitteilung.Length != 0)
                    {
                        mitteilung += ";" + fibPain008.Mitteilung3;
                    }
                    else
                    {
                        mitteilung = fibPain008.Mitteilung3;
                    }
                }

                if (fibPain008.Mitteilung4.Length != 0)
                {
                    if (mitteilung.Length != 0)
                    {
                        mitteilung += ";" + fibPain008.Mitteilung4;
                    }
                    else
                    {
                        mitteilung = fibPain008.Mitteilung4;
                    }
                }

                return Converter.ConvertToSwift(mitteilung);
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// An item with an IBAN uses it upper-cased as the account id. Otherwise KontoNr goes into
        /// a generic id, even if KontoNr is empty.
        /// </summary>
        private CashAccount16_CH_pain008 GetDbtrAccount(IFibPain008 pain008)
        {
            try
            {
                CashAccount16_CH_pain008 cashAccount = new CashAccount16_CH_pain008();

                AccountIdentification4Choice id = new AccountIdentification4Choice();


                if (pain008.Iban.Length != 0)
                {
                    id.Item = pain008.Iban.ToUpper();
                }
                else
                {
                    GenericAccountIdentification1_CH_pain008 genericAccountIdentification1 = new GenericAccountIdentification1_CH_pain008
                    {
                        Id = pain008.KontoNr
                    };
                    id.Item = genericAccountIdentification1;
                }

                cashAccount.Id = id;

                return cashAccount;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Fills the debtor name and postal address from the item's Kreditor* members. The address
        /// lines are street with house number, then postal code with town.
        /// </summary>
        private PartyIdentification32_CH_pain008 GetDebitorenDetails(IFibPain001 pain001)
        {
            try
            {
                string pattern = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";//<xs:pattern value="([a-zA-Z0-9\.,;:'\+\-/\(\)?\*\[\]\{\}\\`´~ ]|[!&quot;#%&amp;&lt;&gt;÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*"/>
                PartyIdentification32_CH_pain008 dbtr = new PartyIdentification32_CH_pain008
                {
                    Nm = Converter.ValidateValueAndPattern(pain001.KreditorName, pattern, 70)
                };

                PostalAddress6_CH_pain008 pstlAdr = new PostalAddress6_CH_pain008();
                // max is the array length the next address line needs; only a non-empty street
                // raises it.
                int max = 1;

                string[] adrLine = new string[max];

                string adrLineBuffer = string.Empty;

                // strasse zusammensetzen
                if (pain001.KreditorStrasse.Length != 0)
                {
                    Array.Resize(ref adrLine, max);
                    // Example: street "Weg", number "5", postal code "1234" and town "Ort" give
                    // ["Weg 5", "1234 Ort"]. With no street, the postal line goes to index 0 of a
                    // one-element array. A street of only spaces with a blank house number leaves
                    // index 0 null, yet max still becomes 2.
                    if ((pain001.KreditorStrasse.Replace(" ", "") + pain001.KreditorHausNr.Replace(" ", "")).Length != 0)
                    {
                        adrLine[max - 1] = Converter.ValidateValueAndPattern(pain001.KreditorStrasse + " " + pain001.KreditorHausNr, pattern, 70);
                        adrLineBuffer = adrLine[max - 1];
                    }
                    max += 1;
                }

                if (pain001.KreditorPlz.Replace(" ", "").Length != 0)
                {
                    Array.Resize(ref adrLine, max);
                    // Only the town is checked (limit 35); the postal code is copied as it is.
                    adrLine[max - 1] = pain001.KreditorPlz + " " + Converter.ValidateValueAndPattern(pain001.KreditorOrt, pattern, 35);
                    adrLineBuffer += adrLine[max - 1];
                }

                if (pain001.KreditorLand.Replace(" ", "").Length != 0)
                {
                    pstlAdr.Ctry = pain001.KreditorLand;
                }

                // AdrLine is attached only if a line was written; Ctry was set independently
                // above.
                if (adrLineBuffer.Length != 0)
                {
                    pstlAdr.AdrLine = adrLine;
                }

                dbtr.PstlAdr = pstlAdr;

                return dbtr;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Identifies the debtor's bank only by the item's clearing number.
        /// </summary>
        private BranchAndFinancialInstitutionIdentification4_CH_pain008 GetDbtrAgt(IFibPain008 fibpain008)
        {
            try
            {
                var dbrAgt = new BranchAndFinancialInstitutionIdentification4_CH_pain008();

                var finInstnId = new FinancialInstitutionIdentification7_CH_pain008();

                var clrSysId = new ClearingSystemMemberIdentification2
                {
                    MmbId = fibpain008.BankClearingNr
                };

                finInstnId.ClrSysMmbId = clrSysId;
                dbrAgt.FinInstnId = finInstnId;

                return dbrAgt;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Builds the creditor scheme id: the contract number under the proprietary scheme name
        /// CHDD for direct debit or CHLS for LSV.
        /// </summary>
        private PartyIdentification32_CH_pain008_4 GetVertragsInformationen(bool isDebitDirect)
        {
            try
            {
                PartyIdentification32_CH_pain008_4 partyIdentification32 = new PartyIdentification32_CH_pain008_4();
                Party6Choice_CH_pain008_3 party6ChoiceCH = new Party6Choice_CH_pain008_3();
                PersonIdentification5_CH_pain008_2 personIdentification5CH = new PersonIdentification5_CH_pain008_2();
                GenericPersonIdentification1_CH_pain008 personIdentification1CH = new GenericPersonIdentification1_CH_pain008();
                string pattern = "([A-Za-z0-9]|[+|\\?|/|\\-|:|\\(|\\)|\\.|,|'|\\p{Zs}])*";//<xs:pattern value="([A-Za-z0-9]|[+|\?|/|\-|:|\(|\)|\.|,|']|\p{Zs})*"/>

                // Prtry="CHDD" or Prtry="CHLS" make differnce between direct debit and LSV
                PersonIdentificationSchemeName1Choice_CH_pain008 SchmeNm = new PersonIdentificationSchemeName1Choice_CH_pain008
                {
                    Item = isDebitDirect ? "CHDD" : "CHLS",
                    ItemElementName = ItemChoiceType1.Prtry
                };

                personIdentification1CH.Id = Converter.ValidateValueAndPattern(Vertragsnummer, pattern, 35);
                personIdentification1CH.SchmeNm = SchmeNm;

                personIdentification5CH.Othr = personIdentification1CH;

                party6ChoiceCH.Item = personIdentification5CH;

                partyIdentification32.Id = party6ChoiceCH;

                return partyIdentification32;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Identifies the creditor agent by the agent's clearing number; for LSV it adds the ESR
        /// participant id.
        /// </summary>
        private BranchAndFinancialInstitutionIdentification4_CH_pain008 GetCdtrAgt()
        {
            try
            {
                BranchAndFinancialInstitutionIdentification4_CH_pain008 branchAndFinancialInstitutionIdentification4 = new BranchAndFinancialInstitutionIdentification4_CH_pain008();
                FinancialInstitutionIdentification7_CH_pain008 financialInstitution7 = new FinancialInstitutionIdentification7_CH_pain008();

                ClearingSystemMemberIdentification2 clrSysId = new ClearingSystemMemberIdentification2
                {
                    MmbId = ZahlStelle.BclNr
                };

                financialInstitution7.ClrSysMmbId = clrSysId;

                if (!debitDirect)
                {
                    // ESR-Teilnehmer
                    string temp = "000000" + ZahlStelle.TeilNr;
                    // Participant id is EsrCode followed by TeilNr, left-padded with zeros and cut
                    // to its last six characters, so "1234" gives "001234". A check digit from
                    // getModulo10 is appended to the end.
                    string othrid = ZahlStelle.EsrCode + temp.Substring(temp.Length - 6);
                    int prfChkSum = getModulo10(othrid); // Prüfziffer

                    othrid = othrid + prfChkSum.ToString();

                    GenericFinancialIdentification1 othr = new GenericFinancialIdentification1
                    {
                        Id = othrid
                    };
                    financialInstitution7.Othr = othr;
                }

                branchAndFinancialInstitutionIdentification4.FinInstnId = financialInstitution7;

                return branchAndFinancialInstitutionIdentification4;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Carries a value through the table once per character, using index (carry + digit) mod
        /// 10, where subtracting 48 maps '0'..'9' to 0..9. The result is (10 - carry) mod 10.
        /// Example "12": '1' gives index 1 and carry 9, then '2' gives (9 + 2) mod 10 = 1 and carry
        /// 9, so the result is 1. Letters are not rejected; a character below '0' can produce a
        /// negative index and an IndexOutOfRangeException.
        /// </summary>
        private int getModulo10(string nummer)
        {
            int[] Prueftabelle = new int[] { 0, 9, 4, 6, 8, 2, 7, 1, 3, 5 };
            int Uebertrag = 0;

            foreach (var item in nummer)
            {
                Uebertrag = Prueftabelle[((Uebertrag + item) - 48) % 10];
            }

            return ((10 - Uebertrag) % 10);
        }

        /// <summary>
        /// The creditor account is the agent's IBAN upper-cased, the same for every transaction.
        /// </summary>
        private CashAccount16_CH_pain008 GetCdtrAccount()
        {
            try
            {
                CashAccount16_CH_pain008 cashAccount = new CashAccount16_CH_pain008();

                AccountIdentification4Choice id = new AccountIdentification4Choice();

                // für alle Eintraegen gilt hier das selbe Konto
                id.Item = ZahlStelle.IbanKonto.ToUpper();

                cashAccount.Id = id;

                return cashAccount;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        private PartyIdentification32_CH_pain008 GetCdtrDetails()
        {
            try
            {
                string pattern = "([a-zA-Z0-9\\.,;:'\\+\\-/\\(\\)?\\*\\[\\]\\{\\}\\\\`´~ ]|[!\"#%&<>÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*";//<xs:pattern value="([a-zA-Z0-9\.,;:'\+\-/\(\)?\*\[\]\{\}\\`´~ ]|[!&quot;#%&amp;&lt;&gt;÷=@_$£]|[àáâäçèéêëìíîïñòóôöùúûüýßÀÁÂÄÇÈÉÊËÌÍÎÏÒÓÔÖÙÚÛÜÑ])*"/>
                PartyIdentification32_CH_pain008 cdtr = new PartyIdentification32_CH_pain008
                {
                    Nm = Converter.ValidateValueAndPattern(Converter.GetAbsender(ZahlStelle.Absender1), pattern, 140)
                };

                return cdtr;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Service level and local instrument depend only on debitDirect: CHDD with DDCOR1, or CHTA
        /// with LSV+.
        /// </summary>
        private PaymentTypeInformation20_CH_pain008 GetPaymentTypInfo(IFibPain008 pain008)
        {
            //SvcLvl="CHDD" or SvcLvl="CHTA"  make differnce between direct debit and LSV

            PaymentTypeInformation20_CH_pain008 pmtTpInf = new PaymentTypeInformation20_CH_pain008();
            try
            {
                ServiceLevel8Choice svcLvl = new ServiceLevel8Choice();
                LocalInstrument2Choice lclInstrm = new LocalInstrument2Choice();

                if (debitDirect)
                {
                    svcLvl.Item = "CHDD";
                    lclInstrm.Item = "DDCOR1";
                }
                else
                {
                    svcLvl.Item = "CHTA";
                    lclInstrm.Item = "LSV+";
                }


                pmtTpInf.SvcLvl = svcLvl;
                pmtTpInf.LclInstrm = lclInstrm;
                return pmtTpInf;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// The payment method is DD in every case.
        /// </summary>
        private PaymentMethod2Code GetPaymentMethode()
        {
            return PaymentMethod2Code.DD;
        }

        #endregion
    }
}
