Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports gecko.[lib].Runtime
Imports System.Collections


Imports System.IO

Namespace Data
Partial Public Class Db


#Region "UPDATE"


    Shared Function SQL_UpdateRow(ByVal dr As DataRow, ByVal pTableName As String, ByVal keyName() As String, ByVal keyValue() As String, ByVal pOleDbConnection As OleDbConnection, ByVal pSqlClientConnection As SqlConnection) As String

        Dim dt As DataTable = dr.Table
        Dim i As Integer
        Dim n As Integer
        Dim strError As String = ""
        Dim strColName As String
        Dim strTmp As String = "UPDATE " & pTableName & " SET "
        Dim cmd As OleDbCommand
        Dim col As OleDbParameter
        Dim sqlCmd As SqlCommand
        Dim sqlCol As SqlParameter

        For i = 0 To dt.Columns.Count - 1
            strColName = dt.Columns(i).ColumnName
            If pSqlClientConnection Is Nothing Then
                strTmp &= strColName & "=?" & ","
            Else
                strTmp &= strColName & " = @" & strColName & ","
            End If
        Next
        ' Drops the comma left after the last column assignment.
        strTmp = strTmp.Substring(0, strTmp.Length - 1)  '-- last comma remove
        strTmp &= " WHERE "

        For n = 0 To keyName.Length - 1
            If pSqlClientConnection Is Nothing Then
                strTmp &= keyName(n) & "=?"
            Else
                strTmp &= keyName(n) & " = @__KEY" & n.ToString
            End If
            strTmp &= " AND "
        Next
        ' Cuts the trailing " AND " (five characters), so two keys K1, K2 end as "K1=? AND K2=?".
        strTmp = strTmp.Substring(0, strTmp.Length - 5) ' AND-Klausel ausschneiden

        If pSqlClientConnection Is Nothing Then
            cmd = New OleDbCommand(strTmp, pOleDbConnection)
            ' OleDb binds parameters by position, not by name, so values are added in column order
            ' and then key order, exactly matching the "?" sequence built above; the "@" names
            ' only label them.
            For i = 0 To dt.Columns.Count - 1
                Dim ColName As String = dt.Columns(i).ColumnName.ToUpper
                Dim colType As OleDbType = MapDataTypeOleDb(dt.Columns(i).DataType.FullName)
                If dt.Columns(i).DataType.FullName = "System.String" Then
                    ' Strings are trimmed; an empty value, "..." or "--" is stored as "-", and any
                    ' other value goes through gFormat.StripHochkomma. The parameter size is the
                    ' length of the final text, so "  abc " gives "abc" with size 3.
                    Dim strWert As String = Check.IsVar(dr(i)).Trim
                    If strWert.Length = 0 Or strWert = "..." Or strWert = "--" Then strWert = "-" Else strWert = gFormat.StripHochkomma(strWert)

                    col = cmd.Parameters.Add(("@" & ColName), colType, strWert.Length)
                    col.Value = strWert
                Else
                    col = cmd.Parameters.Add(("@" & ColName), colType)
                    col.Value = dr(i)
                End If
            Next
            For n = 0 To keyName.Length - 1
                ' keyValue is paired with keyName by index and must have at least as many entries;
                ' a Nothing key value is sent as an empty string.
                cmd.Parameters.AddWithValue("@__KEY" & n.ToString, If(keyValue(n), ""))
            Next
            Try
                ' The affected-row count is not checked, so an update that matches no row still
                ' returns an empty string.
                n = cmd.ExecuteNonQuery
                If n > 0 Then
                End If

            Catch ex As OleDbException
                ' Only OleDbException is turned into a return message; any other exception reaches
                ' the caller.
                strError = ex.Message
            End Try

        Else
            '---- SqlClient
            sqlCmd = New SqlCommand(strTmp, pSqlClientConnection)



            For i = 0 To dt.Columns.Count - 1
                Dim ColName As String = dt.Columns(i).ColumnName.ToUpper
                Dim vDotNetType As String = dt.Columns(i).DataType.FullName
                Dim sqlColType As System.Data.SqlDbType
                ' Byte-array columns are always sent as SqlDbType.Image; every other type goes
                ' through MapDataTypeSqlDb.
                If vDotNetType = "System.Byte[]" Then
                    sqlColType = SqlDbType.Image
                Else
                    sqlColType = MapDataTypeSqlDb(dt.Columns(i).DataType.FullName)
                End If

                If dt.Columns(i).DataType.FullName = "System.String" Then
                    Dim strWert As String = Check.IsVar(dr(i)).Trim
                    If strWert.Length = 0 Or strWert = "..." Or strWert = "--" Then strWert = "-" Else strWert = gFormat.StripHochkomma(strWert)

                    ' String parameters take their size from the column's MaxLength, which
                    ' DataColumn leaves at -1 when no limit was set.
                    sqlCol = New SqlParameter(("@" & ColName), sqlColType, dt.Columns(i).MaxLength)
                    sqlCol.Value = strWert
                Else
                    sqlCol = New SqlParameter(("@" & ColName), sqlColType)
                    sqlCol.Value = dr(i)
                End If

                sqlCmd.Parameters.Add(sqlCol)
            Next
            For n = 0 To keyName.Length - 1
                ' Key values are named @__KEY0, @__KEY1 and so on, matching the WHERE clause built
                ' above.
                sqlCmd.Parameters.AddWithValue("@__KEY" & n.ToString, If(keyValue(n), ""))
            Next

            Try
                n = sqlCmd.ExecuteNonQuery
                If n > 0 Then
                End If

            Catch ex As SqlException
                strError = ex.Message
            End Try

        End If
        Return strError

    End Function

    ''' <summary>
    ''' Despite its name, removes every column of the row's table whose name is not in
    ''' colNamesToKeep, compared case-insensitively. For columns ID, NAME and TMP with keep list
    ''' {"name", "id"}, only TMP is removed. The change applies to the whole table and therefore to
    ''' all of its rows, and the same row object is returned.
    ''' </summary>
    Shared Function DeleteTableColumns(ByVal dr As DataRow, ByVal colNamesToKeep() As String) As DataRow

        ' A missing row or a row without a table is returned unchanged.
        If dr Is Nothing Then Return dr
        Dim dt As DataTable = dr.Table
        If dt Is Nothing Then Return dr
        Dim alColNames As New ArrayList
        Dim fKeep As Boolean
        Dim colName As String

        '---- Sammle Spaltennamen, die zu löschen sind 
        For i = 0 To dt.Columns.Count - 1
            colName = dt.Columns(i).ColumnName
            ' fKeep ends up True when the column is not in the keep list, which marks it for
            ' removal.
            fKeep = True
            For n = 0 To colNamesToKeep.Length - 1
                If colName.ToUpper = colNamesToKeep(n).ToUpper Then
                    fKeep = False
                    Exit For
                End If
            Next
            If fKeep Then alColNames.Add(colName)
        Next
        '---- Lösche Spalten
        Dim columnName As String

        ' Names are collected first and removed afterwards, because removing columns while looping
        ' over them by index would shift the remaining indexes.
        For n = 0 To alColNames.Count - 1
            columnName = alColNames.Item(n).ToString
            If Not columnName.Length = 0 Then
                dt.Columns.Remove(columnName)
            End If
        Next

        '---- Accept changes
        dt.AcceptChanges()

        ' AcceptChanges runs on the whole table, so it also commits any pending row edits, not
        ' only the schema change.
        Return dr
    End Function

