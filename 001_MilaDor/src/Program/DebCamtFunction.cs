/*
 * Imports payments from a CAMT.054 file (version 04 or 08) into the database. GetDateiUnique must
 * run first: it creates the parser for the chosen format, reads the file's message id and looks
 * that id up, which sets DtaFileId and DateiStatus. DateienLesenUndInDbSpeichern then has that
 * same parser read the payments into _zahlungslist, checks the parameters and calls
 * DatenSpeichern. DatenSpeichern builds SQL from the list. Direct-debit entries (IDebBadLsv) go
 * into a temporary table. Payment entries (IDebEsrZahlung) go into TbDebZaImport with a closing
 * total record. Source decides which kind is imported first.
 */
using MilaDor.Interface;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Data;
using System.Linq;

namespace MilaDor.Program
{
    public class DebCamtFunction
    {
        #region Properties
        /// <summary>
        /// Payments read by the parser; holds both direct-debit and payment entries, which the SQL
        /// builders separate with OfType.
        /// </summary>
        private List<IDebZahlung> _zahlungslist;

        public string DateiName { get; set; }
        /// <summary>
        /// Written into the Visum column of every TbDebZaImport row, the total record included.
        /// </summary>
        private string Visum { get; set; }

        private readonly SqlManager sqlManager;

        /// <summary>
        /// Id of the record found by DateiBereitsVorhanden; reset to 0 before each lookup.
        /// </summary>
        private int DtaFileId { get; set; }
        /// <summary>
        /// File status from that lookup; for Source "ZAHL" it is 0 when a run was found and 2
        /// otherwise.
        /// </summary>
        public int DateiStatus { get; set; }

        private bool IsPostFinance { get; set; }
        /// <summary>
        /// Name of the table that GetSqlForLastSchrift drops, recreates and fills with the
        /// direct-debit rows.
        /// </summary>
        public string NameOfTempTable { get; set; }

        public string ValutaHerkunft { get; set; }
        public int LsvBuchung { get; set; }
        public int LsvValuta { get; set; }
        /// <summary>
        /// Written as TbDebZaLauf_ID into each imported payment row and into the total record.
        /// </summary>
        public int ZahlungslaufId { get; set; }
        /// <summary>
        /// When false, DatenSpeichern also imports the other kind of entry once the first kind's
        /// command has succeeded.
        /// </summary>
        public bool ZahlungOrLastSchriftEinzeln { get; set; }
        /// <summary>
        /// Chooses the import order and the lookup table: "LAST" or "ZAHL". With any other value
        /// DatenSpeichern saves nothing.
        /// </summary>
        public string Source { get; set; }
        public decimal TotalBetrag { get; set; }
        public int AnzahlTxs { get; set; }
        public string DebCamtMsgId { get; set; }

        /// <summary>
        /// Parsers created by GetDateiUnique; only the one for the chosen format is set, and the
        /// later read uses that same instance.
        /// </summary>
        DebCamt054_04 _debCamt054_04;
        DebCamt054_08 _debCamt054_08;

        #endregion




        /// <summary>
        /// Sets up the connection on sqlManager, which every query below reuses; the file name is
        /// read later by GetDateiUnique.
        /// </summary>
        public DebCamtFunction(string datasource, string database, string username, string password, string dateiname, string userDbVisum)
        {
            sqlManager = new SqlManager();
            sqlManager.CreateConnection(datasource, database, username, password);
            DateiName = dateiname;
            Visum = userDbVisum;
        }

        
        /// <summary>
        /// Validates the import settings and throws on the first missing one; otherwise it returns
        /// true, so the caller's if never skips saving. An empty temp table name is rejected, but a
        /// null one passes this check. LsvBuchung and LsvValuta must be non-zero unless
        /// IsPostFinance is set. ValutaHerkunft is required only when it is set.
        /// </summary>
        private bool CheckParameters()
        {
            if (NameOfTempTable!=null && NameOfTempTable.Length == 0)
                throw new LannetorIsoException("CAMT054.Error.ParameterMissing : Der Name der Temporärer Tabelle wurde nicht angegeben", null);
            
            if (LsvBuchung == 0 && !IsPostFinance)
                throw new LannetorIsoException("CAMT054.Error.ParameterMissing : Der Parameter LsvBuchung wurde nicht angegeben", null);
            
            if (LsvValuta == 0 && !IsPostFinance)
                throw new LannetorIsoException("CAMT054.Error.ParameterMissing : Der Parameter LsvValuta wurde nicht angegeben", null);
            
            if (string.IsNullOrEmpty(ValutaHerkunft) && IsPostFinance)
                throw new LannetorIsoException("CAMT054.Error.ParameterMissing : Der Parameter ValutaHerkunft wurde nicht angegeben", null);

            return true;
        }


