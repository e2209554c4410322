using System;
using MilaDor.Interface;
using System.Runtime.InteropServices;
using System.Globalization;
using System.IO;

namespace MilaDor.Program
{
    /// <summary>
    /// COM-visible entry point that turns database data into ISO 20022 files (pain.001, pain.008)
    /// and reads bank files (pain.002, camt.054) back into the database. Each run builds a fresh
    /// worker object from the stored connection values and records its kind in _currentArt. The
    /// totals, count and camt setters read that kind, so they refer to whichever run came last.
    /// </summary>
    [ComVisible(true), Guid("78BD519A-B7F2-4C5F-B933-C24C14374F9E"),
    ClassInterface(ClassInterfaceType.None),
    ProgId("MilaDor.Programm"),
    ComSourceInterfaces(typeof(IComInteropEvents))]
    public class Programm : IComInterop
    {
        /// <summary>
        /// Holds the pain.001 version 03 generator from the last version-03 run; GetTotalBetrag and
        /// GetAnzahlBelege read its totals while _currentArt is Pain001.
        /// </summary>
        private FibPain001 _fibPain001;
        /// <summary>
        /// Holds the pain.001 version 09 generator from the last version-09 run; its totals are
        /// read while _currentArt is Pain001_09.
        /// </summary>
        private FibPain001_09 _fibPain001_09;
        private FibPain008 _fibPain008;
        private FibPain002 _fibPain002;
        /// <summary>
        /// Set only by GetCamtDateiUnique. The camt getters and setters use it only through
        /// isCamt054Valid, which also checks that it is not null.
        /// </summary>
        private DebCamtFunction _debCamtFunction;
        private string Database { get; set; }
        private string Datasource { get; set; }
        private string UserName { get; set; }
        private string Password { get; set; }
        /// <summary>
        /// Optional detail setting for pain.001 runs; it is copied into the generator only when it
        /// is non-empty.
        /// </summary>
        private string DetailAnzeige { get; set; }
        private bool BatchBooking { get; set; }
        private string Source { get; set; }
        /// <summary>
        /// Kind of the most recent run or loaded camt file. It chooses which object answers
        /// GetTotalBetrag and GetAnzahlBelege, and it gates the Set methods.
        /// </summary>
        private Converter.ArtOfPain _currentArt { get; set; }

        
        public event ErrorEventHandler OnError;
        public delegate void ErrorEventHandler(ErrorMessageArgs eargs);
        /// <summary>
        /// Subscribing an empty handler keeps OnError non-null, so the later direct OnError(...)
        /// calls do not throw NullReferenceException when no COM client has subscribed.
        /// </summary>
        public Programm()
        {
            OnError += OnErrorEvent;
        }

        private void OnErrorEvent(ErrorMessageArgs eargs)
        {
        }
        
        ~Programm()
        {
            OnError -= OnErrorEvent;
        }
        
        /// <summary>
        /// Datenverbindung zum DIALOG IV Server einrichten
        /// </summary>
        public bool OpenConnection(string strDbSource, string strDbDatabase, string strDbUser, string strDbPasswort)
        {
            // Only stores the values and always returns true; nothing is opened here. Each
            // generator or reader later opens its own connection with these four values.
            Database = strDbDatabase;
            Datasource = strDbSource;
            UserName = strDbUser;
            Password = strDbPasswort;
            return true;
        }

        public string GetPain001ForDebitor(int rueckzahlungId)
        {
            // Datasource is set only by OpenConnection, so OpenConnection must be called before
            // this method.
            if (Datasource.Length == 0)
            {
                OnError(new ErrorMessageArgs("Die Datenverbindung wurde nicht angegeben"));
                return string.Empty;
            }

            // Routes to the version 03 or 09 generator; both paths fill the same fields, so the
            // later totals calls work for either.
            if (GetPainVersion() == Converter.Pain001Version.Version01_03)
            {
                return GetPain001_03_ForDebitor(rueckzahlungId);
            }

            return GetPain001_09_ForDebitor(rueckzahlungId);
        }

        
        public string GetPain001ForFibuKreditor(int buchhaltungId, int fibserieId, DateTime ausfuehrungsdatum,
            int ZahlStelle)
        {
            if (Datasource.Length == 0)
            {
                OnError(new ErrorMessageArgs("Die Datenverbindung wurde nicht angegeben"));
                return string.Empty;
            }

            if (GetPainVersion() == Converter.Pain001Version.Version01_03)
            {
                return GetPain001_03_ForFibuKreditor(buchhaltungId, fibserieId, ausfuehrungsdatum, ZahlStelle);
            }

            return GetPain001_09_ForFibuKreditor(buchhaltungId, fibserieId, ausfuehrungsdatum, ZahlStelle);
        }