#End Region



#Region "GetData"

    ''' <summary>
    ''' Picks the provider from the connection string. The order of checks decides overlaps: SQL
    ''' Server is tested first, then Oracle, ODBC and XML. Any other non-empty string counts as
    ''' OleDB, and an empty string gives Missing.
    ''' </summary>
    Private Shared Function GetConnectionType(ByVal connectString As String) As ConnectionType

        If Not connectString.Length = 0 Then
            If Check.IsSqlServer(connectString) Then
                Return ConnectionType.SqlServer
            End If
            If Check.IsOracle(connectString) Then
                Return ConnectionType.Oracle
            End If
            If Check.IsODBC(connectString) Then
                Return ConnectionType.ODBC
            End If
            If Check.IsXml(connectString) Then
                Return ConnectionType.XML
            End If
            Return ConnectionType.OleDB
        End If

        Return ConnectionType.Missing
    End Function


    ''' <summary>
    ''' Runs a query and returns its result as a DataTable, or Nothing when an argument is empty or
    ''' no provider can be found. An explicit connectionType skips detection. XML sources return the
    ''' first table of the DataSet from _Xml. Oracle always returns Nothing, and anything not
    ''' matched falls through to dbOLEDB.
    ''' </summary>
    Shared Function GetDataTable(ByVal sqlCommand As String, ByVal connectString As String, Optional ByVal connectionType As ConnectionType = ConnectionType.Missing) As DataTable

        If connectString.Length = 0 Or sqlCommand.Length = 0 Then Return Nothing
        If connectionType = ConnectionType.Missing Then
            connectionType = GetConnectionType(connectString)
            If connectionType = ConnectionType.Missing Then Return Nothing
        End If

        Dim dt As DataTable = Nothing

        If connectionType = ConnectionType.XML Then
            Dim myXml As New _Xml(connectString)
            Dim dsResult As DataSet = myXml.GetDataSet(sqlCommand)
            If Not dsResult Is Nothing Then
                ' An XML result with no tables leaves dt as Nothing.
                If dsResult.Tables.Count = 0 Then
                Else
                    dt = dsResult.Tables.Item(0)
                End If
            End If

        ElseIf connectionType = ConnectionType.SqlServer Then
            Dim db As New dbMsSql(connectString)

            dt = db.GetDataTable(sqlCommand, Nothing)

        ElseIf connectionType = ConnectionType.Oracle Then
            Return Nothing

        ElseIf connectionType = ConnectionType.ODBC Then
            Dim db As New dbODBC(connectString)
            dt = db.GetDataTable(sqlCommand)

        Else
            Dim db As New dbOLEDB(connectString)

            dt = db.GetDataTable(sqlCommand, Nothing)
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Returns only the first row of the result, still attached to its DataTable, or Nothing when
    ''' there is no result or no rows.
    ''' </summary>
    Shared Function GetDataRow(ByVal SqlSelectCommand As String, ByVal connectString As String, Optional ByVal connectionType As ConnectionType = ConnectionType.Missing) As DataRow

        Dim dt As DataTable = GetDataTable(SqlSelectCommand, connectString, connectionType)

        If Not dt Is Nothing Then
            If dt.Rows.Count <> 0 Then
                Return dt.Rows.Item(0)
            End If
        End If

        Return Nothing
    End Function

    Shared Function GetDataTableWithParameter(ByVal sqlCommand As String, ByVal keyColumn() As DataColumn, ByVal connectString As String, Optional ByVal InRangeKeyColumnName As String = "", Optional ByVal InRangeKeyValues() As String = Nothing,
    Optional ByVal connectionType As ConnectionType = ConnectionType.Missing) As DataTable

        Dim ConnString As String = connectString
        sqlCommand = HasSqlInjection(sqlCommand)
        If sqlCommand.Length = 0 Or ConnString.Length = 0 Then Return Nothing
        If connectionType = ConnectionType.Missing Then
            connectionType = GetConnectionType(connectString)
            If connectionType = ConnectionType.Missing Then Return Nothing
        End If

        ' Both an in-range column name and a values array are needed for this branch; an empty
        ' array enters it with no extra parameters.
        If Not InRangeKeyColumnName.Length = 0 And Not InRangeKeyValues Is Nothing Then
            Dim InRangeParamNames(InRangeKeyValues.Length - 1) As String
            For i As Integer = 0 To InRangeKeyValues.Length - 1
                InRangeParamNames(i) = String.Format("@" & InRangeKeyColumnName & "{0}", i)
            Next

            ' The reader helper only supports SqlClient and OleDb, so any other type is replaced:
            ' SqlServer if the string looks like SQL Server, otherwise OleDB.
            If connectionType = ConnectionType.SqlServer Or connectionType = ConnectionType.OleDB Then '-- Okay, leave connection-type as it is
            Else
                '---- Connection-Type muss SqlClient or oleDb sein, sonst besteht keine Möglichkeit Daten zu holen, überschreibe connectionType
                If Check.IsSqlServer(connectString) Then
                    connectionType = ConnectionType.SqlServer
                Else
                    connectionType = ConnectionType.OleDB
                End If
            End If

            Dim dr As IDataReader = GetDataReaderWithInRangeValues(sqlCommand, keyColumn, InRangeParamNames, InRangeKeyValues, connectString, connectionType)
            If dr IsNot Nothing Then
                Dim dt As New DataTable
                ' Load consumes the whole reader. Closing it also closes its connection, because
                ' the reader was opened with CommandBehavior.CloseConnection.
                dt.Load(dr)
                dr.Close()
                Return dt
            Else
                Return Nothing
            End If
        Else
            ' Without in-range values, only SqlServer uses dbMsSql; ODBC, XML and Oracle types all
            ' go to dbOLEDB here.
            If connectionType = ConnectionType.SqlServer Then
                Dim db As New dbMsSql(connectString)
                Dim dt As DataTable = db.GetDataTable(sqlCommand, keyColumn)
                Return dt
            Else
                Dim db As New dbOLEDB(connectString)
                Dim dt As DataTable = db.GetDataTable(sqlCommand, keyColumn)
                Return dt
            End If
        End If

    End Function

    ''' <summary>
    ''' Uses the same provider dispatch as GetDataTable but hands back an open reader that the
    ''' caller must close. XML has no branch of its own and falls through to dbOLEDB.
    ''' </summary>
    Private Shared Function GetDataReader_OLD(ByVal sqlCommand As String, ByVal connectString As String, Optional ByVal connectionType As ConnectionType = ConnectionType.Missing) As IDataReader

        Dim ConnString As String = connectString
        If ConnString.Length = 0 Or sqlCommand.Length = 0 Then Return Nothing
        If connectionType = ConnectionType.Missing Then
            connectionType = GetConnectionType(ConnString)
            If connectionType = ConnectionType.Missing Then Return Nothing
        End If

        If connectionType = ConnectionType.SqlServer Then
            Dim db As New dbMsSql(connectString)
            Dim io As IDataReader = db.GetDataReader(sqlCommand, Nothing)
            Return io

        ElseIf connectionType = ConnectionType.Oracle Then
            Return Nothing

        ElseIf connectionType = ConnectionType.ODBC Then
            Dim db As New dbODBC(connectString)
            Dim io As IDataReader = db.GetDataReader(sqlCommand)
            Return io

        Else
            Dim db As New dbOLEDB(connectString)
            Dim io As IDataReader = db.GetDataReader(sqlCommand, Nothing)
            Return io
        End If


    End Function

    ''' <summary>
    ''' Works like GetDataTableWithParameter but returns the open reader, which the caller must
    ''' close. A Missing connectionType is not resolved here. The in-range branch re-derives the
    ''' type from the string, and the other branch chooses dbMsSql or dbOLEDB from Check.IsSqlServer
    ''' alone, ignoring connectionType.
    ''' </summary>
    Private Shared Function GetDataReaderWithParameter(ByVal sqlCommand As String, ByVal keyColumn() As DataColumn, ByVal connectString As String, Optional ByVal InRangeKeyColumnName As String = "", Optional ByVal InRangeKeyValues() As String = Nothing,
    Optional ByVal connectionType As ConnectionType = ConnectionType.Missing) As IDataReader

        Dim ConnString As String = connectString
        sqlCommand = HasSqlInjection(sqlCommand)
        If sqlCommand.Length = 0 Or ConnString.Length = 0 Then Return Nothing

        If Not InRangeKeyColumnName.Length = 0 And Not InRangeKeyValues Is Nothing Then
            Dim InRangeParamNames(InRangeKeyValues.Length - 1) As String
            For i As Integer = 0 To InRangeKeyValues.Length - 1
                InRangeParamNames(i) = String.Format("@" & InRangeKeyColumnName & "{0}", i)
            Next

            If connectionType = ConnectionType.SqlServer Or connectionType = ConnectionType.OleDB Then '-- Okay, leave connection-type as it is
            Else
                '---- Connection-Type muss SqlClient or oleDb sein, sonst besteht keine Möglichkeit Daten zu holen, überschreibe connectionType
                If Check.IsSqlServer(connectString) Then
                    connectionType = ConnectionType.SqlServer
                Else
                    connectionType = ConnectionType.OleDB
                End If
            End If

            Dim dr As IDataReader = GetDataReaderWithInRangeValues(sqlCommand, keyColumn, InRangeParamNames, InRangeKeyValues, connectString, connectionType)
            Return dr
        Else
            If Check.IsSqlServer(connectString) Then
                Dim db As New dbMsSql(connectString)
                Dim io As IDataReader = db.GetDataReader(sqlCommand, keyColumn)
                Return io

            Else
                Dim db As New dbOLEDB(connectString)
                Dim io As IDataReader = db.GetDataReader(sqlCommand, keyColumn)
                Return io
            End If
        End If


    End Function

    ''' <summary>
    ''' Opens a connection and returns a reader for a command that carries the key-column parameters
    ''' plus the in-range values. params and InRangeKeyValues are paired by index, so
    ''' InRangeKeyValues must be at least as long. On failure the error is logged and Nothing is
    ''' returned.
    ''' </summary>
    Private Shared Function GetDataReaderWithInRangeValues(ByVal sqlCommand As String, ByVal keyColumn() As DataColumn, ByVal params() As String, ByVal InRangeKeyValues() As String,
    ByVal connectString As String, ByVal connectionType As ConnectionType) As IDataReader
        If connectionType = ConnectionType.SqlServer Then
            ' SqlConnection rejects a Provider keyword, so it is removed from the connection
            ' string before connecting.
            connectString = RemoveProviderFromConnectString(connectString)
            Dim dr As IDataReader

            ' The connection is not wrapped in Using, because the reader must outlive this method;
            ' CloseConnection ties its lifetime to the reader. The Using block disposes only the
            ' command.
            Dim conn As SqlConnection = New SqlConnection(connectString)
            conn.StatisticsEnabled = False
            Using cmd As New SqlCommand(sqlCommand, conn)
                dr = Nothing
                '---- Add Params
                PrepareSqlClientCommand(cmd, keyColumn, False)
                For i As Integer = 0 To params.Length - 1
                    cmd.Parameters.AddWithValue(params(i), InRangeKeyValues(i))
                Next
                Try
                    conn.Open()

                    dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Catch ex As Exception
                    WriteErrLogNew("SQLCLIENT", ex.Message.ToString, sqlCommand, "", "", "")
                    If dr IsNot Nothing Then dr.Dispose()
                    dr = Nothing
                    conn.Dispose()
                End Try
            End Using
            Return dr
        Else
            Dim dr As IDataReader = Nothing
            Dim conn As OleDbConnection = New OleDbConnection(connectString)
            ' The OleDb path passes the connection string unchanged. Because OleDb binds by
            ' position, the key-column placeholders must come before the in-range placeholders in
            ' the command text.
            Using cmd As New OleDbCommand(sqlCommand, conn)
                '----
                PrepareOleDbCommand(cmd, keyColumn, False)
                For i As Integer = 0 To params.Length - 1
                    cmd.Parameters.AddWithValue(params(i), InRangeKeyValues(i))
                Next
                Try
                    conn.Open()
                    dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Catch ex As OleDbException
                    WriteErrLogNew("OLEDB", ex.Message.ToString, sqlCommand, "", "", "")
                    If dr IsNot Nothing Then dr.Dispose()
                    dr = Nothing
                    conn.Dispose()
                End Try
            End Using

            Return dr
        End If
    End Function

    ''' <summary>
    ''' Returns the first column of every result row as a list of values converted by Check.IsVar.
    ''' XML sources are read through GetDataTable, and databases through GetDataArray. Returns
    ''' Nothing when the XML query yields no table.
    ''' </summary>
    Shared Function LoadDataArray(ByVal vSqlCommand As String, ByVal vConnectString As String) As System.Collections.ArrayList
        Dim alData As ArrayList = Nothing

        If Check.IsXml(vConnectString) Then
            '---- XML-File
            '     Load ddl-value from xml-file
            Dim vDt As DataTable = Db.GetDataTable(vSqlCommand, vConnectString)
            If vDt IsNot Nothing Then
                alData = New ArrayList
                For Each vDr As DataRow In vDt.Rows
                    alData.Add(Check.IsVar(vDr.Item(0)))
                Next vDr
            End If
        Else
            '---- Database --- use Sqlcommand like "select wert from domaenenwerte where domaene" & "='" & aDomaene(i) & "'"
            alData = Db.GetDataArray(vSqlCommand, vConnectString)
        End If

        Return alData

    End Function

    ''' <summary>
    ''' Builds "SELECT colName FROM table WHERE ..." from key names and values, then hands it to the
    ''' other overload. strKeyWert is paired with strKeyName by index and must be at least as long.
    ''' </summary>
    Shared Function LoadDataArrayWithParameter(ByVal strTableName As String, ByVal colName As String, ByVal strKeyName() As String, ByVal strKeyWert() As String, ByVal connectString As String) As ArrayList

        Dim strSqlCommand As String = ""



        If Check.IsXml(connectString) Then
            '---- XML-File
            '     Load ddl-value from xml-file
            Dim strWhereKlausel As String
            ' For XML the values are written into the WHERE text by MakeSqlWhereClauseWithNull, so
            ' no key columns are passed on.
            strWhereKlausel = Db.MakeSqlWhereClauseWithNull(strTableName, strKeyName, strKeyWert)

            strSqlCommand = "SELECT " & colName & " FROM " & strTableName & " WHERE " & strWhereKlausel

            Dim al As ArrayList = Db.LoadDataArrayWithParameter(strSqlCommand, Nothing, connectString)
            Return al

        Else
            Dim fOleDb As Boolean = False
            If Check.IsSqlServer(connectString) Then
                ' fOleDb becomes True exactly when the string is recognised as SQL Server, and is
                ' passed as-is to MakeSqlWhereClauseWithParameter.
                fOleDb = True
            End If
            Dim strWhereKlausel As String = Db.MakeSqlWhereClauseWithParameter(strKeyName, fOleDb)

            strSqlCommand = "SELECT " & colName & " FROM " & strTableName & " WHERE " & strWhereKlausel

            '---- Database --- use Sqlcommand like "select wert from domaenenwerte where domaene" & "='" & aDomaene(i) & "'"

            Dim dc(strKeyName.Length - 1) As DataColumn
            For i = 0 To strKeyName.Length - 1
                ' Each key gets a DataColumn from DataMapping.GetColumn, carrying the table, key
                ' name and value. The other overload turns these into command parameters.
                dc(i) = DataMapping.GetColumn(strTableName, strKeyName(i), strKeyWert(i))
            Next
            Dim al As ArrayList = Db.LoadDataArrayWithParameter(strSqlCommand, dc, connectString)
            Return al
        End If
    End Function

    ''' <summary>
    ''' Runs a parameterised query and collects the first column of each row through Check.IsVar.
    ''' XML sources ignore keyColumn and use GetDataTable. A query with no rows gives an empty list,
    ''' while a provider error is logged and gives Nothing, so callers can tell the two apart.
    ''' </summary>
    Shared Function LoadDataArrayWithParameter(ByVal sqlCommand As String, ByVal keyColumn() As DataColumn, ByVal connectString As String) As ArrayList

        Dim alData As ArrayList = Nothing

        If Check.IsXml(connectString) Then
            '---- XML-File
            '     Load ddl-value from xml-file
            Dim vDt As DataTable = Db.GetDataTable(sqlCommand, connectString)
            If vDt IsNot Nothing Then
                alData = New ArrayList
                For Each vDr As DataRow In vDt.Rows
                    alData.Add(Check.IsVar(vDr.Item(0)))
                Next vDr
            End If
        Else
            '---- Database --- use Sqlcommand like "select wert from domaenenwerte where domaene" & "='" & aDomaene(i) & "'"
            Dim fOleDb As Boolean = False
            If Check.IsSqlServer(connectString) Then
                fOleDb = True
            End If
            Dim vError As String = ""

            ' Here too fOleDb is True for SQL Server, so this branch is the SqlClient one.
            If fOleDb Then
                Dim strSqlConnectString As String
                Dim myDataReader As System.Data.SqlClient.SqlDataReader
                '---- SqlClient
                strSqlConnectString = Db.RemoveProviderFromConnectString(connectString)
                ' Both Using blocks close the connection and command on exit, including after a
                ' caught SqlException.
                Using mySqlConnection As New SqlClient.SqlConnection(strSqlConnectString) ' connection

                    mySqlConnection.StatisticsEnabled = False
                    Using myCommand As New SqlClient.SqlCommand(sqlCommand, mySqlConnection) ' command

                        '----
                        PrepareSqlClientCommand(myCommand, keyColumn, True)
                        Try
                            mySqlConnection.Open()
                            myDataReader = myCommand.ExecuteReader(CommandBehavior.Default)
                            If Not myDataReader Is Nothing Then
                                alData = New ArrayList
                                While myDataReader.Read()
                                    alData.Add(Check.IsVar(myDataReader.Item(0)))
                                End While
                                myDataReader.Close()
                            End If
                        Catch ex As SqlException
                            vError = ex.Message
                            WriteErrLogNew("SQLCLIENT", vError, sqlCommand, "", "", "")
                            alData = Nothing
                        End Try
                    End Using
                End Using

            Else
                Dim myDataReader As OleDb.OleDbDataReader
                '---- OleDb
                Using myOleDbConnection As New OleDbConnection(connectString)
                    Using myCommand As New OleDbCommand(sqlCommand, myOleDbConnection)
                        '----
                        PrepareOleDbCommand(myCommand, keyColumn, True)

                        Try
                            myOleDbConnection.Open()
                            myDataReader = myCommand.ExecuteReader(CommandBehavior.Default)
                            If Not myDataReader Is Nothing Then
                                alData = New ArrayList
                                While myDataReader.Read()
                                    alData.Add(Check.IsVar(myDataReader.Item(0)))
                                End While
                                myDataReader.Close()
                            End If
                        Catch ex As OleDbException
                            vError = ex.Message
                            WriteErrLogNew("OLEDB", vError, sqlCommand, "", "", "")
                            alData = Nothing
                        End Try
                    End Using
                End Using
            End If

        End If

        Return alData

    End Function

    ''' <summary>
    ''' Returns Nothing for empty input, an undetectable provider or Oracle. XML has no branch here
    ''' and would go to dbOLEDB, but LoadDataArray handles XML before calling this.
    ''' </summary>
    Private Shared Function GetDataArray(ByVal sqlCommand As String, ByVal connectString As String, Optional ByVal connectionType As ConnectionType = ConnectionType.Missing) As System.Collections.ArrayList

        Dim ConnString As String = connectString
        If ConnString.Length = 0 Or sqlCommand.Length = 0 Then Return Nothing
        If connectionType = ConnectionType.Missing Then
            connectionType = GetConnectionType(ConnString)
            If connectionType = ConnectionType.Missing Then Return Nothing
        End If

        If connectionType = ConnectionType.SqlServer Then
            Dim db As New dbMsSql(connectString)

            Dim al As ArrayList = db.GetDataArray(sqlCommand)
            Return al

        ElseIf connectionType = ConnectionType.Oracle Then
            Return Nothing

        ElseIf connectionType = ConnectionType.ODBC Then
            Dim db As New dbODBC(connectString)

            Dim al As ArrayList = db.GetDataArray(sqlCommand)
            Return al

        Else
            Dim db As New dbOLEDB(connectString)

            Dim al As ArrayList = db.GetDataArray(sqlCommand)
            Return al
        End If
    End Function

    ''' <summary>
    ''' Reads pairs of values into myItems objects. columnNameToRetrieve needs at least two names:
    ''' the first fills the first constructor argument, the second the second, and the third is
    ''' always empty. An empty connection string or a failed reader gives an empty list, never
    ''' Nothing.
    ''' </summary>
    Shared Function GetDataToMyItems(ByVal sqlSelectCommand As String, ByVal keyColumn() As DataColumn, ByVal columnNameToRetrieve() As String, ByVal connectString As String) As ArrayList

        Dim alData As New ArrayList
        If connectString.Length = 0 Then
            Return alData
        End If

        Dim dr As IDataReader = Db.GetDataReaderWithParameter(sqlSelectCommand, keyColumn, connectString, "", Nothing, Db.ConnectionType.Missing)
        If dr IsNot Nothing Then
            Dim vslotName, vcolValue As String

            vslotName = columnNameToRetrieve(0)
            vcolValue = columnNameToRetrieve(1)

            While dr.Read
                alData.Add(New myItems(Check.IsVar(dr.Item(vslotName)), Check.IsVar(dr.Item(vcolValue)), ""))
            End While
            ' The reader was opened with CloseConnection, so closing it here also releases the
            ' connection.
            dr.Close()
        End If


        Return alData

    End Function
#End Region


#Region "Nicht nach Rückgabewert"

    ''' <summary>
    ''' Executes a command without results and returns an empty string on success. Otherwise it
    ''' returns a German message for a missing connection string, a command rejected by
    ''' HasSqlInjection, or Oracle, or else the provider's error message. db.Execute reports failure
    ''' by returning the exception rather than throwing it.
    ''' </summary>
    Shared Function DbsExecuteX(ByVal sqlCommand As String, ByVal connectString As String) As String
        Dim strError As Exception

        If connectString.Length = 0 Then Return "Connection-String nicht definiert. Verbindung zu Datenbank kann nicht hergestellt werden."
        sqlCommand = HasSqlInjection(sqlCommand)
        If sqlCommand.Length = 0 Then Return "SQL Command enthält gefährlichen Code. Aktion abgebrochen."
        If Check.IsSqlServer(connectString) Then
            Dim db As New dbMsSql(connectString)
            strError = db.Execute(sqlCommand)

        ElseIf Check.IsOracle(connectString) Then
            Return "Methode wird nicht unterstützt."

        Else
            Dim db As New dbOLEDB(connectString)
            strError = db.Execute(sqlCommand)
        End If

        If Not strError Is Nothing Then
            ' The error is logged with an empty source before its message is returned.
            WriteErrLogNew("", strError.Message.ToString, sqlCommand, "", "", "")
            Return strError.Message.ToString
        End If

        Return String.Empty

    End Function

#End Region


#Region "WithReturn"
    ''' <summary>
    ''' Same flow as DbsExecuteX; the only difference is that the log entry records the exception's
    ''' Source.
    ''' </summary>
    Shared Function DbsExecuteNoneQuery(ByVal sqlCommand As String, ByVal connectString As String) As String
        Dim strError As Exception
        If connectString.Length = 0 Then Return "Connection-String nicht definiert. Verbindung zu Datenbank kann nicht hergestellt werden."
        sqlCommand = HasSqlInjection(sqlCommand)
        If sqlCommand.Length = 0 Then Return "SQL Command enthält gefährlichen Code. Aktion abgebrochen."
        If Check.IsSqlServer(connectString) Then 'SqlServer
            Dim db As New dbMsSql(connectString)
            strError = db.Execute(sqlCommand)

        ElseIf Check.IsOracle(connectString) Then
            Return "Methode wird nicht unterstützt."

        Else
            Dim db As New dbOLEDB(connectString)
            strError = db.Execute(sqlCommand)

        End If
        If Not strError Is Nothing Then
            WriteErrLogNew(strError.Source.ToString, strError.Message.ToString, sqlCommand, "", "", "")
            Return strError.Message.ToString
        End If

        Return String.Empty


    End Function

#End Region

#Region "Check"

    ''' <summary>
    ''' Reports whether a table exists, matching names case-insensitively on the OleDb path. Nothing
    ''' inputs are treated as empty and give False. XML asks _Xml, and SQL Server and Oracle use
    ''' DbTableExists. Other providers scan a schema table, which callers checking many tables can
    ''' pass in pTableSchema so it is loaded only once.
    ''' </summary>
    Shared Function TableExists(ByVal strTableName As String, ByVal connectString As String, Optional ByVal pTableSchema As DataTable = Nothing) As Boolean
        '---- for current schema
        Dim fTableExists As Boolean = False
        If connectString Is Nothing Then connectString = ""
        Dim ConnString As String = connectString
        If ConnString.Length = 0 Then Return fTableExists

        If strTableName Is Nothing Then strTableName = ""
        If strTableName.Length = 0 Then Return fTableExists

        If Check.IsXml(connectString) Then
            Dim myXml As New _Xml(connectString)
            fTableExists = myXml.TableExists(strTableName)

        ElseIf Check.IsSqlServer(connectString) Then
            fTableExists = DbTableExists(strTableName, connectString)

        ElseIf Check.IsOracle(connectString) Then
            fTableExists = DbTableExists(strTableName, connectString)

        Else
            '---- Oledb and other
            Dim dtTableSchema As DataTable = pTableSchema
            If dtTableSchema Is Nothing Then
                '---- Load Schema 
                Dim schemaResult As gecko.Lib.Data.DbSchema.Result = gecko.Lib.Data.DbSchema.GetTables(connectString, True)
                ' A loaded schema is used only if it reports no error and has a table; otherwise
                ' the result stays False.
                If schemaResult.ErrorMessage.Length = 0 And Not schemaResult.Tabelle Is Nothing Then
                    dtTableSchema = schemaResult.Tabelle

                End If
            End If

            If Not dtTableSchema Is Nothing Then
                For Each dr As DataRow In dtTableSchema.Rows
                    ' The table name is read from the column named by cSchemaColNameTableName in
                    ' each schema row.
                    Dim tableName As String = Check.IsVar(dr.Item(cSchemaColNameTableName))
                    If tableName.ToUpper = strTableName.ToUpper Then
                        fTableExists = True
                    End If
                Next
            End If

        End If

        Return fTableExists
    End Function

#End Region


End Class
End Namespace
