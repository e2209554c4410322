/*
 * Data-access and file helpers for the Geb e-invoice module. They load an invoice row together
 * with the QR IBAN of its payment office, write rows to the e-invoice protocol tables, and mark an
 * invoice's history entry as OK by its invoice number. They also keep a registration text file in
 * which long new entries are appended and blank lines are removed.
 */
using Dialog.Business.ERechnung.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace Dialog.Business.ERechnung.Modules.Geb
{
    public static class GebHelper
    {
        /// <summary>
        /// The LEFT JOIN keeps invoices that have no payment office; IBANKontoQR is then empty, and
        /// GebXmlCreator reads that as the signal to use the participant number instead of a QR
        /// IBAN.
        /// </summary>
        public static DataSet GetFakturaDataSet(string strTbFibSerieId, double dblFaktFaktId)
        {
            return SQLManager.Inst.CreateSqlDataset(string.Format("SELECT f.*, z.IBANKontoQR From TbFakFakt f LEFT JOIN TBGMXZAHLSTELLEN z on f.TbGMXZahlStellen_ID = z.TBGMXZAHLSTELLEN_ID where TbFibSerie_ID ={0} and TbFakFakt_ID ={1}", strTbFibSerieId, dblFaktFaktId), "TbFakFakt");
        }

        public static bool InsertIntoERechnungProtokoll(string fakfaktId)
        {
            return SQLManager.Inst.Insert("TbFakERechnungProtokoll", "TbFakFakt_ID, Aktion, Status", fakfaktId + ", 'Rechnung von Post verarbeitet', 'OK'");
        }

        /// <summary>
        /// The action text is quoted and escaped, while fakfaktId is inserted unquoted and so must
        /// already be a numeric literal.
        /// </summary>
        public static bool InsertIntoERechnungProtokoll(string fakfaktId, string aktion)
        {
            return SQLManager.Inst.Insert("TbFakERechnungProtokoll", "TbFakFakt_ID, Aktion, Status", fakfaktId + ", '" + EscapeSqlLiteral(aktion) + "', 'OK'");
        }

        public static bool UpdateRechnungAufOk(string transactionId)
        {
            // The inner lookup finds the invoice ID by its FaktNr in TbFakFakt, and StatusPost is
            // then set on the history rows that carry that ID.
            return SQLManager.Inst.Update("tbfakerechnunghistory", "StatusPost = 'OK'", "TbFakFakt_ID =" + SQLManager.Inst.GetFieldValue("TbFakFakt", "TbFakFakt_ID", "FaktNr = '" + EscapeSqlLiteral(transactionId) + "'"));
        }

        public static void WriteStringToTxt(string input, string logPath, out string output)
        {
            string strRegistrierdatenPath = logPath + "Registrierdaten-ERechnung.txt";
            List<string> stringList = new List<string>();
            output = input;
            if (File.Exists(strRegistrierdatenPath))
            {
                StreamReader streamReader = new StreamReader(strRegistrierdatenPath);
                string existingContent = streamReader.ReadToEnd();
                streamReader.Close();
                // Only inputs longer than 154 characters are appended; shorter input is dropped,
                // the file keeps its existing content, and output returns that content.
                if (input.Length > 154)
                    output = existingContent + "\r" + input;
                else
                    output = existingContent;
                // The whole content is rewritten as one entry; the "\r" separator becomes a real
                // line break once RemoveEmptyLines reads it back with ReadAllLines and writes each
                // line with AppendLine.
                File.Delete(strRegistrierdatenPath);
                stringList.Add(output);
                File.WriteAllLines(strRegistrierdatenPath, stringList, Encoding.ASCII);
                RemoveEmptyLines(strRegistrierdatenPath);
            }
            else
            {
                stringList.Add(input);
                File.WriteAllLines(strRegistrierdatenPath, stringList, Encoding.ASCII);
                RemoveEmptyLines(strRegistrierdatenPath);
            }
        }

        private static void RemoveEmptyLines(string strRegistrierdatenPath)
        {
            string[] strArray = File.ReadAllLines(strRegistrierdatenPath);
            StringBuilder stringBuilder = new StringBuilder();
            foreach (string input in strArray)
            {
                if (!string.IsNullOrWhiteSpace(input))
                    stringBuilder.AppendLine(input);
            }
            File.WriteAllText(strRegistrierdatenPath, stringBuilder.ToString());
        }

        public static void DeleteFile()
        {
            // This looks in the application's startup folder, not in the logPath given to
            // WriteStringToTxt.
            string path = Application.StartupPath + "\\Registrierdaten-ERechnung.txt";
            if (!File.Exists(path))
                return;
            File.Delete(path);
        }

        public static bool InsertIntoERechnungERechnungProcessProtocol(string bez)
        {
            return SQLManager.Inst.Insert("TbFakERechnungProcessProtocol", "BEZ", "'" + EscapeSqlLiteral(bez) + "'");
        }

        /// <summary>
        /// Each single quote is doubled so the value can sit inside a quoted SQL literal; null is
        /// returned as null.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
