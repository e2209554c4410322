/*
 * Wraps one SQL Server connection and one reusable command in a lazily created singleton, and runs
 * string-built queries, updates, inserts, deletes and one stored-procedure call on them. ConSet
 * must run first: it cleans the connection string, proves it by opening and closing once, and
 * binds the shared command to the connection. Each write method resets the shared command, opens
 * the connection, executes, closes it, and prints the error and returns false when execution
 * fails. The read helpers fill a DataSet or run a scalar and return the first value found.
 */
namespace Dialog.Business.ERechnung.Model
{
    using System;
    using System.Data;
    using System.Data.SqlClient;

    public class SQLManager
    {
        /// <summary>
        /// Created on the first read of Inst and kept for the life of the process, so every caller
        /// shares the same Con and Cmd.
        /// </summary>
        private static SQLManager _inst;

        public SqlConnection Con { get; private set; }

        public SqlCommand Cmd { get; private set; }

        public static SQLManager Inst
        {
            get
            {
                if (_inst == null)
                {
                    _inst = new SQLManager();
                }

                return _inst;
            }
        }

        private SQLManager()
        {
            // Con is still null at this point, so Cmd has no usable connection until ConSet
            // assigns one; any query before ConSet fails on the null Con.
            Cmd = new SqlCommand("", Con);
        }

        public void ConSet(string strDbSource, string strDbDatabase, string strDbUser, string strDbPasswort)
        {
            // The four values are inserted as given; the other overload then deduplicates the keys
            // and rewrites the string.
            ConSet($"Data Source={strDbSource}; database={strDbDatabase};User id={strDbUser};Password={strDbPasswort};");
        }

        public void ConSet(string connectionString)
        {
            connectionString = GetCheckedConnectionString(connectionString);
            Con = new SqlConnection(connectionString);
            // Opening and closing once makes a wrong server, database or login throw here rather
            // than at the first query.
            ConOpen();
            ConClose();
            // Cmd was built before any connection existed, so it has to be rebound to the new one.
            Cmd.Connection = Con;
        }

        /// <summary>
        /// Entfernt doppelte Connection-Properties aus einem existierenden Connection String.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <returns>
        /// Cleaned Connection string.
        /// </returns>
        public static string GetCheckedConnectionString(string connectionString)
        {
            return CleanConnectionString(connectionString);
        }

        /// <summary>
        /// Cleans the connection string from duplicated keys.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        /// <returns>Cleaned connection string.</returns>
        private static string CleanConnectionString(string connectionString)
        {
            // Keys compare case-insensitively, so 'Database=A;database=B' collapses into one entry
            // and the later value B wins.
            var dict = new System.Collections.Generic.Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);

            // Split the connection string into individual key-value pairs
            var keyValuePairs = connectionString.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries);

            foreach (var pair in keyValuePairs)
            {
                var kvp = pair.Split('=');

                // Only pairs with exactly one '=' are kept; 'Password=a=b' splits into three parts
                // and is dropped entirely.
                if (kvp.Length == 2)
                {
                    dict[kvp[0].Trim()] = kvp[1].Trim();
                }
            }

            var cleanBuilder = new System.Data.SqlClient.SqlConnectionStringBuilder();

            foreach (var kvp in dict)
            {
                try
                {
                    // A key the builder does not recognise throws in Add and is skipped, so it
                    // disappears from the result.
                    cleanBuilder.Add(kvp.Key, kvp.Value);
                }
                catch (Exception)
                {
                }
            }