        /// <summary>
        /// Reads the file with the parser chosen by artOfPain and appends the save messages to the
        /// parser's returned text. It needs a prior GetDateiUnique call with the same artOfPain,
        /// since that call creates the parser. Any LannetorIsoException is rethrown with its
        /// Meldung and this method's name appended.
        /// </summary>
        public string DateienLesenUndInDbSpeichern(Converter.ArtOfPain artOfPain)
        {
            try
            {
                string returnValue = string.Empty;
                
                if (artOfPain == Converter.ArtOfPain.Camt054_04)
                {
                    returnValue = GetCamt054_004();    
                }

                if (artOfPain == Converter.ArtOfPain.Camt054_08)
                {
                    returnValue = GetCamt054_008();
                }

                // Runs after parsing, so ValutaHerkunft and the LSV values have already been
                // handed to the parser by the time they are validated.
                if (CheckParameters())
                {
                    returnValue += DatenSpeichern();
                }


                return returnValue;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length != 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @CAMT054.DateienLesenUndInDbSpeichern", ex);
                throw new LannetorIsoException(ex.Message + " @CAMT054.DateienLesenUndInDbSpeichern", ex);
            }

        }

        /// <summary>
        /// Passes the booking text and LSV settings to the 04 parser and reads the payments. It
        /// then copies the total, count, message id and list back for saving.
        /// </summary>
        private string GetCamt054_004()
        {
            _debCamt054_04.Buchungstext = GetEsrBuchunngsTextOpt();
            _debCamt054_04.LsvValuta = LsvValuta;
            _debCamt054_04.ValutaHerkunft = ValutaHerkunft;
            _debCamt054_04.LsvBuchung = LsvBuchung;

            string returnValue = _debCamt054_04.GetZahlungslist();

            TotalBetrag = (_debCamt054_04 != null) ? _debCamt054_04.TotalBetrag : 0;
            AnzahlTxs = _debCamt054_04.AnzahlTxs;
            _zahlungslist = _debCamt054_04.ListOfZahlungen;
            DebCamtMsgId = _debCamt054_04.DebCamtMsgId;

            return returnValue;
        }

        /// <summary>
        /// Same steps as GetCamt054_004, done with the 08 parser.
        /// </summary>
        private string GetCamt054_008()
        {
            _debCamt054_08.Buchungstext = GetEsrBuchunngsTextOpt();
            _debCamt054_08.LsvValuta = LsvValuta;
            _debCamt054_08.ValutaHerkunft = ValutaHerkunft;
            _debCamt054_08.LsvBuchung = LsvBuchung;

            string returnValue = _debCamt054_08.GetZahlungslist();

            TotalBetrag = (_debCamt054_08 != null) ? _debCamt054_08.TotalBetrag : 0;
            AnzahlTxs = _debCamt054_08.AnzahlTxs;
            _zahlungslist = _debCamt054_08.ListOfZahlungen;
            DebCamtMsgId = _debCamt054_08.DebCamtMsgId;

            return returnValue;
        }

