/*
 * Wraps one SqlConnection for SQL Server access and turns failures into LannetorIsoException with
 * a method tag in the message. CreateConnection must run first: it builds the connection, tests it
 * by opening and closing, and leaves it closed. The dataset-based readers (CreateSqlDataset,
 * GetFieldValue, TableExists, FieldExists, TestVersion2025) work on that closed connection,
 * because SqlDataAdapter.Fill opens and closes it itself. ExecuteCommand, ExecuteScalarCommand and
 * WriteBlob call SqlCommand directly, so they need OpenConnection before them and CloseConnection
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.IO;

namespace MilaDor.Program
{
    public class SqlManager
    {
        public SqlConnection Connection { get; private set; }

        public String Database { get; set; }

        /// <summary>
        /// Returns true or throws, never false. An empty user selects Windows integrated security;
        /// any other user sends user id and password. A null user fails on user.Length before the
        /// try, so that error is not wrapped.
        /// </summary>
        public Boolean CreateConnection(string source, string database, string user, string passwort)
        {
            Database = database;
            if ( user.Length == 0)
            {
                Connection = new SqlConnection("Data Source=" + source + "; database=" + database + ";Integrated Security=SSPI;TrustServerCertificate=true;Trusted_Connection=True");
            }
            else
            {
                Connection = new SqlConnection("Data Source=" + source + "; database=" + database + ";User id=" + user + ";TrustServerCertificate=true;Password=" + passwort + ";");
            }
            // Opening and closing at once only proves the server is reachable; the connection is
            // left closed for later callers.
            try
            {
                Connection.Open();
                Connection.Close();
                return true;
            }
            catch (Exception ex)
            {
                throw new LannetorIsoException("Die DB-Connection konnte nicht geöffnet werden, Fehler: " + ex.Message + " @sqlManager.CreateConnection", ex);
            }
                
        }

        /// <summary>
        /// Needs CreateConnection first; with Connection still null, the State check throws inside
        /// the try and comes out as LannetorIsoException.
        /// </summary>
        public Boolean OpenConnection()
        {
            try
            {
                // Closing an already open connection first makes Open legal, since
                // SqlConnection.Open throws on an open connection; the caller always gets a
                // freshly opened one.
                if (Connection.State == ConnectionState.Open)
                {
                    Connection.Close();
                }
                Connection.Open();
                return true;
            }
            catch (Exception ex)
            {
                throw new LannetorIsoException("Die DB-Connection konnte nicht geöffnet werden, Fehler: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Safe to call before CreateConnection; a null connection just returns.
        /// </summary>
        public void CloseConnection()
        {
            if (Connection == null)
            {
                return;
            }
            try 
            {
                Connection.Close();
                return;
            }
            catch (LannetorIsoException ex)
            {
                // Only LannetorIsoException is rewrapped here, with Meldung added when it is not
                // empty; any other exception from Close propagates unchanged.
                if ( ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @sqlManager.CloseConnection", ex);
                }
                throw new LannetorIsoException(ex.Message + " @sqlManager.CloseConnection", ex);     
            }
        }


        /// <summary>
        /// The filled table is named strTable, so callers must look it up under that same name;
        /// errors of any kind come back as LannetorIsoException.
        /// </summary>
        public DataSet CreateSqlDataset(string strSqlQuery, string strTable)
        {
            try
            {
                SqlDataAdapter sqlAdapter = new SqlDataAdapter(strSqlQuery, Connection);
                DataSet ds = new DataSet();
                // 600 seconds, i.e. ten minutes, instead of the ADO.NET default of 30 seconds.
                sqlAdapter.SelectCommand.CommandTimeout = 600;
                sqlAdapter.Fill(ds, strTable);
                return ds;
            }
            catch (Exception ex)
            {
                throw new LannetorIsoException("Die DB-Connection konnte nicht geöffnet werden, Fehler: " + ex.Message + " @sqlManager.CreateSqlDataset", ex);
            }
        }

        /// <summary>
        /// A DBNull value gives an empty string through ToString; a missing column name throws
        /// ArgumentException.
        /// </summary>
        public string GetFieldValue(DataRow row, string strFieldName)
        {
            return row[strFieldName].ToString();
        }

        public Boolean TableExists(string tablename)
        {
            // MAX(1) over no matching rows is NULL, which ISNULL turns into 0, so the query always
            // returns exactly one row: 1 if a user table (xType 'U') has this name, else 0.
            string strQuery = @"SELECT ISNULL(MAX(1),0) sValue FROM SysObjects Sys where Sys.name = @tablename and sys.xType ='U'";
            // A null name is sent as an empty string, which matches no table and yields false.
            return GetParameterizedFieldValue("sValue", strQuery, new SqlParameter("@tablename", (object)tablename ?? string.Empty)) == "0" ? false : true;
        }

        public Boolean FieldExists(string tablename, string fieldname)
        {
            // Same one-row 1/0 pattern as TableExists, joined to SysColumns so both the table and
            // the column name must match.
            string strQuery = @"SELECT ISNULL(MAX(1),0) sValue FROM SysObjects Sys INNER JOIN SysColumns col on sys.id = col.id where Sys.name = @tablename and sys.xType ='U' and col.Name = @fieldname";
            return GetParameterizedFieldValue("sValue", strQuery,
                new SqlParameter("@tablename", (object)tablename ?? string.Empty),
                new SqlParameter("@fieldname", (object)fieldname ?? string.Empty)) == "0" ? false : true;
        }

        public Boolean TestVersion2025()
        {
            // CAST to varchar(20) allows MAX over the content column, and '0' is the fallback when
            // the key row is absent.
            string strQuery = @"SELECT ISNULL(MAX(CAST(Inhalt AS varchar(20))),'0') Inhalt from TBGMXGLOBAL where CODEKEY = 'ISO20022_V09_TEST'";
            // Any value other than the exact string "0", including an empty content, counts as
            // true.
            return GetFieldValue("Inhalt", strQuery) == "0" ? false : true;
        }



        /// <summary>
        /// Reads the first row of the query's result, loaded into a table named "Tbl"; no rows
        /// gives an empty string, and the DataSet is disposed either way.
        /// </summary>
        public String GetFieldValue(string fieldName, string query)
        {
            using (DataSet tempSet = CreateSqlDataset(query, "Tbl"))
            {
                if (tempSet.Tables["Tbl"].Rows.Count > 0)
                {
                    return tempSet.Tables["Tbl"].Rows[0][fieldName].ToString();
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Parameterized counterpart of GetFieldValue used by TableExists and FieldExists: values
        /// travel as SqlParameter, so they are not written into the query text.
        /// </summary>
        private String GetParameterizedFieldValue(string fieldName, string query, params SqlParameter[] parameters)
        {
            DataSet tempSet = new DataSet();
            try
            {
                SqlDataAdapter sqlAdapter = new SqlDataAdapter(query, Connection);
                sqlAdapter.SelectCommand.CommandTimeout = 600;
                sqlAdapter.SelectCommand.Parameters.AddRange(parameters);
                sqlAdapter.Fill(tempSet, "Tbl");
            }
            catch (Exception ex)
            {
                // The DataSet is disposed here because the using block below is never reached when
                // Fill fails.
                tempSet.Dispose();
                throw new LannetorIsoException("Die DB-Connection konnte nicht geöffnet werden, Fehler: " + ex.Message + " @sqlManager.CreateSqlDataset", ex);
            }
            using (tempSet)
            {
                if (tempSet.Tables["Tbl"].Rows.Count > 0)
                {
                    return tempSet.Tables["Tbl"].Rows[0][fieldName].ToString();
                }
            }
            return string.Empty;
        }


        /// <summary>
        /// Loads the whole file into memory and stores it in one column of one row. Needs an open
        /// connection, since it calls ExecuteNonQuery itself. Only LannetorIsoException is
        /// rewrapped; file or SQL errors propagate as thrown.
        /// </summary>
        public void WriteBlob(int tableid, string filename, string tableName, string fieldname)
        {
            try
            {
                FileStream fStream = new FileStream(filename, FileMode.Open, FileAccess.Read);
                byte[] fileSerializedData = new byte[fStream.Length];
                fStream.Read(fileSerializedData, 0, (int)fStream.Length);
                fStream.Close();
                // The key column name is derived from the table name: tableName "TbX", fieldname
                // "Data", tableid 5 gives "UPDATE TbX SET Data=@blob WHERE TbX_Id=5".
                SqlCommand command =
                    new SqlCommand("UPDATE " + tableName + " SET " + fieldname + "=@blob WHERE "+tableName+"_Id=" + tableid.ToString(),
                    Connection);
                command.Parameters.AddWithValue("@blob", fileSerializedData);
                command.ExecuteNonQuery();
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length > 0)
                {
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " @sqlManager.WriteBlob", ex);
                }
                throw new LannetorIsoException(ex.Message + " @sqlManager.CloseConnection", ex);
            }
        }

        /// <summary>
        /// Needs an open connection; returns true on success and otherwise throws
        /// LannetorIsoException, never returning false.
        /// </summary>
        public bool ExecuteCommand(string commandText)
        { 
            try
            {
                SqlCommand command = new SqlCommand(commandText, Connection)
                {
                    CommandType = CommandType.Text
                };
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                throw new LannetorIsoException("Der Befehl konnte nicht durchgeführ: " + ex.Message + " @sqlManager.ExecuteCommand", ex);
            }
        }

        /// <summary>
        /// Needs an open connection, like ExecuteCommand.
        /// </summary>
        public int ExecuteScalarCommand(string commandText)
        {
            try
            {
                SqlCommand command = new SqlCommand(commandText, Connection)
                {
                    CommandType = CommandType.Text
                };
                Object result = command.ExecuteScalar();
                // No row gives null and a DBNull result gives an empty string, so both return 0;
                // otherwise Convert.ToInt32 converts, e.g. a bigint 42 becomes 42, while text or
                // values beyond int range throw and are wrapped.
                if (result != null && result.ToString().Length > 0)
                {
                    return Convert.ToInt32(result);
                }
                else
                    return 0;
            }
            catch (Exception ex)
            {
                throw new LannetorIsoException("Der Befehl konnte nicht durchgeführ: " + ex.Message + " @sqlManager.ExecuteScalarCommand", ex);
            }
        }

    }
}
