/*
 * Runs inserts, updates, deletes, existence checks, scalar queries and reads through OLE DB, and
 * each call opens its own connection inside a using block. Values to write or match travel in
 * DataColumn objects whose DefaultValue holds the value to bind. OLE DB text commands bind "?"
 * placeholders by position, not by name. So the order in which AddParameters, AddParameter and
 * PrepareCommand append parameters must match the placeholder order in SQL built here or by
 * DataLayer. UpdateRow calls RowIsAdded first and then goes to Update or Add. Exceptions raised
 * while opening or executing are caught and returned as ErrorMessage, except in GetList, which
 * returns whatever it read.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;

namespace gecko.runtime
{
    public class DataLayerOleDb
    {
        /// <summary>
        /// Selects which column array AddParameters binds: key columns, data columns, or both with
        /// keys first.
        /// </summary>
        internal enum AddWhat { Both, Schlüssel, Daten };

        /// <summary>
        /// Binds each column's DefaultValue under "@" plus the column name; with Both, keys go
        /// before data, so the SQL text must list key placeholders first. An array for a side that
        /// was not requested is never read, which is why callers pass null for it. The command is
        /// returned so the call can be chained.
        /// </summary>
        static OleDbCommand AddParameters(OleDbCommand command, AddWhat type, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin = "", bool noDefaultValues = false)
        {
            # region Schlüssel
            if (type == AddWhat.Both || type == AddWhat.Schlüssel)
            {
                for(int c=0; c < keyColumn.Length; c++)
                { command.Parameters.AddWithValue("@" + keyColumn[c].ColumnName, keyColumn[c].DefaultValue); }
            }
            # endregion

            # region Daten
            if (type == AddWhat.Both || type == AddWhat.Daten)
            {
                for (int d = 0; d < dataColumn.Length; d++)
                {
                    string colName = dataColumn[d].ColumnName;
                    // Only with noDefaultValues set: a column that
                    // DataLayerSchema.IsDataColumnGesperrt reports and whose DefaultValue prints
                    // as empty (DBNull.Value prints as "") gets DataLayerSchema.GetDefaultValue
                    // for userLogin. That value is written into the caller's DataColumn, so it
                    // persists after the call. A column that already holds a value keeps it.
                    if (noDefaultValues && DataLayerSchema.IsDataColumnGesperrt(colName) && dataColumn[d].DefaultValue.ToString().Length == 0)
                    { dataColumn[d].DefaultValue = DataLayerSchema.GetDefaultValue(colName, userLogin); }
                    command.Parameters.AddWithValue("@" + colName, dataColumn[d].DefaultValue);
                }
            }
            # endregion
            return command;
        }

        /// <summary>
        /// Binds the row's value for every column in collection order, each passed through
        /// DataLayer.AdjustDataContent1. InsertRow builds its column list from the same collection,
        /// which keeps names and values aligned.
        /// </summary>
        static void AddParameters(OleDbCommand command, DataRow dr, DataColumnCollection dataColumns)
        {
            foreach (DataColumn col in dataColumns)
            {
                string colName = col.ColumnName;
                object value = DataLayer.AdjustDataContent1(col, dr[colName]);
                command.Parameters.AddWithValue("@" + colName, value);
            }
        }

        static void AddParameter(OleDbCommand command, string columnName, string[] inRangeValues)
        {
            if(columnName.Length > 0)
            {
                for (int c = 0; c < inRangeValues.Length; c++)
                {
                    string paramName = string.Format("@" + columnName + "{0}", c);
                    command.Parameters.AddWithValue(paramName, inRangeValues[c]);
                }
            }
        }


        /// <summary>
        /// Tests a connection string by opening and closing a connection, and returns an empty
        /// string on success or the exception message on failure.
        /// </summary>
        public static string OpenConnection(string connectString)
        {
            string errMessage = "";
            string myConnString = connectString;

            using (OleDbConnection myConnection = new OleDbConnection(myConnString))
            {
                try
                {
                    myConnection.Open();
                    myConnection.Close();
                }
                catch (Exception ex)
                { errMessage = ex.Message.ToString(); }    // General exception
            }
            return errMessage;
        }

        /// <summary>
        /// Inserts one DataRow, using every column of its table and one "?" per column. Example:
        /// columns A and B on table T give "INSERT INTO T (A,B) VALUES (?,?)", with A's value bound
        /// first.
        /// </summary>
        public static DataLayer.DbOperationResult InsertRow(string tableName, DataRow dr, string connectString)
        {
            DataLayer.DbOperationResult result = DataLayer.InitOperationResult();
            DataTable dt = dr.Table;

            string oleDbInsertCommand = "INSERT INTO " + tableName + " (";
            foreach (DataColumn col in dt.Columns)
            {
                oleDbInsertCommand = oleDbInsertCommand + col.ColumnName + ",";
            }
            // Cuts the trailing comma left by the loop before closing the list.
            oleDbInsertCommand = oleDbInsertCommand.Substring(0, oleDbInsertCommand.Length - 1) + ")";

            oleDbInsertCommand += " VALUES (";
            foreach (DataColumn c in dt.Columns) { oleDbInsertCommand += "?,"; }
            oleDbInsertCommand = oleDbInsertCommand.Substring(0, oleDbInsertCommand.Length - 1) + ")";

            using (OleDbConnection oleDbConn = new OleDbConnection(connectString))
            {
                using (OleDbCommand oleDbCmd = new OleDbCommand(oleDbInsertCommand, oleDbConn))
                {
                    oleDbCmd.CommandType = System.Data.CommandType.Text;
                    // Parameters are bound from dt.Columns, the same collection that produced the
                    // column list, so the positions agree.
                    AddParameters(oleDbCmd, dr, dt.Columns);

                    try
                    {
                        oleDbConn.Open();
                        // RecordsAffected and the message both carry the count that the provider
                        // reports.
                        int i = oleDbCmd.ExecuteNonQuery();
                        result.RecordsAffected = i;
                        result.MessageOK = i.ToString() + " Zeile(n) betroffen.";
                        oleDbConn.Close();
                    }
                    catch (Exception oleDbex)
                    {
                        // Make sure that the connection is closed
                        if (oleDbConn.State == System.Data.ConnectionState.Open)
                        { oleDbConn.Close(); }

                        result.ErrorMessage = oleDbex.Message.ToString();
                    }
                }
            }
            return result;
        }



        /// <summary>
        /// Rejects an empty connection string, then inserts with no key array, so only the data
        /// columns are bound, plus the system values unless noDefaultValues is set.
        /// </summary>
        internal static DataLayer.DbOperationResult AddRow(string tableName, DataColumn[] dataColumn, string userLogin, string connectString, bool noDefaultValues = false)
        {
            DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            result = Add(tableName, null, dataColumn, userLogin, noDefaultValues, result, connectString);

            return result;
        }

        /// <summary>
        /// Checks whether a row with the key values exists: if it does, it updates; otherwise it
        /// inserts keys and data. Default values are added here only on the update path, because
        /// Add adds its own. checkColumnsGesperrt affects only the update.
        /// </summary>
        internal static DataLayer.DbOperationResult UpdateRow(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin, string connectString, bool noDefaultValues = false, bool checkColumnsGesperrt = false)
        {
            DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            // Den Datensatz prüfen:
            IsAddedResult schluessel = RowIsAdded(tableName, keyColumn, connectString);
            // RowIsAdded leaves IsAdded true when it fails, so this error check must come first;
            // otherwise a failed lookup would be taken as an existing row and lead to an update.
            if (schluessel.ErrorMessage.Length > 0)
            { result.ErrorMessage = schluessel.ErrorMessage; return result; }

            if (schluessel.IsAdded)
            {
                //  Update
                if (!noDefaultValues) { dataColumn = DataLayerSchema.AddDefaultValues(dataColumn, userLogin); }
                result = Update(tableName, keyColumn,  dataColumn, result, checkColumnsGesperrt, connectString);
            }
            else
            {
                //  Add
                result = Add(tableName, keyColumn, dataColumn, userLogin, noDefaultValues, result, connectString);
            }

            return result;
        }

        /// <summary>
        /// The insert text comes from DataLayer.GetSqlInsertCommand with "?" placeholders.
        /// Parameters are appended as keys (if any), then data columns, then, unless
        /// noDefaultValues is set, MDATUM, BENUTZER and LC. The generated text must place its
        /// placeholders in exactly that order. The connection opens only after all values are
        /// bound.
        /// </summary>
        static DataLayer.DbOperationResult Add(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin, bool noDefaultValues, DataLayer.DbOperationResult result, string connectString)
        {
            string cmdText = DataLayer.GetSqlInsertCommand(tableName, keyColumn, dataColumn, noDefaultValues, "?");

            using (OleDbConnection dataproviderConnection = new OleDbConnection(connectString))
            {
                using (OleDbCommand dataproviderObject = new OleDbCommand(cmdText, dataproviderConnection))
                {
                    // Parameterwerte einfügen:
                    if(keyColumn != null)
                    { AddParameters(dataproviderObject, AddWhat.Both, keyColumn, dataColumn, userLogin, noDefaultValues); }
                    else
                    { AddParameters(dataproviderObject, AddWhat.Daten, null, dataColumn, userLogin, noDefaultValues); }

                    // System Values für Insert hinzufügen
                    if (!noDefaultValues)
                    {
                        // MDATUM
                        dataproviderObject.Parameters.Add("@MDATUM", OleDbType.VarChar, 10).Value = DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.MDATUM, "");

                        // BENUTZER
                        dataproviderObject.Parameters.Add("@BENUTZER", OleDbType.VarChar, 150).Value = DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.BENUTZER, userLogin);

                        // LC
                        dataproviderObject.Parameters.Add("@LC", OleDbType.VarChar, 1).Value = DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.LC, "");
                    }

                    // Befehl ausführen:
                    try
                    {
                        // On failure the caught exception's message is the only result;
                        // RecordsAffected keeps the value it got from InitOperationResult.
                        dataproviderConnection.Open();
                        int i = dataproviderObject.ExecuteNonQuery();
                        result.RecordsAffected = i;
                        result.MessageOK = i.ToString() + " Zeile(n) betroffen.";
                        dataproviderConnection.Close();
                    }
                    catch (Exception ex)
                    {
                        // Make sure that the connection is closed
                        if (dataproviderConnection.State == System.Data.ConnectionState.Open)
                        { dataproviderConnection.Close(); }

                        result.ErrorMessage = ex.Message.ToString();
                    }
                }
            }
            return result;
        }

        static DataLayer.DbOperationResult Update(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, DataLayer.DbOperationResult result, bool checkColumnsGesperrt, string connectString)
        {
            using (OleDbCommand dataproviderCommand = new OleDbCommand())
            {
                dataproviderCommand.CommandType = System.Data.CommandType.Text;
                string cmdText = "UPDATE " + tableName;

                // SET:
                cmdText += " SET ";
                bool hasUpdateColumn = false;
                for (int i = 0; i < dataColumn.Length; i++)
                {
                    string colName = dataColumn[i].ColumnName;
                    bool isNotKeyColumn = true;
                    // Exact, case-sensitive name comparison, so a data column that repeats a key
                    // column is left out of SET.
                    for (int intern = 0; intern < keyColumn.Length; intern++)
                    { if (keyColumn[intern].ColumnName == colName) { isNotKeyColumn = false; } }

                    if(isNotKeyColumn)
                    { if (checkColumnsGesperrt && DataLayerSchema.IsDataColumnGesperrt(colName)) { isNotKeyColumn = false; } }

                    if (isNotKeyColumn)
                    {
                        // es gibt also mindestens einen Spalten, der aktualisiert werden muss
                        hasUpdateColumn = true;

                        cmdText = cmdText + colName + "=?, ";
                        dataproviderCommand.Parameters.AddWithValue("@" + colName, dataColumn[i].DefaultValue);
                    }
                }
                // If no column remains to set, it returns an error before any connection is
                // created.
                if (!hasUpdateColumn)
                { result.ErrorMessage = "Die Abfrage enthält keine Spalten, die aktualisiert werden müssen."; return result; }

                // Removes the trailing ", " (two characters) after the last SET entry.
                cmdText = cmdText.Substring(0, cmdText.Length - 2);

                // WHERE:
                cmdText += DataLayer.GetSqlWhereCommandText(keyColumn, DataLayer.ProviderType.OleDB);
                // Keys are appended only after all SET values, to match the WHERE placeholders
                // that follow the SET list.
                AddParameters(dataproviderCommand, AddWhat.Schlüssel, keyColumn, dataColumn);

                using (OleDbConnection dataproviderConnection = new OleDbConnection(connectString))
                {
                    // Command ausführen:
                    try
                    {
                        // The command was created without a connection, so it is attached here
                        // just before opening.
                        dataproviderCommand.Connection = dataproviderConnection;
                        dataproviderCommand.CommandText = cmdText;
                        dataproviderConnection.Open();

                        int i = dataproviderCommand.ExecuteNonQuery();
                        result.RecordsAffected = i;
                        result.MessageOK = i.ToString() + " Zeile(n) betroffen.";

                        dataproviderConnection.Close();
                    }
                    catch (Exception ex)
                    {
                        // Make sure that the connection is closed
                        if (dataproviderConnection.State == System.Data.ConnectionState.Open)
                        { dataproviderConnection.Close(); }

                        result.ErrorMessage = ex.Message.ToString();
                    }
                }
            }
            return result;
        }


        /// <summary>
        /// Outcome of an existence check; ErrorMessage is empty on success and IsAdded is
        /// meaningful only then.
        /// </summary>
        internal class IsAddedResult
        {
            internal bool IsAdded { get; set; }
            internal string ErrorMessage { get; set;  }
        }

        /// <summary>
        /// Runs SELECT TOP 1 LC with a WHERE clause on the keys, and treats any returned value as
        /// "row exists". IsAdded starts true, so an empty connection string or an exception leaves
        /// it true with ErrorMessage set. With includeColumnLC, rows whose LC is 'J' are ignored.
        /// </summary>
        internal static IsAddedResult RowIsAdded(string tableName, DataColumn[] keyColumn, string connectString, bool includeColumnLC = false)
        {
            // Datensatz vorhanden wenn nicht vorhanden dann einfügen ansonsten aktualisieren
            IsAddedResult result = new IsAddedResult();
            result.ErrorMessage = "";
            result.IsAdded = true;

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            string schluesselSql = "SELECT TOP 1 LC FROM " + tableName;
            schluesselSql += DataLayer.GetSqlWhereCommandText(keyColumn, DataLayer.ProviderType.OleDB);
            if (includeColumnLC) { schluesselSql += " AND LC<>'J'"; }

            using (OleDbConnection Schluesselconn = new OleDbConnection(connectString))
            {
                using (OleDbCommand schluesselcmd = new OleDbCommand(schluesselSql, Schluesselconn))
                {
                    // Only key parameters are bound; the data array is null and not read for this
                    // mode.
                    AddParameters(schluesselcmd, AddWhat.Schlüssel, keyColumn, null);
                    schluesselcmd.CommandType = System.Data.CommandType.Text;
                    try
                    {
                        Schluesselconn.Open();
                        object value = schluesselcmd.ExecuteScalar();
                        // ExecuteScalar returns null only when no row matched. A found row whose
                        // LC is NULL returns DBNull.Value and still counts as existing.
                        if (value == null)
                        {
                            result.IsAdded = false;
                        }
                        Schluesselconn.Close();
                    }
                    catch (Exception sqlex)
                    {
                        // Make sure that the connection is closed
                        if (Schluesselconn.State == System.Data.ConnectionState.Open)
                        { Schluesselconn.Close(); }

                        result.ErrorMessage = sqlex.Message.ToString();
                    }
                }
            }
            return result;
        }


        /// <summary>
        /// The delete text comes from DataLayer.GetSqlDeleteCommand, and keys are bound in array
        /// order, which must match that text's placeholders. When no row matches, RecordsAffected
        /// is 0 and no error is set.
        /// </summary>
        internal static DataLayer.DbOperationResult DeleteRow(string tableName, DataColumn[] keyColumn, string connectString)
        {
            DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            string cmdText = DataLayer.GetSqlDeleteCommand(tableName, keyColumn, "?");

            using (OleDbConnection dataproviderConnection = new OleDbConnection(connectString))
            {
                using (OleDbCommand dataproviderCommand = new OleDbCommand(cmdText, dataproviderConnection))
                {
                    // Parameterwerte einfügen:
                    for(int c=0; c < keyColumn.Length; c++) 
                    { 
                        string keyColName = keyColumn[c].ColumnName;
                        dataproviderCommand.Parameters.AddWithValue("@" + keyColName, keyColumn[c].DefaultValue); 
                    }

                    // Befehl ausführen:
                    try
                    {
                        dataproviderConnection.Open();
                        int i = dataproviderCommand.ExecuteNonQuery();
                        result.RecordsAffected = i;
                        result.MessageOK = i.ToString() + " Zeile(n) betroffen.";
                        dataproviderConnection.Close();
                    }
                    catch (Exception ex)
                    {
                        // Make sure that the connection is closed
                        if (dataproviderConnection.State == System.Data.ConnectionState.Open)
                        { dataproviderConnection.Close(); }

                        result.ErrorMessage = ex.Message.ToString();
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Runs arbitrary SQL text, with the keyColumn values as its parameters if given, and returns the affected row count.
        /// </summary>
        internal static DataLayer.DbOperationResult ExecuteSqlCommand(string sqlCommand, string connectString, DataColumn[] keyColumn = null)
        {
            DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            using (OleDbConnection dataproviderConnection = new OleDbConnection(connectString))
            {
                OleDbCommand dataproviderCommand = new OleDbCommand(sqlCommand, dataproviderConnection);
                dataproviderCommand.CommandType = System.Data.CommandType.Text;
                // Only key parameters are bound here; this method takes no IN list.
                PrepareCommand(dataproviderCommand, keyColumn);

                // Command Ausführen:
                try
                {
                    dataproviderConnection.Open();
                    int i = dataproviderCommand.ExecuteNonQuery();
                    result.RecordsAffected = i;
                    result.MessageOK = i.ToString() + " Zeile(n) betroffen.";
                    dataproviderConnection.Close();
                }
                catch (Exception ex)
                {
                    // Make sure that the connection is closed
                    if (dataproviderConnection.State == System.Data.ConnectionState.Open)
                    { dataproviderConnection.Close(); }

                    result.ErrorMessage = ex.Message.ToString();
                }
            }
            return result;
        }

        /// <summary>
        /// Value is the first column of the first row as text, or empty when there is none; the
        /// setters are internal, so only this assembly fills the result.
        /// </summary>
        public class ExecuteScalarResult
        {
            public string ErrorMessage { get; internal set; }
            public string Value { get; internal set; }
        }

        /// <summary>
        /// Binds the key values, then the IN-list values, before running the query. A missing row
        /// and a NULL value both leave Value as "", because DBNull.Value prints as an empty string.
        /// </summary>
        internal static ExecuteScalarResult ExecuteScalar(string sqlCommand, DataColumn[] keyColumn, string connectString, string inRangeColumnName = "", string[] inRangeValues = null)
        {
            ExecuteScalarResult result = new ExecuteScalarResult();
            result.ErrorMessage = "";
            result.Value = "";

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            using (OleDbConnection dataproviderConnection = new OleDbConnection(connectString))
            {
                using (OleDbCommand dataproviderCommand = new OleDbCommand(sqlCommand, dataproviderConnection))
                {
                    PrepareCommand(dataproviderCommand, keyColumn, inRangeColumnName, inRangeValues);

                    try
                    {
                        dataproviderConnection.Open();
                        object value = dataproviderCommand.ExecuteScalar();
                        if (value != null)
                        { result.Value = value.ToString(); }
                        dataproviderConnection.Close();
                    }
                    catch (Exception ex)
                    {
                        result.ErrorMessage = ex.Message;

                        // Make sure that the connection is closed
                        if (dataproviderConnection.State == System.Data.ConnectionState.Open)
                        { dataproviderConnection.Close(); }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// The SQL text's first placeholder receives the byte content, the further ones the keyColumn values in their order.
        /// </summary>
        internal static DataLayer.DbOperationResult InsertBlobObject(string sqlCommand, byte[] content, string connectString, DataColumn[] keyColumn = null)
        {
            DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

            if (connectString.Length == 0)
            { result.ErrorMessage = "Verbindungsparameter nicht definiert."; return result; }

            using (OleDbConnection dataproviderConnection = new OleDbConnection(connectString))
            {
                using (OleDbCommand dataproviderCommand = new OleDbCommand(sqlCommand, dataproviderConnection))
                {
                    dataproviderCommand.CommandType = System.Data.CommandType.Text;
                    // The content parameter is added before PrepareCommand appends the keys;
                    // swapping these two lines would shift every positional binding.
                    dataproviderCommand.Parameters.Add(new OleDbParameter("@CONTENT", content));
                    PrepareCommand(dataproviderCommand, keyColumn);

                    try
                    {
                        dataproviderConnection.Open();
                        int i = dataproviderCommand.ExecuteNonQuery();
                        result.RecordsAffected = i;
                        result.MessageOK = i.ToString() + " Zeile(n) betroffen.";
                        dataproviderConnection.Close();
                    }
                    catch (Exception ex)
                    {
                        // Make sure that the connection is closed
                        if (dataproviderConnection.State == System.Data.ConnectionState.Open)
                        { dataproviderConnection.Close(); }

                        result.ErrorMessage = ex.Message.ToString();
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Appends key parameters first, then the IN-list values. The IN list is added only when
        /// both a non-empty column name and a non-null array are given. SQL text passed to the
        /// callers must place its placeholders in this order.
        /// </summary>
        static void PrepareCommand(OleDbCommand command, DataColumn[] keyColumn, string inRangeColumnName = "", string[] inRangeValues = null)
        {
            // Die Schlüsselspalten einfügen, wenn vorhanden
            if (keyColumn != null)
            { AddParameters(command, AddWhat.Schlüssel, keyColumn, null); }

            // "IN" vorbereiten
            // Wenn ein Column Name und Werte vorhanden sind, dann die Parameter für das IN Statement hinzufügen
            if (inRangeColumnName.Length > 0 && inRangeValues != null)
            { AddParameter(command, inRangeColumnName, inRangeValues); }
        }

        /// <summary>
        /// Fills a new DataTable through an OleDbDataAdapter. The adapter opens and closes the
        /// still-closed connection itself. MissingSchemaAction.Add lets Fill create the columns
        /// from the result. On error, Table is left unset and ErrorMessage holds the message.
        /// </summary>
        internal static DataLayer.GetDataResult GetData(string sqlSelectCommand, DataColumn[] keyColumn, string connectString, string inRangeColumnName = "", string[] inRangeValues = null)
        {
            DataLayer.GetDataResult result = new DataLayer.GetDataResult();
            result.ErrorMessage = "";

            if (connectString.Length == 0)
            { result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden."; return result; }

            using (OleDbConnection selectConnection = new OleDbConnection(connectString))
            {
                using (OleDbCommand selectCommand = new OleDbCommand(sqlSelectCommand, selectConnection))
                {
                    PrepareCommand(selectCommand, keyColumn, inRangeColumnName, inRangeValues);

                    using (OleDbDataAdapter dataproviderAdapter = new OleDbDataAdapter(selectCommand))
                    {
                        dataproviderAdapter.MissingSchemaAction = System.Data.MissingSchemaAction.Add;

                        try
                        {
                            DataTable dt = new DataTable("GeckoDataSet");
                            // BeginLoadData suspends notifications and constraint checks during
                            // Fill, and EndLoadData restores them.
                            dt.BeginLoadData();
                            dataproviderAdapter.Fill(dt);
                            dt.EndLoadData();

                            if (dt != null) { result.Table = dt; }

                            selectConnection.Close();
                        }
                        catch (Exception exceptionError)
                        {
                            // Make sure that the connection is closed
                            if (selectConnection.State == System.Data.ConnectionState.Open)
                            { selectConnection.Close(); }

                            result.ErrorMessage = exceptionError.Message.ToString();
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Collects the first column of every row as a string through Format.ToString. An empty
        /// connection string gives an empty list. An exception is swallowed, and the rows read
        /// before it are still returned.
        /// </summary>
        internal static List<string> GetList(string sqlSelectCommand, DataColumn[] keyColumn, string connectString, string inRangeColumnName = "", string[] inRangeValues = null)
        {
            List<string> values = new List<string>();
            if (connectString.Length == 0) { return values; }

            using (OleDbConnection selectConnection = new OleDbConnection(connectString))
            {
                using (OleDbCommand selectCommand = new OleDbCommand(sqlSelectCommand, selectConnection))
                {
                    PrepareCommand(selectCommand, keyColumn, inRangeColumnName, inRangeValues);

                    try
                    {
                        selectConnection.Open();

                        // Execute the DataReader and use it to retrieve the data values
                        OleDbDataReader Reader = selectCommand.ExecuteReader(CommandBehavior.Default);
                        if (Reader != null)
                        {
                            while (Reader.Read())
                            {
                                values.Add(Format.ToString(Reader[0]));
                            } // while
                            Reader.Close();
                        }
                    } // try
                    catch (Exception)
                    {
                        // Make sure that the connection is closed
                        if (selectConnection.State == System.Data.ConnectionState.Open)
                        { selectConnection.Close(); }
                    }
                }
            }
            return values;
        }
    }
}