        /// <summary>
        /// On or after the fixed switch date this returns Version01_09 without touching the
        /// database. Before that date it opens a short connection and asks TestVersion2025. It
        /// returns Version01_09 only if the connection opens and the test is true. A failed
        /// connection or a false test both give Version01_03.
        /// </summary>
        private Converter.Pain001Version GetPainVersion()
        {
            var startDateForNewVersion = DateTime.Now.Date;
            DateTime.TryParse("2024-10-15", out startDateForNewVersion);

            if (DateTime.Now.Date >= startDateForNewVersion) return Converter.Pain001Version.Version01_09;
            
            var sqlManager = new SqlManager();
            if (sqlManager.CreateConnection(Datasource, Database, UserName, Password))
            {
                var is2025Supported = sqlManager.TestVersion2025();
                // The connection is closed before the result is used, so no connection stays open
                // between runs.
                sqlManager.CloseConnection();

                if (is2025Supported)
                {
                    return Converter.Pain001Version.Version01_09;
                }
            }

            return Converter.Pain001Version.Version01_03;
        }


        private string GetPain001_03_ForFibuKreditor(int buchhaltungId, int fibserieId, DateTime ausfuehrungsdatum,
            int ZahlStelle)
        {
            try
            {
                // A new generator per call means no totals carry over from an earlier run;
                // _currentArt is set right after so the totals calls read this object.
                _fibPain001 = new FibPain001(Datasource, Database, UserName, Password);
                _currentArt = Converter.ArtOfPain.Pain001;

                _fibPain001.BatchBooking = BatchBooking;
                // An empty or null DetailAnzeige is skipped, leaving the generator's own value in
                // place.
                if ((DetailAnzeige != null) && (DetailAnzeige.Length > 0))
                {
                    _fibPain001.DetailAnzeige = DetailAnzeige;
                }

                return _fibPain001.GetPain001ForFibuKreditor(buchhaltungId, fibserieId, ausfuehrungsdatum, ZahlStelle);
            }
            catch (LannetorIsoException ex)
            {
                OnError(new ErrorMessageArgs(ex.Meldung));
                return string.Empty;
            }
        }

        
        private string GetPain001_09_ForFibuKreditor(int buchhaltungId, int fibserieId, DateTime ausfuehrungsdatum,
            int ZahlStelle)
        {
            try
            {
                // Same sequence as the version 03 path, but with the version 09 generator, and
                // _currentArt is set to Pain001_09.
                _fibPain001_09 = new FibPain001_09(Datasource, Database, UserName, Password);
                _currentArt = Converter.ArtOfPain.Pain001_09;

                _fibPain001_09.BatchBooking = BatchBooking;
                if ((DetailAnzeige != null) && (DetailAnzeige.Length > 0))
                {
                    _fibPain001_09.DetailAnzeige = DetailAnzeige;
                }

                return _fibPain001_09.GetPain001ForFibuKreditor(buchhaltungId, fibserieId, ausfuehrungsdatum, ZahlStelle);
            }
            catch (LannetorIsoException ex)
            {
                OnError(new ErrorMessageArgs(ex.Meldung));
                return string.Empty;
            }
        }


        private string GetPain001_03_ForDebitor(int rueckzahlungId)
        {
            try
            {
                _fibPain001 = new FibPain001(Datasource, Database, UserName, Password);
                _currentArt = Converter.ArtOfPain.Pain001;

                _fibPain001.BatchBooking = BatchBooking;
                if ((DetailAnzeige != null) && (DetailAnzeige.Length > 0))
                {
                    _fibPain001.DetailAnzeige = DetailAnzeige;
                }

                return _fibPain001.GetPain001ForDebitor(rueckzahlungId);
            }
            catch (LannetorIsoException ex)
            {
                OnError(new ErrorMessageArgs(ex.Meldung));
                return string.Empty;
            }
        }

        private string GetPain001_09_ForDebitor(int rueckzahlungId)
        {
            try
            {
                // Debitor variant of the version 09 path; BatchBooking and DetailAnzeige are
                // applied the same way before generating.
                _fibPain001_09 = new FibPain001_09(Datasource, Database, UserName, Password);
                _currentArt = Converter.ArtOfPain.Pain001_09;
                _fibPain001_09.BatchBooking = BatchBooking;

                if ((DetailAnzeige != null) && (DetailAnzeige.Length > 0))
                {
                    _fibPain001_09.DetailAnzeige = DetailAnzeige;
                }

                return _fibPain001_09.GetPain001ForDebitor(rueckzahlungId);
            }
            catch (LannetorIsoException ex)
            {
                OnError(new ErrorMessageArgs(ex.Meldung));
                return string.Empty;
            }
        }

