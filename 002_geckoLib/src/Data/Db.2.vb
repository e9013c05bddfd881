Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports gecko.lib.Runtime

Imports gecko.lib.Runtime.Check
Imports gecko.lib.Runtime.gFormat

Namespace Data
Partial Public Class Db
  ''' <summary>
  ''' Checks whether a connection string can be used by opening and then closing a real connection,
  ''' and returns the resulting error text. An empty string means the open succeeded. The kind of
  ''' string is tested in a fixed order: ODBC, then SQL Server, then Oracle, and anything else is
  ''' tried through OleDb.
  ''' </summary>
  Public Shared Function CheckConnectString(ByVal vConnectString As String) As String
    Dim RET As String = ""
    Dim strConnect As String

    strConnect = vConnectString
    ' An empty string makes no connection attempt and returns a German message saying that no
    ' database connection is configured.
    If strConnect.Length = 0 Then
      RET = "Keine Datenbankverbindung hinterlegt."
      Return RET
    End If

    ' ODBC is tested first, so a string that is recognised as ODBC never reaches the SqlClient or
    ' OleDb branches below.
    If IsODBC(strConnect) Then
      Try
        Using ODBC_ As New Odbc.OdbcConnection(strConnect)
          ODBC_.Open()
        End Using
      Catch ex As OdbcException
        RET = ex.Message.ToString
      Catch ex As Exception
        RET = ex.Message.ToString
      End Try
      Return RET
    End If

    If IsSqlServer(strConnect) Then
      Try
        ' SqlConnection rejects keywords it does not know, such as the Provider entry found in
        ' OleDb-style strings, so the string is stripped before it is parsed. This runs inside the
        ' Try, so a failure here also becomes the returned message.
        strConnect = RemoveProviderFromConnectString(strConnect)
        Using sqlC_ As New SqlClient.SqlConnection(strConnect)
          sqlC_.Open()
        End Using
      Catch ex As SqlException
        RET = ex.Message.ToString
      Catch ex As Exception
        RET = ex.Message.ToString
      End Try
      Return RET
    End If

    ' Oracle strings get a fixed German "not supported" message and no connection is attempted.
    If IsOracle(strConnect) Then
      RET = "Methode wird nicht unterstützt."
      Return RET
    End If

    ' Every string that falls through to here is treated as an OleDb string, including ones that
    ' carry no recognisable marker.
    Try
      Using OLE_ As New OleDb.OleDbConnection(strConnect)
        OLE_.Open()
      End Using
    Catch ex As OleDbException
      RET = ex.Message.ToString
    Catch ex As Exception
      RET = ex.Message.ToString
    End Try

    Return RET

  End Function
  ''' <summary>
  ''' Reports whether a row matching the given key exists, by selecting the LC column with a WHERE
  ''' built from the keys. XML stores are answered by _Xml. When keyColumn is given, the query is
  ''' parameterised and run through GetDataTableWithParameter. Otherwise literal key values are used
  ''' and the query runs on dbMsSql or dbOLEDB.
  ''' </summary>
  Public Shared Function RecIsAdded _
    (ByVal strTableName As String, _
     ByVal strKeyName() As String, _
     ByVal strKeyWert() As String, _
     ByVal connectString As String, _
     Optional ByVal keyColumn() As DataColumn = Nothing _
      ) As Boolean

    Dim strSQL As String

    RecIsAdded = False
    If IsXml(connectString) Then
      Dim xMl As _Xml = New _Xml(connectString)
      RecIsAdded = xMl.RecIsAdded(strTableName, strKeyName, strKeyWert)
      Return RecIsAdded
    End If

    ' The local flag has the same name as the Check.IsSqlServer function, which is why the call is
    ' qualified with Check.
    Dim IsSqlServer As Boolean = False
    If (Check.IsSqlServer(connectString)) Then
      IsSqlServer = True
    End If

    'SQL-Select
    strSQL = "SELECT LC FROM " & strTableName & " WHERE "
    ' The strKeyName and strKeyWert arrays are used only when keyColumn is Nothing. With
    ' keyColumn, only the DataColumn values form the WHERE clause.
    If keyColumn Is Nothing Then
      strSQL &= MakeSqlWhereClauseWithNull(strTableName, strKeyName, strKeyWert)
    Else
      strSQL &= MakeSqlWhereClauseWithParameter(keyColumn, IsSqlServer)
      Dim dt As DataTable = GetDataTableWithParameter(strSQL, keyColumn, connectString)
      ' A Nothing table counts as True, the same as a found row. So only a query that returns zero
      ' rows yields False.
      Return dt Is Nothing OrElse dt.Rows.Count <> 0
    End If
    ' The literal-WHERE path picks the row check by database kind: dbMsSql for SQL Server, dbOLEDB
    ' for everything else.
    If IsSqlServer = True Then
      Dim msSql As New dbMsSql(connectString)
      RecIsAdded = msSql.RowIsAdded(strSQL)
    Else
      Dim oleDb As New dbOLEDB(connectString)
      RecIsAdded = oleDb.RowIsAdded(strSQL)
    End If

  End Function

  ''' <summary>
  ''' Builds a literal INSERT from parallel name and value arrays. Each value is formatted by the
  ''' column's type as reported by IsNumericDbField and IsDateTimeDbField. Unless noDefaultValue is
  ''' set, the audit columns MDATUM, BENUTZER and LC are appended. Returns whatever
  ''' DbsExecuteNoneQuery returns, or the _Xml result for XML stores.
  ''' </summary>
  Public Shared Function RecAdd _
    (ByVal strTableName As String, _
    ByVal strFeldName() As String, _
    ByVal strFeldWert() As String, _
    ByVal benutzerLogin As String, _
    ByVal connectString As String, _
    Optional ByVal noDefaultValue As Boolean = False _
     ) As String

    Dim strSQL As String
    Dim strValue As String
    Dim RET As String
    Dim strMonday As String
    Dim idx As Integer
    Dim strFeld As String
    Dim strWert As String

    ' An empty login becomes "Unknown" before either the XML call or the BENUTZER value uses it.
    If benutzerLogin.Length = 0 Then
      benutzerLogin = "Unknown"
    End If

    If IsXml(connectString) Then
      Dim xMl As _Xml = New _Xml(connectString)
      RecAdd = xMl.RecAdd(strTableName, strFeldName, strFeldWert, benutzerLogin)
      Exit Function
    End If

    ' Today's date as 10-character day.month.year text. It is written into MDATUM as a quoted
    ' string, not as a date literal.
    strMonday = Date.Today.ToString("dd.MM.yyyy")

    'SQL-Insert
    strSQL = "INSERT INTO " & strTableName & " ("
    ' Nothing or blank names are skipped. Each kept name leaves a trailing comma, which is either
    ' cut off below or followed by the audit column names.
    For idx = 0 To strFeldName.Length - 1
      strFeld = ""
      If strFeldName(idx) Is Nothing = False Then strFeld = strFeldName(idx).Trim
      If strFeld.Length <> 0 Then
        strSQL &= strFeld & ","
      End If
    Next

    If noDefaultValue = True Then
      strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")"
    Else
      strSQL &= " MDATUM, BENUTZER, LC)"
    End If
    strSQL &= " VALUES ("

    ' This loop uses the same skip test as the column loop, so values stay aligned with the column
    ' list. strFeldWert is read at the same index and must be at least as long as strFeldName
    ' wherever a name is present.
    For idx = 0 To strFeldName.Length - 1
      If strFeldName(idx) Is Nothing = False AndAlso strFeldName(idx).Trim.Length <> 0 Then
        strWert = ""
        If strFeldWert(idx) Is Nothing = False Then strWert = Convert.ToString(strFeldWert(idx))

        ' Numeric text is parsed with the current culture and written with the invariant culture.
        ' For example, "1,5" under a German culture becomes 1.5 in the SQL. Empty text becomes 0.
        If IsNumericDbField(strTableName, strFeldName(idx)) = True Then
          If strWert.Length = 0 Then
            strWert = "0"
          Else
            strWert = Convert.ToDouble(strWert).ToString(System.Globalization.CultureInfo.InvariantCulture)
          End If
          strSQL &= strWert & ","
        ElseIf IsDateTimeDbField(strTableName, strFeldName(idx)) = True Then
          ' Text that is not a date becomes SQL Null instead of raising an error. The second
          ' argument of ConvertDateToODBC is True for every database except SQL Server.
          If IsDate(strWert) = False Then
            strWert = ""
          End If
          If strWert.Length = 0 Then
            strWert = "Null"
          Else
            If IsSqlServer(connectString) Then
              strWert = ConvertDateToODBC(strWert, False)
            Else
              strWert = ConvertDateToODBC(strWert, True)
            End If
          End If
          strSQL &= strWert & ","
        Else
          ' Blank text or "..." is stored as "-". Other text passes through StripHochkomma before
          ' being wrapped in single quotes.
          If strWert.Trim = "" Or strWert.Trim = "..." Then
            strWert = "-"
          Else
            strWert = StripHochkomma(strWert)
          End If
          strSQL &= "'" & strWert & "',"
        End If
      End If
    Next

    If noDefaultValue = True Then
      strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")"
    Else
      ' Audit values are today's date, the login with single quotes doubled, and LC set to 'N'.
      strSQL &= "'" & strMonday & "', '" & benutzerLogin.Replace("'", "''") & "', 'N')"
    End If
    strValue = DbsExecuteNoneQuery(strSQL, connectString)
    Return strValue

  End Function

  Public Shared Function RecAddWithParameter _
    (ByVal strTableName As String, _
    ByVal dataColumn() As DataColumn, _
    ByVal benutzerLogin As String, _
    ByVal connectString As String, _
    Optional ByVal noDefaultValue As Boolean = False _
     ) As String

    Dim strSQL As String
    Dim RET As String
    Dim strMonday As String

    Dim idx As Integer
    Dim IsSqlServer As Boolean = False

    If (Check.IsSqlServer(connectString)) Then
      IsSqlServer = True
    End If

    ' Column names are written without any filtering, so every entry in dataColumn must be a real
    ' column of the table.
    strSQL = "INSERT INTO " & strTableName & " ("
    For idx = 0 To dataColumn.Length - 1
      strSQL &= dataColumn(idx).ColumnName & ","
    Next
    If noDefaultValue = True Then
      strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")"
    Else
      strSQL &= " MDATUM, BENUTZER, LC)"
    End If
    strSQL &= " VALUES ("
    ' One placeholder per column, and the SQL Server placeholder name is taken from the
    ' ColumnName.
    For idx = 0 To dataColumn.Length - 1
      If IsSqlServer = True Then
        strSQL &= "@" & dataColumn(idx).ColumnName & ","
      Else
        strSQL &= "?,"
      End If
    Next
    If noDefaultValue = True Then
      strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")"
    Else
      If IsSqlServer = True Then
        strSQL &= "@MDATUM,@BENUTZER,@LC)"
      Else
        strSQL &= "?,?,?)"
      End If
    End If
    RET = ""

    If benutzerLogin.Length = 0 Then
      benutzerLogin = "Unknown"
    End If

    ' The audit parameters are sized 10, 150 and 1, matching the date text, the login and the
    ' single-letter LC flag.
    strMonday = Date.Today.ToString("dd.MM.yyyy")
    If IsSqlServer = True Then
      ' The command is filled before the connection exists. The connection is attached inside
      ' Using, so it is closed after the statement runs.
      Dim cString As String = RemoveProviderFromConnectString(connectString)
      Dim cmd As New SqlCommand
      Try
        PrepareSqlClientCommand(cmd, dataColumn, True)
        If noDefaultValue = False Then
          cmd.Parameters.Add("@MDATUM", SqlDbType.VarChar, 10).Value = strMonday
          cmd.Parameters.Add("@BENUTZER", SqlDbType.VarChar, 150).Value = benutzerLogin
          cmd.Parameters.Add("@LC", SqlDbType.VarChar, 1).Value = "N"
        End If
        cmd.CommandText = strSQL

        Using cn As New SqlConnection(cString)
          cmd.Connection = cn
          cmd.Connection.Open()
          Dim RecAdded As Integer = cmd.ExecuteNonQuery()
          If RecAdded > 0 Then
            'Prüfen ob die Zeile Added werden konnte
          End If
        End Using
      Catch ex As SqlException
        RET = ex.Message
      End Try
      Return RET
    End If

    ' With OleDb, parameters bind to the ? marks by position, so their names carry no meaning.
    ' What counts is that PrepareOleDbCommand adds the column parameters before the three audit
    ' ones.
    Dim comm As New OleDbCommand

    PrepareOleDbCommand(comm, dataColumn, True)
    If noDefaultValue = False Then
      comm.Parameters.Add("@MDATUM", OleDbType.VarChar, 10).Value = strMonday
      comm.Parameters.Add("@BENUTZER", OleDbType.VarChar, 150).Value = benutzerLogin
      comm.Parameters.Add("@LC", OleDbType.VarChar, 1).Value = "N"
    End If
    comm.CommandText = strSQL

    Try
      ' Unlike the SQL Server branch, the connection string is passed unchanged, Provider
      ' included, as OleDb expects.
      Using cn As New OleDbConnection(connectString)
        comm.Connection = cn
        comm.Connection.Open()
        Dim RecAdded As Integer = comm.ExecuteNonQuery()
        If RecAdded > 0 Then
          'Prüfen ob die Zeile Added werden konnte
        End If
      End Using
    Catch ex As System.Data.OleDb.OleDbException
      RET = ex.Message
    End Try

    Return RET

  End Function
  ''' <summary>
  ''' Builds a literal UPDATE from parallel field and key arrays, with the same per-type formatting
  ''' as RecAdd. For XML stores, the record is deleted by key and then added again with the new
  ''' values. If the delete returns an error text, that text is returned and nothing is added.
  ''' </summary>
  Public Shared Function RecEdit _
      (ByVal strTableName As String, _
       ByVal strFeldName() As String, _
       ByVal strFeldWert() As String, _
       ByVal strKeyName() As String, _
       ByVal strKeyWert() As String, _
       ByVal benutzerLogin As String, _
       ByVal connectString As String, _
       Optional ByVal noDefaultValue As Boolean = False _
    ) As String

    Dim RET As String
    Dim strWhereClause As String
    Dim strSQL As String
    Dim strValue As String
    Dim strMonday As String
    Dim idx As Integer
    Dim strFeld As String
    Dim strWert As String

    If IsXml(connectString) Then
      Dim xMl As _Xml = New _Xml(connectString)
      RecEdit = xMl.RecDel(strTableName, strKeyName, strKeyWert)
      If RecEdit.Length <> 0 Then
        'Fehler
        Return RecEdit
      End If
      RecEdit = xMl.RecAdd(strTableName, strFeldName, strFeldWert, benutzerLogin)
      Exit Function
    End If

    ' The WHERE clause is built from the key arrays before the SET list and is appended at the
    ' end.
    strWhereClause = MakeSqlWhereClauseWithNull(strTableName, strKeyName, strKeyWert)

    If benutzerLogin.Length = 0 Then
      benutzerLogin = "Unknown"
    End If

    strMonday = Date.Today.ToString("dd.MM.yyyy")
    strSQL = "UPDATE " & strTableName & " SET "
    ' Unlike RecAdd, the first blank name ends the loop, so later fields are ignored; Nothing
    ' names are only skipped. Values are trimmed here.
    For idx = 0 To strFeldName.Length - 1
      If strFeldName(idx) Is Nothing = False Then
        strFeld = Convert.ToString(strFeldName(idx)).Trim
        If strFeld.Length = 0 Then
          Exit For
        End If
        strWert = ""
        If strFeldWert(idx) Is Nothing = False Then strWert = Convert.ToString(strFeldWert(idx)).Trim

        If IsNumericDbField(strTableName, strFeld) = True Then
          If strWert.Length = 0 Then
            strWert = "0"
          Else
            strWert = Convert.ToDouble(strWert).ToString(System.Globalization.CultureInfo.InvariantCulture)
          End If
          strSQL &= strFeld & "=" & strWert
        ElseIf IsDateTimeDbField(strTableName, strFeld) = True Then
          If IsDate(strWert) = False Then
            strWert = ""
          End If
          If strWert.Length = 0 Then
            strWert = "Null"
          Else
            If IsSqlServer(connectString) Then
              strWert = ConvertDateToODBC(strWert, False)
            Else
              strWert = ConvertDateToODBC(strWert, True)
            End If
          End If
          strSQL &= strFeld & "=" & strWert
        Else
          If strWert.Trim = "" Or strWert.Trim = "..." Then
            strWert = "-"
          Else
            strWert = StripHochkomma(strWert)
          End If
          strSQL &= strFeld & "='" & strWert & "'"
        End If
        ' For example, fields A=1 and B=x produce "SET A=1,B='x', MDATUM='…', BENUTZER='…', LC='N'
        ' WHERE …". With noDefaultValue, the final comma is cut off instead.
        strSQL &= ","
      End If
    Next
    If noDefaultValue = True Then
      strSQL = strSQL.Substring(0, strSQL.Length - 1)
    Else
      strSQL &= " MDATUM='" & strMonday & "'"
      strSQL &= ", BENUTZER='" & benutzerLogin.Replace("'", "''") & "'"
      strSQL &= ", LC='N'"
    End If
    strSQL &= " WHERE " & strWhereClause
    strValue = DbsExecuteNoneQuery(strSQL, connectString)

    Return strValue

  End Function
  ''' <summary>
  ''' Updates a row with bound parameters. Placeholders for dataColumn come first, then the audit
  ''' fields, then the key placeholders made by MakeSqlWhereClauseWithParameter. Parameters are
  ''' added in that same order, which the positional OleDb branch depends on.
  ''' </summary>
  Public Shared Function RecEditWithParameter _
      (ByVal strTableName As String, _
       ByVal dataColumn() As DataColumn, _
       ByVal keyColumn() As DataColumn, _
       ByVal benutzerLogin As String, _
       ByVal connectString As String, _
        Optional ByVal noDefaultValue As Boolean = False _
   ) As String
    Dim RET As String
    Dim strWhereClause As String
    Dim strSQL As String
    Dim strMonday As String

    Dim idx As Integer
    Dim IsSqlServer As Boolean = False
    If (Check.IsSqlServer(connectString)) Then
      IsSqlServer = True
    End If

    strSQL = "UPDATE " & strTableName & " SET "
    For idx = 0 To dataColumn.Length - 1
      If IsSqlServer = True Then
        strSQL &= dataColumn(idx).ColumnName & "=@" & dataColumn(idx).ColumnName & ","
      Else
        strSQL &= dataColumn(idx).ColumnName & "=?,"
      End If
    Next
    If noDefaultValue = True Then
      strSQL = strSQL.Substring(0, strSQL.Length - 1)
    Else
      If IsSqlServer = True Then
        strSQL &= "MDATUM=@MDATUM,BENUTZER=@BENUTZER,LC=@LC"
      Else
        strSQL &= "MDATUM=?,BENUTZER=?,LC=?"
      End If
    End If

    ' For SQL Server, the key placeholders are named, so a key that is also in dataColumn refers
    ' to the same @ name in both SET and WHERE.
    strSQL &= " WHERE " & MakeSqlWhereClauseWithParameter(keyColumn, IsSqlServer)

    RET = ""
    If benutzerLogin.Length = 0 Then
      benutzerLogin = "Unknown"
    End If

    strMonday = Date.Today.ToString("dd.MM.yyyy")
    If IsSqlServer = True Then
      Dim comm As New SqlCommand
      PrepareSqlClientCommand(comm, dataColumn, False)
      If noDefaultValue = False Then
        comm.Parameters.Add("@MDATUM", SqlDbType.VarChar).Value = strMonday
        comm.Parameters.Add("@BENUTZER", SqlDbType.VarChar).Value = benutzerLogin
        comm.Parameters.Add("@LC", SqlDbType.VarChar).Value = "N"
      End If
      ' A key whose @ name is already present from dataColumn is not added again. The one named
      ' parameter then serves both the SET and the WHERE placeholder.
      For idx = 0 To keyColumn.Length - 1
        Dim dicJa As Boolean = comm.Parameters.Contains("@" & keyColumn(idx).ColumnName)
        If dicJa = False Then
          comm = InsertSqlClientParameter(comm, keyColumn(idx), False)
        End If
      Next
      comm.CommandText = strSQL
      Dim cString As String = RemoveProviderFromConnectString(connectString)
      Try
        Using cn As New SqlConnection(cString)
          comm.Connection = cn
          comm.Connection.Open()
          Dim RecAdded As Integer = comm.ExecuteNonQuery()
          If RecAdded > 0 Then
            'Prüfen ob die Zeile Added werden konnte
          End If
        End Using
      Catch ex As SqlException
        RET = ex.Message
      End Try
      Return RET
    End If

    Dim comm2 As New OleDb.OleDbCommand

    PrepareOleDbCommand(comm2, dataColumn, False)
    If noDefaultValue = False Then
      comm2.Parameters.Add("@MDATUM", OleDbType.VarChar).Value = strMonday
      comm2.Parameters.Add("@BENUTZER", OleDbType.VarChar).Value = benutzerLogin
      comm2.Parameters.Add("@LC", OleDbType.VarChar).Value = "N"
    End If
    ' For OleDb, every key is appended even when it also appears in dataColumn, because each ? in
    ' the WHERE clause needs its own parameter after the audit ones.
    For idx = 0 To keyColumn.Length - 1
      comm2 = InsertOleDbParameter(comm2, keyColumn(idx), False)
    Next

    comm2.CommandText = strSQL

    Try
      Using cn As New OleDbConnection(connectString)
        comm2.Connection = cn
        comm2.Connection.Open()
        Dim RecAdded As Integer = comm2.ExecuteNonQuery()
        If RecAdded > 0 Then
          'Prüfen ob die Zeile Added werden konnte
        End If
      End Using
    Catch ex As OleDb.OleDbException
      RET = ex.Message
    End Try
    Return RET

  End Function
  ''' <summary>
  ''' Deletes rows matching literal key values. For XML stores, the delete is delegated to _Xml.
  ''' </summary>
  Public Shared Function RecDel _
      (ByVal strTableName As String, _
       ByVal strKeyName() As String, _
       ByVal strKeyWert() As String, _
       ByVal connectString As String _
   ) As String

    Dim RET As String
    Dim strWhereClause As String
    Dim strSQL As String
    Dim strValue As String

    If IsXml(connectString) Then
      Dim xMl As _Xml = New _Xml(connectString)
      RecDel = xMl.RecDel(strTableName, strKeyName, strKeyWert)
      Exit Function
    End If

    strWhereClause = MakeSqlWhereClauseWithNull(strTableName, strKeyName, strKeyWert)

    ' The result string comes straight from DbsExecuteNoneQuery.
    strSQL = "DELETE FROM " & strTableName & " WHERE " & strWhereClause
    strValue = DbsExecuteNoneQuery(strSQL, connectString)
    Return strValue

  End Function
  ''' <summary>
  ''' Deletes by key with bound parameters. Only keyColumn is used, both for the WHERE placeholders
  ''' and for the parameter list, so their order matches for positional OleDb binding.
  ''' </summary>
  Public Shared Function RecDelWithParameter _
      (ByVal strTableName As String, _
       ByVal keyColumn() As DataColumn, _
       ByVal connectString As String _
   ) As String
    Dim RET As String
    Dim strWhereClause As String
    Dim strSQL As String

    Dim idx As Integer
    Dim IsSqlServer As Boolean = False
    If (Check.IsSqlServer(connectString)) Then
      IsSqlServer = True
    End If

    strWhereClause = MakeSqlWhereClauseWithParameter(keyColumn, IsSqlServer)

    strSQL = "DELETE FROM " & strTableName & " WHERE " & strWhereClause

    RET = ""
    If IsSqlServer = True Then
      Dim comm As New SqlCommand
      PrepareSqlClientCommand(comm, keyColumn, True)
      comm.CommandText = strSQL
      ' SqlClient gets the connection string without its Provider entry, as in the other SQL
      ' Server branches.
      Dim cString As String = RemoveProviderFromConnectString(connectString)
      Try
        Using cn As New SqlConnection(cString)
          comm.Connection = cn
          comm.Connection.Open()
          Dim RecAdded As Integer = comm.ExecuteNonQuery()
          If RecAdded > 0 Then
            'Prüfen ob die Zeile Added werden konnte
          End If
        End Using
      Catch ex As SqlException
        RET = ex.Message
      End Try
      Return RET
    End If

    Dim comm2 As New OleDb.OleDbCommand
    PrepareOleDbCommand(comm2, keyColumn, True)
    comm2.CommandText = strSQL

    Try
      Using cn As New OleDbConnection(connectString)
        comm2.Connection = cn
        comm2.Connection.Open()
        Dim RecAdded As Integer = comm2.ExecuteNonQuery()
        If RecAdded > 0 Then
          'Prüfen ob die Zeile Added werden konnte
        End If
      End Using
    Catch ex As OleDbException
      RET = ex.Message
    End Try
    Return RET

  End Function
  ''' <summary>
  ''' Deletes rows using MakeSqlWhereClauseWithNull over the key arrays. For XML stores, it returns
  ''' an empty string and deletes nothing.
  ''' </summary>
  Public Shared Function RecDelWithNullValue _
      (ByVal strTableName As String, _
       ByVal strKeyName() As String, _
       ByVal strKeyWert() As String, _
       ByVal connectString As String _
    ) As String

    If IsXml(connectString) Then
      Return ""
    End If

    Dim strValue As String
    Dim strWhereClause, strSQL As String

    strWhereClause = MakeSqlWhereClauseWithNull(strTableName, strKeyName, strKeyWert)
    strSQL = "DELETE FROM " & strTableName & " WHERE " & strWhereClause
    strValue = DbsExecuteNoneQuery(strSQL, connectString)

    Return strValue

  End Function
  ''' <summary>
  ''' Inserts one DataRow using every column of its table as a bound parameter. SqlClient is used
  ''' when pSqlClientConnection is given; otherwise OleDb is used. The caller supplies the
  ''' connection and must have it open, because ExecuteNonQuery is called without opening or closing
  ''' it.
  ''' </summary>
  Public Shared Function SQL_InsertRow _
      (ByVal dr As DataRow, _
       ByVal pTableName As String, _
       ByVal pOleDbConnection As OleDbConnection, _
       ByVal pSqlClientConnection As SqlConnection _
      ) As String

    Dim dt As DataTable = dr.Table
    Dim idx, idt As Integer
    Dim colName, strSQL As String
    Dim Ret As String

    strSQL = "INSERT INTO " & pTableName & " ("
    For idt = 0 To dt.Columns.Count - 1
      colName = dt.Columns(idt).ColumnName
      strSQL &= colName & ","
    Next
    ' Removes the comma after the last column name before the VALUES list is added.
    strSQL = strSQL.Substring(0, strSQL.Length - 1)

    strSQL &= ") Values ("
    ' The parameter style follows which connection is passed: ? marks for OleDb, or @ColumnName
    ' for SqlClient.
    If pSqlClientConnection Is Nothing Then
      For idx = 0 To dt.Columns.Count - 1
        strSQL &= "?,"
      Next
    Else
      For idx = 0 To dt.Columns.Count - 1
        strSQL &= "@" & dt.Columns(idx).ColumnName & ","
      Next
    End If
    strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")"

    Ret = ""
    If pSqlClientConnection Is Nothing Then ' if not specified, should run as OleDbCommand
      Dim sqlInsert As New OleDb.OleDbCommand(strSQL, pOleDbConnection)
      Dim Wert As String

      For idt = 0 To dt.Columns.Count - 1
        ' Parameter names are upper-cased, while the SqlClient placeholders keep the column's own
        ' spelling. Parameters are also added in column order, which is all that positional OleDb
        ' binding uses.
        colName = dt.Columns(idt).ColumnName.ToUpper
        Dim [cType] As OleDbType = MapDataTypeOleDb(dt.Columns(idt).DataType.FullName)
        ' String columns go through IsVar and Trim. Blank text, "..." and "--" are stored as "-",
        ' and other text passes through StripHochkomma.
        If dt.Columns(idt).DataType.FullName = "System.String" Then
          Wert = Check.IsVar(dr(idt)).Trim
          If Wert.Length = 0 Or Wert = "..." Or Wert = "--" Then
            Wert = "-"
          Else
            Wert = gFormat.StripHochkomma(Wert)
          End If
          sqlInsert.Parameters.Add("@" & colName, [cType], dt.Columns(idt).MaxLength).Value = Wert
        Else
          ' Non-string values are bound as they are stored in the row, and the database type comes
          ' from MapDataTypeOleDb.
          sqlInsert.Parameters.Add("@" & colName, [cType]).Value = dr(idt)
        End If
      Next

      Try
        Dim RecAdded As Integer = sqlInsert.ExecuteNonQuery()
        If RecAdded > 0 Then
          'Prüfen ob die Zeile Added werden konnte
        End If
      Catch ex As OleDbException
        Ret = ex.Message
      End Try
    Else
      Dim sqlInsert As New SqlCommand(strSQL, pSqlClientConnection)
      Dim Wert As String
      Dim par As SqlParameter

      For idt = 0 To dt.Columns.Count - 1
        colName = dt.Columns(idt).ColumnName.ToUpper
        Dim [cType] As SqlDbType = MapDataTypeSqlDb(dt.Columns(idt).DataType.FullName)
        If dt.Columns(idt).DataType.FullName = "System.String" Then
          Wert = Check.IsVar(dr(idt)).Trim
          If Wert.Length = 0 Or Wert = "..." Or Wert = "--" Then
            Wert = "-"
          Else
            Wert = gFormat.StripHochkomma(Wert)
          End If
          ' The SqlParameter size is the length of the prepared text. For example, "abc" is bound
          ' with size 3. Non-string parameters get size 0.
          par = New SqlParameter("@" & colName, [cType], Wert.Length)
          par.Value = Wert
        Else
          par = New SqlParameter("@" & colName, [cType], 0)
          par.Value = dr(idt)
        End If
        sqlInsert.Parameters.Add(par)
      Next

      Try
        Dim RecAdded As Integer = sqlInsert.ExecuteNonQuery()
        If RecAdded > 0 Then
          'Prüfen ob die Zeile Added werden konnte
        End If
      Catch ex As SqlException
        ' Only the provider's own exception type is caught and turned into the returned message.
        Ret = ex.Message
      End Try
    End If
    Return Ret
  End Function
End Class
End Namespace
