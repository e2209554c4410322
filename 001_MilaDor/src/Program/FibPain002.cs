/*
 * Reads every ISO 20022 pain.002 payment status report (XML) in a configured folder and stores its
 * contents in two SQL Server tables. For each file, DateienLesenUndInDbSpeichern validates and
 * deserializes it, DateiLesen has Pain002AusDocumentFuellen map it into OPain002 objects through
 * the Get* helpers, and DatenInDbSpeichern writes one header row into TbGmxPain2Kopf plus one row
 * per transaction into TbGmxPain2InfAndSts. Files that were stored are moved into a "Gelesen"
 * subfolder, and a text log of per-file results is returned. Every method catches only
 * LannetorIsoException and rethrows it with its own method name appended, so the final message
 * records the call path.
 */
using MilaDor.Interface;
using MilaDor.Pain002;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace MilaDor.Program
{
    public class FibPain002
    {
        /// <summary>
        /// Connection settings handed unchanged to SqlManager.CreateConnection each time a file is
        /// stored; a new SqlManager and connection are created per file.
        /// </summary>
        private string Database { get; set; }
        private string Datasource { get; set; }
        private string UserName { get; set; }
        private string Password { get; set; }
        /// <summary>
        /// Input folder scanned for *.xml files; the "Gelesen" subfolder below it receives the
        /// files that were stored.
        /// </summary>
        private string Pfad { get; set; }
        /// <summary>
        /// Written unchanged into the Visum column of every header and detail row this class
        /// inserts.
        /// </summary>
        private string Visum { get; set; } // visum aus der Userdb
        public FibPain002(string datasource, string database, string username, string password, string pfad, string userDbVisum)
        {
            Database = database;
            Datasource = datasource;
            UserName = username;
            Password = password;
            Pfad = pfad;
            Visum = userDbVisum;
        }

        /// <summary>
        /// Processes each XML file in Pfad one after another and returns a log with one or two
        /// lines per file plus a closing line, each ending in Environment.NewLine. A file that
        /// fails validation gets an error line and stays in place. A file that DateiLesen reports
        /// as not stored stays in place and adds no line, so it is read again on the next run.
        /// Exceptions other than LannetorIsoException leave the method unwrapped and discard the
        /// log built so far.
        /// </summary>
        public string DateienLesenUndInDbSpeichern()
        {
            string meldungen = string.Empty;
            // The subfolder must exist before the first File.Move into it; creating it up front
            // also covers a run where no file is found.
            if (!System.IO.Directory.Exists(Pfad + "\\Gelesen")) System.IO.Directory.CreateDirectory(Pfad + "\\Gelesen");

            try
            {
                // Only the top level of Pfad is searched, and GetFiles returns full paths, which
                // are used for opening, moving and the log text.
                string[] files = System.IO.Directory.GetFiles(Pfad, "*.xml");
                if (files.Length > 0)
                {
                    foreach (var datei in files)
                    {
                        // A file is only deserialized after it passes Converter.ValidateXMLFile
                        // for the "Pain.002" format with root "Document"; any other XML in the
                        // folder takes the else branch.
                        if (Converter.ValidateXMLFile(datei, "Pain.002", "Document"))
                        {
                            System.IO.FileStream fs = System.IO.File.Open(datei, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                            XmlSerializer serializer = new XmlSerializer(typeof(MilaDor.Pain002.Document));
                            // DTDs are rejected and no external resources are resolved while the
                            // pain.002 document is deserialized.
                            XmlReaderSettings readerSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                            var doc = (MilaDor.Pain002.Document)serializer.Deserialize(XmlReader.Create(fs, readerSettings));
                            // File.Open with only mode and access opens the file without sharing,
                            // so the stream is closed before File.Move further down, which could
                            // not move a file that is still held open.
                            fs.Close();
                            fs.Dispose();
                            // DateiLesen returns false when the document is null or the database
                            // connection could not be created or opened.
                            if (DateiLesen(doc, datei))
                            {
                                // verschieben
                                string path = System.IO.Path.GetDirectoryName(datei);
                                // File.Move with two arguments does not overwrite, so an earlier
                                // copy with the same name in Gelesen is deleted first; a file
                                // delivered again under the same name therefore replaces the older
                                // copy.
                                if (System.IO.File.Exists(path + "\\Gelesen\\" + System.IO.Path.GetFileName(datei))) System.IO.File.Delete(path + "\\Gelesen\\" + System.IO.Path.GetFileName(datei));
                                System.IO.File.Move(datei, path + "\\Gelesen\\" + System.IO.Path.GetFileName(datei));
                                meldungen += "PAIN002.Status.FileLesen.Ok      : Die Datei {" + datei + "} wurde erfolgreich gelesen. " + System.Environment.NewLine;
                                meldungen += "PAIN002.Status.FileVershieben.Ok : Die Datei {" + datei + "} wurde im Verzeichnis " + path + "\\Gelesen verschoben" + System.Environment.NewLine;
                            }
                        }
                        else
                        {
                            meldungen += "PAIN002.Status.FileLesen.Error   : Die Datei " + datei + "weist einen falschen Format" + System.Environment.NewLine;
                        }
                    }
                    // Added after the loop whatever the individual results were, so it reports
                    // that every file was visited, not that every file was stored.
                    meldungen += "PAIN002.Status.FileLesen.End     : Alle Dateien wurden gelesen." + System.Environment.NewLine;
                }
                else
                {
                    meldungen += "PAIN002.Status.FileLesen.End     : Keine Dateien gefunden." + System.Environment.NewLine;
                }
                return meldungen;
            }
            catch(LannetorIsoException ex)
            {
                // Meldung returns Message, so a caught message "X" is rethrown here as "X", a line
                // break, then "X @FibPain002.DateienLesenUndInDbSpeichern"; an empty message gets
                // only the tag appended. The caught exception becomes the inner exception, so
                // LannetorIsoException.FibPain and InnerTxt can still reach the innermost one.
                // Every other method in this class repeats this pattern with its own name.
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.DateienLesenUndInDbSpeichern", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.DateienLesenUndInDbSpeichern", ex);
                }
            }
        }

        /// <summary>
        /// Returns true only when the document was mapped and DatenInDbSpeichern reported success;
        /// the caller moves the file only in that case.
        /// </summary>
        private bool DateiLesen(MilaDor.Pain002.Document doc, string datei)
        {
            bool functionReturnValue = false;
            try
            {
                if (doc == null)
                {
                    return false;
                }
                var pain002 = Pain002AusDocumentFuellen(doc);
                // Only the file name without folder is stored, and together with the original
                // message ID it forms the key that keeps the same file from being inserted twice.
                pain002.DocumentName = System.IO.Path.GetFileName(datei);


                // in db speichern
                if (DatenInDbSpeichern(pain002, datei))
                {
                    functionReturnValue = true;
                }
                return functionReturnValue;

            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.DateiLesen", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.DateiLesen", ex);
                }
            }
        }

        /// <summary>
        /// Makes a value fit between single quotes in the SQL text by doubling each quote, e.g.
        /// O'Neil becomes O''Neil; null yields an empty string, so nullable fields are written as
        /// '' instead of NULL.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? string.Empty : value.Replace("'", "''");
        }

        /// <summary>
        /// Builds the SQL as concatenated text and runs it through SqlManager: first an
        /// INSERT…SELECT for the header, whose new identity is then used as the foreign key of the
        /// detail rows. Returns false without inserting anything when the connection cannot be
        /// created or opened, and true once all statements have run. The connection is closed on
        /// both of these paths.
        /// </summary>
        private bool DatenInDbSpeichern(OPain002 pain002, string datei)
        {
            try
            {
                SqlManager sqlManager = new SqlManager();
                string sqlString = string.Empty;
                // CreateConnection and OpenConnection are separate steps; each failure path still
                // calls CloseConnection before returning false.
                if (sqlManager.CreateConnection(Datasource, Database, UserName, Password))
                {
                    if (sqlManager.OpenConnection())
                    {

                        // TbGmxPain2Kopf

                        sqlString = "INSERT INTO dbo.TbGmxPain2Kopf (DokumentName, MessageId, Erfassungsdatum, Validationsportal, ValidationsId,  OrgnMsgId, OrgnMsgNmId, ValidationStatus, " + System.Environment.NewLine;
                        sqlString += "                                ErfDatum, Visum, OrgnPmtInfId, PmtInfSts, ZusatzInfo)" + System.Environment.NewLine;

                        sqlString += " SELECT '" + SqlText(pain002.DocumentName) + "' DokumentName " + System.Environment.NewLine;
                        sqlString += ", '" + SqlText(pain002.MessageId) + "' MessageId " + System.Environment.NewLine;
                        // Herstellungsdatum is the report's creation timestamp and is written as
                        // an eight-digit yyyyMMdd string, dropping the time of day.
                        sqlString += ", '" + pain002.Herstellungsdatum.ToString("yyyyMMdd") + "' Erfassungsdatum " + System.Environment.NewLine;
                        sqlString += ", '" + SqlText(pain002.FinanzinstitutsName) + "' Validationsportal " + System.Environment.NewLine;
                        sqlString += ", '" + SqlText(pain002.FinanzinstitutsId) + "' ValidationsId " + System.Environment.NewLine;

                        sqlString += ", '" + SqlText(pain002.OrgnGrpInfAnsSts.OriginalMessageId) + "' OrgnMsgId " + System.Environment.NewLine;
                        // Does the same null-to-empty and quote doubling as SqlText, written out
                        // inline.
                        var wert = pain002.OrgnGrpInfAnsSts.OriginalXsdSchema != null ? pain002.OrgnGrpInfAnsSts.OriginalXsdSchema.Replace("'", "''") : string.Empty;
                        sqlString += ", '" + wert + "' OrgnMsgNmId " + System.Environment.NewLine;
                        wert = pain002.OrgnGrpInfAnsSts.GrpStatus != null ? pain002.OrgnGrpInfAnsSts.GrpStatus.Replace("'", "''") : string.Empty;
                        sqlString += ", '" + wert + "' Status " + System.Environment.NewLine;
                        sqlString += ", GETDATE() ErfDatum , '" + SqlText(Visum) + "' Visum" + System.Environment.NewLine;
                        // Only the first payment information block feeds the header's
                        // OrgnPmtInfId; the others are reflected only through their transactions
                        // in the detail rows.
                        if (pain002.OrgnGrpInfAnsSts.ListOfPmtInfs != null)
                        {
                            wert = pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].OriginalPmtInfId != null ? pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].OriginalPmtInfId.Replace("'", "''") : string.Empty;
                        }
                        else
                        {
                            wert = string.Empty;
                        }
                        sqlString += " , '" + wert + "' OrgnPmtInfId" + System.Environment.NewLine;
                        // PmtInfSts is taken from the first payment block's status, else that
                        // block's reason code when non-empty; only when no payment blocks were
                        // mapped does the group reason code apply, and otherwise it is empty.
                        if (pain002.OrgnGrpInfAnsSts.ListOfPmtInfs != null)
                        {
                            if (pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].PmtInfStatus != null)
                            {
                                wert = pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].PmtInfStatus.Replace("'", "''");
                            }
                            else if (pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].PmtInfStatusInformationReason.Length > 0)
                            {
                                wert = pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].PmtInfStatusInformationReason.Replace("'", "''");
                            }
                        }
                        else if (pain002.OrgnGrpInfAnsSts.GrpStatusInformation != null)
                        {
                            wert = pain002.OrgnGrpInfAnsSts.GrpStatusInformation.Replace("'", "''");
                        }
                        else
                        {
                            wert = string.Empty;
                        }
                        sqlString += " , '" + wert + "' PmtInfSts" + System.Environment.NewLine;

                        // ZusatzInfo prefers the group's additional text and falls back to the
                        // first payment block's additional text, each being the ";"-joined
                        // AddtlInf entries built during mapping.
                        if (pain002.OrgnGrpInfAnsSts.GrpZusatzInformation != null)
                        {
                            wert = pain002.OrgnGrpInfAnsSts.GrpZusatzInformation.Replace("'", "''");
                        }
                        else if (pain002.OrgnGrpInfAnsSts.ListOfPmtInfs != null)
                        {
                            wert = SqlText(pain002.OrgnGrpInfAnsSts.ListOfPmtInfs[0].PmtInfZusatzInformation);
                        }
                        else
                        {
                            wert = string.Empty;

                        }
                        sqlString += " , '" + wert + "' ZusatzInfo" + System.Environment.NewLine;


                        // The row is inserted only if no header with the same original message ID
                        // and document name exists, so processing an already stored file again
                        // adds no second header.
                        sqlString += " WHERE NOT EXISTS(SELECT k.TbGmxPain2Kopf_ID FROM TbGmxPain2Kopf k WHERE k.OrgnMsgId='" + SqlText(pain002.OrgnGrpInfAnsSts.OriginalMessageId) + "' " + System.Environment.NewLine;
                        sqlString += " AND k.DokumentName='" + SqlText(pain002.DocumentName) + "')" + System.Environment.NewLine;
                        // SCOPE_IDENTITY() is run in the same batch so it yields the identity of
                        // the header row inserted just before; ExecuteScalarCommand returns it as
                        // the int used for the document and the detail rows.
                        sqlString += ";SELECT SCOPE_IDENTITY()" + System.Environment.NewLine;
                        int newKopfId = sqlManager.ExecuteScalarCommand(sqlString);

                        // die Datei in die DB schreiben
                        sqlManager.WriteBlob(newKopfId, datei, "TbGmxPain2Kopf", "Dokument");

                        // jetzt Einträge in TbGmxPain2InfAndSts
                        if (newKopfId != 0 && pain002.OrgnGrpInfAnsSts.ListOfPmtInfs != null)
                        {
                            // Detail rows are written only for a non-zero header ID and when
                            // payment blocks were mapped; each transaction of each block becomes
                            // one row.
                            foreach (var pmtInf in pain002.OrgnGrpInfAnsSts.ListOfPmtInfs)
                            {
                                // Payment blocks without transactions are skipped, since
                                // GetZahlungsInfoList only assigns a transaction list when
                                // TxInfAndSts had entries.
                                if (pmtInf.ListOffibFibPain002Txs == null) continue;
                                foreach (var tx in pmtInf.ListOffibFibPain002Txs)
                                {
                                    // Like the header, the 11 listed columns are filled by
                                    // position from the SELECT values; the header ID is inserted
                                    // as a number without quotes.
                                    sqlString = "INSERT INTO dbo.TbGmxPain2InfAndSts (TbGmxPain2Kopf_ID, StatusId, OrgnTableId, OrgnBelegNr, TxStatus, StatusReasonCd, StatusReasonTxt, OrgnReferenz, " + System.Environment.NewLine;
                                    sqlString += "                                            ZusatzInfo, ErfDatum, Visum )" + System.Environment.NewLine;
                                    sqlString += " SELECT " + newKopfId.ToString() + " TbGmxPain2Kopf_ID " + System.Environment.NewLine;
                                    wert = tx.TxStatusId != null ? tx.TxStatusId : string.Empty;
                                    sqlString += " , '" + SqlText(wert) + "' StatusId " + System.Environment.NewLine;
                                    wert = tx.OriginalTxInfId != null ? tx.OriginalTxInfId : string.Empty;
                                    sqlString += " , '" + SqlText(wert) + "' OrgnTableId " + System.Environment.NewLine;
                                    wert = tx.OriginalEnd2EndId != null ? tx.OriginalEnd2EndId : string.Empty;
                                    sqlString += " , '" + wert.Replace("'", "''") + "' OrgnBelegNr " + System.Environment.NewLine;
                                    wert = tx.TxStatus != null ? tx.TxStatus : string.Empty;
                                    sqlString += " , '" + SqlText(wert) + "' TxStatus" + System.Environment.NewLine;
                                    // The transaction's own reason code wins; without one, the
                                    // reason code of its payment block is written instead, else an
                                    // empty string.
                                    if (tx.TxStatusInformationReason != null)
                                    {
                                        wert = tx.TxStatusInformationReason.Replace("'", "''");
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrEmpty(pmtInf.PmtInfStatusInformationReason))
                                        {
                                            wert = pmtInf.PmtInfStatusInformationReason.Replace("'", "''");
                                        }
                                        else
                                        {
                                            wert = string.Empty;
                                        }
                                    }
                                    sqlString += " , '" + wert + "' StatusReasonCd" + System.Environment.NewLine;
                                    // StatusReasonTxt and the ZusatzInfo column further down both
                                    // receive the transaction's ";"-joined additional information.
                                    wert = tx.TxZusatzInformation != null ? tx.TxZusatzInformation.Replace("'", "''") : "";
                                    sqlString += " , '" + wert + "' StatusReasonTxt" + System.Environment.NewLine;
                                    wert = tx.TxOriginalTxReference != null ? tx.TxOriginalTxReference.Replace("'", "''") : "";
                                    sqlString += " , '" + wert + "' OrgnReferenz" + System.Environment.NewLine;
                                    wert = tx.TxZusatzInformation != null ? tx.TxZusatzInformation.Replace("'", "''") : "";
                                    sqlString += " , '" + wert + "' ZusatzInformationen " + System.Environment.NewLine;
                                    sqlString += ", GETDATE() ErfDatum , '" + SqlText(Visum) + "' Visum" + System.Environment.NewLine;
                                    // A transaction already stored under this header with the same
                                    // instruction ID and end-to-end ID is not inserted again.
                                    sqlString += " WHERE NOT EXISTS(SELECT s.TbGmxPain2InfAndSts_ID FROM TbGmxPain2InfAndSts s WHERE s.TbGmxPain2Kopf_ID=" + newKopfId.ToString() + " AND OrgnTableId='" + SqlText(tx.OriginalTxInfId) + "' AND OrgnBelegNr='" + SqlText(tx.OriginalEnd2EndId) + "')" + System.Environment.NewLine;
                                    sqlManager.ExecuteCommand(sqlString);
                                }
                            }
                        }
                        // The connection stays open for all inserts of one file and is closed once
                        // after the last detail row.
                        sqlManager.CloseConnection();
                        return true;
                    }
                    else
                    {
                        sqlManager.CloseConnection();
                        return false;
                    }
                }
                else
                {
                    sqlManager.CloseConnection();
                    return false;
                }

            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.DatenInDbSpeichern", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.DatenInDbSpeichern", ex);
                }
            }
        }

        /// <summary>
        /// Builds the OPain002 model in three steps: group header data, the original group
        /// information with its status, then the payment blocks attached to that group object.
        /// </summary>
        private OPain002 Pain002AusDocumentFuellen(MilaDor.Pain002.Document doc)
        {
            try
            {
                OPain002 pain002 = new OPain002();
                GetHeaderInfo(ref pain002, doc.CstmrPmtStsRpt.GrpHdr);
                // Must run before the payment blocks are assigned, because they are stored on the
                // object this call returns; GetOriginalMessageInfos always returns a new object,
                // which DatenInDbSpeichern relies on when it reads OrgnGrpInfAnsSts.
                pain002.OrgnGrpInfAnsSts = GetOriginalMessageInfos(doc.CstmrPmtStsRpt.OrgnlGrpInfAndSts);
                if (doc.CstmrPmtStsRpt.OrgnlPmtInfAndSts != null)
                {
                    pain002.OrgnGrpInfAnsSts.ListOfPmtInfs = GetZahlungsInfoList(doc.CstmrPmtStsRpt.OrgnlPmtInfAndSts);
                }
                return pain002;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.Pain002AusDocumentFuellen", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.Pain002AusDocumentFuellen", ex);
                }
            }
        }

        /// <summary>
        /// Copies creation time and message ID, then picks the institution ID and name from the
        /// first source present: the initiating party, else the debtor agent's branch, else the
        /// debtor agent's financial institution. If none is present, both fields keep the values
        /// OPain002 starts with.
        /// </summary>
        private void GetHeaderInfo(ref OPain002 pain002, MilaDor.Pain002.GroupHeader36CH grpHdr)
        {
            try
            {
                pain002.Herstellungsdatum = grpHdr.CreDtTm;
                pain002.MessageId = grpHdr.MsgId;

                // When an initiating party exists, the debtor agent is ignored entirely, even if
                // the party carries no usable identification.
                if (grpHdr.InitgPty != null)
                {
                    pain002.FinanzinstitutsId = GetInstitutId(grpHdr.InitgPty);
                    pain002.FinanzinstitutsName = grpHdr.InitgPty.Nm;
                }
                else
                {
                    if (grpHdr.DbtrAgt != null)
                    {
                        MilaDor.Pain002.BranchAndFinancialInstitutionIdentification4 dbtAgt = grpHdr.DbtrAgt;

                        if (dbtAgt.BrnchId != null)
                        {
                            pain002.FinanzinstitutsId = dbtAgt.BrnchId.Id;
                            pain002.FinanzinstitutsName = dbtAgt.BrnchId.Nm != null ? dbtAgt.BrnchId.Nm : string.Empty;
                        }
                        else if (dbtAgt.FinInstnId != null)
                        {
                            MilaDor.Pain002.FinancialInstitutionIdentification7 fInstId = dbtAgt.FinInstnId;
                            pain002.FinanzinstitutsName = fInstId.Nm != null ? fInstId.Nm : string.Empty;
                            // The BIC is uppercased, e.g. "abcd" becomes "ABCD", but a clearing
                            // system member ID assigned below replaces it, so the clearing system
                            // identification, else the member ID, takes precedence over the BIC.
                            if (fInstId.BIC != null) pain002.FinanzinstitutsId = fInstId.BIC.ToUpper();
                            if (fInstId.ClrSysMmbId != null)
                            {
                                if (fInstId.ClrSysMmbId.ClrSysId != null)
                                {
                                    MilaDor.Pain002.ClearingSystemIdentification2Choice clrSysId = fInstId.ClrSysMmbId.ClrSysId;
                                    pain002.FinanzinstitutsId = clrSysId.Item;
                                }
                                else
                                {
                                    pain002.FinanzinstitutsId = fInstId.ClrSysMmbId.MmbId;
                                }
                            }
                        }
                    }
                }
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetHeaderInfo", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetHeaderInfo", ex);
                }
            }
        }

        /// <summary>
        /// Maps each original payment information block to OPain002PmtInf in document order; an
        /// empty input yields an empty list.
        /// </summary>
        private List<IFibPain002PmtInf> GetZahlungsInfoList(IEnumerable<MilaDor.Pain002.OriginalPaymentInformation1CH> orPaymInf)
        {
            try
            {
                List<IFibPain002PmtInf> paymInfs = new List<IFibPain002PmtInf>();

                foreach (var info in orPaymInf)
                {
                    OPain002PmtInf paymInf = new OPain002PmtInf();
                    paymInf.OriginalPmtInfId = info.OrgnlPmtInfId;
                    paymInf.PmtInfStatus = info.PmtInfSts.ToString();
                    if (info.StsRsnInf != null)
                    {
                        // Only the first status reason entry is used for the block's reason code
                        // and additional text; further entries are ignored.
                        paymInf.PmtInfStatusInformationReason = info.StsRsnInf[0].Rsn.Item;

                        if (info.StsRsnInf[0].AddtlInf != null && info.StsRsnInf[0].AddtlInf.Length > 0)
                        {
                            StringBuilder zusatzInfo = new StringBuilder();
                            foreach (var item in info.StsRsnInf[0].AddtlInf)
                            {
                                // Every entry is followed by a semicolon, so entries "A" and "B"
                                // become "A;B;".
                                zusatzInfo.Append(item + ";");
                            }
                            paymInf.PmtInfZusatzInformation = zusatzInfo.ToString();
                        }
                    }

                    // TxInfAndSts
                    if (info.TxInfAndSts != null && info.TxInfAndSts.Length > 0)
                    {
                        // Without transactions, ListOffibFibPain002Txs keeps its initial value and
                        // DatenInDbSpeichern skips the block.
                        paymInf.ListOffibFibPain002Txs = GetTransaktionsList(info.TxInfAndSts);
                    }
                    paymInfs.Add(paymInf);
                }
                return paymInfs;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetZahlungsInfoList", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetZahlungsInfoList", ex);
                }
            }
        }

        /// <summary>
        /// Maps each transaction status to OPain002Tx, keeping status ID, original instruction ID,
        /// original end-to-end ID and status text, then adds reason and reference data.
        /// </summary>
        private List<IFibPain002Tx> GetTransaktionsList(IEnumerable<MilaDor.Pain002.PaymentTransactionInformation25CH> paymtTxs)
        {
            try
            {
                List<IFibPain002Tx> painTxList = new List<IFibPain002Tx>();

                foreach (var tx in paymtTxs)
                {
                    OPain002Tx painTx = new OPain002Tx();
                    painTx.TxStatusId = tx.StsId;
                    painTx.OriginalTxInfId = tx.OrgnlInstrId;
                    painTx.OriginalEnd2EndId = tx.OrgnlEndToEndId;
                    painTx.TxStatus = tx.TxSts.ToString();

                    // The reference comes from one of two places: with reason information it is
                    // the creditor reference read in GetReasonInfo, otherwise it is the creditor
                    // scheme identification read in GetOriginaTxRef.
                    if (tx.StsRsnInf != null)
                    {
                        GetReasonInfo(ref painTx, tx);

                    }
                    else if (tx.OrgnlTxRef != null)
                    {
                        GetOriginaTxRef(ref painTx, tx);
                    }

                    painTxList.Add(painTx);
                }
                return painTxList;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetTransaktionsList", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetTransaktionsList", ex);
                }
            }
        }

        /// <summary>
        /// Fills reason code, ";"-joined additional text and creditor reference from the first
        /// status reason entry of one transaction, writing into the OPain002Tx passed in.
        /// </summary>
        private void GetReasonInfo(ref OPain002Tx painTx, MilaDor.Pain002.PaymentTransactionInformation25CH tx)
        {
            try
            {
                // An empty reason array leaves the transaction without reason, additional text and
                // reference.
                if (tx.StsRsnInf.Length > 0)
                {
                    var rInf = tx.StsRsnInf[0];

                    MilaDor.Pain002.StatusReasonInformation8CH[] r = new MilaDor.Pain002.StatusReasonInformation8CH[] { rInf };
                    if (r[0].AddtlInf != null)
                    {
                        StringBuilder zusatzInfo = new StringBuilder();
                        foreach (var item in r[0].AddtlInf)
                        {
                            zusatzInfo.Append(item + ";");
                        }

                        painTx.TxZusatzInformation = zusatzInfo.ToString();
                    }
                    painTx.TxStatusInformationReason = r[0].Rsn.Item;

                    // The reference is the creditor reference of the first structured remittance
                    // entry of the original transaction.
                    if (tx.OrgnlTxRef != null)
                    {
                        RemittanceInformation5 rmtInf = tx.OrgnlTxRef.RmtInf;
                        if (rmtInf != null && rmtInf.Strd != null)
                        {
                            CreditorReferenceInformation2 crInfo = rmtInf.Strd[0].CdtrRefInf;
                            painTx.TxOriginalTxReference = crInfo.Ref;
                        }
                    }
                }
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetReasonInfo", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetReasonInfo", ex);
                }
            }
        }

        /// <summary>
        /// Sets the transaction reference from the creditor scheme identification of the original
        /// transaction; without a scheme ID the reference stays unset.
        /// </summary>
        private void GetOriginaTxRef(ref OPain002Tx painTx, MilaDor.Pain002.PaymentTransactionInformation25CH tx)
        {
            try
            {
                MilaDor.Pain002.PartyIdentification32 cSchmeId = tx.OrgnlTxRef.CdtrSchmeId;
                if (cSchmeId == null)
                {
                    return;
                }
                // An organisation identification supplies its BIC/BEI, else the ID of its first
                // other identification; any other item is treated as a person identification,
                // whose first other ID is used when present.
                if (cSchmeId.Id.Item is MilaDor.Pain002.OrganisationIdentification4)
                {
                    MilaDor.Pain002.OrganisationIdentification4 orgId = (MilaDor.Pain002.OrganisationIdentification4)cSchmeId.Id.Item;
                    if (orgId.BICOrBEI != null)
                    {
                        painTx.TxOriginalTxReference = orgId.BICOrBEI;
                    }
                    else
                    {
                        painTx.TxOriginalTxReference = orgId.Othr[0].Id;
                    }
                }
                else
                {
                    MilaDor.Pain002.PersonIdentification5 pId = (MilaDor.Pain002.PersonIdentification5)cSchmeId.Id.Item;
                    if (pId.Othr != null)
                    {
                        painTx.TxOriginalTxReference = pId.Othr[0].Id;
                    }
                }
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetOriginaTxRef", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetOriginaTxRef", ex);
                }
            }
        }

        /// <summary>
        /// Maps the original group information and status; for a null input it returns an empty
        /// object, so the header row gets empty strings for these columns.
        /// </summary>
        private MilaDor.Interface.IFibPain002GroupInf GetOriginalMessageInfos(MilaDor.Pain002.OriginalGroupInformation20CH originalMessage)
        {
            try
            {
                OPain002GrpInf iPain002GroupInf = new OPain002GrpInf();
                // GrpStatus is set through ToString, so it is never null when original group
                // information exists, which makes the header's status column take this value.
                if (originalMessage != null)
                {
                    iPain002GroupInf.OriginalMessageId = originalMessage.OrgnlMsgId;
                    iPain002GroupInf.OriginalXsdSchema = originalMessage.OrgnlMsgNmId;
                    iPain002GroupInf.GrpStatus = originalMessage.GrpSts.ToString();
                    if (originalMessage.StsRsnInf != null)
                    {
                        if (originalMessage.StsRsnInf.Length > 0)
                        {
                            iPain002GroupInf.GrpStatusInformation = originalMessage.StsRsnInf[0].Rsn.Item;
                        }

                        if (originalMessage.StsRsnInf.Length > 0 && originalMessage.StsRsnInf[0].AddtlInf != null && originalMessage.StsRsnInf[0].AddtlInf.Length > 0)
                        {
                            StringBuilder zusatzInfo = new StringBuilder();
                            foreach (var item in originalMessage.StsRsnInf[0].AddtlInf)
                            {
                                zusatzInfo.Append(item + ";");
                            }
                            iPain002GroupInf.GrpZusatzInformation = zusatzInfo.ToString();
                        }
                    }
                }

                return iPain002GroupInf;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetOriginalMessageInfos", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetOriginalMessageInfos", ex);
                }
            }
        }

        /// <summary>
        /// Returns the initiating party's organisation ID: the BIC/BEI when set, else the single
        /// other identification's ID, else an empty string.
        /// </summary>
        private string GetInstitutId(MilaDor.Pain002.PartyIdentification32CH_NameAndId part)
        {
            try
            {
                if (part.Id.Item != null)
                {
                    if (part.Id.Item != null)
                    {
                        MilaDor.Pain002.OrganisationIdentification4CH org4 = (MilaDor.Pain002.OrganisationIdentification4CH)part.Id.Item;
                        if (org4.BICOrBEI != null)
                        {
                            return org4.BICOrBEI;
                        }
                        else
                        {
                            // Othr is read here as one object with an Id, unlike the Othr arrays
                            // in GetOriginaTxRef.
                            var Othr = org4.Othr;
                            if (Othr != null)
                            {
                                return Othr.Id;
                            }
                        }
                    }
                }
                return string.Empty;

            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + System.Environment.NewLine + ex.Meldung + " @FibPain002.GetInstitutId", ex);
                }
                else
                {
                    throw new LannetorIsoException(ex.Message + " @FibPain002.GetInstitutId", ex);
                }
            }
        }
    }
}