        public string GetPain008(int auftragsnummer, DateTime faelligkeitsdatum, string vertragsnummer)
        {
            if (Datasource.Length == 0)
            {
                OnError(new ErrorMessageArgs("Die Datenverbindung wurde nicht angegeben"));
                return string.Empty;
            }

            // An empty contract number stops the run before any generator is created, so
            // _currentArt and _fibPain008 keep their earlier values.
            if (vertragsnummer.Length == 0)
            {
                OnError(new ErrorMessageArgs("Die Angabe des Vertragsnummer fehlt. Die Verarbeitung wird abgebrochen."));
                return string.Empty;
            }
            try
            {
                // pain.008 gets neither BatchBooking nor DetailAnzeige; those settings apply only
                // to the pain.001 generators.
                _fibPain008 = new FibPain008(Datasource, Database, UserName, Password);
                _currentArt = Converter.ArtOfPain.Pain008;

                return _fibPain008.GetPain008(auftragsnummer, faelligkeitsdatum, vertragsnummer);
            }
            catch (LannetorIsoException ex)
            {
                OnError(new ErrorMessageArgs(ex.Meldung));
                return string.Empty;
            }

        }

        public void SetDetailanzeige(string value)
        {
            // The value is stored only while the last run was a pain.001 of either version;
            // otherwise the call is ignored. Since each run copies DetailAnzeige into a new
            // generator, a stored value takes effect on the next pain.001 run.
            if ((_currentArt != Converter.ArtOfPain.Pain001) && (_currentArt != Converter.ArtOfPain.Pain001_09)) return;

            DetailAnzeige = value;
        }

        public void SetBatchbooking(bool value)
        {
            // Same gate as SetDetailanzeige: BatchBooking changes only after a pain.001 run and is
            // used from the next pain.001 run on.
            if ((_currentArt != Converter.ArtOfPain.Pain001) && (_currentArt != Converter.ArtOfPain.Pain001_09)) return;

            BatchBooking = value;
        }

