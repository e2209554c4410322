/*
 * Matches e-bill registrations, read from semicolon-separated text or from an XML registration
 * message, to person records and then sets or clears the e-bill account id on the matched person.
 * Each registration becomes a 15-slot string array. It is first parked in a pending table. It is
 * then matched by invoice number, person number, or name plus address. A single unambiguous hit
 * leads to UpdatePersonWithEBillAccountId, which links or unlinks the person and removes the
 * pending entry. Outcomes are appended to two daily log files, one for OK and one for errors.
 * These are opened at the start of each import and closed at its end. Pending entries can later be
 * worked through one by one with ShowPendenteRegistrierungen, which opens a matching dialog per
 * row.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Dialog.Business.ERechnung.Model;

namespace ObriTra
{
    /// <summary>
    /// Each import call resets _countRecords and replaces the log writers, and every lookup
    /// overwrites _sqlDataSetAdrPerson, so these fields only ever describe the import in progress.
    /// </summary>
    [ComVisible(false)]
    public class UpdatePerson
    {
        /// <summary>
        /// Log file opening and writing use these two values for attempts and waits. The wait grows
        /// linearly, 500, 1000, 1500, 2000 and 2500 ms, which is 7.5 s in total before giving up.
        /// </summary>
        private const int retries = 5;
        private const int delay = 500;

        /// <summary>
        /// Holds the records of the last CSV import; it is only read inside UpdatePersonFromCSV.
        /// </summary>
        private string[] _lines;

        /// <summary>
        /// Counts persons successfully updated in the current import. Both entry points reset it,
        /// the lookup methods add the 0 or 1 from CheckDatasetUpdatePerson, and the entry points
        /// return it.
        /// </summary>
        private int _countRecords;
        /// <summary>
        /// Working result of the most recent person lookup. Each lookup overwrites it and hands it
        /// straight to CheckDatasetUpdatePerson, so no value survives between registrations.
        /// </summary>
        private DataSet _sqlDataSetAdrPerson;
        
        /// <summary>
        /// A writer stays null when its file could not be opened; LogWriterWriteSafe and
        /// DisposeLogWriter both accept null, so logging for that type is just dropped.
        /// </summary>
        private StreamWriter _logWriterOk;
        private StreamWriter _logWriterError;

        /// <summary>
        /// Doubles single quotes so a value can sit inside a '...' literal in the SQL text built
        /// here. Null passes through as null, which String.Format and string concatenation render
        /// as empty text.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Returns the number of persons updated, or 0 for null input without creating log files.
        /// Records are separated by CRLF and fields by semicolons. Each non-header record needs at
        /// least 15 fields, because CompareAndUpdatePerson reads indices up to 14.
        /// </summary>
        public int UpdatePersonFromCSV(string strCsv, string strLogPath, string strERechnungTest, decimal eBillKonfigurationId)
        {
            // Opens the shared connection before any query; DeleteFromPendentEBillAccountId later
            // uses SQLManager.Inst.Con directly and relies on it being open.
            SQLManager.Inst.ConOpen();
            _countRecords = 0;

            if (strCsv != null)
            {
                // Splits only on CRLF, so text with bare LF line ends stays one single record. A
                // trailing CRLF produces an empty last piece, which the check below skips.
                _lines = System.Text.RegularExpressions.Regex.Split(strCsv, "\r\n");
                
                CreateLogFiles(strLogPath);
                
                foreach (string line in _lines)
                {
                    if (line != "")
                    {
                        string[] words = line.Split(';');

                        // The header row is recognised by its fifth field reading "ADDRESS1"; any
                        // data row with exactly that address text would be skipped as well.
                        if (words[4] != "ADDRESS1") //Skip the header line
                        {
                            CompareAndUpdatePerson(words, line, strERechnungTest, eBillKonfigurationId);
                        }
                    }
                }

                // Releases both log files after the last record; they were opened with
                // FileShare.None, so a later run could not open them while they stay open.
                DisposeLogWriter();
            }
            else
                return 0;

            return _countRecords;
        }

        /// <summary>
        /// Closes the error writer, then the OK writer; the null-conditional calls cover writers
        /// that never opened.
        /// </summary>
        private void DisposeLogWriter()
        {
            _logWriterError?.Close();
            _logWriterError?.Dispose();

            _logWriterOk?.Close();
            _logWriterOk?.Dispose();
        }

        /// <summary>
        /// Converts each registration into the same slot layout the CSV import uses, so
        /// CompareAndUpdatePerson treats both alike. The slots are: 0 account id, 1 surname or
        /// company name, 2 given name, 4 address line, 6 zip, 7 city, 8 phone, 9 email, 10 person
        /// number, 11 invoice number, 14 status code.
        /// </summary>
        public int UpdatePersonFromXML(CustomerRegistrationMessage registrations, string strLogPath, string strERechnungTest, decimal eBillKonfigurationId)
        {
            SQLManager.Inst.ConOpen();

            _countRecords = 0;

            CreateLogFiles(strLogPath);

            foreach (var customerRegistration in registrations.CustomerRegistration)
            {
                // Unused slots are set to "" rather than left null, because CompareAndUpdatePerson
                // tests them against "". Slot 10 is always empty here, so XML registrations are
                // matched by invoice number or address only, never by person number.
                var words = new string[15];

                // ReSharper disable PossibleNullReferenceException
                words[0] = customerRegistration.RecipientID;
                // For a company the surname slot carries the company name and slot 2 stays null.
                // If RecipientType and the actual Item type disagree, the as-casts yield null.
                words[1] = customerRegistration.RecipientType == CustomerRegistrationRecipientType.COMPANY ? (customerRegistration.CustomerNameAddress.Item as NameCompany)?.CompanyName : (customerRegistration.CustomerNameAddress.Item as NamePrivate)?.FamilyName;
                words[2] = customerRegistration.RecipientType == CustomerRegistrationRecipientType.PRIVATE ? (customerRegistration.CustomerNameAddress.Item as NamePrivate)?.GivenName : null;
                words[3] = "";
                words[4] = customerRegistration.CustomerNameAddress.Address;
                words[5] = "";
                words[6] = customerRegistration.CustomerNameAddress.Zip;
                words[7] = customerRegistration.CustomerNameAddress.City;
                words[8] = "";
                words[9] = customerRegistration.Email;
                words[10] = "";
                // The invoice number comes from the form field with technical id INVOICENBR. It is
                // null when the list or the field is missing, and CompareAndUpdatePerson treats
                // null like empty here.
                words[11] = customerRegistration
                    .CustomerSubscriptionFormField?
                    .FirstOrDefault(x => x.TechnicalID == "INVOICENBR")?
                    .Value;
                words[12] = "";
                words[13] = "";
                // The enum's numeric value plus one becomes the status code, for example 0 becomes
                // "1". UpdatePersonWithEBillAccountId treats "1" and "2" as register and any other
                // code as deregister.
                words[14] = ((int)customerRegistration.SubscriptionType + 1).ToString();
                // ReSharper restore PossibleNullReferenceException

                string valuesForLog = string.Join(";", words);

                // string.Join renders null slots as empty fields, so the logged line has the same
                // semicolon shape as a CSV record.
                CompareAndUpdatePerson(words, valuesForLog, strERechnungTest, eBillKonfigurationId);
            }

            DisposeLogWriter();

            return _countRecords;
        }

        /// <summary>
        /// Opens the error log first, then the OK log, and gives each a header block. If a writer
        /// failed to open, its header writes are skipped.
        /// </summary>
        private void CreateLogFiles(string strLogPath)
        {
            _logWriterError = GetLogFileWriter(strLogPath, "Fehler");
            InitNewLogEntry(_logWriterError);

            _logWriterOk = GetLogFileWriter(strLogPath, "OK");
            InitNewLogEntry(_logWriterOk);
        }

        /// <summary>
        /// Builds the file name from the type name and today's date in dd.MM.yyyy form, so all runs
        /// on the same day append to the same two files.
        /// </summary>
        private StreamWriter GetLogFileWriter(string logPath, string typeName)
        {
            string logFileName = Path.Combine(logPath,
                string.Format("Registrierdaten{0}-ERechnung_{1:dd.MM.yyyy}.csv", typeName, DateTime.Now));

            // FileShare.None makes the open fail with an IOException while another writer holds
            // the file, and such failures are retried. DirectoryNotFoundException derives from
            // IOException, so a missing directory also runs through all five waits. Any other
            // exception returns null at once.
            for (var i = 0; i < retries; i++)
            {
                try
                {
                    return new StreamWriter(new FileStream(logFileName, FileMode.Append, FileAccess.Write, FileShare.None));
                }
                catch (IOException)
                {
                    Thread.Sleep(delay * (i + 1));
                }
                catch
                {
                    return null;
                }
            }

            // Reached after the fifth failure and its 2.5 s sleep; the caller then gets null for
            // this log type.
            return null;
        }

        /// <summary>
        /// Each line is flushed right after writing, so entries already written are on disk even if
        /// the import stops later. IO errors are retried with the same growing waits; any other
        /// error abandons just this line.
        /// </summary>
        private void LogWriterWriteSafe(StreamWriter writer, string line)
        {
            if (writer == null)
                return;

            for (var i = 0; i < retries; i++)
            {
                try
                {
                    writer.WriteLine(line);
                    writer.Flush();
                    break;
                }
                catch (IOException)
                {
                    Thread.Sleep(delay * (i + 1));
                }
                catch
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Separates runs that append to the same daily file: two blank lines, a timestamp of the
        /// run, a rule line and one more blank line.
        /// </summary>
        private void InitNewLogEntry(StreamWriter writer)
        {
            LogWriterWriteSafe(writer, "");
            LogWriterWriteSafe(writer, "");
            LogWriterWriteSafe(writer, string.Concat("Registrierungen abgeholt am: ", string.Format("{0:dd.MM.yyyy HH:mm:ss}", DateTime.Now)));
            LogWriterWriteSafe(writer, "************************************************");
            LogWriterWriteSafe(writer, "");
        }
        
        /// <summary>
        /// Handles one registration. It always parks the registration in the pending table first.
        /// It then picks a matching strategy by which slot is filled: invoice number in slot 11,
        /// otherwise person number in slot 10, otherwise address line in slot 4. Only a lookup that
        /// yields exactly one person leads to an update, and every outcome that is found is logged.
        /// </summary>
        private void CompareAndUpdatePerson(string[] words, string valuesForLog, string strERechnungTest, decimal eBillKonfigurationId)
        {
            // The pending entry is made before matching, so unmatched registrations remain for
            // ShowPendenteRegistrierungen. A successful update removes it again through
            // DeleteFromPendentEBillAccountId.
            InsertToPendentEBillAccountId(words, eBillKonfigurationId);

            // The invoice number is tried against debtor items, then invoices, then tax objects,
            // and the first table whose owner matches by name ends the chain. Each earlier miss
            // writes its own error line. For example, an invoice found only in the invoice table
            // still leaves a "not found" error line from the debtor check.
            if (words[11] != "" & words[11] != null)
            {
                if (CheckTableTbDebPosten(words[11], strERechnungTest, words[1], words[2], words[4], valuesForLog, words, eBillKonfigurationId))
                {
                    return;
                }
                else if (CheckTableTbFakFakt(words[11], strERechnungTest, words[1], words[2], words[4], valuesForLog, words, eBillKonfigurationId))
                {
                    return;
                }
                else
                    CheckTableTbSteObjekt(words[11], strERechnungTest, words[1], words[2], words[4], valuesForLog, words, eBillKonfigurationId);
            }
            else if (words[10] != "")
            {
                // Grouping by person id gives one row per distinct person with this number, so
                // more than one row means the number is ambiguous. With no row, nothing is logged
                // or updated.
                _sqlDataSetAdrPerson = SQLManager.Inst.CreateSqlDataset(String.Format("select count(tbadrperson_id) as count, TBADRPERSON_ID from TbAdrPerson where PersNr = '{0}' group by TBADRPERSON_ID", EscapeSql(words[10])), "AdrPerson");
                foreach (DataRow dataRow in _sqlDataSetAdrPerson.Tables["AdrPerson"].Rows)
                {
                    // The break after logging keeps the duplicate error to one line instead of one
                    // line per row.
                    if (_sqlDataSetAdrPerson.Tables["AdrPerson"].Rows.Count > 1)
                    {
                        if (strERechnungTest == "1")
                            MessageBox.Show("Die angegebene Personen-Nummer " + words[10] + " ist mehrmals in der Datenbank vorhanden");

                        LogWriterWriteSafe(_logWriterError, "Fehler - Personnummer kommt doppelt vor:;" + valuesForLog);
                        break;
                    }
                    else
                    {
                        LogWriterWriteSafe(_logWriterOk, "Registrierung OK:;" + valuesForLog);
                        // Only reached with exactly one row, so the loop body runs once.
                        _countRecords += CheckDatasetUpdatePerson(_sqlDataSetAdrPerson, "AdrPerson", words, eBillKonfigurationId);
                    }
                }
            }
            else if (words[4] != "")
            {
                // Splits the address line at its first digit. For "Hauptstrasse 12a" the loop
                // stops at h = 13. That gives strasse "Hauptstrasse " with its trailing space,
                // then hausNr "12" and hausNrZs "a". A line without any digit leaves all three
                // empty.
                var h = 0;
                string hausNr = "";
                string hausNrZs = "";
                string strasse = "";

                #region getHausNr

                foreach (char t in words[4])
                {
                    if (Char.IsNumber(t))
                    {
                        hausNr = words[4].Substring(h);
                        strasse = words[4].Substring(0, h);

                        var k = 0;
                        string tempString = hausNr;
                        foreach (char t1 in tempString)
                        {
                            if (!Char.IsNumber(t1))
                            {
                                hausNrZs = hausNr.Substring(k);
                                hausNr = hausNr.Substring(0, k);

                                break;
                            }
                            k += 1;
                        }
                        break;
                    }
                    h += 1;
                }

                #endregion

                #region getName

                // Replaces the first hyphen or space in the given name with %, so LIKE accepts
                // either separator or any text at that spot; "Anna-Lena" becomes "Anna%Lena". Only
                // the first separator is replaced, and a null given name becomes "".
                h = 0;
                var nameVornameAdd = words[2] ?? "";
                foreach (char t in words[2] ?? "")
                {
                    if (t.ToString(CultureInfo.InvariantCulture) == "-" |
                        t.ToString(CultureInfo.InvariantCulture) == " ")
                    {
                        nameVornameAdd = words[2].Substring(0, h) + "%" + words[2].Substring(h + 1);
                        break;
                    }
                    h += 1;
                }

                // Does the same for the surname. A surname without a separator stays unchanged,
                // but LIKE still treats any % or _ already in the value as wildcards.
                h = 0;
                var nameNameAdd = words[1];

                foreach (char t in words[1])
                {
                    if (t.ToString(CultureInfo.InvariantCulture) == "-" || t.ToString(CultureInfo.InvariantCulture) == " ")
                    {
                        nameNameAdd = words[1].Substring(0, h) + "%" + words[1].Substring(h + 1);
                        break;
                    }
                    h += 1;
                }

                #endregion

                // Chooses one of three query shapes. With no house number it matches street and
                // zip only. With a number but no suffix it adds HAUSNR. With a suffix it adds
                // HAUSNR and HAUSNRZUSATZ. Only MAIN addresses count, and grouping by person id
                // makes the row count the number of distinct persons.
                string sqlCommand;
                if (hausNrZs == "")
                {
                    if (hausNr == "")
                    {
                        sqlCommand =
                            String.Format(
                                "select a.tbadrperson_id, count(a.tbadrperson_id) as count from tbadrperson as a " +
                                "inner join TBADRART as b on a.TBADRPERSON_ID = b.TBADRPERSON_ID " +
                                "inner join TBADRADRESS as c on b.TBADRADRESS_ID = c.TBADRADRESS_ID " +
                                "where b.ADRESSART = 'MAIN' and a.NAME like '{0}' and a.VORNAME like '{1}' and c.STRASSE = '{2}' and c.PLZ = '{3}' " +
                                "group by a.TBADRPERSON_ID",
                                EscapeSql(nameNameAdd), EscapeSql(nameVornameAdd), EscapeSql(strasse), EscapeSql(words[6]));
                    }
                    else
                    {
                        sqlCommand =
                            String.Format(
                                "select a.tbadrperson_id, count(a.tbadrperson_id) as count from tbadrperson as a " +
                                "inner join TBADRART as b on a.TBADRPERSON_ID = b.TBADRPERSON_ID " +
                                "inner join TBADRADRESS as c on b.TBADRADRESS_ID = c.TBADRADRESS_ID " +
                                "where b.ADRESSART = 'MAIN' and a.NAME like '{0}' and a.VORNAME like '{1}' and c.STRASSE = '{2}' and c.HAUSNR = '{3}' and c.PLZ = '{4}' " +
                                "group by a.TBADRPERSON_ID",
                                EscapeSql(nameNameAdd), EscapeSql(nameVornameAdd), EscapeSql(strasse), EscapeSql(hausNr), EscapeSql(words[6]));
                    }
                }
                else
                {
                    sqlCommand =
                        String.Format(
                            "select a.tbadrperson_id, count(a.tbadrperson_id) as count from tbadrperson as a " +
                            "inner join TBADRART as b on a.TBADRPERSON_ID = b.TBADRPERSON_ID " +
                            "inner join TBADRADRESS as c on b.TBADRADRESS_ID = c.TBADRADRESS_ID " +
                            "where b.ADRESSART = 'MAIN' and a.NAME like '{0}' and a.VORNAME like '{1}' and c.STRASSE = '{2}' and c.HAUSNR = '{3}' and c.HAUSNRZUSATZ = '{4}' and c.PLZ = '{5}' " +
                            "group by a.TBADRPERSON_ID",
                            EscapeSql(nameNameAdd), EscapeSql(nameVornameAdd), EscapeSql(strasse), EscapeSql(hausNr), EscapeSql(hausNrZs), EscapeSql(words[6]));
                }

                _sqlDataSetAdrPerson = SQLManager.Inst.CreateSqlDataset(sqlCommand, "AdrPerson");

                // Fallback when the first query finds nobody. The surname is split at its first
                // separator and NAME must equal either part, so "Mueller-Meier" also matches a
                // stored "Mueller" or "Meier". Without a separator both parts are the full name,
                // so only that exact name matches.
                if (_sqlDataSetAdrPerson.Tables["AdrPerson"].Rows.Count < 1)
                {
                    h = 0;

                    string namePart1 = words[1];
                    string namePart2 = words[1];

                    foreach (char t in words[1])
                    {
                        if (t.ToString(CultureInfo.InvariantCulture) == "-" || t.ToString(CultureInfo.InvariantCulture) == " ")
                        {
                            namePart1 = words[1].Substring(0, h);
                            namePart2 = words[1].Substring(h + 1);
                            break;
                        }
                        h += 1;
                    }

                    if (hausNrZs == "")
                    {
                        if (hausNr == "")
                        {
                            sqlCommand =
                                String.Format(
                                    "select a.tbadrperson_id, count(a.tbadrperson_id) as count from tbadrperson as a " +
                                    "inner join TBADRART as b on a.TBADRPERSON_ID = b.TBADRPERSON_ID " +
                                    "inner join TBADRADRESS as c on b.TBADRADRESS_ID = c.TBADRADRESS_ID " +
                                    "where b.ADRESSART = 'MAIN' and a.NAME in ('{0}', '{1}') and a.VORNAME like '{2}' and c.STRASSE = '{3}' and c.PLZ = '{4}' " +
                                    "group by a.TBADRPERSON_ID",
                                    EscapeSql(namePart1), EscapeSql(namePart2), EscapeSql(nameVornameAdd), EscapeSql(strasse), EscapeSql(words[6]));
                        }
                        else
                        {
                            sqlCommand =
                                String.Format(
                                    "select a.tbadrperson_id, count(a.tbadrperson_id) as count from tbadrperson as a " +
                                    "inner join TBADRART as b on a.TBADRPERSON_ID = b.TBADRPERSON_ID " +
                                    "inner join TBADRADRESS as c on b.TBADRADRESS_ID = c.TBADRADRESS_ID " +
                                    "where b.ADRESSART = 'MAIN' and a.NAME in ('{0}', '{1}') and a.VORNAME like '{2}' and c.STRASSE = '{3}' and c.HAUSNR = '{4}' and c.PLZ = '{5}' " +
                                    "group by a.TBADRPERSON_ID",
                                    EscapeSql(namePart1), EscapeSql(namePart2), EscapeSql(nameVornameAdd), EscapeSql(strasse), EscapeSql(hausNr), EscapeSql(words[6]));
                        }
                    }
                    else
                    {
                        sqlCommand =
                            String.Format(
                                "select a.tbadrperson_id, count(a.tbadrperson_id) as count from tbadrperson as a " +
                                "inner join TBADRART as b on a.TBADRPERSON_ID = b.TBADRPERSON_ID " +
                                "inner join TBADRADRESS as c on b.TBADRADRESS_ID = c.TBADRADRESS_ID " +
                                "where b.ADRESSART = 'MAIN' and a.NAME in ('{0}', '{1}') and a.VORNAME like '{2}' and c.STRASSE = '{3}' and c.HAUSNR = '{4}' and c.HAUSNRZUSATZ = '{5}' and c.PLZ = '{6}' " +
                                "group by a.TBADRPERSON_ID",
                                EscapeSql(namePart1), EscapeSql(namePart2), EscapeSql(nameVornameAdd), EscapeSql(strasse), EscapeSql(hausNr), EscapeSql(hausNrZs), EscapeSql(words[6]));
                    }

                    _sqlDataSetAdrPerson = SQLManager.Inst.CreateSqlDataset(sqlCommand, "AdrPerson");

                    // This message appears whether or not test mode is on. Nothing is logged, and
                    // the loop below has no rows to process.
                    if (_sqlDataSetAdrPerson.Tables["AdrPerson"].Rows.Count < 1)
                    {
                        MessageBox.Show("Die Person " + words[1] + " " + words[2] + " konnte nicht gefunden werden.");
                    }
                }

                // Same rule as the person-number branch: more than one distinct person is logged
                // as an error and stops the loop; exactly one is logged OK and updated.
                foreach (DataRow dataRow in _sqlDataSetAdrPerson.Tables["AdrPerson"].Rows)
                {
                    if (_sqlDataSetAdrPerson.Tables["AdrPerson"].Rows.Count > 1)
                    {
                        if (strERechnungTest == "1")
                            MessageBox.Show("Der Name " + words[1] + " " + words[2] + " kommt an der Adresse " + words[4] + "in " + words[6] + " " + words[7] + " mehrmals vor.");
                        LogWriterWriteSafe(_logWriterError, "Fehler - Person kommt doppelt vor:;" + valuesForLog);
                        break;
                    }
                    else
                    {
                        LogWriterWriteSafe(_logWriterOk, "Registrierung OK:;" + valuesForLog);
                        _countRecords += CheckDatasetUpdatePerson(_sqlDataSetAdrPerson, "AdrPerson", words, eBillKonfigurationId);
                    }
                }
            }
        }

        /// <summary>
        /// Finds the person of the debtor behind the invoice number. It returns true only when that
        /// person's surname equals the registration's surname exactly, and the given name is equal
        /// or null in the database. Only the first row is checked, and the C# string comparison is
        /// case-sensitive. Message boxes appear only when the test flag is "1".
        /// </summary>
        private bool CheckTableTbDebPosten(string faktNr, string strERechnungTest, string name, string vorname, string adresse, string line, string[] words, decimal eBillKonfigurationId)
        {
            _sqlDataSetAdrPerson =
                    SQLManager.Inst.CreateSqlDataset("select c.tbadrperson_id, c.name, c.vorname from TBDEBPOSTEN a " +
                                                        "join TBDEBDEBITOR b on a.TbDebDebitor_ID_Adr = b.TBDEBDEBITOR_ID " +
                                                        "join TBADRPERSON c on b.TBADRPERSON_ID = c.TBADRPERSON_ID " +
                                                        "where faktnr = '" + EscapeSql(faktNr) + "'", "AdrPerson");
            if (_sqlDataSetAdrPerson.Tables[0].Rows.Count < 1)
            {
                if (strERechnungTest == "1")
                    MessageBox.Show("Die Person " + name + " " + vorname + ", " + adresse + " hat beim Registrieren eine nicht vorhandene Rechnungsnummer(" + faktNr + ") angegeben.");

                LogWriterWriteSafe(_logWriterError, "Fehler - nicht vorhandene Rechnungsnummer angegeben:;" + line);
            }
            else
            {
                // Field<string> returns null for DBNull, so a person stored without a given name
                // passes on the surname alone. For a company registration slot 2 is null, and null
                // == null also holds.
                if ((_sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Name") == name)
                    && ((_sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Vorname") == vorname) 
                    || _sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Vorname") == null))
                {
                    LogWriterWriteSafe(_logWriterOk, "Registrierung OK:;" + line);
                    _countRecords += CheckDatasetUpdatePerson(_sqlDataSetAdrPerson, "AdrPerson", words, eBillKonfigurationId);
                    return true;
                }
                else
                {
                    if (strERechnungTest == "1")
                        MessageBox.Show("Die Person " + name + " " + vorname + ", " + adresse + " hat beim Registrieren eine Rechnungsnummer(" + faktNr + ") einer Rechnung angegeben, welche nicht von Ihr ist.");

                    LogWriterWriteSafe(_logWriterError, "Fehler - falsche Rechnungsnummer angegeben:;" + line);
                }
            }

            return false;
        }

        /// <summary>
        /// Same check and logging as the debtor lookup, but it resolves the invoice number through
        /// the invoice table's shipping person.
        /// </summary>
        private bool CheckTableTbFakFakt(string faktNr, string strERechnungTest, string name, string vorname, string adresse, string line, string[] words, decimal eBillKonfigurationId)
        {
            _sqlDataSetAdrPerson =
                SQLManager.Inst.CreateSqlDataset("select b.tbadrperson_id, b.name, b.vorname from tbfakfakt as a " +
                                                    "inner join tbadrperson as b on a.tbadrperson_id_Versand = b.tbadrperson_id " +
                                                    "where faktnr = '" + EscapeSql(faktNr) + "'", "AdrPerson");
            if (_sqlDataSetAdrPerson.Tables[0].Rows.Count < 1)
            {
                if (strERechnungTest == "1")
                    MessageBox.Show("Die Person " + name + " " + vorname + ", " + adresse + " hat beim Registrieren eine nicht vorhandene Rechnungsnummer(" + faktNr + ") angegeben.");

                LogWriterWriteSafe(_logWriterError, "Fehler - nicht vorhandene Rechnungsnummer angegeben:;" + line);
            }
            else
            {
                if ((_sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Name") == name)
                    && ((_sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Vorname") == vorname)
                    || _sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Vorname") == null))
                {
                    LogWriterWriteSafe(_logWriterOk, "Registrierung OK:;" + line);
                    _countRecords += CheckDatasetUpdatePerson(_sqlDataSetAdrPerson, "AdrPerson", words, eBillKonfigurationId);
                    return true;
                }
                else
                {
                    if (strERechnungTest == "1")
                        MessageBox.Show("Die Person " + name + " " + vorname + ", " + adresse + " hat beim Registrieren eine Rechnungsnummer(" + faktNr + ") einer Rechnung angegeben, welche nicht von Ihr ist.");

                    LogWriterWriteSafe(_logWriterError, "Fehler - falsche Rechnungsnummer angegeben:;" + line);
                }
            }

            return false;
        }

        /// <summary>
        /// Third step, whose return value CompareAndUpdatePerson ignores. If the system table
        /// counts no STE entry it returns false without any log line. If the count query returns no
        /// row at all, FirstOrDefault gives null, which is not "0", so the lookup still runs. The
        /// invoice number is matched against the object id StOID.
        /// </summary>
        private bool CheckTableTbSteObjekt(string faktNr, string strERechnungTest, string name, string vorname, string adresse, string line, string[] words, decimal eBillKonfigurationId)
        {
            string anzahlSteModul = SQLManager.Inst.CreateSqlDataset("select count(*) Anzahl from TbSysFSY where Shortname = 'STE'", "TbSysFSY")
                                .Tables["TbSysFSY"].Rows.Cast<DataRow>().Select(
                                    (DataRow dataRow) => SQLManager.Inst.GetFieldValue(dataRow, "Anzahl")).FirstOrDefault();

            if (anzahlSteModul == "0")
                return false;

            _sqlDataSetAdrPerson =
                SQLManager.Inst.CreateSqlDataset("select c.tbadrperson_id, c.name, c.vorname from TbSteObjekt a " +
                                                    "join TbSteSubjekt b on a.StOStSID = b.StSID " +
                                                    "join TBADRPERSON c on b.StSAdrID = c.TBADRPERSON_ID " +
                                                    "where a.StOID = '" + EscapeSql(faktNr) + "'", "AdrPerson");
            if (_sqlDataSetAdrPerson.Tables[0].Rows.Count < 1)
            {
                if (strERechnungTest == "1")
                    MessageBox.Show("Die Person " + name + " " + vorname + ", " + adresse + " hat beim Registrieren eine nicht vorhandene Rechnungsnummer(" + faktNr + ") angegeben.");

                LogWriterWriteSafe(_logWriterError, "Fehler - nicht vorhandene Rechnungsnummer angegeben:;" + line);
            }
            else
            {
                if ((_sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Name") == name)
                    && ((_sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Vorname") == vorname)
                        || _sqlDataSetAdrPerson.Tables[0].Rows[0].Field<string>("Vorname") == null))
                {
                    LogWriterWriteSafe(_logWriterOk, "Registrierung OK:;" + line);
                    _countRecords += CheckDatasetUpdatePerson(_sqlDataSetAdrPerson, "AdrPerson", words, eBillKonfigurationId);
                    return true;
                }
                else
                {
                    if (strERechnungTest == "1")
                        MessageBox.Show("Die Person " + name + " " + vorname + ", " + adresse + " hat beim Registrieren eine Rechnungsnummer(" + faktNr + ") einer Rechnung angegeben, welche nicht von Ihr ist.");

                    LogWriterWriteSafe(_logWriterError, "Fehler - falsche Rechnungsnummer angegeben:;" + line);
                }
            }

            return false;
        }

        /// <summary>
        /// Opens the matching dialog once per pending row. Each dialog is shown modally, so the
        /// rows are handled one after another.
        /// </summary>
        public void ShowPendenteRegistrierungen()
        {
            // One array is reused for all rows, and every slot is reassigned per row, so no values
            // carry over. The layout here differs from the import layout: street in 3, house
            // number in 4, zip in 5, city in 6, phone in 7, email in 8 and status in 14. This is
            // the layout ShowDialog reads.
            string[] words = new string[15];
            DataSet sqlDataSet =
                SQLManager.Inst.CreateSqlDataset("SELECT EBillAccountID, Name, Vorname, Strasse, HausNr, PLZ, Ort, TelefonNr, EMail, Status FROM TbKatPersonPendentEBillAccount"
                                                 , "TbKatPersonPendentEBillAccount");

            foreach (DataRow row in sqlDataSet.Tables["TbKatPersonPendentEBillAccount"].Rows)
            {
                words[0] = row["EBillAccountID"].ToString();
                words[1] = row["Name"].ToString();
                words[2] = row["Vorname"].ToString();
                words[3] = row["Strasse"].ToString();
                words[4] = row["HausNr"].ToString();
                words[5] = row["PLZ"].ToString();
                words[6] = row["Ort"].ToString();
                words[7] = row["TelefonNr"].ToString();
                words[8] = row["EMail"].ToString();
                words[9] = "";
                words[10] = "";
                words[11] = "";
                words[12] = "";
                words[13] = "";
                words[14] = row["Status"].ToString();

                this.ShowDialog(words);
            }
        }
        
        /// <summary>
        /// Takes the person id from the last row of the table; callers pass tables with one row. It
        /// then registers or deregisters that person and returns 1 on success. It returns 0 when
        /// the table is empty or the update reports false.
        /// </summary>
        public int CheckDatasetUpdatePerson(DataSet sqlDataSet, string tablename, string[] words, decimal eBillKonfigurationId)
        {
            var erfolgreicheRegistrierungen = 0;

            if (sqlDataSet.Tables[tablename].Rows.Count >= 1)
            {
                string tbAdrPersonId = "";
                foreach (DataRow dataRow in sqlDataSet.Tables[tablename].Rows)
                {
                    tbAdrPersonId = SQLManager.Inst.GetFieldValue(dataRow, "TbAdrPerson_ID");
                }

                if (UpdatePersonWithEBillAccountId(words, tbAdrPersonId, eBillKonfigurationId))
                    erfolgreicheRegistrierungen += 1;
            }

            return erfolgreicheRegistrierungen;
        }
        
        /// <summary>
        /// Builds a candidate list by narrowing the search step by step. Each non-empty criterion
        /// is ANDed onto the earlier ones and the query is run again. A narrower result replaces
        /// the current one only if it still has rows. Example: surname finds 8, adding the given
        /// name finds 2, adding the street finds 0, so the list shows the 2.
        /// </summary>
        public void ShowDialog(string[] words)
        {
            DataSet resultSet = new DataSet();
            string sqlname = words[1];
            string sqlvorname = words[2];
            string sqlstrasse = words[3];
            string sqlhausnr = words[4];
            string sqlplz = words[5];
            string sqlort = words[6];
            
            string sqlCommand =
                @"SELECT DISTINCT a.TbAdrPerson_ID, a.Name, a.Vorname, c.Strasse, c.HausNr, c.PLZ, c.Ort, a.GEBDAT, c.HAUSNRZUSATZ FROM tbadrperson AS a " +
                @"INNER JOIN TBADRART AS b ON a.TBADRPERSON_ID = b.TBADRPERSON_ID INNER JOIN TBADRADRESS AS c ON b.TBADRADRESS_ID = c.TBADRADRESS_ID ";

            string whereClausel = @"WHERE b.Gueltigbis is null AND b.adressart = 'MAIN'";

            DataSet sqlDataSet;
            if (sqlname != "")
            {
                whereClausel += @"AND a.Name LIKE '%" + EscapeSql(sqlname) + "%' ";
                sqlDataSet = SQLManager.Inst.CreateSqlDataset(sqlCommand + whereClausel, "sqlDataSet");
                // The surname result is kept even when empty. Every later step only adds
                // conditions, so it can then find no more rows either.
                resultSet = sqlDataSet;
            }
            if (sqlvorname != "")
            {
                whereClausel += @"AND a.Vorname LIKE '%" + EscapeSql(sqlvorname) + "%' ";
                sqlDataSet = SQLManager.Inst.CreateSqlDataset(sqlCommand + whereClausel, "sqlDataSet");
                if (sqlDataSet.Tables["sqlDataSet"].Rows.Count >= 1)
                    resultSet = sqlDataSet;
            }
            if (sqlstrasse != "")
            {
                whereClausel += @"AND c.Strasse LIKE '%" + EscapeSql(sqlstrasse) + "%' ";
                sqlDataSet = SQLManager.Inst.CreateSqlDataset(sqlCommand + whereClausel, "sqlDataSet");
                if (sqlDataSet.Tables["sqlDataSet"].Rows.Count >= 1)
                    resultSet = sqlDataSet;
            }
            if (sqlhausnr != "")
            {
                whereClausel += @"AND c.HausNr LIKE '%" + EscapeSql(sqlhausnr) + "%' ";
                sqlDataSet = SQLManager.Inst.CreateSqlDataset(sqlCommand + whereClausel, "sqlDataSet");
                if (sqlDataSet.Tables["sqlDataSet"].Rows.Count >= 1)
                    resultSet = sqlDataSet;
            }
            if (sqlplz != "")
            {
                whereClausel += @"AND c.PLZ = '" + EscapeSql(sqlplz) + "' ";
                sqlDataSet = SQLManager.Inst.CreateSqlDataset(sqlCommand + whereClausel, "sqlDataSet");
                if (sqlDataSet.Tables["sqlDataSet"].Rows.Count >= 1)
                    resultSet = sqlDataSet;
            }
            if (sqlort != "")
            {
                whereClausel += @"AND c.Ort = '" + EscapeSql(sqlort) + "' ";
                sqlDataSet = SQLManager.Inst.CreateSqlDataset(sqlCommand + whereClausel, "sqlDataSet");
                if (sqlDataSet.Tables["sqlDataSet"].Rows.Count >= 1)
                    resultSet = sqlDataSet;
            }

            // When no criterion was filled, resultSet is still the empty DataSet and this table is
            // null, so the preselection list stays unfilled.
            DataTable sqlResult = resultSet.Tables["sqlDataSet"];

            var frmUpdatePerson = new FrmUpdatePerson(words, this);


            if (sqlResult != null)
            {
                frmUpdatePerson.FilllvVorselektierteTreffer(sqlResult); //Get vorselektierte Treffer aus der Datenbank, egal ob mehr oder weniger als 1
            }

            // The dialog is shown only when the form accepted the registration data and returned
            // true.
            if (frmUpdatePerson.FillrTbGesuchtePerson(words)) //Anzuzeigende Person aus der Registrier-Datei auslesen
            {
                frmUpdatePerson.ShowDialog(); //Abgleichdialog anzeigen
            }
        }

        /// <summary>
        /// For status "1" or "2" it writes the account id onto the person and adds the link row to
        /// the configuration if missing. It then shows a confirmation, refreshes the email and
        /// returns the result of removing the pending entry. Any other status deregisters instead.
        /// It returns false when the person id finds no row.
        /// </summary>
        public bool UpdatePersonWithEBillAccountId(string[] words, string tbAdrPersonId, decimal eBillKonfigurationId)
        {
            var dataSet =
                SQLManager.Inst.CreateSqlDataset("Select * From TbAdrPerson where TbAdrPerson_ID =" + tbAdrPersonId
                        , "AdrPerson");

            if (words[14] == "1"  || words[14] == "2") //1/2 = anmelden -- 3 = abmelden // 2 korrigierte Anmeldung
            {
                if (dataSet.Tables[0].Rows.Count == 0)
                {
                    return false;
                }

                if (SQLManager.Inst.Update("TbAdrPerson"
                                           , string.Format("EBillAccountID='{0}'", EscapeSql(words[0]))
                                           , string.Format("TbAdrPerson_ID ={0}", tbAdrPersonId)))
                {
                    // The IF NOT EXISTS guard means a repeated registration adds no second link
                    // row. The INSERT lists values without column names: person id, configuration
                    // id, current time, null, 'dialog', null. It therefore depends on the table's
                    // column order.
                    SQLManager.Inst.ExecuteSql(string.Format("IF NOT EXISTS(SELECT * FROM TbEreAdrPersonEBillKonfiguration WHERE TbAdrPerson_ID = {0} AND TbEreEBillKonfiguration_ID = {1}) ", tbAdrPersonId, eBillKonfigurationId)
                                              + "BEGIN "
                                              + string.Format("INSERT INTO TbEreAdrPersonEBillKonfiguration VALUES ({0}, {1}, GETDATE(), null, 'dialog', null) ", tbAdrPersonId, eBillKonfigurationId)
                                              + "END");

                    MessageBox.Show("Folgende Person wurde als ERechnungsempfänger angemeldet: \r\n"
                                    + string.Format("EBillAccountID: '{0}'", words[0]) + "\r\n"
                                    + string.Format("Personennummer: '{0}'", dataSet.Tables[0].Rows[0].Field<decimal>("PersNr")) + "\r\n"
                                    + string.Format("Name: '{0}'", dataSet.Tables[0].Rows[0].Field<string>("Name")) + "\r\n"
                                    + string.Format("Vorname: '{0}'", dataSet.Tables[0].Rows[0].Field<string>("Vorname")));

                    // Runs after the account id is set, because RefreshEmail finds the addresses
                    // through persons that carry this account id.
                    RefreshEmail(words);
                    return DeleteFromPendentEBillAccountId(words);
                }
            }
            else
            {
                if (dataSet.Tables[0].Rows.Count == 0)
                {
                    return false;
                }

                // Runs before the account id is cleared. After the update below no person carries
                // the id anymore, and the email update would match nothing.
                RefreshEmail(words);

                // Clears the account id on every person that carries it, not only on
                // tbAdrPersonId; the link row deleted next belongs to this person only.
                if (SQLManager.Inst.Update("TbAdrPerson"
                                           , "EBillAccountID = NULL"
                                           , string.Format("EBillAccountID ='{0}'", EscapeSql(words[0]))))
                {
                    SQLManager.Inst.ExecuteSql(string.Format("DELETE FROM TbEreAdrPersonEBillKonfiguration WHERE TbAdrPerson_ID = {0} AND TbEreEBillKonfiguration_ID = {1}", tbAdrPersonId, eBillKonfigurationId));

                    MessageBox.Show("Folgende Person wurde als ERechnungsempfänger abgemeldet: \r\n"
                                    + string.Format("EBillAccountID: '{0}'", words[0]) + "\r\n"
                                    + string.Format("Personennummer: '{0}'", dataSet.Tables[0].Rows[0].Field<decimal>("PersNr")) + "\r\n"
                                    + string.Format("Name: '{0}'", dataSet.Tables[0].Rows[0].Field<string>("Name")) + "\r\n"
                                    + string.Format("Vorname: '{0}'", dataSet.Tables[0].Rows[0].Field<string>("Vorname")));

                    return DeleteFromPendentEBillAccountId(words);
                }
            }

            // Reached in either branch when SQLManager.Inst.Update returns false; the method then
            // returns true.
            return true;
        }

        /// <summary>
        /// Writes the email onto every address of any address type that is linked to persons with
        /// this account id. An empty email leaves the addresses unchanged.
        /// </summary>
        public void RefreshEmail(string[] words)
        {
            if (words[9].Length > 0)
            {
                SQLManager.Inst.ExecuteSql(
                    "UPDATE a SET a.EMail = '" + EscapeSql(words[9]) + "' FROM TBADRADRESS a INNER JOIN TBADRART b ON a.TBADRADRESS_ID = b.TBADRADRESS_ID INNER JOIN TBADRPERSON c ON c.TBADRPERSON_ID = b.TBADRPERSON_ID WHERE EBillAccountID = '" + EscapeSql(words[0]) + "'"
                );
            }
        }

        /// <summary>
        /// Inserts only when no pending row with this account id exists; otherwise it returns true
        /// without change, so repeated imports add no duplicates. Columns are filled as follows:
        /// Strasse from slot 4 (the whole address line), HausNr 5, PLZ 6, Ort 7, TelefonNr 8, EMail
        /// 9, Status 14. The configuration id is inserted as an unquoted number.
        /// </summary>
        public bool InsertToPendentEBillAccountId(string[] words, decimal eBillKonfigurationId)
        {
            if (SQLManager.Inst.GetCount("TbKatPersonPendentEBillAccount", "*", string.Format("ebillaccountid = '{0}'", EscapeSql(words[0]))) == 0)
            {
                return SQLManager.Inst.Insert("TbKatPersonPendentEBillAccount"
                                         , "Name, Vorname, Strasse, HausNr, PLZ, Ort, EBillAccountID, TelefonNr, EMail, Status, TbEreEBillKonfiguration_ID"
                                         , string.Format("'{0}','{1}','{2}','{3}','{4}','{5}','{6}','{7}','{8}','{9}', {10}"
                                                         , EscapeSql(words[1]), EscapeSql(words[2]), EscapeSql(words[4]), EscapeSql(words[5]), EscapeSql(words[6]), EscapeSql(words[7]), EscapeSql(words[0]), EscapeSql(words[8]), EscapeSql(words[9]), EscapeSql(words[14]), eBillKonfigurationId));
            }
            return true;
        }

        /// <summary>
        /// Deletes only when exactly one pending row has this account id; zero or several rows
        /// return true without deleting anything. It runs on the connection opened by ConOpen. Only
        /// an InvalidCastException is turned into false, and any other exception reaches the
        /// caller.
        /// </summary>
        public bool DeleteFromPendentEBillAccountId(string[] words)
        {
            if (SQLManager.Inst.GetCount("TbKatPersonPendentEBillAccount", "*", string.Format("ebillaccountid = '{0}'", EscapeSql(words[0]))) == 1)
            {
                var cmd = new SqlCommand
                {
                    CommandType = CommandType.Text,
                    CommandText = string.Format("Delete TbKatPersonPendentEBillAccount Where EBillAccountID = '{0}'", EscapeSql(words[0])),
                    Connection = SQLManager.Inst.Con
                };

                try
                {
                    cmd.ExecuteNonQuery();
                    return true;
                }
                catch (InvalidCastException)
                {
                    return false;
                }
            }
            else
            {
                return true;
            }
        }
    }
}