        /// <summary>
        /// Runs the import for the kind named by Source first. The other kind follows only if the
        /// first command ran and ZahlungOrLastSchriftEinzeln is false. If the first kind has no
        /// entries, its SQL is empty and nothing is saved, even when the other kind has entries.
        /// Example: Source "LAST" with two debits, one payment and the flag false first fills the
        /// temp table, then writes the TbDebZaImport rows, and returns two success lines.
        /// </summary>
        private string DatenSpeichern()
        {
            try
            {
                string retValue = string.Empty;

                if (Source == "LAST")
                {
                    string sqlLastSchrift = GetSqlForLastSchrift();

                    if (sqlLastSchrift.Length != 0)
                    {
                        if (sqlManager.ExecuteCommand(sqlLastSchrift))
                        {
                            retValue = "CAMT054.Success Die Daten (LASTSCHRIFT) wurden eingelesen und können nun verbucht werden." + Environment.NewLine;
                            if (!ZahlungOrLastSchriftEinzeln)
                            {
                                string sqlZahlung = GetSqlForZahlung();
                                if (sqlZahlung.Length != 0)
                                {
                                    if (sqlManager.ExecuteCommand(sqlZahlung))
                                    {
                                        retValue += "CCAMT054.Success Die Daten (ZAHLUNG) wurden eingelesen und können nun verbucht werden." + Environment.NewLine;
                                    }
                                }
                            }
                        }
                    }
                }


                if (Source == "ZAHL")
                {
                    string sqlZahlung = GetSqlForZahlung();

                    if (sqlZahlung.Length != 0)
                    {
                        if (sqlManager.ExecuteCommand(sqlZahlung))
                        {
                            retValue = "CAMT054.Success Die Daten (ZAHLUNG) wurden eingelesen und können nun verbucht werden." + Environment.NewLine;
                            if (!ZahlungOrLastSchriftEinzeln)
                            {
                                string sqlLastSchrift = GetSqlForLastSchrift();
                                if (sqlLastSchrift.Length != 0)
                                {
                                    if (sqlManager.ExecuteCommand(sqlLastSchrift))
                                    {
                                        retValue += "CAMT054.Success Die Daten (LASTSCHRIFT) wurden eingelesen und können nun verbucht werden." + Environment.NewLine;
                                    }
                                }
                            }
                        }
                    }
                }

                return retValue;

            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length != 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @CAMT054.DatGetDateiUniqueeiLesen", ex);
                throw new LannetorIsoException(ex.Message + " @CAMT054.GetDateiUnique", ex);
            }
        }


        /// <summary>
        /// Doubles single quotes so the text can sit inside a T-SQL string literal, e.g. O'Brien
        /// becomes O''Brien. Null returns null, which string concatenation turns into an empty
        /// literal ''.
        /// </summary>
        private static string SqlText(object value)
        {
            return value == null ? null : value.ToString().Replace("'", "''");
        }