            // The builder emits its own key names, so the returned text can differ from the input
            // even when nothing was duplicated.
            return cleanBuilder.ConnectionString;
        }

        /// <summary>
        /// Closes an already open connection first, so repeated calls are allowed; it returns true
        /// whenever it returns, and a failing Open reaches the caller as an exception.
        /// </summary>
        public bool ConOpen()
        {
            if (Con.State == ConnectionState.Open)
            {
                Con.Close();
            }

            Con.Open();
            return true;
        }

        public void ConClose()
        {
            Con.Close();
        }

        public DataSet CreateSqlDataset(string strSqlQuery, string strTable)
        {
            var da = new SqlDataAdapter(strSqlQuery, Con);
            var dataSet = new DataSet();
            da.SelectCommand.CommandTimeout = 300;
            // Fill opens a closed connection itself and closes it again, but leaves an already
            // open connection open; the timeout of 300 is in seconds.
            da.Fill(dataSet, strTable);
            return dataSet;
        }

        public string GetFieldValue(DataRow row, string strFieldName)
        {
            // A database NULL arrives as DBNull, whose ToString yields an empty string.
            return row[strFieldName].ToString();
        }

        public bool Update(string table, string set, string where)
        {
            ResetCmd();
            Cmd.CommandText = "UPDATE " + table + " SET " + set + " WHERE " + where;
            Cmd.Connection = Con;

            // ConOpen sits outside the try, so a failure to connect propagates as an exception,
            // while a failing statement is printed and reported as false.
            if (ConOpen())
            {
                try
                {
                    Cmd.ExecuteNonQuery();
                    ConClose();
                    return true;
                }
                catch (Exception e)
                {
                    ConClose();
                    Console.WriteLine(e.Message);
                    return false;
                }
            }

            return false;
        }

        public string GetFieldValue(string table, string field, string where)
        {
            // The connection stays open after this method returns; the next ConOpen closes and
            // reopens it.
            if (Inst.ConOpen())
            {
                var dataSet = Inst.CreateSqlDataset($"SELECT {field} FROM {table} WHERE {where}", table);

                foreach (DataRow row in dataSet.Tables[table].Rows)
                {
                    return Inst.GetFieldValue(row, field);
                }
            }

            // Returned when the query yields no row, so callers must treat the string "-1" as not
            // found.
            return "-1";
        }

        public int GetCount(string table, string field, string where)
        {
            if (Inst.ConOpen())
            {
                ResetCmd();
                Cmd.CommandText = $"SELECT COUNT({field}) FROM {table} WHERE {where}";
                // The cast matches the int that COUNT produces; the connection is left open
                // afterwards.
                return (int)Cmd.ExecuteScalar();
            }

            return 0;
        }

        public bool Delete(string table, string where)
        {
            // Written without FROM, which SQL Server accepts; the where text is inserted verbatim.
            string sqlText = $"DELETE {table} WHERE {where}";
            ResetCmd();
            Cmd.CommandText = sqlText;
            Cmd.Connection = Con;

            if (ConOpen())
            {
                try
                {
                    Cmd.ExecuteNonQuery();
                    ConClose();
                    return true;
                }
                catch (Exception e)
                {
                    ConClose();
                    Console.WriteLine(e.Message);
                    return false;
                }
            }

            return false;
        }

        public bool ExecuteSql(string sql)
        {
            ResetCmd();
            Cmd.CommandText = sql;
            Cmd.Connection = Con;

            if (ConOpen())
            {
                try
                {
                    Cmd.ExecuteNonQuery();
                    ConClose();
                    return true;
                }
                catch (Exception e)
                {
                    ConClose();
                    Console.WriteLine(e.Message);
                    return false;
                }
            }

            return false;
        }

        public string ExecuteGetAddresCommand(int tbAdrPersonId, bool isDebitor, bool isSteuern)
        {
            string value = string.Empty;
            ResetCmd();
            Cmd.CommandText = "sp_callgetstring";
            Cmd.CommandType = CommandType.StoredProcedure;
            Cmd.Connection = Con;

            // A debitor always uses MAIN; for a non-debitor, isSteuern picks between the two
            // longer mode strings.
            string defaultMandantMode = "MAIN";

            if (!isDebitor)
            {
                if (isSteuern)
                {
                    defaultMandantMode = "STE_ZZST_ZUST_KONT_MAIN";
                }
                else
                {
                    //spezialfall Kreditor: Fakturaadresse holen
                    defaultMandantMode = "RECH_REC_FAK_KAT_ZUST_KONT_MAIN";
                }
            }

            // For id 42 as a debitor the escaped literal becomes 0\PERSADRBLOSTEeBILL\\42\MAIN\\\
            // with single backslashes as separators.
            string input = $"0\\PERSADRBLOSTEeBILL\\\\{tbAdrPersonId}\\{defaultMandantMode}\\\\\\";
            // A size of -1 maps to nvarchar(max) for both the input and the output parameter.
            Cmd.Parameters.Add(new SqlParameter("@sFunctions", SqlDbType.NVarChar, -1) { Value = input });
            var retParameter = new SqlParameter("@sRet", SqlDbType.NVarChar, -1) { Direction = ParameterDirection.Output };
            Cmd.Parameters.Add(retParameter);

            if (ConOpen())
            {
                try
                {
                    Cmd.ExecuteNonQuery();
                    // The ?. handles a null Value, and the final ?? covers it again before
                    // returning.
                    value = retParameter.Value?.ToString();
                }
                catch (Exception e)
                {
                    // The error is printed and swallowed, so callers get an empty string both on
                    // failure and when the procedure returns nothing.
                    Console.WriteLine(e.Message);
                }
                finally
                {
                    ConClose();
                    // Restores text mode so the shared Cmd does not stay a stored-procedure
                    // command for the next caller.
                    Cmd.CommandType = CommandType.Text;
                }
            }

            return value ?? string.Empty;
        }

        public bool Delete(string table)
        {
            // With no where clause this removes every row of the table.
            string sqlText = $"DELETE {table}";
            ResetCmd();
            Cmd.CommandText = sqlText;
            Cmd.Connection = Con;

            if (ConOpen())
            {
                try
                {
                    Cmd.ExecuteNonQuery();
                    ConClose();
                    return true;
                }
                catch (Exception e)
                {
                    ConClose();
                    Console.WriteLine(e.Message);
                    return false;
                }
            }

            return false;
        }

        public bool Insert(string table, string fields, string values)
        {
            //field user-id für visum
            var builder = new SqlConnectionStringBuilder(Con.ConnectionString);
            // The user id comes from the live connection string, with single quotes doubled so it
            // fits inside the SQL literal below.
            string userId = builder.UserID.Replace("'", "''");

            // Insert("T", "a, b", "1, 'x'") run as user u produces INSERT INTO T (a, b, visum,
            // erfdatum, mutdatum) VALUES (1, 'x', 'u', getdate(), getdate()); fields and values
            // must already match in order and be quoted.
            string sqlText = $"INSERT INTO {table} ({fields}, visum, erfdatum, mutdatum) VALUES ({values}, '{userId}', getdate(), getdate())";
            ResetCmd();
            Cmd.CommandText = sqlText;
            Cmd.Connection = Con;

            if (ConOpen())
            {
                try
                {
                    Cmd.ExecuteNonQuery();
                    ConClose();
                    return true;
                }
                catch (Exception e)
                {
                    ConClose();
                    Console.WriteLine(e.Message);
                    return false;
                }
            }

            return false;
        }

        private void ResetCmd()
        {
            Cmd.CommandType = CommandType.Text;
            // Drops parameters left over from ExecuteGetAddresCommand; otherwise they would be
            // sent along with the next text command.
            Cmd.Parameters.Clear();
        }
    }
}
