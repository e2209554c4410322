/*
 * Builds lists of payment records from SQL Server tables: pain.001 credit transfers for a creditor
 * payment proposal or a debitor refund run, and pain.008 direct debits. It also provides the
 * matching paying office record. Each public Get method opens a new SqlManager connection with the
 * stored settings and builds a query string, probing the schema first where optional tables or
 * columns may be absent. It then fills one object per result row through a Fill method and loads
 * the paying office into _zahlstelle through SetCurrentZahlStelle. The connection stays open
 * afterwards, so CloseConnection and GetDatabaseName depend on a Get call having run first. Only
 * LannetorIsoException is caught; each catch throws a new one, usually with a location tag, and
 * other exception types pass through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using MilaDor.Interface;
using MilaDor.Program;

namespace MilaDor.Program
{
    /// <summary>
    /// Holds one connection and one paying office at a time. Each Get call replaces _sqlManager
    /// and, when an explicit id or a loaded row allows it, _zahlstelle, so results of an earlier
    /// call are overwritten.
    /// </summary>
    public class LannetorIsoFunction
    {
        /// <summary>
        /// Scratch record written by FillPain001Fibu and FillPain001Debitor, which take no target
        /// parameter. The Get loops must therefore assign a fresh oPain001 here before each Fill
        /// call.
        /// </summary>
        private oPain001 _pain001;
        /// <summary>
        /// Paying office stored by the last successful SetCurrentZahlStelle. It is null until then,
        /// and a debitor or pain008 load that returns no rows leaves it unchanged.
        /// </summary>
        private oZahlStelle _zahlstelle;

        /// <summary>
        /// A new instance is created at the start of each Get call. CloseConnection and
        /// GetDatabaseName act on whichever instance the latest call created, and they throw a
        /// NullReferenceException if no Get call has run yet.
        /// </summary>
        private SqlManager _sqlManager { get; set; }

        /// <summary>
        /// These connection settings are used only by the CreateConnection calls in the Get
        /// methods.
        /// </summary>
        private string _database { get; set; }
        private string _datasource { get; set; }
        private string _UserName { get; set; }
        private string _Password { get; set; }

        /// <summary>
        /// Only stores the settings; no connection is opened until a Get method runs.
        /// </summary>
        public LannetorIsoFunction(string datasource, string database, string username, string password)
        {
            _database = database;
            _datasource = datasource;
            _UserName = username;
            _Password = password; 
        }

        /// <summary>
        /// Loads the creditor payment proposal for one payment series within one accounting as one
        /// oPain001 per row, in the order chosen by ZahlungsvorschlagSortierung. It then loads the
        /// paying office given by ZahlstellenId. The office lookup runs even when no rows come
        /// back, so an unknown id throws in that case too.
        /// </summary>
        public List<IFibPain001> GetFibPain001(int serieId, int buchhaltungId, int ZahlstellenId)
        {
            _sqlManager = new SqlManager();

            // This check sits before the try block, so a connection failure is thrown as it is and
            // gets no location tag from the catch below.
            if (!_sqlManager.CreateConnection(_datasource,_database,_UserName,_Password))
                throw new LannetorIsoException("Abbruch, weil die Datenverbindung konnte nicht erstellt werden @FibPain001.GetFibPain001");
            try
            {
                //Lade Zahlungsvorschlag
                string tableName = "Tbl";
                // The query is built only after the connection is open, because
                // GetZahlungsVorschlagQueryString probes the schema and reads the sort setting
                // through _sqlManager.
                DataSet ds = _sqlManager.CreateSqlDataset(GetZahlungsVorschlagQueryString(serieId, buchhaltungId), tableName);
                var listOfPain = new List<IFibPain001>();
                foreach (DataRow row in ds.Tables[tableName].Rows)
                {
                    // A fresh object per row is required. FillPain001Fibu writes through the
                    // shared field, so reusing one instance would make every list entry the same
                    // object with the last row's values.
                    _pain001 = new oPain001();
                    FillPain001Fibu(row);
                    listOfPain.Add(_pain001);
                    // Clearing the field does not affect the entry already added, since the list
                    // holds its own reference.
                    _pain001 = null;//das Spiel beginn von neue
                }

                //Lade Zahlstelle
                SetCurrentZahlStelle(ZahlstellenId);
                // The list is returned even when empty; by this point the office for ZahlstellenId
                // is loaded and GetCurrentZahlstelle returns it.
                return listOfPain;
            }
            catch (LannetorIsoException ex)
            {
                // When the caught exception carries a Meldung, that text is kept on its own line
                // before the tag. For example, message "A" with Meldung "B" becomes "A", a
                // newline, then "B @FibPain001.GetFibPain001".
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @FibPain001.GetFibPain001", ex);
                throw new LannetorIsoException(ex.Message + " @FibPain001.GetFibPain001", ex);
            }
        }

        /// <summary>
        /// Loads the detail lines of one debitor refund run as oPain001 records with Source "DEB".
        /// The paying office comes from the first loaded row, which is enough because the query
        /// joins the office through the single refund row. With no rows, _zahlstelle keeps its
        /// earlier value.
        /// </summary>
        public List<IFibPain001> GetFibPain001(int rueckzahlungId)
        {
            try
            {
                _sqlManager = new SqlManager();
                // Here the connection check is inside the try, so its exception is caught and
                // rethrown by the catch below.
                if (!_sqlManager.CreateConnection(_datasource, _database, _UserName, _Password))
                    throw new LannetorIsoException("Abbruch, weil die Datenverbindung konnte nicht erstellt werden  @FibPain001.GetFibPain001");

                //Lade Zahlungsvorschlag
                const string tableName = "Tbl";
                var ds = _sqlManager.CreateSqlDataset(GetDebRueckZahlungsQueryString(rueckzahlungId), tableName);
                var listOfPain = new List<IFibPain001>();
                foreach (DataRow row in ds.Tables[tableName].Rows)
                {
                    _pain001 = new oPain001();
                    FillPain001Debitor(row);
                    listOfPain.Add(_pain001);
                    _pain001 = null; //das Spiel beginn von neue
                }

                //Lade Zahlstelle
                if (listOfPain.Count > 0) SetCurrentZahlStelle(listOfPain[0].ZahlStelle);
                return listOfPain;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @FibPain001.GetFibPain001", ex);
                // Without a Meldung no location tag is added here, unlike in the other overload.
                throw new LannetorIsoException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Closes the connection of the most recent Get call only; instances that an earlier call
        /// put into _sqlManager are no longer reachable from here.
        /// </summary>
        public void CloseConnection()
        {
            _sqlManager.CloseConnection();
        }

        /// <summary>
        /// Returns the office stored by the last load, or null if none has been loaded.
        /// </summary>
        public oZahlStelle GetCurrentZahlstelle()
        {
            return _zahlstelle;
        }

        /// <summary>
        /// Maps one row of GetDebRueckZahlungsQueryString into _pain001, which the caller must have
        /// set to a fresh oPain001. Amounts are rounded to two decimals. Name, street, postcode and
        /// town are cut to 70, 70, 16 and 35 characters, and the house number to 16.
        /// </summary>
        private void FillPain001Debitor(DataRow row)
        {
            try
            {

                // ZahlungId holds the refund detail id and PostenId the debitor item, as aliased
                // in the query.
                _pain001.ZahlungId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "ZahlungId"));
                _pain001.PostenId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbDebPosten_ID"));
                _pain001.AdrPersonId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbAdrPerson_ID"));
                // Read per row; GetFibPain001(int) later passes the first row's value to
                // SetCurrentZahlStelle.
                _pain001.ZahlStelle = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbGmxZahlStellen_id"));
                _pain001.Mitteilung1 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung1"));
                _pain001.Mitteilung2 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung2"));
                _pain001.Mitteilung3 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung3"));
                _pain001.Mitteilung4 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung4"));
                _pain001.BelegNrFaktura = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "FAKTNR"));
                // Convert.ToDateTime parses the string from GetFieldValue. Text it cannot parse
                // throws a FormatException, which the catch here does not take.
                _pain001.Valuta = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "Valuta"));
                _pain001.BelegDatum = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "FAKTDAT"));
                // decimal.Round uses banker's rounding by default, so 10.125 becomes 10.12 and
                // 10.135 becomes 10.14.
                _pain001.Brutto = decimal.Round(Convert.ToDecimal(_sqlManager.GetFieldValue(row, "Brutto")), 2);
                _pain001.Netto = decimal.Round(Convert.ToDecimal(_sqlManager.GetFieldValue(row, "Netto")), 2);
                _pain001.KontoNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "BankKtoNr"));
                _pain001.Iban = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "IBAN")).ToUpper();
                // The query left-pads the clearing number to five digits, for example 9000 becomes
                // 09000. Only a value that is empty after Trim goes to the fallback below.
                _pain001.BankClearingNr = _sqlManager.GetFieldValue(row, "BclNr").Trim();
                if (string.IsNullOrEmpty(_pain001.BankClearingNr))
                    _pain001.BankClearingNr = Converter.HelpSetGetBankClearingNummer(_pain001, false);
                _pain001.ZahlungsArt = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Zahlungsart"));
                // Currency, BIC and IBAN are upper-cased after ConvertToSwift, so the letter case
                // of the stored values does not matter.
                _pain001.Waehrungscode = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Waehrungscode")).ToUpper();
                _pain001.Bic = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "BIC")).ToUpper();
                _pain001.Source = "DEB";
                _pain001.LaufId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "LaufId"));
                // The name and address fields carry the payee picked by the query: the debitor's
                // address or, for payments to a representative, the representative's address.
                _pain001.KreditorName = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorName")), 70);
                _pain001.KreditorStrasse = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorStrasse")), 70);
                _pain001.KreditorHausNr = ValidateHausNummer(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorHausNr")));
                _pain001.KreditorPlz = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorPlz")), 16);
                _pain001.KreditorOrt = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorOrt")), 35);
                _pain001.KreditorLand = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorLand")).ToUpper();
                _pain001.AdressTyp = "S";//Es wird immer die Strassen Adresse verwendet

                //V= ESR-Zahlung, I= IBAN-Zahlung, Q= QRR-Zahlung, T=Tax-Payment                               
                switch (_pain001.ZahlungsArt)
                {
                    case "V":
                        _pain001.Iban = "";
                        _pain001.KontoNr = "";
                        break;

                    case "I":
                        _pain001.KontoNr = "";
                        break;

                    case "Q":
                        _pain001.KontoNr = "";
                        break;                  
                }
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @FibPain001.FillPain001Debitor", ex);
                throw new LannetorIsoException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Reads the database name from the current _sqlManager, so a Get call must have run first.
        /// </summary>
        public string GetDatabaseName()
        {
            return Converter.ConvertToSwift(_sqlManager.Database);
        }

        /// <summary>
        /// Builds the remittance text from ReferenzNr, then Mitteilung1 to Mitteilung4. ReferenzNr
        /// is included only when the record has both an IBAN and a reference. Null or empty parts
        /// are skipped, and the rest are trimmed and joined with single spaces; the result is null
        /// when every part is null or empty.
        /// </summary>
        public string GetMessageString(IFibPain001 fibPain001)
        {
            try
            {
                string msg;

                string referenzNr = string.Empty;
                if (!string.IsNullOrEmpty(fibPain001.Iban) && !string.IsNullOrEmpty(fibPain001.ReferenzNr))
                    referenzNr = fibPain001.ReferenzNr;

                // Example: with Iban set, ReferenzNr "RF18X", Mitteilung1 " Rg 12 " and
                // Mitteilung2 "", the result is "RF18X Rg 12". A part made only of spaces passes
                // the filter and adds an empty piece between two separators.
                var strArr = new[] { referenzNr, fibPain001.Mitteilung1, fibPain001.Mitteilung2, fibPain001.Mitteilung3, fibPain001.Mitteilung4 }
                .Where(v => !String.IsNullOrEmpty(v))
                .Select(t => t.Trim()); 


                if (strArr.Count() == 0) return null;

                msg = String.Join(" ", strArr.ToArray()).Trim();
                
                //Maximal 140 Stellen
                msg = msg.Length > 140 ? msg.Substring(0, 140) : msg;
                msg = Converter.ConvertToSwift(msg);
                return msg;
            }
             
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @FibPain001.GetMessage", ex);
                throw new LannetorIsoException(ex.Message + " @FibPain001.GetMessage", ex);
            }
        }

        /// <summary>
        /// Returns true when value holds at least one character other than a plain space. For
        /// example, null, "" and "   " give false and " a" gives true; tabs and other whitespace
        /// count as content.
        /// </summary>
        public bool ChkStringLaenge(string value = null)
        {
            if (string.IsNullOrEmpty(value)) return false;
            return value.Replace(" ", "").Length > 0;        
        }

        /// <summary>
        /// Loads the paying office with the given id into a new oZahlStelle and stores it in
        /// _zahlstelle, using only the first matching row. If no row matches, it throws a
        /// LannetorIsoException naming the id, which the calling Get method rethrows with its own
        /// wrapping.
        /// </summary>
        private void SetCurrentZahlStelle(int ZahlStelleId)
        {
            string tableName = "Tbl";
            DataSet ds = _sqlManager.CreateSqlDataset("SELECT *  FROM TbGmxZahlStellen WHERE TbGmxZahlStellen_ID=" + ZahlStelleId.ToString(),tableName );
            // Rows.Count is checked first, so an empty result leads to the exception below rather
            // than an index error.
            DataRow row = ds.Tables[tableName].Rows.Count > 0 ? ds.Tables[tableName].Rows[0] : null;

            if (row == null)
                throw new LannetorIsoException("Keine Zahlstelle mit der Id " + ZahlStelleId.ToString() + " gefunden");

            // Columns map one to one onto the new object, with BClNr trimmed. Aktivcode and
            // DefaultWert go through Convert.ToBoolean, which accepts "True" or "False" in any
            // letter case and throws FormatException for other text such as "1".
            _zahlstelle = new oZahlStelle
                              {
                                  Absender1 = _sqlManager.GetFieldValue(row, "ABSENDER1"),
                                  Absender2 = _sqlManager.GetFieldValue(row, "ABSENDER2"),
                                  Absender3 = _sqlManager.GetFieldValue(row, "ABSENDER3"),
                                  AbsenderOrt = _sqlManager.GetFieldValue(row, "ABSENDERORT"),
                                  AbsenderPlz = _sqlManager.GetFieldValue(row, "ABSENDERPLZ"),
                                  Aktivcode = Convert.ToBoolean(_sqlManager.GetFieldValue(row, "AKTIVCODE")),
                                  AnzStellenRef = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "ANZSTELLENREF")),
                                  ArchivPfad = _sqlManager.GetFieldValue(row, "ARCHIV"),
                                  Art = _sqlManager.GetFieldValue(row, "ART"),
                                  BankPost = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "BANKPOST")),
                                  BclNr = _sqlManager.GetFieldValue(row, "BClNr").Trim(),
                                  Bez = _sqlManager.GetFieldValue(row, "BEZ"),
                                  DateiName = _sqlManager.GetFieldValue(row, "DateiName"),
                                  DefaultBelegArt = _sqlManager.GetFieldValue(row, "DEFAULTBELEGART"),
                                  DefaultWert = Convert.ToBoolean(_sqlManager.GetFieldValue(row, "DEFAULTWERT")),
                                  Device = _sqlManager.GetFieldValue(row, "DEVICE"),
                                  DtaLaufNr = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "DTALAUFNR")),
                                  EsrCode = _sqlManager.GetFieldValue(row, "ESRCODE"),
                                  FaktnrLen = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "FAKTNRLEN")),
                                  FaktNrPos = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "FAKTNRPOS")),
                                  IbanKonto = _sqlManager.GetFieldValue(row, "IBANKonto"),
                                  Ident = _sqlManager.GetFieldValue(row, "IDENT"),
                                  KAbSender = _sqlManager.GetFieldValue(row, "KABSENDER"),
                                  KAuftragGeber = _sqlManager.GetFieldValue(row, "KAUFTRAGGEBER"),
                                  KontoNr = _sqlManager.GetFieldValue(row, "KONTONR"),
                                  KontoNrPos = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "KONTONRPOS")),
                                  LastKonto = _sqlManager.GetFieldValue(row, "LASTKONTO"),
                                  RefZeile = _sqlManager.GetFieldValue(row, "REFZEILE"),
                                  SchuldRefNr = _sqlManager.GetFieldValue(row, "SCHULDREFNR"),
                                  TaxKonto = _sqlManager.GetFieldValue(row, "TAXKONTO"),
                                  TbFibKontoId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TBFIBKONTO_ID")),
                                  TbFibKontoIdGut = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbFibKonto_ID_Gut")),
                                  TbFibKontoIdLast = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbFibKonto_ID_Last")),
                                  TbFibKontoIdScharnier = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbFibKonto_ID_Scharnier")),
                                  TbFibKontoIdTax = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbFibKonto_ID_Tax")),
                                  TbFibWrgId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TBFIBWRG_ID")),
                                  TbGmxSachGebieteIds = _sqlManager.GetFieldValue(row, "TbGmxSachgebiete_IDs"),
                                  TeilNr = _sqlManager.GetFieldValue(row, "TEILNR"),
                                  TeilNrBank = _sqlManager.GetFieldValue(row, "TEILNRBANK"),
                                  VAdresse1 = _sqlManager.GetFieldValue(row, "VADRESSE1"),
                                  VAdresse2 = _sqlManager.GetFieldValue(row, "VADRESSE2"),
                                  VAdresse3 = _sqlManager.GetFieldValue(row, "VADRESSE3"),
                                  VAdresse4 = _sqlManager.GetFieldValue(row, "VADRESSE4"),
                                  ZahlArt = _sqlManager.GetFieldValue(row, "ZahlArt"),
                                  ZahlSt = _sqlManager.GetFieldValue(row, "ZAHLST"),
                                  ZahlStCd = _sqlManager.GetFieldValue(row, "ZAHLST_CD"),
                                  BIC = _sqlManager.GetFieldValue(row, "BIC")
                              };
        }

        /// <summary>
        /// Maps one row of GetZahlungsVorschlagQueryString into _pain001 with Source "FIB". The QR
        /// probe here must match the one in the query builder, because QrCodeName is read only when
        /// that query selected it. The probe runs again for every row.
        /// </summary>
        private void FillPain001Fibu(DataRow row)
        {
            //'Sicherheitspruefung um zu schauen ob Qrcodes vorhanden sind

            bool hasQrCodes = _sqlManager.TableExists("TbKrePostenQrCode");
            // The column check runs only when the table exists, so hasQrCodes requires both.
            if (hasQrCodes)
                hasQrCodes = _sqlManager.FieldExists("TbKrePostenQrCode", "StrasseOrAdrLine1");

            try
            {
                // ZahlungId takes the creditor id from TbKreKreditoren_ID, while PostenId takes
                // the item id.
                _pain001.ZahlungId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbKreKreditoren_ID"));
                _pain001.PostenId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "KrePosten_ID"));
                _pain001.AdrPersonId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbAdrPerson_ID"));
                _pain001.BeguenstigterAdr1 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Beg_Adr1"));
                _pain001.BeguenstigterAdr2 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Beg_Adr2"));
                _pain001.BeguenstigterAdr3 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Beg_Adr3"));
                _pain001.BeguenstigterAdr4 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Beg_Adr4"));
                _pain001.Mitteilung1 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung1"));
                _pain001.Mitteilung2 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung2"));
                _pain001.Mitteilung3 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung3"));
                _pain001.Mitteilung4 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung4"));
                _pain001.EndBeguenstigterAdr1 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBeg_Adr1"));
                _pain001.EndBeguenstigterAdr2 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBeg_Adr2"));
                _pain001.EndBeguenstigterAdr3 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBeg_Adr3"));
                _pain001.EndBeguenstigterAdr4 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBeg_Adr4"));
                _pain001.EndBeguenstigterBankKtoNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBegBankKtoNr"));
                _pain001.EndBeguenstigterOrt = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBegOrt"));
                _pain001.EndBeguenstigterLand = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "EndBegLand"));
                _pain001.BelegNrFaktura = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "BelegNrFak"));
                // Valuta comes from the item's EndVerfall, not from the Valuta column the query
                // also selects.
                _pain001.Valuta = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "EndVerfall"));
                _pain001.SkontoVerfall = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "SkontoVerfall"));
                _pain001.BelegDatum = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "BelegDatum"));
                _pain001.Brutto = decimal.Round(Convert.ToDecimal(_sqlManager.GetFieldValue(row, "Brutto")), 2);
                _pain001.Netto = decimal.Round(Convert.ToDecimal(_sqlManager.GetFieldValue(row, "Netto")), 2);

                // Skonto defaults to zero when the column is empty and, unlike Brutto and Netto,
                // is not rounded.
                _pain001.Skonto = decimal.Zero;
                if (!string.IsNullOrEmpty(_sqlManager.GetFieldValue(row, "Skonto")))
                    _pain001.Skonto = Convert.ToDecimal(_sqlManager.GetFieldValue(row, "Skonto"));

                _pain001.KontoNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "BankKtoNr"));
                _pain001.Iban = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "IBAN")).ToUpper();
                // The query pads clearing numbers of two or more characters to five digits and
                // returns an empty string otherwise. For example, 9000 becomes 09000, while 7
                // becomes empty and goes to the fallback below.
                _pain001.BankClearingNr = _sqlManager.GetFieldValue(row, "BClNr").Trim();
                if (string.IsNullOrEmpty(_pain001.BankClearingNr))
                    _pain001.BankClearingNr = Converter.HelpSetGetBankClearingNummer(_pain001, true);

                _pain001.ZahlungsArt = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "ZWegArt_Cd"));
                //V = ESR-Zahlung, I= IBAN-Zahlung, Q= QRR-Zahlung , T= Tax Payment
                switch (_pain001.ZahlungsArt)
                {
                    case "V":
                        _pain001.Iban = "";
                        _pain001.KontoNr = "";
                        break;

                    case "I":
                        _pain001.KontoNr = "";
                        break;
                }
                _pain001.Teilnehmer = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "TlNr"));
                // Spaces and Environment.NewLine are removed after ConvertToSwift, so the stored
                // reference holds neither. For example, "RF18 5390" becomes "RF185390".
                _pain001.ReferenzNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "ReferenzNr")).Replace(" ","").Replace(Environment.NewLine, "");
                _pain001.ReferenzNrPz = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "ReferenzNrPz"));
                _pain001.Sammelkonto = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Sammelkonto"));
                _pain001.BelegNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Beleg_Nr"));
                if (_pain001.BelegNrFaktura == "") _pain001.BelegNrFaktura = _pain001.BelegNr; // If Fakturanummer ist empty, BelegNr must be taken
                _pain001.Waehrungscode = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Waehrungscode")).ToUpper();
                _pain001.Source = "FIB";
                // LaufId is the payment series id, the same value the query filters on.
                _pain001.LaufId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbFibSerie_ID_Zahl"));
                _pain001.KreditorName = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorName")), 70);
                // Leading spaces are dropped only after the cut to 70 characters, so the stored
                // name can end up shorter than 70.
                _pain001.KreditorName = _pain001.KreditorName.TrimStart(' ');
                _pain001.KreditorStrasse = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorStrasse")), 70);
                _pain001.KreditorHausNr = ValidateHausNummer(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorHausNr")));
                _pain001.KreditorPlz = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorPlz")), 16);
                _pain001.KreditorOrt = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorOrt")), 35);
                _pain001.KreditorLand = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "KreditorLand")).ToUpper();
                _pain001.Bic = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "BIC")).ToUpper().Trim(' ');
                _pain001.AdressTyp = "S";//Es wird immer die Strasse-Adresse verwendet
                // HasQrCode is reset first so it is false on databases without the QR table.
                _pain001.HasQrCode = false;
                if (hasQrCodes)
                {
                    // A non-empty QR name marks the item as a QR payment.
                    _pain001.QrCodeName = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "QrCodeName"));
                    _pain001.HasQrCode = !string.IsNullOrEmpty(_pain001.QrCodeName);

                    if (_pain001.HasQrCode)
                    {
                        // For a QR record the clearing number from the row is discarded.
                        // BankClearingNr is set to "0" before the helper runs, so the helper
                        // receives that value. By this point the switch may already have cleared
                        // IBAN or account number.
                        _pain001.BankClearingNr = "0";
                        _pain001.BankClearingNr = Converter.HelpSetGetBankClearingNummer(_pain001, true);
                    }
                }
                //ESR
                if (!string.IsNullOrEmpty(_pain001.EndBeguenstigterBankKtoNr) && !string.IsNullOrEmpty(_pain001.EndBeguenstigterLand))
                    GetAnschriftEndbeguenstigsterAndSubstitute(_pain001);
                
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @FibPain001.FillPain001Fibu", ex);
                throw new LannetorIsoException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Cuts value to at most laenge characters; for example, a 75-character street with laenge
        /// 70 keeps its first 70. Shorter values are returned as they are, and value must not be
        /// null.
        /// </summary>
        private string CheckAndRemoveString(string value, int laenge)
        {
            if (value.Length > laenge)
                return value.Substring(0, laenge);
            return value;
        }

        /// <summary>
        /// Moves the final beneficiary into the payee fields. Mitteilung4 is overwritten with a
        /// note naming the original creditor, so this line must run before KreditorName is
        /// replaced, and any earlier Mitteilung4 text is lost. HausNr and Land are copied without
        /// the length cut and upper-casing used in FillPain001Fibu. Iban takes
        /// EndBeguenstigterBankKtoNr even where the switch had cleared it.
        /// </summary>
        private void GetAnschriftEndbeguenstigsterAndSubstitute(oPain001 pain001)
        {
            //Angaben Endbeguenstigter in der Mitteilung
            pain001.Mitteilung4 = " Urspruengliche Rechnung an " + pain001.KreditorName;

            pain001.KreditorName = CheckAndRemoveString(pain001.EndBeguenstigterAdr1, 70);
            pain001.KreditorStrasse = CheckAndRemoveString(pain001.EndBeguenstigterAdr2, 70);
            pain001.KreditorHausNr = pain001.EndBeguenstigterAdr3;
            pain001.KreditorPlz = CheckAndRemoveString(pain001.EndBeguenstigterAdr4, 16);
            pain001.KreditorOrt = CheckAndRemoveString(pain001.EndBeguenstigterOrt, 35);
            pain001.KreditorLand = pain001.EndBeguenstigterLand;
            pain001.Iban = pain001.EndBeguenstigterBankKtoNr;
        }

        /// <summary>
        /// Finde heraus ob die Hausnummer kuerzer als 16 ist, wenn nicht dann wird nur die ersten 16 Stellen genommen        
        /// </summary>
        /// <param name="hausnr"></param>
        /// <returns></returns>
        private string ValidateHausNummer(string hausnr)
        {
            // Null is returned as null, so callers receive a null house number unchanged.
            if (hausnr == null) return hausnr;

            int laenge = hausnr.Length;

            // Capping the length lets one Substring call cover both cases: "12a" stays "12a", and
            // a 20-character value keeps its first 16.
            if (laenge > 16) laenge = 16;
            return hausnr.Substring(0, laenge);
        }

        /// <summary>
        /// Query string for the payment proposal (Zahlungsvorschlag) of the creditor items
        /// </summary>
        /// <param name="serieId"></param>
        /// <param name="buchhaltungId"></param>
        /// <returns></returns>
        private string GetZahlungsVorschlagQueryString(int serieId, int buchhaltungId)
        {
            //Prüfung SEDEX wird verwendet
            bool hasSedex = _sqlManager.TableExists("TbGmxSedexCountry");

            //'Sicherheitspruefung um zu schauen ob Qrcodes vorhanden sind
            bool hasQrCodes = _sqlManager.TableExists("TbKrePostenQrCode");
            // These probes decide which optional columns and joins go into the query.
            // FillPain001Fibu reads QrCodeName only under the same QR condition. EndBegOrt and
            // EndBegLand are always selected, as empty strings when the column is missing, so the
            // Fill code can read them on any schema.
            bool hasEndBegLand = _sqlManager.FieldExists("TbKrePostenZweg", "EndBegLand");
            if (hasQrCodes)
                hasQrCodes = _sqlManager.FieldExists("TbKrePostenQrCode", "StrasseOrAdrLine1");

            // Non-RF references are stripped of CR LF and spaces and left-padded with zeros to 27
            // characters. For example, "12 345" becomes 22 zeros followed by 12345, and longer
            // values keep their last 27 characters; RF references are only stripped. KreditorName
            // is first name, a space and name, or just the name when the first name is empty.
            string queryString = @"SELECT TbKrePosten.TbKreKreditoren_ID, TbKrePosten.TbKrePosten_ID AS [KrePosten_ID], LTRIM(ISNULL(TbKrePosten.BelegNrFak,'')) BelegNrFak, 
                        TbKrePosten.BelegNr Beleg_Nr, TbKrePosten.BelegDatum, TbKrePosten.Saldo, TbKrePosten.Skonto, 
	                    TbKrePosten.SkontoVerfall, TbKrePosten.EndVerfall, TbKrePosten.ZWegArt_Cd, ISNULL(TbKrePostenZweg.TransArt,'') TransArt, 
                        BClNr = CASE WHEN LEN(ISNULL(TbKrePostenZweg.BClNr,''))>1 THEN  RIGHT(replicate('0',5) + CAST(TbKrePostenZweg.BClNr AS VARCHAR(20)),5) ELSE '' END 
                        , TbKrePostenZweg.PcNr, TbKrePostenZweg.TlNr, 
                        CASE WHEN LEN(ISNULL(TbKrePostenZweg.REFERENZNR,'')) >0 AND LEFT(ISNULL(TbKrePostenZweg.REFERENZNR,' '),2)<>'RF' 
                            THEN RIGHT(REPLICATE('0',27) + REPLACE(REPLACE(TbKrePostenZweg.REFERENZNR, CHAR(13) + CHAR(10),''),' ','') ,27) 
                        ELSE REPLACE(REPLACE(TbKrePostenZweg.REFERENZNR, CHAR(13) + CHAR(10),''),' ','') END ReferenzNr
                        , TbKrePostenZweg.ReferenzNrPz, TbKrePostenZweg.BankKtoNr, UPPER(TbKrePostenZweg.IBAN) IBAN, TbKrePostenZweg.BIC, TbKrePostenZweg.Beg_Adr1,
                        TbKrePostenZweg.Beg_Adr2, TbKrePostenZweg.Beg_Adr3, 
	                    TbKrePostenZweg.Beg_Adr4, TbKrePosten.Valuta, TbKrePosten.Brutto, TbKrePosten.Netto, TbKrePosten.Soll, TbKrePosten.Datentraeger,  
                        TbKrePostenZweg.EndBeg_Adr1, TbKrePostenZweg.EndBeg_Adr2, 
	                    TbKrePostenZweg.EndBeg_Adr3, TbKrePostenZweg.EndBeg_Adr4, TbKrePostenZweg.EndBegBankKtoNr, TbKrePostenZweg.Auf_Adr1, TbKrePostenZweg.Auf_Adr2, TbKrePostenZweg.Auf_Adr3,
	                    TbKrePostenZweg.Auf_Adr4, LTRIM(RTRIM(TbKrePostenZweg.Mitteilung1)) Mitteilung1, LTRIM(RTRIM(TbKrePostenZweg.Mitteilung2)) Mitteilung2, 
                        LTRIM(RTRIM(TbKrePostenZweg.Mitteilung3)) Mitteilung3, LTRIM(RTRIM(TbKrePostenZweg.Mitteilung4)) Mitteilung4, TbKrePostenZweg.ZahlungsInst1, 
	                    TbKrePostenZweg.ZahlungsInst2, TbKrePostenZweg.ZahlungsInst3, TbKrePostenZweg.ZahlungsInst4, TbFibKonto.KontoNr AS Sammelkonto , J.Jahr, Ser.bez Seriename, 
                        TbKreKreditoren.TbAdrPerson_Id , TbFibWrg.ISOCODE Waehrungscode, TbKrePosten.TbFibSerie_ID_Zahl
                        ,ISNULL(adr.vorname,'') + CASE WHEN ISNULL(adr.vorname,'')<>'' THEN ' ' ELSE '' END +  Adr.name KreditorName, Adr.Strasse KreditorStrasse , 
                         Adr.HAUSNR KreditorHausNr, Adr.PLZ KreditorPlz , Adr.ORT KreditorOrt ,  ";
            //Prüfung SEDEX wird verwendet wenn ja dann wird KreditorLand mit ISO Code 2 gefüllt,
            //wenn nicht dann werden die ersten zwei Zeichen vom FFTEXT1 im Code verwendet
            if (hasSedex)
                queryString += @" KreditorLand = (SELECT LEFT(ISNULL((SELECT TOP 1 Iso2code from VwSedexLand WHERE codekey = Adr.Land_cd),'CH'),2))";
            else
                queryString += @" KreditorLand =(SELECT LEFT(ISNULL((SELECT TOP 1 LEFT(FFTXT1, 2) from tbGmxCode WHERE CODEART = 'TB112' AND Codekey = Adr.Land_cd), 'CH'),2))";

            // This column needs the LEFT JOIN on Qrcode that is added below under the same flag.
            if (hasQrCodes)
                queryString += @", Qrcode.Name QrCodeName ";

            if (hasEndBegLand)
                queryString += @", TbKrePostenZweg.EndBegOrt,  TbKrePostenZweg.EndBegLand ";
            else
                queryString += @", '' EndBegOrt, '' EndBegLand ";

            // The currency join falls back to TBFIBWRG_ID 1 when the item has none.
            queryString += @" FROM TbKrePosten INNER JOIN TbKrePostenZweg ON TbKrePosten.TbKrePosten_ID = TbKrePostenZweg.TbKrePosten_ID 
		        INNER JOIN TbKreKreditoren ON TbKreKreditoren.TbKreKreditoren_ID = TbKrePosten.TbKreKreditoren_ID
                INNER JOIN TbFibKonto ON TbKrePosten.TbFibKonto_ID = TbFibKonto.TbFibKonto_ID 
		        INNER JOIN TbFibSerie ser ON TbKrePosten.TbFibSerie_ID = Ser.TbFibSerie_ID 
		        INNER JOIN tbfibperiode per on ser.TBFIBPERIODE_ID = per.TBFIBPERIODE_ID 
		        INNER JOIN TbFibPerJahr pj on pj.TbFibPeriode_ID = per.TBFIBPERIODE_ID 
		        INNER JOIN TBFIBJAHR j on j.TBFIBJAHR_ID = pj.TbFibJahr_ID  
                LEFT JOIN TBFIBWRG ON isnull(TbKrePosten.TBFIBWRG_ID,1) = TBFIBWRG.TBFIBWRG_ID
                LEFT JOIN VWAdrPersonAdrAdressStrasseToday Adr on TbKreKreditoren.TbAdrPerson_Id = adr.TBADRPERSON_ID";

            if (hasQrCodes)
                queryString += @" LEFT JOIN TbKrePostenQrCode Qrcode ON TBKREPOSTEN.TBKREPOSTEN_ID = Qrcode.TbKrePosten_ID ";

            // Only items with a positive Netto and a MAIN address are taken. Because adr.AdressArt
            // is tested in WHERE, a creditor without a matching address row yields no item despite
            // the LEFT JOIN. More than one QR row per item would repeat that item.
            queryString += @" WHERE  TbKrePosten.Netto > 0 AND adr.AdressArt='MAIN' AND TbKrePosten.TbFibSerie_ID_Zahl=" + serieId.ToString();
            queryString += @" AND j.TbFibBuchhaltung_ID = " + buchhaltungId.ToString();
            // The sort order comes from the accounting's setup through
            // ZahlungsvorschlagSortierung.
            queryString += @" ORDER BY " + ZahlungsvorschlagSortierung(buchhaltungId);

            return queryString;
        }

        /// <summary>
        ///  Query string for debitor 
        /// </summary>
        /// <param name="rueckzahlungId"></param>
        /// <returns></returns>
        private string GetDebRueckZahlungsQueryString(int rueckzahlungId)
        {
            //Prüfung SEDEX wird verwendet
            bool hasSedex = _sqlManager.TableExists("TbGmxSedexCountry");

            // The first part of the UNION covers payments to the debitor itself
            // (ZahlungAnVertreter 0), using the address of the debitor record, so its CASE always
            // yields adr.TbAdrPerson_ID. Brutto and Netto both come from the detail's Saldo, the
            // currency defaults to CHF, and LaufId is the refund id.
            string queryString = @"select z.TbDebRueckZahlung_ID , d.TbDebRueckZahlungDetail_ID  ZahlungId, p.TbDebPosten_ID ,
                        TbAdrPerson_ID = CASE WHEN ISNULL(v.ZahlungAnVertreter,0) <>0 THEN 
		                        --Absicherung
		                        CASE WHEN ISNULL(v.TbAdrPerson_ID_Vertreter,0) <>0 THEN 
			                        TbAdrPerson_ID_Vertreter ELSE adr.TbAdrPerson_ID END
	                        ELSE adr.TbAdrPerson_ID END , 
                        zst.TbGmxZahlStellen_id, 
                        Waehrungscode = ISNULL(w.IsoCode,'CHF'),
                        d.Saldo AS Brutto, d.Saldo AS Netto, 
                        CAST(v.Betreff AS VARCHAR(MAX)) AS Mitteilung1, CAST(p.Betreff AS VARCHAR(MAX)) Mitteilung2, '' Mitteilung3, '' Mitteilung4,
                        v.KontoNr AS BankKtoNr, UPPER(v.IBANKonto) AS IBAN, 
                        v.BIC, RIGHT(replicate('0',5) + CAST(v.BclNr AS VARCHAR(20)),5)  AS BclNr ,z.AusfuehrDatum Valuta
                        ,p.FAKTDAT ,p.FAKTNR ,Zahlungsart= v.Zahl_CD
                        , LaufId =z.TbDebRueckZahlung_ID 
                        ,ISNULL(adr.vorname,'') + CASE WHEN ISNULL(adr.vorname,'')<>'' THEN ' ' ELSE '' END +  Adr.name KreditorName, Adr.Strasse KreditorStrasse , 
                         Adr.HAUSNR KreditorHausNr, Adr.PLZ KreditorPlz , Adr.ORT KreditorOrt ,";
            // KreditorLand is chosen as in the creditor query. It is the ISO2 code from
            // VwSedexLand when the Sedex table exists, otherwise the first two characters of
            // FFTXT1 for code type TB112, with CH when nothing matches.
            if (hasSedex)
                queryString += @"KreditorLand = (SELECT LEFT(ISNULL((SELECT TOP 1 Iso2code from VwSedexLand WHERE codekey = Adr.Land_cd), 'CH'),2))";
            else
                queryString += @"KreditorLand =(SELECT LEFT(ISNULL((SELECT TOP 1 LEFT(FFTXT1, 2) from tbGmxCode WHERE CODEART = 'TB112' AND Codekey = Adr.Land_cd), 'CH'),2))";

            // Only detail lines with a non-zero Rueckzahlung in the given refund run are selected.
            // Each must also go through a payment link that matches the item's Sachgebiet and is
            // active; the aktiv test is appended next.
            queryString += @" FROM TbDebRueckZahlung z
                        INNER JOIN TbDebRueckZahlungDetail d ON z.TbDebRueckZahlung_ID = d.TbDebRueckZahlung_ID
                        INNER JOIN TbDebPosten p ON d.TbDebPosten_ID = p.TbDebPosten_ID
                        INNER JOIN TbDebDebitor deb  ON p.TbDebDebitor_ID_Adr = deb.TbDebDebitor_ID
                        INNER JOIN TbDebZahlVerb v ON deb.TbDebDebitor_ID = v.TbDebDebitor_ID AND p.TbGmxSachgebiete_ID = v.TbGmxSachgebiete_ID
                        INNER JOIN TbGmxZahlStellen zst ON z.TbGmxZahlStellen_ID = zst.TbGmxZahlStellen_ID
                        LEFT JOIN VWAdrPersonAdrAdressStrasseToday Adr ON Adr.TBADRPERSON_ID=deb.TBADRPERSON_ID
                        LEFT JOIN TBFIBWRG w ON zst.TBFIBWRG_ID = w.TBFIBWRG_ID
                        WHERE d.Rueckzahlung <> 0  AND adr.AdressArt='MAIN' AND ISNULL(v.ZahlungAnVertreter,0) = 0
                        AND z.TbDebRueckZahlung_ID = " + rueckzahlungId.ToString();

            // The second part covers payments to a representative (ZahlungAnVertreter non-zero).
            // Here the CASE returns TbAdrPerson_ID_Vertreter when it is non-zero, otherwise the
            // address person.
            queryString += @"And v.aktiv = '1' 
            UNION             
            select z.TbDebRueckZahlung_ID , d.TbDebRueckZahlungDetail_ID  ZahlungId, p.TbDebPosten_ID ,
                        TbAdrPerson_ID = CASE WHEN ISNULL(v.ZahlungAnVertreter,0) <>0 THEN 
		                        --Absicherung
		                        CASE WHEN ISNULL(v.TbAdrPerson_ID_Vertreter,0) <>0 THEN 
			                        TbAdrPerson_ID_Vertreter ELSE adr.TbAdrPerson_ID END
	                        ELSE adr.TbAdrPerson_ID END , 
                        zst.TbGmxZahlStellen_id, 
                        Waehrungscode = ISNULL(w.IsoCode,'CHF'),
                        d.Saldo AS Brutto, d.Saldo AS Netto, 
                        CAST(v.Betreff AS VARCHAR(MAX)) AS Mitteilung1, CAST(p.Betreff AS VARCHAR(MAX)) Mitteilung2, '' Mitteilung3, '' Mitteilung4,
                        v.KontoNr AS BankKtoNr, UPPER(v.IBANKonto) AS IBAN, 
                        v.BIC, RIGHT(replicate('0',5) + CAST(v.BclNr AS VARCHAR(20)),5)  AS BclNr ,z.AusfuehrDatum Valuta
                        ,p.FAKTDAT ,p.FAKTNR ,Zahlungsart= v.Zahl_CD
                        , LaufId =z.TbDebRueckZahlung_ID 
                        ,ISNULL(adr.vorname,'') + CASE WHEN ISNULL(adr.vorname,'')<>'' THEN ' ' ELSE '' END +  Adr.name KreditorName, Adr.Strasse KreditorStrasse , 
                         Adr.HAUSNR KreditorHausNr, Adr.PLZ KreditorPlz , Adr.ORT KreditorOrt ,";
            if (hasSedex)
                queryString += @"KreditorLand = (SELECT LEFT(ISNULL((SELECT TOP 1 Iso2code from VwSedexLand WHERE codekey = Adr.Land_cd), 'CH'),2))";
            else
                queryString += @"KreditorLand =(SELECT LEFT(ISNULL((SELECT TOP 1 LEFT(FFTXT1, 2) from tbGmxCode WHERE CODEART = 'TB112' AND Codekey = Adr.Land_cd), 'CH'),2))";

            // The address join uses TbAdrPerson_ID_Vertreter, or the item's TbAdrPerson_ID_Versand
            // when that is NULL.
            queryString += @" FROM TbDebRueckZahlung z
                        INNER JOIN TbDebRueckZahlungDetail d ON z.TbDebRueckZahlung_ID = d.TbDebRueckZahlung_ID
                        INNER JOIN TbDebPosten p ON d.TbDebPosten_ID = p.TbDebPosten_ID
                        INNER JOIN TbDebDebitor deb  ON p.TbDebDebitor_ID_Adr = deb.TbDebDebitor_ID
                        INNER JOIN TbDebZahlVerb v ON deb.TbDebDebitor_ID = v.TbDebDebitor_ID AND p.TbGmxSachgebiete_ID = v.TbGmxSachgebiete_ID
                        INNER JOIN TbGmxZahlStellen zst ON z.TbGmxZahlStellen_ID = zst.TbGmxZahlStellen_ID
                        LEFT JOIN VWAdrPersonAdrAdressStrasseToday Adr ON Adr.TBADRPERSON_ID=
                            ISNULL(v.TbAdrPerson_ID_Vertreter, p.TbAdrPerson_ID_Versand)
                        LEFT JOIN TBFIBWRG w ON zst.TBFIBWRG_ID = w.TBFIBWRG_ID
                        WHERE d.Rueckzahlung <> 0  AND adr.AdressArt='MAIN'
                        and ISNULL(v.ZahlungAnVertreter,0) <> 0
                        AND z.TbDebRueckZahlung_ID = " + rueckzahlungId.ToString();          

            // UNION drops rows that are identical in every column. ORDER BY applies to the
            // combined result, sorting by invoice number and then amount.
            queryString += @"And v.aktiv = '1' 
            ORDER BY FaktNr, d.Saldo";

            return queryString;
        }

        /// <summary>
        /// The sortation for ZAVO
        /// </summary>
        /// <param name="buchhaltungId"></param>
        /// <returns></returns>
        private string ZahlungsvorschlagSortierung(int buchhaltungId)
        {
            // Reads SortZahlvorschlag from TBKRESETUP for the accounting. An empty value returns
            // the default order BelegNr, Beg_Adr1, EndVerfall.
            string sortwhat = _sqlManager.GetFieldValue("SortZahlvorschlag", "SELECT SortZahlvorschlag FROM TBKRESETUP WHERE TbFibBuchhaltung_ID = " + buchhaltungId.ToString());

            var strSort = " TbKrePosten.BelegNr, TbKrePostenZweg.Beg_Adr1, TbKrePosten.EndVerfall";

            if (string.IsNullOrEmpty(sortwhat))
                return strSort;

            switch (sortwhat.ToLower())
            {
                case "tbkresetup.belegnr":
                    strSort = " TbKrePosten.BelegNr ,TbKrePostenZweg.Beg_Adr1 ,TbKrePosten.EndVerfall";
                    break;

                case "tbkrepostenzweg.beg_adr1":
                    strSort = " TbKrePostenZweg.Beg_Adr1, TbKrePosten.BelegNr, TbKrePosten.EndVerfall";
                    break;

                case "tbkreposten.endverfall":
                    strSort = " TbKrePosten.EndVerfall ,TbKrePostenZweg.Beg_Adr1 ,TbKrePosten.BelegNr";
                    break;

                case "tbkreposten.zahlungsbetrag":
                    strSort = " TbKrePosten.Zahlungsbetrag, TbKrePosten.Saldo, TbKrePostenZweg.Beg_Adr1 ,TbKrePosten.BelegNr, TbKrePosten.EndVerfall";
                    break;

                case "tbfibkonto.kontonr":
                    strSort = " ISNULL(Tbfibkonto.Kontonr,'Diverse'), TbKrePostenZweg.Beg_Adr1, TbKrePosten.BelegNr, TbKrePosten.EndVerfall";
                    break;

                default:
                    strSort = " TbKrePosten.BelegNr, TbKrePostenZweg.Beg_Adr1, TbKrePosten.EndVerfall";
                    break;
            }
            return strSort;
        }
        
            

        #region Pain008

        /// <summary>
        /// Load PAIN008 Positions
        /// </summary>
        /// <param name="auftragnummer"></param>
        /// <param name="faelligkeitsdatum"></param>
        /// <returns></returns>
        public List<IFibPain008> GetFibPain008(int auftragnummer, DateTime faelligkeitsdatum)
        {
            // Loads the direct debit lines for one order number due on faelligkeitsdatum, one
            // oPain008 per row, then the paying office of the first row. Each line gets its own
            // local object, so FillPain008 takes it as a parameter instead of using _pain001.
            try
            {
                _sqlManager = new SqlManager();

                // This check is inside the try, so a failed connection is caught and rethrown; no
                // location tag is added anywhere in this method.
                if (!_sqlManager.CreateConnection(_datasource, _database, _UserName, _Password))
                    throw new LannetorIsoException("Abbruch, weil die Datenverbindung konnte nicht erstellt werden");

                //Load Direct Debit Transactions
                const string tableName = "Tbl";
                var ds = _sqlManager.CreateSqlDataset(GetPain008QueryString(auftragnummer, faelligkeitsdatum), tableName);
                var listOfPain = new List<IFibPain008>();
                foreach (DataRow row in ds.Tables[tableName].Rows)
                {
                    var item = new oPain008();
                    FillPain008(row, item);
                    listOfPain.Add(item);
                    item = null;//das Spiel beginn von neue
                }

                // With no rows the office is not loaded and _zahlstelle keeps its earlier value.
                if (listOfPain.Count > 0) SetCurrentZahlStelle(listOfPain[0].ZahlStelle);
                return listOfPain;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                throw new LannetorIsoException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Fill PAIN008
        /// </summary>
        /// <param name="row"></param>
        private void FillPain008(DataRow row, oPain008 pain008)
        {
            // Maps one row of GetPain008QueryString into the given object. The fields named
            // Kreditor hold the address chosen by the query, either the representative's or the
            // debitor's.
            try
            {
                pain008.ZahlungId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "ZahlungId"));
                pain008.PostenId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbDebPosten_ID"));
                pain008.AdrPersonId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbAdrPerson_ID"));
                pain008.ZahlStelle = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "TbGmxZahlStellen_id"));
                pain008.Mitteilung1 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung1"));
                pain008.Mitteilung2 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung2"));
                pain008.Mitteilung3 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung3"));
                pain008.Mitteilung4 = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Mitteilung4"));
                pain008.BelegNrFaktura = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "FAKTNR"));
                pain008.Valuta = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "Valuta"));
                pain008.BelegDatum = Convert.ToDateTime(_sqlManager.GetFieldValue(row, "FAKTDAT"));
                // Netto comes from the row's Betrag, aliased in the query.
                pain008.Netto = decimal.Round(Convert.ToDecimal(_sqlManager.GetFieldValue(row, "Netto")), 2);
                //Kontoinformation die by LSV/DD von Schweizer Post bekommen wurde 
                pain008.KontoNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "PostKontoNr"));
                // The IBAN is not upper-cased here. The BIC below is upper-cased but does not go
                // through ConvertToSwift.
                pain008.Iban = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "IBANKonto"));
                // The query returns V.BClNr without padding, which is why the 9000 case below is
                // needed.
                pain008.BankClearingNr = _sqlManager.GetFieldValue(row, "BclNr").Trim();
                if (string.IsNullOrEmpty(pain008.BankClearingNr))
                    pain008.BankClearingNr = Converter.HelpSetGetBankClearingNummer(pain008, false);
                // Only the exact value "9000" is padded; other four-digit numbers stay as read.
                if (pain008.BankClearingNr == "9000") pain008.BankClearingNr = "09000"; //Comes without 09000
                pain008.Waehrungscode = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Waehrungscode"));
                pain008.Bic = _sqlManager.GetFieldValue(row, "BIC").ToUpper();
                pain008.Source = "DEB";
                // Name comes before first name here, the reverse of the pain.001 queries. TrimEnd
                // drops the trailing space when the converted first name is empty, so "Muster" and
                // "" give "Muster".
                pain008.KreditorName = (Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Name")) + " " + Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Vorname"))).TrimEnd();
                pain008.KreditorName = CheckAndRemoveString(pain008.KreditorName, 70);
                pain008.KreditorStrasse = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Strasse")), 70);
                // The house number is not cut to 16 characters in this path.
                pain008.KreditorHausNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "HausNr"));
                pain008.KreditorPlz = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Plz")), 16);
                pain008.KreditorOrt = CheckAndRemoveString(Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "Ort")), 35);
                // The country is always CH, whatever the address.
                pain008.KreditorLand = "CH";
                // LaufId takes the order number, and LaufNr keeps TransLaufNr as a string.
                pain008.LaufId = Converter.TryParseToInt(_sqlManager.GetFieldValue(row, "AuftragsNr"));
                pain008.ReferenzNr = Converter.ConvertToSwift(_sqlManager.GetFieldValue(row, "RefZeileK"));
                pain008.LaufNr = _sqlManager.GetFieldValue(row, "TransLaufNr");
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung, ex);
                throw new LannetorIsoException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Query string to load LSV/DD Directdebit from debitor transactions.
        /// </summary>
        /// <param name="auftragsnummer"></param>
        /// <param name="faelligkeitsdatum"></param>
        /// <returns></returns>
        private string GetPain008QueryString(int auftragsnummer, DateTime faelligkeitsdatum)
        {
            // Selects rows of TbDebBADLSV whose due date equals the yyyyMMdd string, whose order
            // number matches after CONVERT to NUMERIC, and whose address is MAIN. Person id and
            // address use the representative when ZahlungAnVertreter and TbAdrPerson_ID_Vertreter
            // are both non-zero, otherwise the debitor. ORDER BY 28 sorts by TbAdrPerson_ID, the
            // 28th select column, so adding or moving earlier columns changes the sort. Because
            // C.CODEART='TB112' is tested in WHERE, an address with no TB112 code row yields no
            // line.
            return @"SELECT b.TbDebBADLSV_ID ZahlungId ,b.TbDebPosten_ID,  b.TbGmxZahlStellen_ID, P.FaktNr , FaelligkeitsDatum Valuta,
	            b.AuftragsNr, b.TransLaufNr, b.Betrag Netto, b.PostKontoNr, b.Mitteilung1, b.Mitteilung2, b.Mitteilung3, b.Mitteilung4 , v.BankPost,	
	            b.RefZeileK, b.TransArt, P.FaktDat , V.IBANKonto, V.BClNr, v.BIC, Adr.Vorname,Adr.Name, Adr.PLZ, Adr.Ort , LEFT(ISNULL(C.FFTXT2,'CH'),2) Land, Adr.Strasse, Adr.HausNr, 
	             TbAdrPerson_ID = CASE WHEN ISNULL(v.ZahlungAnVertreter,0) <>0 THEN 
		                                    --Absicherung
		                                    CASE WHEN ISNULL(v.TbAdrPerson_ID_Vertreter,0) <>0 THEN 
			                                    TbAdrPerson_ID_Vertreter ELSE d.TbAdrPerson_ID END
	                                    ELSE d.TbAdrPerson_ID END , 
	             V.LSVDDAnVertreter , Waehrungscode = ISNULL(w.IsoCode,'CHF') 
	             FROM TbDebBADLSV B INNER JOIN TbDebPosten P ON B.TbDebPosten_ID = P.TbDebPosten_ID 
	             INNER JOIN TbDebZahlVerb  V ON P.TbDebZahlVerb_ID = V.TbDebZahlVerb_ID 
	             INNER JOIN TbDebDebitor D ON P.TbDebDebitor_ID_Adr = d.TbDebDebitor_ID 
	             INNER JOIN VWAdrPersonAdrAdressStrasseToday Adr 
	             ON Adr.TbAdrPerson_ID = CASE WHEN ISNULL(v.ZahlungAnVertreter,0) <>0 THEN 
	                                    --Absicherung
	                                    CASE WHEN ISNULL(v.TbAdrPerson_ID_Vertreter,0) <>0 THEN 
		                                    v.TbAdrPerson_ID_Vertreter ELSE d.TbAdrPerson_ID END
                                    ELSE (select TBDEBDEBITOR.TBADRPERSON_ID from TBDEBDEBITOR where TBDEBDEBITOR.TBDEBDEBITOR_ID = p.TbDebDebitor_ID_Adr) END
	             INNER JOIN TbGmxZahlStellen zst ON b.TbGmxZahlStellen_ID = zst.TbGmxZahlStellen_ID
                 LEFT JOIN TBGMXCODE C ON C.CODEKEY =  ISNULL(Adr.Land_cd,'CH') 
	             LEFT JOIN TBFIBWRG w ON zst.TBFIBWRG_ID = w.TBFIBWRG_ID
	             WHERE C.CODEART='TB112' AND FaelligkeitsDatum = '" + faelligkeitsdatum.ToString("yyyyMMdd") + "'" +
                    " AND CONVERT(NUMERIC,AuftragsNr) = " + auftragsnummer.ToString() + " AND AdressArt = 'Main' " +
                    "ORDER BY 28 ASC, P.FaktNr, Convert(Numeric, TranslaufNr)";
        }
        #endregion
    }
}