        /// <summary>
        /// Builds SQL that fills NameOfTempTable with the direct-debit entries; returns an empty
        /// string when there are none.
        /// </summary>
        private string GetSqlForLastSchrift()
        {
            if (!_zahlungslist.OfType<IDebBadLsv>().Any())
                return String.Empty;


            // Drops any table of that name in tempdb. SELECT INTO with where 1=0 then creates an
            // empty table with TbDebBADLSV's column layout.
            string sql = @";if exists(select sys.Name from tempdb..sysObjects sys where sys.name like '" + NameOfTempTable + @"' and xType='U') drop table " + NameOfTempTable + @"
                            ;SELECT  FaelligkeitsDatum, AuftragsNr, TransLaufNr, RückWeisBuchGrund, Status, Name, 
                             IbanKonto, CAST(Mitteilung1 AS VARCHAR(50)) Mitteilung1 , CAST(Mitteilung2 AS VARCHAR(50)) Mitteilung2 ,
                             CAST(Mitteilung3 AS VARCHAR(50)) Mitteilung3, CAST(Mitteilung4 AS VARCHAR(50)) Mitteilung4 ,Betrag, Preise, ValutaDatum, ESRKundenNr, BuchDat, TbDebPosten_ID";

            sql += " INTO " + NameOfTempTable + " FROM TbDebBADLSV where 1=0" + Environment.NewLine;

            // This part runs at once, so the table exists before the caller executes the returned
            // INSERT.
            sqlManager.OpenConnection();
            sqlManager.ExecuteCommand(sql);

            int i = 1;
            // One INSERT fed by one SELECT per entry, joined with UNION ALL. Values map to columns
            // by position, so the aliases below need not match the column names.
            sql = "INSERT INTO " + NameOfTempTable + "(FaelligkeitsDatum, AuftragsNr, TransLaufNr, RückWeisBuchGrund, Status, Name, IbanKonto, Mitteilung1, Mitteilung2, Mitteilung3, Mitteilung4 ,\r\n                  Betrag, Preise, ValutaDatum, ESRKundenNr, BuchDat, TbDebPosten_Id )" + Environment.NewLine;
            foreach (IDebBadLsv zahlung in (_zahlungslist.OfType<IDebBadLsv>()))
            {
                sql += " SELECT '" + zahlung.FaelligkeitsDatum.ToString("yyyyMMdd") + "' FaelligkeitsDatum ";
                sql += ", '" + SqlText(zahlung.AuftragsNr) + "' AuftragsNr ";
                sql += ", '" + SqlText(zahlung.TransLaufNr) + "' TransLaufNr ";
                sql += ", '" + SqlText(zahlung.RueckWeisBuchGrund) + "' RückWeisBuchGrund ";
                sql += ", '" + zahlung.Status.ToString() + "' Status ";
                sql += ", '" + SqlText(zahlung.Name) + "' Name ";
                sql += ", '" + SqlText(zahlung.IbanKonto) + "' IbanKonto ";
                sql += ", '" + SqlText(zahlung.Mitteilung1) + "' Mitteilung1 ";
                sql += ", '" + SqlText(zahlung.Mitteilung2) + "' Mitteilung2 ";
                sql += ", '" + SqlText(zahlung.Mitteilung3) + "' Mitteilung3 ";
                sql += ", '" + SqlText(zahlung.Mitteilung4) + "' Mitteilung4 ";
                // Invariant culture keeps the decimal point a dot whatever the current culture,
                // e.g. 12.5 is written as 12.5.
                sql += ", " + zahlung.Betrag.ToString(CultureInfo.InvariantCulture) + " Betrag ";
                sql += ", " + zahlung.Preise.ToString(CultureInfo.InvariantCulture) + " Preise ";
                sql += ", '" + zahlung.ValutaDatum.ToString("yyyyMMdd") + "' ValutaDatum ";
                sql += ", '" + SqlText(zahlung.EsrKundenNr) + "' EsrKundenNr ";
                // Dates up to the year 2000, such as an unset DateTime with year 1, are stored as
                // NULL.
                if (zahlung.BuchDat.Year > 2000)
                    sql += ", '" + zahlung.BuchDat.ToString("yyyyMMdd") + "' BuchDatum ";
                else
                    sql += ", NULL BuchDatum ";
                sql += ", " + zahlung.DebPostenId.ToString() + " TbDebPostenID ";
                // i counts entries from 1 so that no UNION ALL follows the last one; with three
                // entries it is added after the first and the second.
                if (i != _zahlungslist.OfType<IDebBadLsv>().Count())
                    sql += " UNION ALL " + Environment.NewLine;
                ++i;
            }
            // The ORDER BY sorts the combined result of all the SELECTs.
            sql += Environment.NewLine + " ORDER BY TransLaufNr ASC;";

            return sql;

        }

