/*
 * Wraps SqlClient access to SQL Server for reading, inserting, updating, deleting and backing up
 * rows, and reports failures as message text inside result objects rather than throwing. There are
 * two families of methods. Those taking a connection string remove a Provider entry with
 * AdjustProvider1, open their own SqlConnection for one command and close it again. Those taking
 * an SqlConnection run on the caller's connection and mostly leave opening and closing to the
 * caller. Row values travel in DataColumn objects whose DefaultValue holds the value, bound as
 * "@"+ColumnName parameters. The upsert paths first probe for a row by its key, then build either
 * an INSERT or an UPDATE.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace gecko.runtime
{
  /// <summary>
  /// All members are static and the class keeps no state, so every call builds its own command, and
  /// the connection-string overloads also build their own connection.
  /// </summary>
  public class DataLayerSqlClient
  {
    /// <summary>
    /// Producers set both properties to "" before use, so callers can test Length without a null
    /// check. Value holds the scalar's ToString() text, and stays "" when the query returns no row.
    /// </summary>
    public class ExecuteScalarResult
    {
      public string ErrorMessage { get; internal set; }
      public string Value { get; internal set; }
    }

    /// <summary>
    /// RowIsAdded starts with IsAdded true and only sets it false when the probe query returns no
    /// row, so after a failure IsAdded is still true; callers must check ErrorMessage first, as
    /// UpdateRow does.
    /// </summary>
    internal class IsAddedResult
    {
      internal bool IsAdded { get; set; }
      internal string ErrorMessage { get; set; }
    }

    /// <summary>
    /// Notwendig, wenn im Connectionstring im Schlüssel 'Provider' ein OLEDB-Provider angegeben ist
    /// </summary>
    public static string AdjustProvider1(string connectString, bool removeProvider = true)
    {
      // The key is matched case-insensitively at its first occurrence, and only that one entry is
      // removed.
      Int32 idx;
      Int32 idx1;
      // ConnectionString muss wie folgt aussehen:
      // "Data Source=server;Initial Catalog=TEST;Integrated Security=False;User ID=user;Password=***;Max Pool Size=1000;Provider=sqloledb"

      idx = connectString.IndexOf("PROVIDER", StringComparison.OrdinalIgnoreCase);
      // Without a PROVIDER match the string is returned unchanged.
      if (idx != -1)
      {
        // Removes from the start of the key up to, but not including, the next ';'. "Data
        // Source=s;Provider=sqloledb;User ID=u" becomes "Data Source=s;;User ID=u". If Provider is
        // the last entry and has no trailing ';', it is removed up to the end of the string.
        idx1 = connectString.IndexOf(";", idx);
        if (idx1 == -1)
        {
          idx1 = connectString.Length;
        }
        if (idx1 > idx)
        {
          connectString = connectString.Remove(idx, idx1 - idx);
          // When Provider was the first entry, removing it leaves the ';' that ended it at the
          // front, for example "Provider=x;Data Source=s" becomes ";Data Source=s", so that
          // leading separator is dropped to give "Data Source=s".
          if (connectString.StartsWith(";"))
          {
            connectString = connectString.Remove(0, 1);
          }
        }
      }
      return connectString;
    }

    /// <summary>
    /// Cuts the string at the earlier of "User ID" or "Password", matched case-insensitively, and
    /// keeps only what comes before it; "Data Source=s;User ID=u;Password=p" gives "Data
    /// Source=s;". When neither key occurs the result is the empty string, so error texts then show
    /// no connection details at all.
    /// </summary>
    public static string RemovePartString(string stringConnect)
    {
      string ergebnis = "";
      int idx = stringConnect.IndexOf("User ID", StringComparison.OrdinalIgnoreCase);
      int idxPassword = stringConnect.IndexOf("Password", StringComparison.OrdinalIgnoreCase);
      // Password wins when it comes before User ID or when User ID is absent.
      if (idxPassword != -1 && (idx == -1 || idxPassword < idx))
      {
        idx = idxPassword;
      }
      if (idx != -1)
      {
        ergebnis = stringConnect.Remove(idx);
      }

      return ergebnis;
    }

    /// <summary>
    /// Chooses which arrays AddParameters binds: Schlüssel only the key columns, Daten only the
    /// data columns, Both first the keys and then the data; an array that is not chosen is never
    /// read and may be null.
    /// </summary>
    internal enum AddWhat { Both, Schlüssel, Daten }

    public static void PrepareCommand(SqlCommand command, DataColumn[] keyColumn, string inRangeColumnName = "", string[] inRangeValues = null)
    {
      if (keyColumn != null)
      {
        AddParameters(command, AddWhat.Schlüssel, keyColumn, null);
      }
      if ((inRangeColumnName.Length != 0) && (inRangeValues != null))
      {
        AddParameter(command, inRangeColumnName, inRangeValues);
      }
    }

    /// <summary>
    /// Each column's DefaultValue is the value bound to its parameter. With noDefaultValues set,
    /// columns that IsDataColumnGesperrt reports and whose value renders as empty text are first
    /// filled from DataLayerSchema.GetDefaultValue with userLogin, and this value is written back
    /// into the caller's DataColumn.
    /// </summary>
    private static void AddParameters(SqlCommand command, AddWhat type, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin = "", bool noDefaultValues = false)
    {
      if (type == AddWhat.Both || type == AddWhat.Schlüssel)
      {
        for (int i = 0; i < keyColumn.Length; i++)
        {
          command.Parameters.AddWithValue("@" + keyColumn[i].ColumnName, keyColumn[i].DefaultValue);
        }
      }
      if (type == AddWhat.Both || type == AddWhat.Daten)
      {
        for (int i = 0; i < dataColumn.Length; i++)
        {
          string colName = dataColumn[i].ColumnName;
          if (noDefaultValues && DataLayerSchema.IsDataColumnGesperrt(colName))
          {
            // Only empty values are replaced, so a value the caller already set for such a column
            // is kept.
            if (dataColumn[i].DefaultValue.ToString().Length == 0)
            {
              dataColumn[i].DefaultValue = DataLayerSchema.GetDefaultValue(colName, userLogin);
            }
          }
          command.Parameters.AddWithValue("@" + colName, dataColumn[i].DefaultValue);
        }
      }
    }

    private static void AddParameter(SqlCommand command, string columnName, string[] inRangeValues)
    {
      if (columnName.Length != 0)
      {
        for (int i = 0; i < inRangeValues.Length; i++)
        {
          string Name = string.Format("@" + columnName + "{0}", i);
          command.Parameters.AddWithValue(Name, inRangeValues[i]);
        }
      }
    }

    /// <summary>
    /// Builds multi-line text: the exception message, a blank line, then the connection string cut
    /// by RemovePartString, the operation label (Ereignis) and the command text, each on its own
    /// line.
    /// </summary>
    private static string ComposeErrorMessage(string ereignis, string cmd, string errMessage, string connectString)
    {
      string errorMsg = errMessage;
      errorMsg = errorMsg + Environment.NewLine;
      errorMsg = errorMsg + Environment.NewLine + "ConnectString: " + RemovePartString(connectString);
      errorMsg = errorMsg + Environment.NewLine + "Ereignis: " + ereignis;
      errorMsg = errorMsg + Environment.NewLine + "Command: " + cmd;
      return errorMsg;
    }

    /// <summary>
    /// The SQL text comes from DataLayer.GetSqlInsertCommand with "@" placeholders, and the
    /// parameters are bound afterwards to match it. A null keyColumn binds only data columns, which
    /// is how the connection-string AddRow inserts. When noDefaultValues is false, three fixed
    /// parameters are added with values from DataLayerSchema.GetDefaultValue, only BENUTZER
    /// receiving userLogin, typed VarChar with lengths 10, 150 and 1.
    /// </summary>
    private static void SetSqlCommandAddRow(SqlCommand cmd, string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin, bool noDefaultValues)
    {
      cmd.CommandText = DataLayer.GetSqlInsertCommand(tableName, keyColumn, dataColumn, noDefaultValues, "@");

      if (keyColumn != null)
      {
        AddParameters(cmd, AddWhat.Both, keyColumn, dataColumn, userLogin, noDefaultValues);
      }
      else
      {
        AddParameters(cmd, AddWhat.Daten, null, dataColumn, userLogin, noDefaultValues);
      }
      if (!noDefaultValues)
      {
        cmd.Parameters.Add("@MDATUM", SqlDbType.VarChar, 10).Value = DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.MDATUM, "");
        cmd.Parameters.Add("@BENUTZER", SqlDbType.VarChar, 150).Value = DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.BENUTZER, userLogin);
        cmd.Parameters.Add("@LC", SqlDbType.VarChar, 1).Value = DataLayerSchema.GetDefaultValue(DataLayerSchema.ColumnGesperrt.LC, "");
      }
    }

    private static void SetSqlCommandUpdateRow(SqlCommand cmd, string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, bool checkColumnsGesperrt)
    {
      // Bsp:
      // UPDATE TAB_RECHNUNGEN SET RNRID=@RNRID, KMKREDIT=@KMKREDIT WHERE KID=@KID AND RDATUM=@RDATUM AND VERID=@VERID AND RACHBEZNUM=@RACHBEZNUM

      string sqlCommandText = "UPDATE " + tableName;
      sqlCommandText = sqlCommandText + " SET ";
      bool found = false;
      foreach (DataColumn col in dataColumn)
      {
        string colName = col.ColumnName;
        bool toAdd = true;
        for (int i = 0; i < keyColumn.Length; i++)
        {
          if (keyColumn[i].ColumnName == colName)
          {
            toAdd = false;
          }
        }
        if (toAdd)
        {
          if (checkColumnsGesperrt && DataLayerSchema.IsDataColumnGesperrt(colName))
            toAdd = false;
        }
        if (toAdd)
        {
          found = true;
          sqlCommandText = sqlCommandText + colName + "=@" + colName + ", ";
          cmd.Parameters.AddWithValue("@" + colName, col.DefaultValue);
        }
      }
      if (found)
      {
        // Drops the trailing ", " left after the last column.
        sqlCommandText = sqlCommandText.Substring(0, sqlCommandText.Length - 2);
        sqlCommandText = sqlCommandText + DataLayer.GetSqlWhereCommandText(keyColumn, DataLayer.ProviderType.SqlServer);
        // Only the keys are bound here, because the data columns were bound in the loop; key names
        // are excluded from SET, so SET and WHERE never bind the same parameter name twice.
        AddParameters(cmd, AddWhat.Schlüssel, keyColumn, dataColumn);
        // The text is assigned last and only when at least one column was kept.
        cmd.CommandText = sqlCommandText;
      }
    }

    /// <summary>
    /// Checks connectivity by opening and at once closing a connection. Returns "" on success, a
    /// fixed German message for an empty string, or the composed error text when opening fails; no
    /// connection is kept.
    /// </summary>
    public static string OpenConnection(string connectString)
    {
      if (connectString.Length == 0)
      {
        return "Verbindungsparameter nicht definiert.";
      }
      connectString = AdjustProvider1(connectString);

      string errorMessage = "";
      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        try
        {
          conn.Open();
          conn.Close();
        }
        catch (Exception eMsg)
        {
          errorMessage = ComposeErrorMessage("OpenConnection", "", eMsg.Message.ToString(), connectString);
        }
      }
      return errorMessage;
    }

    /// <summary>
    /// Inserts with a null key array, so only data columns become parameters and the INSERT builder
    /// receives no key columns.
    /// </summary>
    internal static DataLayer.DbOperationResult AddRow(string tableName, DataColumn[] dataColumn, string userLogin,
      string connectString, bool noDefaultValues = false)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return result;
      }
      connectString = AdjustProvider1(connectString);

      result = Add(tableName, null, dataColumn, userLogin, noDefaultValues, result, connectString);
      return result;
    }

    /// <summary>
    /// Upsert on fresh connections: RowIsAdded probes for the key first and adjusts the connection
    /// string itself. A failed probe returns its error and nothing is written. For an existing row
    /// the data columns are first extended by DataLayerSchema.AddDefaultValues unless
    /// noDefaultValues is set, then updated. For a missing row, keys and data are inserted
    /// together.
    /// </summary>
    internal static DataLayer.DbOperationResult UpdateRow(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin,
      string connectString, bool noDefaultValues = false, bool checkColumnsGesperrt = false)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return result;
      }
      // The probe and the later write each open their own connection.
      IsAddedResult isAddedResult = RowIsAdded(tableName, keyColumn, connectString);
      if (isAddedResult.ErrorMessage.Length != 0)
      {
        result.ErrorMessage = isAddedResult.ErrorMessage;
        return result;
      }
      connectString = AdjustProvider1(connectString);
      if (isAddedResult.IsAdded)
      {
        if (!noDefaultValues)
        {
          dataColumn = DataLayerSchema.AddDefaultValues(dataColumn, userLogin);
        }
        result = Update(tableName, keyColumn, dataColumn, result, checkColumnsGesperrt, connectString);
      }
      else
      {
        result = Add(tableName, keyColumn, dataColumn, userLogin, noDefaultValues, result, connectString);
      }
      return result;
    }

    /// <summary>
    /// When the builder leaves CommandText empty, nothing runs and the result comes back exactly as
    /// it was passed in.
    /// </summary>
    private static DataLayer.DbOperationResult Add(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin,
      bool noDefaultValues, DataLayer.DbOperationResult result, string connectString)
    {
      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand())
        {
          SetSqlCommandAddRow(cmd, tableName, keyColumn, dataColumn, userLogin, noDefaultValues);
          if (cmd.CommandText.Length != 0)
          {
            cmd.Connection = conn;
            try
            {
              conn.Open();
              // ExecuteNonQuery returns the number of affected rows, so a single insert yields
              // RecordsAffected 1 and MessageOK "1 Zeile(n) betroffen.".
              var rowCnt = cmd.ExecuteNonQuery();
              result.RecordsAffected = rowCnt;
              result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
              conn.Close();
            }
            catch (Exception eMsg)
            {
              result.ErrorMessage = ComposeErrorMessage("Add", cmd.CommandText, eMsg.Message.ToString(), connectString);
              // The connection is closed here when an exception left it open; the using block then
              // disposes it either way.
              if (conn.State == ConnectionState.Open)
              {
                conn.Close();
              }
            }
          }
        }
      }
      return result;
    }

    /// <summary>
    /// Same open, execute and close sequence as Add, but an empty CommandText from
    /// SetSqlCommandUpdateRow sets an error message instead of silently returning.
    /// </summary>
    private static DataLayer.DbOperationResult Update(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, DataLayer.DbOperationResult result, bool checkColumnsGesperrt, string connectString)
    {
      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand())
        {
          SetSqlCommandUpdateRow(cmd, tableName, keyColumn, dataColumn, checkColumnsGesperrt);
          if (cmd.CommandText.Length != 0)
          {
            cmd.Connection = conn;
            try
            {
              conn.Open();
              var rowCnt = cmd.ExecuteNonQuery();
              result.RecordsAffected = rowCnt;
              result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
              conn.Close();
            }
            catch (Exception eMsg)
            {
              result.ErrorMessage = ComposeErrorMessage("Update", cmd.CommandText, eMsg.Message.ToString(), connectString);
              if (conn.State == ConnectionState.Open)
              {
                conn.Close();
              }
            }
          }
          else
          {
            result.ErrorMessage = "Die Abfrage enthält keine Spalten, die aktualisiert werden müssen.";
          }
        }
      }
      return result;
    }

    /// <summary>
    /// Runs "SELECT TOP 1 LC FROM table" plus the key WHERE clause. ExecuteScalar returns null only
    /// when no row matches; a row whose LC is NULL yields DBNull, not null, and still counts as
    /// present.
    /// </summary>
    internal static IsAddedResult RowIsAdded(string tableName, DataColumn[] keyColumn, string connectString, bool includeColumnLC = false)
    {
      IsAddedResult res = new IsAddedResult();
      res.ErrorMessage = "";
      // The row is assumed present until the query shows otherwise, which is also the value left
      // behind when an error occurs.
      res.IsAdded = true;
      if (connectString.Length == 0)
      {
        res.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return res;
      }
      connectString = AdjustProvider1(connectString);

      string sqlCommand = "SELECT TOP 1 LC FROM " + tableName;
      sqlCommand = sqlCommand + DataLayer.GetSqlWhereCommandText(keyColumn, DataLayer.ProviderType.SqlServer);
      // optional bei ungesperrten Kalkulationen die gesperrten Kalkulationen ausschliessen 
      // (ungesperrt sind alle LC-Ausprägten ohne 'J'):
      if (includeColumnLC)
      {
        // Appended after the key filter. Rows with LC 'J' are then treated as absent, and so are
        // rows with a NULL LC, since a comparison with NULL is not true.
        sqlCommand = sqlCommand + " AND LC<>'J'";
      }

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
        {
          AddParameters(cmd, AddWhat.Schlüssel, keyColumn, null);
          try
          {
            conn.Open();
            object obj = cmd.ExecuteScalar();
            if (obj == null)
            {
              res.IsAdded = false;
            }
            conn.Close();
          }
          catch (Exception eMsg)
          {
            res.ErrorMessage = ComposeErrorMessage("RowIsAdded", sqlCommand, eMsg.Message.ToString(), connectString);
            if (conn.State == ConnectionState.Open)
            {
              conn.Close();
            }
          }
        }
      }
      return res;
    }

    /// <summary>
    /// Deletes by key with text from DataLayer.GetSqlDeleteCommand using "@" placeholders. Every
    /// key column is bound the same way AddParameters binds keys. A key that matches nothing gives
    /// RecordsAffected 0 rather than an error.
    /// </summary>
    internal static DataLayer.DbOperationResult DeleteRow(string tableName, DataColumn[] keyColumn, string connectString)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();
      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return result;
      }
      connectString = AdjustProvider1(connectString);

      string sqlCommand = DataLayer.GetSqlDeleteCommand(tableName, keyColumn, "@");

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
        {
          for (int i = 0; i < keyColumn.Length; i++)
          {
            string colName = keyColumn[i].ColumnName;
            cmd.Parameters.AddWithValue("@" + colName, keyColumn[i].DefaultValue);
          }
          try
          {
            conn.Open();
            var rowCnt = cmd.ExecuteNonQuery();
            result.RecordsAffected = rowCnt;
            result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
            conn.Close();
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = ComposeErrorMessage("DeleteRow", sqlCommand, eMsg.Message.ToString(), connectString);
            if (conn.State == ConnectionState.Open)
            {
              conn.Close();
            }
          }
        }
      }
      return result;
    }

    /// <summary>
    /// Runs caller-supplied non-query text on a fresh connection; only key parameters are bound,
    /// and range parameters are never added here. CreateBackup uses it to run its BACKUP statement.
    /// </summary>
    internal static DataLayer.DbOperationResult ExecuteSqlCommand(string sqlCommand, string connectString, DataColumn[] keyColumn = null)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();
      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return result;
      }
      connectString = AdjustProvider1(connectString);

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
        {
          cmd.CommandType = CommandType.Text;
          PrepareCommand(cmd, keyColumn);
          try
          {
            conn.Open();
            int rowCnt = cmd.ExecuteNonQuery();
            result.RecordsAffected = rowCnt;
            result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
            conn.Close();
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = ComposeErrorMessage("ExecuteSqlCommand", sqlCommand, eMsg.Message.ToString(), connectString);
            if (conn.State == ConnectionState.Open)
            {
              conn.Close();
            }
          }
        }
      }
      return result;
    }

    /// <summary>
    /// On failure ErrorMessage holds only the raw exception message, while the full composed text
    /// goes to DataLayer.WriteErrorLog. A missing row and a NULL value both leave Value "", because
    /// DBNull renders as an empty string.
    /// </summary>
    internal static ExecuteScalarResult ExecuteScalar(string sqlCommand, DataColumn[] keyColumn, string connectString,
      string inRangeColumnName = "", string[] inRangeValues = null)
    {
      ExecuteScalarResult result = new ExecuteScalarResult();
      result.ErrorMessage = "";
      result.Value = "";

      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return result;
      }
      connectString = AdjustProvider1(connectString);

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
        {
          PrepareCommand(cmd, keyColumn, inRangeColumnName, inRangeValues);

          try
          {
            conn.Open();
            object obj = cmd.ExecuteScalar();
            if (obj != null)
            {
              result.Value = obj.ToString();
            }
            conn.Close();
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = eMsg.Message;
            string msg = ComposeErrorMessage("ExecuteScalar", sqlCommand, eMsg.Message.ToString(), connectString);
            DataLayer.WriteErrorLog(msg);

            if (conn.State == ConnectionState.Open)
            {
              conn.Close();
            }
          }
        }
      }
      return result;
    }

    internal static DataLayer.DbOperationResult InsertBlobObject(string sqlCommand, byte[] content, string connectString, DataColumn[] keyColumn = null)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();
      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Verbindungsparameter nicht definiert.";
        return result;
      }
      connectString = AdjustProvider1(connectString);

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
        {
          cmd.CommandType = CommandType.Text;

          cmd.Parameters.Add(new SqlParameter("@CONTENT", SqlDbType.Image));
          cmd.Parameters["@CONTENT"].Value = content;
          PrepareCommand(cmd, keyColumn);
          try
          {
            conn.Open();
            int rowCnt = cmd.ExecuteNonQuery();
            result.RecordsAffected = rowCnt;
            result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
            conn.Close();
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = ComposeErrorMessage("InsertBlobObject", sqlCommand, eMsg.Message.ToString(), connectString);
            if (conn.State == ConnectionState.Open)
            {
              conn.Close();
            }
          }
        }
      }
      return result;
    }

    /// <summary>
    /// Fills a new DataTable named "GeckoDataSet". MissingSchemaAction.Add creates the columns from
    /// the result set, and BeginLoadData/EndLoadData suspend notifications, indexes and constraints
    /// during the load. A null and an empty connection string give the same message, and after an
    /// error Table is left unset.
    /// </summary>
    internal static DataLayer.GetDataResult GetData(string sqlSelectCommand, DataColumn[] keyColumn, string connectString,
      string inRangeColumnName = "", string[] inRangeValues = null)
    {
      DataLayer.GetDataResult result = new DataLayer.GetDataResult();
      result.ErrorMessage = "";
      if (connectString == null)
      {
        result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
        return result;
      }
      if (connectString.Length == 0)
      {
        result.ErrorMessage = "Datenbankverbindung konnte nicht korrekt ermittelt werden.";
        return result;
      }
      connectString = AdjustProvider1(connectString);

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlSelectCommand, conn))
        {
          PrepareCommand(cmd, keyColumn, inRangeColumnName, inRangeValues);
          using (SqlDataAdapter da = new SqlDataAdapter(cmd))
          {
            da.MissingSchemaAction = MissingSchemaAction.Add;
            try
            {
              DataTable dataTable1 = new DataTable("GeckoDataSet");
              dataTable1.BeginLoadData();
              da.Fill(dataTable1);
              dataTable1.EndLoadData();
              if (dataTable1 != null)
              {
                result.Table = dataTable1;
              }
              conn.Close();
            }
            catch (Exception eMsg)
            {
              result.ErrorMessage = ComposeErrorMessage("GetData", sqlSelectCommand, eMsg.Message.ToString(), connectString);
              if (conn.State == ConnectionState.Open)
              {
                conn.Close();
              }
            }
          }
        }
      }
      return result;
    }

    /// <summary>
    /// Collects the first column of every returned row, converted by Format.ToString. An empty
    /// connection string gives an empty list. Exceptions produce no message: the list returned
    /// holds whatever was read before the failure.
    /// </summary>
    internal static List<string> GetList(string sqlSelectCommand, DataColumn[] keyColumn, string connectString,
      string inRangeColumnName = "", string[] inRangeValues = null)
    {
      List<string> result = new List<string>();
      if (connectString.Length == 0)
      {
        return result;
      }
      connectString = AdjustProvider1(connectString);

      using (SqlConnection conn = new SqlConnection(connectString))
      {
        conn.StatisticsEnabled = false;
        using (SqlCommand cmd = new SqlCommand(sqlSelectCommand, conn))
        {
          PrepareCommand(cmd, keyColumn, inRangeColumnName, inRangeValues);
          try
          {
            conn.Open();
            SqlDataReader reader = cmd.ExecuteReader(CommandBehavior.Default);
            if (reader != null)
            {
              while (reader.Read())
              {
                result.Add(Format.ToString(reader[0]));
              }
              reader.Close();
            }
          }
          catch (Exception)
          {
            if (conn.State == ConnectionState.Open)
            {
              conn.Close();
            }
          }
        }
      }
      return result;
    }

    /// <summary>
    /// // für für MS SQL-Server (nicht für Oledb)
    /// </summary>
    public static DataLayer.GetDataResult GetDataTable(string sqlSelectCommand, DataColumn[] keyColumn, SqlConnection conn,
      string inRangeColumnName = "", string[] inRangeValues = null)
    {
      // Runs on the caller's connection. SqlDataAdapter.Fill opens a closed connection and closes
      // it again afterwards, but leaves an already open one open. On error the raw message is
      // returned and the composed text is logged under "GetDataTable_New".
      DataLayer.GetDataResult result = new DataLayer.GetDataResult();
      result.ErrorMessage = "";

      using (SqlCommand cmd = new SqlCommand(sqlSelectCommand, conn))
      {
        PrepareCommand(cmd, keyColumn, inRangeColumnName, inRangeValues);

        using (SqlDataAdapter da = new SqlDataAdapter(cmd))
        {
          da.MissingSchemaAction = MissingSchemaAction.Add;
          try
          {
            DataTable dt = new DataTable("GeckoDataSet");
            dt.BeginLoadData();
            da.Fill(dt);
            dt.EndLoadData();
            result.Table = dt;
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = eMsg.Message;
            string msg = ComposeErrorMessage("GetDataTable_New", sqlSelectCommand, eMsg.Message.ToString(), conn.ConnectionString);
            DataLayer.WriteErrorLog(msg);
          }
        }
      }
      return result;
    }

    /// <summary>
    /// für für MS SQL-Server (nicht für Oledb)
    /// </summary>
    public static ExecuteScalarResult ExecuteScalar(string sqlCommand, DataColumn[] keyColumn, SqlConnection conn)
    {
      ExecuteScalarResult result = new ExecuteScalarResult();
      result.ErrorMessage = "";
      result.Value = "";

      using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
      {
        if (keyColumn != null)
        {
          AddParameters(cmd, AddWhat.Schlüssel, keyColumn, null);
        }

        try
        {
          object obj = cmd.ExecuteScalar();
          if (obj != null)
          {
            result.Value = obj.ToString();
          }
        }
        catch (Exception eMsg)
        {
          // Bei 'WHERE verid<>'' AND verid IS NOT NULL' wird eine Exception generiert
          if (!sqlCommand.ToLower().Contains("select top 1"))
          {
            result.ErrorMessage = eMsg.Message;
            string msg = ComposeErrorMessage("ExecuteScalar_New", sqlCommand, eMsg.Message.ToString(), conn.ConnectionString);
            DataLayer.WriteErrorLog(msg);
          }
        }
      }
      return result;
    }

    /// <summary>
    /// für für MS SQL-Server (nicht für Oledb)
    /// </summary>
    public static IAsyncResult RunCommandAsynchronously(SqlCommand command, DataColumn[] keyColumn, SqlConnection conn)
    {
      try
      {
        if (keyColumn != null)
        {
          AddParameters(command, AddWhat.Schlüssel, keyColumn, null);
        }
        conn.Open();
        IAsyncResult asynchResult = command.BeginExecuteReader();
        // nicht: conn.Close()

        return asynchResult;
      }
      catch (SqlException)
      {
      }
      catch (InvalidOperationException)
      {
      }
      catch (Exception)
      {
      }
      return null;
    }

    /// <summary>
    /// für für MS SQL-Server (nicht für Oledb)
    /// </summary>
    public static DataLayer.DbOperationResult UpdateTable(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin,
      SqlConnection conn, bool noDefaultValues = false, bool checkColumnsGesperrt = false)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

      string sqlCommand = "SELECT 1 FROM " + tableName;
      string sqlWhere = DataLayer.GetSqlWhereCommandText(keyColumn, DataLayer.ProviderType.SqlServer);
      sqlCommand = sqlCommand + sqlWhere;
      ExecuteScalarResult res = ExecuteScalar(sqlCommand, keyColumn, conn);
      if (res.ErrorMessage.Length != 0)
      {
        result.ErrorMessage = res.ErrorMessage;
      }
      else
      {
        string val = res.Value;
        // An empty Value with no error means the probe found no row, because ExecuteScalar leaves
        // Value as "" when it returns null.
        if (val.Length == 0)
        {
          result = AddRow(tableName, keyColumn, dataColumn, userLogin, noDefaultValues, result, conn);
        }
        else
        {
          if (!noDefaultValues)
          {
            dataColumn = DataLayerSchema.AddDefaultValues(dataColumn, userLogin);
          }
          result = UpdateRow(tableName, keyColumn, dataColumn, result, checkColumnsGesperrt, conn);
        }
      }

      return result;
    }

    /// <summary>
    /// Executes on the caller's connection without opening or closing it. The result object passed
    /// in is filled and returned, and is left untouched when the builder produces no command text.
    /// </summary>
    public static DataLayer.DbOperationResult AddRow(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn, string userLogin,
      bool noDefaultValues, DataLayer.DbOperationResult result, SqlConnection conn)
    {
      using (SqlCommand cmd = new SqlCommand())
      {
        SetSqlCommandAddRow(cmd, tableName, keyColumn, dataColumn, userLogin, noDefaultValues);
        if (cmd.CommandText.Length != 0)
        {
          cmd.Connection = conn;
          try
          {
            var rowCnt = cmd.ExecuteNonQuery();
            result.RecordsAffected = rowCnt;
            result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = ComposeErrorMessage("Add", cmd.CommandText, eMsg.Message.ToString(), conn.ConnectionString);
          }
        }
      }
      return result;
    }

    /// <summary>
    /// Für SQL Server - NICHT für OleDb - muss auf OleDb und SQL Server differenziert sein:
    /// </summary>
    private static DataLayer.DbOperationResult UpdateRow(string tableName, DataColumn[] keyColumn, DataColumn[] dataColumn,
      DataLayer.DbOperationResult result, bool checkColumnsGesperrt, SqlConnection conn)
    {
      using (SqlCommand cmd = new SqlCommand())
      {
        SetSqlCommandUpdateRow(cmd, tableName, keyColumn, dataColumn, checkColumnsGesperrt);
        if (cmd.CommandText.Length != 0)
        {
          cmd.Connection = conn;
          try
          {
            var rowCnt = cmd.ExecuteNonQuery();
            result.RecordsAffected = rowCnt;
            result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
          }
          catch (Exception eMsg)
          {
            result.ErrorMessage = ComposeErrorMessage("Update", cmd.CommandText, eMsg.Message.ToString(), conn.ConnectionString);
          }
        }
        else
        {
          result.ErrorMessage = "Die Abfrage enthält keine Spalten, die aktualisiert werden müssen.";
        }
      }
      return result;
    }

    /// <summary>
    /// für für MS SQL-Server (nicht für Oledb)
    /// </summary>
    public static DataLayer.DbOperationResult DeleteRow(string tableName, DataColumn[] keyColumn, SqlConnection conn)
    {
      DataLayer.DbOperationResult result = DataLayer.InitOperationResult();

      string sqlCommand = DataLayer.GetSqlDeleteCommand(tableName, keyColumn, "@");

      using (SqlCommand cmd = new SqlCommand(sqlCommand, conn))
      {
        for (int i = 0; i < keyColumn.Length; i++)
        {
          string colName = keyColumn[i].ColumnName;
          cmd.Parameters.AddWithValue("@" + colName, keyColumn[i].DefaultValue);
        }
        try
        {
          var rowCnt = cmd.ExecuteNonQuery();
          result.RecordsAffected = rowCnt;
          result.MessageOK = rowCnt.ToString() + " Zeile(n) betroffen.";
        }
        catch (Exception eMsg)
        {
          result.ErrorMessage = ComposeErrorMessage("DeleteRow", sqlCommand, eMsg.Message.ToString(), conn.ConnectionString);
        }
      }
      return result;
    }

    /// <summary>
    /// für für MS SQL-Server (nicht für Oledb)
    /// </summary>
    public static string CreateBackup(string path, string connectString)
    {
      if (connectString.Length == 0)
      {
        return "Verbindungsparameter nicht definiert.";
      }
      connectString = AdjustProvider1(connectString);

      // A "/" is appended only when missing, so "D:/bak" and "D:/bak/" give the same file name.
      if (!path.EndsWith("/"))
      {
        path = path + "/";
      }

      string dbaseName = DataLayer.GetInitialCatalog(connectString);
      if (dbaseName.Length == 0)
      {
        return "Name der Datenbank konnte nicht extrahiert werden.";
      }
      string sqlCommand = "BACKUP DATABASE [" + dbaseName.Replace("]", "]]") + "]";
      sqlCommand = sqlCommand + " TO DISK = '" + (path + dbaseName).Replace("'", "''") + ".bak'";
      sqlCommand = sqlCommand + " WITH FORMAT, NAME = 'Full Backup of " + dbaseName.Replace("'", "''") + "';";
      // ExecuteSqlCommand runs AdjustProvider1 again, which leaves this already adjusted string
      // unchanged.
      DataLayer.DbOperationResult result = ExecuteSqlCommand(sqlCommand, connectString);
      return result.ErrorMessage;
    }
  }
}
