/*
 * Looks up a single configuration value by key in the TbGmxGlobal table through the shared
 * SQLManager connection.
 */
using System;

using Dialog.Business.ERechnung.Model;

namespace Dialog.Business.ERechnung.Helpers {
    public static class MainHelper {
        /// <summary>
        /// Gets the global value.
        /// </summary>
        /// <param name="codeKey">The code key.</param>
        /// <returns>String.</returns>
        public static string GetGlobalValue(string codeKey) {
            // search in standard table
            var values = SQLManager.Inst.CreateSqlDataset($"SELECT * From TbGmxGlobal where CODEKEY ='{codeKey?.Replace("'", "''")}'", "TbGmxGlobal");

            foreach (System.Data.DataRow row in values.Tables["TbGmxGlobal"].Rows) {
                // Returns the INHALT column of the first matching row; any further rows with the
                // same key are ignored.
                return SQLManager.Inst.GetFieldValue(row, "INHALT");
            }

            // Reached only when no row matches, so a missing key throws instead of yielding null.
            throw new Exception($"Der Global-Eintrag '{codeKey}' ist nicht in TbGmxGlobal vorhanden!");
        }
    }
}