        /// <summary>
        /// Builds one INSERT into TbDebZaImport with a row per payment entry plus a closing total
        /// record; returns an empty string when there are no payment entries.
        /// </summary>
        private string GetSqlForZahlung()
        {
            // The six Camt address columns are written only when TbDebZaImport has CamtName, which
            // keeps the column list and every SELECT the same width.
            bool hasCamtNameField = sqlManager.FieldExists("TbDebZaImport", "CamtName");
            if (!_zahlungslist.OfType<IDebEsrZahlung>().Any())
                return String.Empty;

            sqlManager.OpenConnection();

            int i = 1;
            // Set from each entry in turn, so the total record takes the processing date and
            // participant number of the last payment.
            string verDat = string.Empty;
            string teilNr = string.Empty;

            string sql =

                 "INSERT INTO TbDebZaImport (ErfDatum, MutDatum, Visum, TbDebZaLauf_ID, Betrag, Buchtext, VerDat, FileGroup, " + Environment.NewLine +
                 " AufgabeRef, Zuweisung_OK, Abklaerung, TeilNr, RecordArt, EinzahlDat, GutDat, RefZeile, Mikrofilm ";
            
            if(hasCamtNameField)
               sql += ", CamtName, CamtStrasse, CamtHausNr, CamtPlz, camtOrt, camtLand ";
            

            sql += ") " + Environment.NewLine;
            foreach (IDebEsrZahlung zahlung in _zahlungslist.OfType<IDebEsrZahlung>())
            {
                sql += " SELECT GETDATE() ErfDatum, NULL MutDatum , '" + SqlText(Visum) + "' Visum, " + ZahlungslaufId.ToString() + " TbDebZaLauf_ID ";
                sql += ", " + zahlung.Betrag.ToString(CultureInfo.InvariantCulture) +  " Betrag ";
                sql += ", '"+ SqlText(zahlung.BuchText) + "' BuchText ";
                sql += ", '"+ zahlung.VerabeitungsDatum.ToString("yyyyMMdd") + "' VerDat ";
                sql += ", "+ zahlung.FileGroup.ToString() +  " FileGroup ";
                sql += ", '"+ SqlText(zahlung.AufgabeRef) + "' AufgabeRef ";
                sql += ", 0 Zuweisung_OK, 0 Abklaerung ";
                sql += ", '"+ SqlText(zahlung.TeilnehmerNr) + "' TeilNr ";
                sql += ", '" + zahlung.RecordArt.ToString() + "' RecordArt ";
                sql += ", '"+ zahlung.EinzahlungsDatum.ToString("yyyyMMdd") + "' EinzahlDat ";
                sql += ", '"+ zahlung.Gutschriftsdatum.ToString("yyyyMMdd") + "' GutDat ";
                sql += ", '"+ SqlText(zahlung.ReferenzZeile) + "' ReferenzZeile ";
                sql += ", '"+ SqlText(zahlung.MikroFilm) + "' Mikrofilm ";

                if(hasCamtNameField)
                {
                    sql += ", '" + zahlung.DbtName.Replace("'", "''") + "' CamtName ";
                    sql += ", '" + zahlung.DbtStrasse.Replace("'", "''") + "' CamtStrasse ";
                    sql += ", '" + zahlung.DbtHausNr.Replace("'", "''") + "' CamtHausNr ";
                    sql += ", '" + zahlung.DbtPlz.Replace("'", "''") + "' CamtPlz ";

                    // Without a street but with an unstructured address line, up to 70 characters
                    // of that line go into camtOrt; an 85-character line is cut to its first 70.
                    if (string.IsNullOrEmpty(zahlung.DbtStrasse) && !string.IsNullOrEmpty(zahlung.DebtAdressLine))
                    {
                        int length = zahlung.DebtAdressLine.Length > 70 ? 70 : zahlung.DebtAdressLine.Length;
                        sql += ", '" + zahlung.DebtAdressLine.Substring(0, length).Replace("'", "''") + "' camtOrt ";
                    }
                    else 
                    {
                        sql += ", '" + zahlung.DbtOrt.Replace("'", "''") + "' camtOrt ";
                    }

                    sql += ", '" + zahlung.DbtLand.Replace("'", "''") + "' camtLand ";
                }

                // Same counter rule as in GetSqlForLastSchrift; the total record below adds its
                // own UNION ALL after the last payment.
                if (i != _zahlungslist.OfType<IDebEsrZahlung>().Count())
                    sql += " UNION ALL " + Environment.NewLine;

                verDat = zahlung.VerabeitungsDatum.ToString("yyyyMMdd");
                teilNr = zahlung.TeilnehmerNr;
                ++i;
            }

            // Total record with RecordArt 3 and FileGroup 2. Betrag is the sum of all payments and
            // MikroFilm is their count, e.g. payments of 10.00 and 5.50 give 15.50 and '2'.
            sql += Environment.NewLine + " UNION ALL SELECT GETDATE() ErfDatum, NULL MutDatum , '" + SqlText(Visum) + "' Visum, " + ZahlungslaufId.ToString() + " TbDebZaLauf_ID ";
            sql += " ," + _zahlungslist.OfType<IDebEsrZahlung>().Sum(x => x.Betrag).ToString(CultureInfo.InvariantCulture) + " Betrag";
            sql += " , 'Totalrecord' Buchtext ";
            sql += ", '"+ verDat + "' VerDat, 2 FileGroup, '' AufgabeRef, 0 Zuweisung_OK, 0 Abklaerung";
            sql += ", '"+ SqlText(teilNr) + "', " + 3.ToString() + " RecordArt";
            sql += ", NULL EinzahlDat, NULL Buchdat, NULL refZeile ";
            sql += " ,'"+ _zahlungslist.OfType<IDebEsrZahlung>().Count().ToString() + "' MikroFilm" + Environment.NewLine;
            
            // Empty address values for the total record, added only when the Camt columns were
            // listed, so its width matches the payment rows.
            if (hasCamtNameField) 
                sql += " ,''CamtName, '' CamtStrasse, '' CamtHausNr, '' CamtPlz, '' CamtOrt, '' CamtLand" + Environment.NewLine;
            return sql;

        }