        /// <summary>
        /// Checks the camt.054 kinds first, then both pain.001 versions; any other kind falls
        /// through to the pain.008 generator.
        /// </summary>
        public string GetTotalBetrag()
        {
            if ((_currentArt == Converter.ArtOfPain.Camt054_04) && _debCamtFunction != null)
            {
                // InvariantCulture keeps a point as the decimal separator. For example, a sum of
                // 1234.5 comes out as "1234.5" and not "1234,5" under a German culture.
                return _debCamtFunction.TotalBetrag.ToString(CultureInfo.InvariantCulture);
            }

            if ((_currentArt == Converter.ArtOfPain.Camt054_08) && _debCamtFunction != null)
            {
                return _debCamtFunction.TotalBetrag.ToString(CultureInfo.InvariantCulture);
            }

            if (_currentArt == Converter.ArtOfPain.Pain001)
            {
                return _fibPain001.ControlSumme.ToString(CultureInfo.InvariantCulture);
            }

            if (_currentArt == Converter.ArtOfPain.Pain001_09)
            {
                return _fibPain001_09.ControlSumme.ToString(CultureInfo.InvariantCulture);
            }
            return _fibPain008.ControlSumme.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Uses the same order of cases as GetTotalBetrag, but returns the number of transactions
        /// instead of the sum.
        /// </summary>
        public int GetAnzahlBelege()
        {
            if ((_currentArt == Converter.ArtOfPain.Camt054_04) && _debCamtFunction != null)
            {
                return _debCamtFunction.AnzahlTxs;
            }

            if ((_currentArt == Converter.ArtOfPain.Camt054_08) && _debCamtFunction != null)
            {
                return _debCamtFunction.AnzahlTxs;
            }

            if (_currentArt == Converter.ArtOfPain.Pain001)
            {
                return _fibPain001.AnzahlTransaktionen;
            }

            if (_currentArt == Converter.ArtOfPain.Pain001_09)
            {
                return _fibPain001_09.AnzahlTransaktionen;
            }

            return _fibPain008.AnzahlTransaktionen;
        }

        public string GetPain002(string pfad, string userVisum)
        {
            // Unlike the other entry points, this path has no Datasource check and no _currentArt
            // update. The totals calls therefore still refer to the previous run.
            _fibPain002 = new FibPain002(Datasource, Database, UserName, Password, pfad, userVisum);
            var returnString = _fibPain002.DateienLesenUndInDbSpeichern();
            // The reader's result text is always raised through OnError, whether it reports
            // success or failure, and is also returned.
            OnError(new ErrorMessageArgs(returnString));
            return returnString;
        }


        public string GetDebCamtKontoAuszug()
        {
            if (_currentArt == Converter.ArtOfPain.Camt053)
            {
                return "Achtung: Das Format CAMT053 wird nicht unterstütz !!";
            }

            // The file must first be loaded through GetCamtDateiUnique; until then this returns an
            // empty string.
            if (isCamt054Valid())
            {
                return _debCamtFunction.DateienLesenUndInDbSpeichern(_currentArt);
            }
            return string.Empty;
        }

        /// <summary>
        /// Decides the camt type of a file and prepares a reader for it; the camt setters and
        /// getters below do nothing until this has succeeded.
        /// </summary>
        public bool GetCamtDateiUnique(string filename, string userVisum)
        {
            if (File.Exists(filename))
            {
                var text = File.ReadAllText(filename);
                // The file on disk is rewritten in place before validation, turning every
                // "T24:00:00" into "T23:59:59". The file stays changed even if it later fails
                // every format check.
                text = text.Replace("T24:00:00", "T23:59:59");
                File.WriteAllText(filename, text);

                // A file that validates as camt.053 is rejected with an exception; camt.053 files
                // are not processed.
                bool isValid = Converter.ValidateXMLFile(filename, "camt.053", "document");
                if (isValid)
                {
                    throw new LannetorIsoException(" @Camt.GetCamtDateiUnique : Das Format CAMT053 wird nicht unterstütz!", null, null);
                }

                // camt.054.001.04 is tried before camt.054.001.08; the first schema that validates
                // sets _currentArt and gets a new DebCamtFunction.
                isValid = Converter.ValidateXMLFile(filename, "camt.054.001.04", "document");
                if (isValid)
                {
                    _currentArt = Converter.ArtOfPain.Camt054_04;
                    _debCamtFunction = new DebCamtFunction(Datasource, Database, UserName, Password, filename, userVisum);
                    // The null-conditional operator passes a null Source on as null; otherwise it
                    // is upper-cased, e.g. "bank" becomes "BANK".
                    _debCamtFunction.Source = Source?.ToUpper();
                    _debCamtFunction.DateiName = filename;
                    return _debCamtFunction.GetDateiUnique(_currentArt);
                }

                isValid = Converter.ValidateXMLFile(filename, "camt.054.001.08", "document");
                if (isValid)
                {
                    _currentArt = Converter.ArtOfPain.Camt054_08;
                    _debCamtFunction = new DebCamtFunction(Datasource, Database, UserName, Password, filename, userVisum);
                    _debCamtFunction.Source = Source?.ToUpper();
                    _debCamtFunction.DateiName = filename;
                    return _debCamtFunction.GetDateiUnique(_currentArt);
                }
            }
            // Reached both for a missing file and for an existing file that matches none of the
            // tried schemas, so both cases give the same message.
            throw new LannetorIsoException(" @Camt.GetCamtDateiUnique : die Angegebene Datei wurde nicht gefunden!", null, null);
        }


        public int GetCamtStatus()
        {
            // -1 signals that no camt.054 file is loaded; otherwise this is the reader's own file
            // status.
            return isCamt054Valid() ? _debCamtFunction.DateiStatus : -1;
        }

        /// <summary>
        /// This and the Set methods below write to the current camt reader only while a camt.054
        /// file is loaded; calls before GetCamtDateiUnique are ignored.
        /// </summary>
        public void SetValutaHerkunft(string value)
        {
            if (isCamt054Valid())
                _debCamtFunction.ValutaHerkunft = value;
        }
        public void SetLsvBuchung(int value)
        {
            if (isCamt054Valid())
                _debCamtFunction.LsvBuchung = value;
        }
        public void SetLsvValuta(int value)
        {
            if (isCamt054Valid())
                _debCamtFunction.LsvValuta = value;
        }
        public void SetNameOfTempTable(string value)
        {
            if (isCamt054Valid())
                _debCamtFunction.NameOfTempTable = value;
        }

        public string GetCamtMsgId()
        {
            return isCamt054Valid() ? _debCamtFunction.DebCamtMsgId : string.Empty;
        }

        public void SetZahlungslaufId(int value)
        {
            if (isCamt054Valid())
                _debCamtFunction.ZahlungslaufId = value;
        }
        public void SetZahlungOrLastSchriftEinzeln(bool value)
        {
            if (isCamt054Valid())
                _debCamtFunction.ZahlungOrLastSchriftEinzeln = value;
        }
        /// <summary>
        /// Source has no gate, unlike the other setters. It is read when GetCamtDateiUnique creates
        /// the reader, so it must be set before that call.
        /// </summary>
        public void SetSource(string value)
        {
            Source = value;
        }
        /// <summary>
        /// True only when the last loaded file was camt.054 version 04 or 08 and its reader exists;
        /// every camt getter and setter here relies on this check.
        /// </summary>
        private bool isCamt054Valid()
        {
            return (((_currentArt == Converter.ArtOfPain.Camt054_04) || (_currentArt == Converter.ArtOfPain.Camt054_08)) && _debCamtFunction != null);
        }
    }
}