        /// <summary>
        /// Creates the parser for artOfPain, reads the file's message id and returns whether a
        /// record with that id already exists. For any other format it returns true without
        /// reading. Source must be set beforehand, since it chooses the table that is searched.
        /// </summary>
        public bool GetDateiUnique(Converter.ArtOfPain artOfPain)
        {

            if (artOfPain == Converter.ArtOfPain.Camt054_04)
            {

                _debCamt054_04 = new DebCamt054_04();
                string msgId = _debCamt054_04.OpenFileAndGetMsgId(DateiName);
                return DateiBereitsVorhanden(msgId);

            }

            if (artOfPain == Converter.ArtOfPain.Camt054_08)
            {
                _debCamt054_08 = new DebCamt054_08();
                string msgId = _debCamt054_08.OpenFileAndGetMsgId(DateiName);
                return DateiBereitsVorhanden(msgId);
            }
            return true;
        }


        /// <summary>
        /// Looks up the message id in TbDebDtaFile, or in TbDebZaLauf when Source is "ZAHL", and
        /// reads only the first matching row. Returns true when a row was found; otherwise it
        /// returns false and leaves DtaFileId at 0.
        /// </summary>
        private bool DateiBereitsVorhanden(string msgId)
        {

            try
            {
                DtaFileId = 0;

                if (sqlManager == null)
                    return false;

                string sql = "SELECT TbDebDtaFile_ID, FileStatus FROM TbDebDtaFile WHERE CamtMsgID='" + SqlText(msgId) + "'";
                if (Source == "ZAHL")
                    sql = "SELECT TbDebZaLauf_ID FROM TbDebZaLauf WHERE CamtMsgID='" + SqlText(msgId) + "'";

                DataSet ds = sqlManager.CreateSqlDataset(sql, "Tbl");

                if (ds.Tables["Tbl"].Rows.Count > 0)
                {
                    DataRow dr = ds.Tables["Tbl"].Rows[0];
                    if (Source == "ZAHL")
                    {
                        DtaFileId = Converter.TryParseToInt(sqlManager.GetFieldValue(dr, "TbDebZaLauf_ID"));
                        // TbDebZaLauf has no file status, so a found id above 0 counts as status 0
                        // and any other id as status 2.
                        DateiStatus = DtaFileId > 0 ? 0 : 2;
                        return true;
                    }

                    DtaFileId = Converter.TryParseToInt(sqlManager.GetFieldValue(dr, "TbDebDtaFile_ID"));
                    DateiStatus = Converter.TryParseToInt(sqlManager.GetFieldValue(dr, "FileStatus"));

                    return true;
                }

                return false;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length != 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @CAMT054.DateiBereitsVorhanden", ex);
                throw new LannetorIsoException(ex.Message + " @CAMT054.DateiBereitsVorhanden", ex);
            }
        }

        /// <summary>
        /// Reads the configured booking text option from TbGmxGlobal; both parsers receive it as
        /// Buchungstext before reading.
        /// </summary>
        private string GetEsrBuchunngsTextOpt()
        {
            try
            {
                return sqlManager.GetFieldValue("Inhalt", "SELECT Inhalt FROM TbGmxGlobal WHERE CODEKEY='DEB_ESR_BuchungstextOpt'");
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length != 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @CAMT054.GetESRBuchunngsTextOpt", ex);
                throw new LannetorIsoException(ex.Message + " @CAMT054.GetESRBuchunngsTextOpt", ex);
            }
        }

    }

}
