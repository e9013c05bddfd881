Imports System.IO
Imports gecko.lib.Runtime
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Data
Partial Public Class Db

    ''' <summary>
    ''' Name of the column that lists table names in schema tables such as those returned by
    ''' OleDbConnection.GetOleDbSchemaTable or DbConnection.GetSchema("Tables"), so callers can read
    ''' table names out of schema rows.
    ''' </summary>
    Public Const cSchemaColNameTableName As String = "TABLE_NAME"



    ''' <summary>
    ''' Turns a user pattern with * wildcards into a Like suffix that the caller appends after a
    ''' column name. A * at either end becomes %, and a pattern without * is searched as "contains".
    ''' Examples: "*abc" gives " Like '%abc'", "abc*" gives " Like 'abc%'", and both "*abc*" and
    ''' "abc" give " Like '%abc%'". Only a leading or trailing * is converted; a * inside the text
    ''' stays literal.
    ''' </summary>
    Public Shared Function CreateSearchLike(ByVal valueToSearchFor As String) As String
        Dim value As String = ""

        ' Empty input or a lone * yields an empty string, meaning no filter. Or evaluates both
        ' sides, so Nothing input throws here.
        If valueToSearchFor.Length = 0 Or valueToSearchFor = "*" Then Return value

        ' Quotes are doubled before the wildcard handling so the text can sit inside the
        ' single-quoted literal built below.
        valueToSearchFor = valueToSearchFor.Replace("'", "''")

        ' When both ends are starred, the first and then the last character are stripped, so "**"
        ' reduces to an empty core and gives " Like '%%'".
        If valueToSearchFor.StartsWith("*") And valueToSearchFor.EndsWith("*") Then
            valueToSearchFor = valueToSearchFor.Substring(1)
            valueToSearchFor = valueToSearchFor.Substring(0, valueToSearchFor.Length - 1)
            value = " Like '%" & valueToSearchFor & "%'"
        ElseIf valueToSearchFor.StartsWith("*") Then
            value = " Like '%" & valueToSearchFor.Substring(1) & "'"
        ElseIf valueToSearchFor.EndsWith("*") Then
            valueToSearchFor = valueToSearchFor.Substring(0, valueToSearchFor.Length - 1)
            value = " Like '" & valueToSearchFor & "%'"
        Else
            value = " Like '%" & valueToSearchFor & "%'"
        End If

        Return value
    End Function

    ''' <summary>
    ''' Serializes an object graph with BinaryFormatter into a byte array. Nothing returns Nothing,
    ''' and types not marked serializable make Serialize throw.
    ''' </summary>
    Private Shared Function ObjectToByteArray(obj As Object) As Byte()
        If obj Is Nothing Then Return Nothing
        Dim bf = New BinaryFormatter()
        Dim ms = New MemoryStream()
        bf.Serialize(ms, obj)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Picks the provider class from the connect string: SQL Server is tested first, Oracle second,
    ''' and anything else goes to dbOLEDB. For Oracle no command is run and a fixed message string
    ''' is returned instead; otherwise the result is whatever the provider's InsertBlobObject
    ''' returns.
    ''' </summary>
    Public Shared Function InsertBlobObject(sqlCommand As String, content As Byte(), connectString As String) As String
        Dim retval As String = String.Empty
        If Check.IsSqlServer(connectString) Then
            Dim db = New dbMsSql(connectString)
            retval = db.InsertBlobObject(sqlCommand, content)
        ElseIf Check.IsOracle(connectString) Then
            Return "Methode wird nicht unterstützt."
        Else
            Dim db = New dbOLEDB(connectString)
            retval = db.InsertBlobObject(sqlCommand, content)
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Loads a file into memory and writes it into the CONTENT column of the row with the given ID,
    ''' together with the file extension and byte count. A missing file or any exception along the
    ''' way returns an empty string; otherwise the result of InsertBlobObject is passed through.
    ''' </summary>
    Public Shared Function InsertBlob_Objekt(ByVal tableName As String, ByVal strDocID As String, ByVal strDocUrl As String, connectString As String) As String
        Dim strResult As String = ""
        If Umgebung.FileExists(strDocUrl) = False Then Return strResult
        Try
            Dim uFile As Byte()
            Dim MyStream As FileStream
            Dim MyLength As Long

            MyStream = New FileStream(strDocUrl, FileMode.Open, FileAccess.Read)
            MyLength = MyStream.Length
            ' An upper bound of Length - 1 gives exactly Length elements, and an empty file gives
            ' an empty array.
            uFile = New [Byte](MyStream.Length - 1) {}
            ' Convert.ToInt32 throws OverflowException for files above Int32.MaxValue bytes, and
            ' the Catch below turns that into an empty result.
            MyStream.Read(uFile, 0, Convert.ToInt32(MyStream.Length))
            MyStream.Close()

            ' Only the bytes travel separately, under the @CONTENT placeholder. The table name is
            ' inserted as given, while the extension and the ID are inlined as literals with
            ' doubled quotes.
            Dim strCmd As String = "UPDATE " & tableName
            strCmd &= " SET CONTENT=@CONTENT"
            strCmd &= ", CONTENTTYPE='" & Replace(Extrakt.FileExtension(strDocUrl), "'", "''") & "'"
            ' CStr of a Long produces plain digits without group separators, so it is a valid
            ' numeric literal.
            strCmd &= ", CONTENTSIZE=" & CStr(MyLength)
            strCmd &= " WHERE ID='" & Replace(strDocID, "'", "''") & "'"

            strResult = InsertBlobObject(strCmd, uFile, connectString)
        Catch
            ' Ignore errors
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Performs the same BinaryFormatter serialization as ObjectToByteArray, but as an instance
    ''' method without the Nothing check. ToArray still works after Close because MemoryStream keeps
    ''' its buffer.
    ''' </summary>
    Private Function bin_serialize1(ByVal o As Object) As Byte()

        Dim bf As BinaryFormatter = New BinaryFormatter()

        Dim ms As New MemoryStream

        bf.Serialize(ms, o)

        ms.Close()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Returns True when the uppercased input contains any listed keyword as a substring. The match
    ''' is therefore case-insensitive and also hits inside longer words, so "updated by" matches
    ''' "UPDATE". Nothing input throws on Trim.
    ''' </summary>
    Public Shared Function InputHasSqlInjection(value As String) As Boolean
        value = value.Trim()
        Dim sqlWords() = {"GO EXEC", "DECLARE", "CURSOR FOR SELECT", "BENCHMARK", "UNION SELECT", "TRUNCATE TABLE", "DROP DATABASE", "DELETE", "UPDATE", "INSERT", "ALTER TABLE", "DROP TABLE", "DROP INDEX"}
        For i As Integer = 0 To sqlWords.Length - 1 Step 1
            If value.ToUpper().Contains(sqlWords(i)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Despite the name it returns a string: the trimmed command with one trailing semicolon
    ''' removed, so "SELECT 1;; " becomes "SELECT 1;".
    ''' </summary>
    Private Shared Function HasSqlInjection(sqlCommand As String) As String
        sqlCommand = sqlCommand.Trim()
        If sqlCommand.EndsWith(";") Then
            sqlCommand = sqlCommand.Substring(0, sqlCommand.Length - 1)
        End If
        Return sqlCommand
    End Function


    '****************************************************
    '   Mapping der DataBaseTypes in den unterschiedlichen Provider
    '****************************************************
    Public Shared Function MapDataType(pFeldTYP As DbType, connectString As String, Optional ByVal intFeldSize As Integer = 1) As String

        ' Returns a column type for DDL with a leading space, so it can follow a column name
        ' directly; intFeldSize only affects text types. A DbType not listed leaves the empty
        ' string. Example: DbText with size 50 gives " Text(50)" for Access and " VarChar(50)" for
        ' Oracle and the last branch.
        Dim strType As String = ""
        ' Access is tested before Oracle, and every other connect string, SQL Server included,
        ' uses the last branch.
        If Check.IsAccess(connectString) Then
            Select Case pFeldTYP

                Case DbType.DbText

                    strType = " Text(" & intFeldSize & ")"


                Case DbType.dbInt16

                    strType = " Short"

                Case DbType.dbInt32

                    strType = " Integer"

                Case DbType.dbInt64

                    strType = " Long Integer"

                Case DbType.dbSingle

                    strType = " Single"

                Case DbType.dbDouble

                    strType = " Double"

                Case DbType.dbMemo

                    strType = " Memo"

                Case DbType.dbBlob

                    strType = " Image"

                Case DbType.dbDate

                    strType = " Date"

            End Select

        ElseIf Check.IsOracle(connectString) Then
            Select Case pFeldTYP

                Case DbType.DbText

                    strType = " VarChar(" & intFeldSize & ")"


                Case DbType.dbInt16

                    strType = " Number(5)"

                Case DbType.dbInt32

                    strType = " Number(10)"

                Case DbType.dbInt64

                    strType = " Number(18)"

                Case DbType.dbSingle

                    strType = " Float(23)"

                Case DbType.dbDouble

                    strType = " Float(49)"

                Case DbType.dbMemo

                    strType = " Long"

                Case DbType.dbBlob

                    strType = " BLOB"

                Case DbType.dbDate

                    strType = " Date"

            End Select
        Else
            Select Case pFeldTYP

                Case DbType.DbText
                    strType = " VarChar(" & intFeldSize & ")"
                Case DbType.dbInt16
                    strType = " SmallInt"
                Case DbType.dbInt32
                    strType = " Int"
                Case DbType.dbInt64
                    strType = " BigInt"

                Case DbType.dbSingle
                    strType = " Real"
                Case DbType.dbDouble
                    strType = " Float"
                Case DbType.dbMemo

                    ' Memo maps to a fixed VarChar(3000) here, whereas Access gets Memo and Oracle
                    ' gets Long.
                    strType = " VarChar(3000)"
                Case DbType.dbBlob

                    strType = " varbinary(max)"
                Case DbType.dbDate

                    strType = " DateTime"
            End Select
        End If

        Return strType
    End Function


    ''' <summary>
    ''' Maps a .NET type's FullName, as given by DataColumn.DataType.FullName, to an OleDbType; any
    ''' other name, such as "System.Boolean", stays Variant. The Integer intermediate is converted
    ''' back to the enum on return.
    ''' </summary>
    Public Shared Function MapDataTypeOleDb(pDataType As String) As OleDb.OleDbType

        Dim intType As Integer = OleDbType.Variant

        If pDataType = "System.String" Then
            intType = OleDbType.VarChar

        ElseIf pDataType = "System.Byte[]" Then
            intType = OleDbType.Binary

        ElseIf pDataType = "System.DateTime" Then
            intType = OleDbType.DBDate

        ElseIf pDataType = "System.Decimal" Then
            intType = OleDbType.Decimal

        ElseIf pDataType = "System.Double" Then
            intType = OleDbType.Double

        ElseIf pDataType = "System.Single" Then
            intType = OleDbType.Single

        ElseIf pDataType = "System.Int16" Then
            intType = OleDbType.SmallInt

        ElseIf pDataType = "System.Int32" Then
            intType = OleDbType.Integer

        ElseIf pDataType = "System.Int64" Then
            intType = OleDbType.BigInt
        End If

        Return intType

    End Function

    ''' <summary>
    ''' Same mapping for SqlClient: unmatched type names give SqlDbType.Variant, and System.DateTime
    ''' maps to SqlDbType.Date, which holds the date part only.
    ''' </summary>
    Public Shared Function MapDataTypeSqlDb(pDataType As String) As SqlDbType

        Dim intType As Integer = SqlDbType.Variant

        If pDataType = "System.String" Then

            intType = SqlDbType.VarChar

        ElseIf pDataType = "System.Byte[]" Then

            intType = SqlDbType.Binary

        ElseIf pDataType = "System.DateTime" Then

            intType = SqlDbType.Date

        ElseIf pDataType = "System.Decimal" Then

            intType = SqlDbType.Decimal

        ElseIf pDataType = "System.Double" Then

            intType = SqlDbType.Float

        ElseIf pDataType = "System.Single" Then

            intType = SqlDbType.Real

        ElseIf pDataType = "System.Int16" Then

            intType = SqlDbType.SmallInt

        ElseIf pDataType = "System.Int32" Then

            intType = SqlDbType.Int

        ElseIf pDataType = "System.Int64" Then

            intType = SqlDbType.BigInt

        End If

        Return intType

    End Function


    ''' <summary>
    ''' Create the sql where clause with parameter
    ''' </summary>
    ''' <param name="strkeyname">Array with the free text field values</param>
    ''' <param name="isSqlServer">true for SqlServer Sql Statement build</param>
    ''' <returns>example for OleDb (Access): LC=? And SBR=?
    ''' and for SqlServer: LC=@LC And SBR=@SBR
    ''' The field values must added to the parameter collection
    ''' of the command</returns>
    ''' <remarks></remarks>
    Private Shared Function MakeSqlWhereClauseWithParameter(strkeyname() As String, isSqlServer As Boolean) As String

        ' Builds "name=@name" (SQL Server) or "name=?" (OleDb) joined by " AND ". The first blank
        ' name ends the list, and names after it are ignored. Example: {"LC","SBR",""} with
        ' isSqlServer gives "LC=@LC AND SBR=@SBR".
        Dim strErg As String = ""
        For i As Integer = 0 To strkeyname.Length - 1
            Dim strValue As String = Convert.ToString(strkeyname(i)).Trim()
            If strValue.Length = 0 Then Exit For

            If isSqlServer Then
                strErg &= strValue & "=@" & strValue
            Else
                strErg &= strValue & "=?"
            End If
            strErg &= " AND "
        Next

        ' Removes the final " AND ", which is exactly five characters; an empty list returns "".
        If strErg.Length <> 0 Then strErg = strErg.Substring(0, strErg.Length - 5)
        Return strErg

    End Function


    ''' <summary>
    ''' Create the Sql where statement with LC=?
    ''' </summary>
    ''' <param name="keyColumn">Collection of free text field columns</param>
    ''' <param name="isSqlServer">true for SqlServer Sql Statement build</param>
    ''' <returns>example for OleDb (Access): LC=? And SBR=?
    ''' and for SqlServer: LC=@LC And SBR=@SBR
    ''' The field values must added to the parameter collection
    ''' of the command</returns>
    ''' <remarks></remarks>
    Private Shared Function MakeSqlWhereClauseWithParameter(keyColumn() As DataColumn, isSqlServer As Boolean) As String

        ' Builds the same clause from DataColumn names. With OleDb the ? placeholders bind by
        ' position, so the columns must be passed to PrepareOleDbCommand in the same order as
        ' here.
        Dim strErg As String = ""
        For i As Integer = 0 To keyColumn.Length - 1
            Dim strValue As String = keyColumn(i).ColumnName.Trim()
            If strValue.Length = 0 Then Exit For

            If isSqlServer Then
                strErg &= strValue & "=@" & strValue
            Else
                strErg &= strValue & "=?"
            End If
            strErg &= " AND "
        Next

        If strErg.Length <> 0 Then strErg = strErg.Substring(0, strErg.Length - 5)
        Return strErg

    End Function


    ''' <summary>
    ''' Builds a where clause with values written as literals instead of parameters. The value
    ''' "{Null}" becomes IS NULL, fields that IsNumericDbField reports as numeric are written
    ''' unquoted, and others are quoted after gFormat.StripHochkomma. strkeywert needs an entry for
    ''' each name up to the first blank one.
    ''' </summary>
    Private Shared Function MakeSqlWhereClauseWithNull(tableName As String, strkeyname() As String, strkeywert() As String) As String

        Dim strErg As String = ""
        For i As Integer = 0 To strkeyname.Length - 1
            Dim strName As String = Convert.ToString(strkeyname(i)).Trim()
            Dim strValue As String = Convert.ToString(strkeywert(i)).Trim()
            If strName.Length = 0 Then Exit For

            If strValue = "{Null}" Then
                strErg &= strName & " IS NULL"
            ElseIf IsNumericDbField(tableName, strName) Then
                strErg &= strName & "=" & Convert.ToDouble(strValue).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                strErg &= strName & "='" & gFormat.StripHochkomma(strValue) & "'"
            End If
            ' " And " is also five characters, so the trimming below matches it. Example: names
            ' {"LC","NR"} with values {"{Null}","12"} and NR numeric give "LC IS NULL And NR=12".
            strErg &= " And "
        Next

        If strErg.Length <> 0 Then strErg = strErg.Substring(0, strErg.Length - 5)
        Return strErg

    End Function


    Public Shared Function RemoveProviderFromConnectString(connectString As String) As String
        Return DataLayerSqlClient.AdjustProvider1(connectString)
    End Function

#Region "PrepareSqlClientCommand"
    ''' <summary>
    ''' Appends multiple parameters to the command object with 
    ''' parameters in the form "valueName=@valueName".
    ''' </summary>
    ''' <param name="cmd">Prepared command object with the sql statement 
    ''' so far strings with the Value where clause with parameters.
    ''' </param>
    ''' <param name="keyColumn">The DataColumns must be in the same order 
    ''' as they appear in the sqlstring and must have the column names and types.
    ''' This is used to specify the parameters.</param>
    ''' <param name="bInsertMaxLength"></param>
    ''' <remarks>The command object will be modified to contain the named 
    ''' parameters with their proper values and database types.</remarks>
    Private Shared Sub PrepareSqlClientCommand(ByRef cmd As SqlClient.SqlCommand, keyColumn() As DataColumn, bInsertMaxLength As Boolean)
        ' Adds one parameter per column in array order, each carrying the column's DefaultValue as
        ' its value, so callers put the values to bind into DefaultValue. A Nothing array adds
        ' nothing. cmd is ByRef, but the same object comes back from each call.
        If keyColumn Is Nothing = False Then
            For i As Integer = 0 To keyColumn.Length - 1
                Dim dc As DataColumn = keyColumn(i)
                cmd = InsertSqlClientParameter(cmd, dc, bInsertMaxLength)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Appends an Parameter to the command object with parameters
    ''' But replaces the parameter delimiter with @
    ''' </summary>
    ''' <param name="cmd">?</param>
    ''' <param name="dc">A DataColumn containing the field information, 
    ''' can be NOTHING the adds no parameter to the command.</param>
    ''' <param name="bInsertMaxLength"></param>
    ''' <returns>aktueller command, wird nur als Sicherheitsmassnahme, nicht als 
    ''' ByRef Parameter uebergeben</returns>
    Private Shared Function InsertSqlClientParameter(ByVal cmd As SqlClient.SqlCommand, ByVal dc As DataColumn, bInsertMaxLength As Boolean) _
        As SqlClient.SqlCommand

        ' A Nothing column adds no parameter. For strings the default is normalized: empty (which
        ' includes DBNull.Value, the DataColumn default), "..." and "--" all become "-", and any
        ' other text goes through gFormat.StripHochkomma. Non-string columns pass DefaultValue
        ' unchanged.
        If dc Is Nothing = False Then
            Dim dt As SqlDbType = MapDataTypeSqlDb(dc.DataType.FullName)
            If dc.DataType.FullName = "System.String" Then
                Dim defVal = dc.DefaultValue.ToString()
                If defVal.Length = 0 Or defVal = "..." Or defVal = "--" Then
                    defVal = "-"
                Else
                    defVal = gFormat.StripHochkomma(defVal)
                End If
                ' With bInsertMaxLength set, the parameter size is DataColumn.MaxLength, which is
                ' -1 when the column has no limit set.
                If bInsertMaxLength = True Then
                    cmd.Parameters.Add("@" & dc.ColumnName, dt, dc.MaxLength).Value = defVal
                Else
                    cmd.Parameters.Add("@" & dc.ColumnName, dt).Value = defVal
                End If
            Else
                cmd.Parameters.Add("@" & dc.ColumnName, dt).Value = dc.DefaultValue
            End If
        End If
        Return cmd
    End Function
#End Region

#Region "PrepareOleDbCommand"
    ''' <summary>
    ''' cmd is ByVal, but OleDbCommand is a reference type, so parameters are added to the caller's
    ''' command and the reassignment only updates the local. The order of keyColumn must follow the
    ''' ? placeholders.
    ''' </summary>
    Private Shared Sub PrepareOleDbCommand(ByVal cmd As OleDbCommand, ByVal keyColumn() As DataColumn, bInsertMaxLength As Boolean)
        If keyColumn Is Nothing = False Then
            For i As Integer = 0 To keyColumn.Length - 1
                Dim dc As DataColumn = keyColumn(i)
                cmd = InsertOleDbParameter(cmd, dc, bInsertMaxLength)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends an Parameter to the command object with parameters
    ''' But replaces the parameter delimiter with @
    ''' </summary>
    ''' <param name="cmd">?</param>
    ''' <param name="dc">A DataColumn containing the field information, 
    ''' can be NOTHING the adds no parameter to the command.</param>
    ''' <param name="bInsertMaxLength"></param>
    ''' <returns>aktueller command, wird nur als Sicherheitsmassnahme, nicht als 
    ''' ByRef Parameter uebergeben</returns>
    Private Shared Function InsertOleDbParameter(ByVal cmd As OleDbCommand, ByVal dc As DataColumn, bInsertMaxLength As Boolean) _
        As OleDbCommand

        ' Mirrors InsertSqlClientParameter. The parameter is still named "@column", but OleDb
        ' binds ? placeholders by position, so the name does not select the placeholder.
        If dc Is Nothing = False Then
            Dim dt As OleDbType = MapDataTypeOleDb(dc.DataType.FullName)
            If dc.DataType.FullName = "System.String" Then
                Dim defVal = dc.DefaultValue.ToString()
                If defVal.Length = 0 Or defVal = "..." Or defVal = "--" Then
                    defVal = "-"
                Else
                    defVal = gFormat.StripHochkomma(defVal)
                End If
                If bInsertMaxLength = True Then
                    cmd.Parameters.Add("@" & dc.ColumnName, dt, dc.MaxLength).Value = defVal
                Else
                    cmd.Parameters.Add("@" & dc.ColumnName, dt).Value = defVal
                End If
            Else
                cmd.Parameters.Add("@" & dc.ColumnName, dt).Value = dc.DefaultValue
            End If
        End If
        Return cmd
    End Function
#End Region

    ''' <summary>
    ''' Returns only the prefix symbol: "@" for SQL Server, ":" for Oracle and "?" otherwise. For @
    ''' and : the caller appends a parameter name, while ? stands alone.
    ''' </summary>
    Public Shared Function GetParameterPlaceholder(connectString As String) As String
        Dim parameterSymbol As String = "?"
        If Check.IsSqlServer(connectString) Then
            parameterSymbol = "@"
        ElseIf Check.IsOracle(connectString) Then
            parameterSymbol = ":"
        End If
        Return parameterSymbol
    End Function

    ''' <summary>
    ''' Builds a date literal for a SQL string. With pIsISAM the value is parsed by CDate in the
    ''' current culture and written month first inside # delimiters, as Access/Jet expects.
    ''' Otherwise the gFormat.ConvDatum output is wrapped in the ODBC escape {d'...'}.
    ''' </summary>
    Public Shared Function ConvertDateToODBC(value As String, pIsISAM As Boolean) As String
        Dim strDate As String = ""
        If pIsISAM Then
            strDate = CDate(value).ToString("MM/dd/yyyy")
            ' In a custom format "/" stands for the culture's date separator, so under a culture
            ' using "." the result reads MM.dd.yyyy; this Replace restores the slashes.
            strDate = strDate.Replace(".", "/")
            strDate = "#" & strDate & "#"
        Else
            strDate = gFormat.ConvDatum(value, True)
            ' Both "." and "/" separators become "-", so the escape holds a dash-separated date.
            strDate = strDate.Replace(".", "-")
            strDate = strDate.Replace("/", "-")
            strDate = "{d'" & strDate & "'}"
        End If

        Return strDate
    End Function

#Region "NewID"
    ''' <summary>
    ''' Produces the next case ID for a module by reading existing IDs, taking the highest counter
    ''' found, adding one and formatting the result. pModulID picks the table and the rules: BAKO
    ''' uses PenKopf with a format from the INI entry, RES uses BuchRechnung, PROJ uses Stamm, and
    ''' everything else uses Pendenz with pFormat. A module other than PEKO, BAKO, RES or PROJ finds
    ''' no counter and always gets 1, formatted by pFormat.
    ''' </summary>
    Public Shared ReadOnly Property GetNewFallID(ByVal pModulID As String, connectString As String, Optional ByVal pFallBereichID As String = "", Optional ByVal pFormat As String = "") As String
    Get

        Dim strJahr As String
        Dim strHelp As String
        Dim intNumHelp As Integer
        Dim strName As String
        Dim strNumHelp As String
        Dim strFormatID As String = ""
        Dim strSQLC As String
        Dim strNewFallID As String

        '********************************
        '   Namen des Formats abhaengig von pModulID
        '********************************
        strName = "Pendenz"   'ID Format = > Jahr + 4 stellige Kopfnummer  "2001-0001" 

        ' Ist die Bearbeitung in der Pendenzkontrolle "LC" , so bestimmt das Format
        ' vom Modul Bako  die Kopfnummerierung
        strFormatID = pFormat

        If pModulID = "BAKO" Then
            strName = "PenKopf"   'ID Format = > Jahr + 4 stellige Kopfnummer  "2001-0001" 


            '***************************
            '   Ermitteln des anzuwendenden Kopf-Numerierungs-Formats:
            '***************************
            strFormatID = Umgebung.GetPrivateINIString("BAKO", "pFormatID", "")
            ' GetPrivateINIString can yield Nothing, and replacing it with an empty format keeps
            ' the later ToLower calls valid.
            If strFormatID Is Nothing Then strFormatID = ""
        ElseIf pModulID = "RES" Then
            strName = "BuchRechnung"
        ElseIf pModulID = "PROJ" Then
            strName = "Stamm"
        End If


        '********************************
        '   aktuelles Jahr vierstellig:"2001"
        '********************************
        strJahr = gFormat.AktuellesJahr()

        intNumHelp = 0
        ' Only the ID column is read; PEKO is limited to one BEREICH and PROJ to TYP='F'. The
        ' descending order matters for the branches below that stop at the first usable row.
        strSQLC = "SELECT " & "ID" & " FROM " & strName
        If pModulID = "PEKO" Then
            strSQLC &= " WHERE BEREICH='" & Replace(pFallBereichID, "'", "''") & "'"
        ElseIf pModulID = "PROJ" Then    'Projektnummer "000000"
            strSQLC &= " WHERE TYP='F'"
        End If
        strSQLC &= " Order By ID DESC"

        Dim ar As ArrayList = LoadDataArray(strSQLC, connectString)
        If ar Is Nothing = False Then

            For i As Integer = 0 To ar.Count - 1
                strHelp = Check.IsVar(ar(i))

                If pModulID = "PEKO" Then
                    '********************************
                    '   ALTER ID-Format => Jahr + 5-stellig  "200102-0001" 
                    '********************************
                    '200102-0001     auto zu  200102-0002  usw.
                    If pFormat.ToLower.StartsWith("y") Then    'VERSTECKTs  200102-0001 hochzählen
                        ' The length check keeps Substring(0, 4) and Substring(5) in range. IDs
                        ' are read as yyyy-counter, and only rows of the current year count.
                        If strHelp.Length >= 6 Then
                            Dim strHelpJahr As String = strHelp.Substring(0, 4)
                            If Check.IsShort(strHelpJahr) = True Then
                                If strHelpJahr = strJahr Then   ' nur aktuelles Jahr suchen (ISAM: uncodierter Zugriff)
                                    strNumHelp = strHelp.Substring(5).Trim()
                                    If Check.IsInteger(strNumHelp) Then
                                        ' Implicit String-to-Integer conversion; the loop stops at
                                        ' the first match, so the descending order decides which
                                        ' counter is taken.
                                        intNumHelp = strNumHelp
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                        '********************************
                        '   NEW ID-Format: xyyyy-0000001 =  kürzel+Jahr + 6-stellig  "AA2002-0000001"
                        '********************************
                        '00001          - Zustz   auto zu  00002  usw.
                        '               Jahr wird ausgelassen
                    ElseIf pModulID = "PEKO" AndAlso pFormat.ToLower.StartsWith("x") Then    ' xyyyy-0000001 hochzählen
                        Dim strjahrnr As String = ""
                        ' Only IDs with exactly one "-" qualify. The part after it is the counter,
                        ' and the prefix before it is not compared.
                        Dim strsplit() As String = strHelp.Split("-")
                        If strsplit.Length = 2 Then
                            strjahrnr = strsplit(1)
                        End If
                        If Check.IsInteger(strjahrnr) Then
                            intNumHelp = strjahrnr
                            Exit For
                        End If
                    Else
                        ' Without a y or x format, all numeric IDs are compared and the maximum is
                        ' kept.
                        If Check.IsInteger(strHelp) Then
                            intNumHelp = Math.Max(intNumHelp, CInt(strHelp))
                        End If
                    End If
                ElseIf pModulID = "BAKO" Then
                    If strFormatID.ToLower = "nr" Then
                        If Check.IsInteger(strHelp) = True Then
                            intNumHelp = Math.Max(intNumHelp, CInt(strHelp))
                        End If
                    Else
                        '********************************
                        '   ALTER ID-Format => Jahr + 4-stellig  "2002-0001" 
                        '********************************
                        '2001-0001     auto zu  2002-0002  usw.
                        If strHelp.Length >= 6 Then
                            Dim strHelpJahr As String = strHelp.Substring(0, 4)
                            If Check.IsShort(strHelpJahr) = True Then
                                If strHelpJahr = strJahr Then   ' nur aktuelles Jahr suchen (ISAM: uncodierter Zugriff)
                                    Dim strNumHelp1 As String = strHelp.Substring(5).Trim()
                                    If Check.IsInteger(strNumHelp1) Then
                                        ' Unlike PEKO, every current-year row is checked and the
                                        ' maximum kept, so sort order does not matter here.
                                        intNumHelp = Math.Max(intNumHelp, Convert.ToInt32(strNumHelp1))
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf pModulID = "RES" Then
                    If strFormatID.ToLower = "nr" Then
                        If Check.IsInteger(strHelp) = True Then
                            intNumHelp = strHelp
                            Exit For
                        End If
                    Else
                        '********************************
                        '   ALTER ID-Format => Fortl Nr + Jahr  "0001-2002" 
                        '********************************
                        '0001-2008     auto zu  	usw.
                        If strHelp.Length >= 9 Then
                            ' RES IDs are read as counter-yyyy: four counter characters, a
                            ' separator and the year from position 5 on, hence the minimum length
                            ' of 9.
                            Dim strHelpJahr As String = strHelp.Substring(5)
                            If Check.IsShort(strHelpJahr) = True Then
                                If strHelpJahr = strJahr Then   ' nur aktuelles Jahr suchen (ISAM: uncodierter Zugriff)
                                    Dim strNumHelp1 As String = strHelp.Substring(0, 4)
                                    If Check.IsInteger(strNumHelp1) Then
                                        intNumHelp = Convert.ToInt32(strNumHelp1)
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf pModulID = "PROJ" AndAlso Check.IsInteger(strHelp) Then
                    ' The first integer ID in the descending list wins.
                    intNumHelp = CInt(strHelp)
                    Exit For
                End If
            Next
        End If

        ' An empty table or no usable row gives 1.
        intNumHelp = intNumHelp + 1

        '********************************
        '   NEW ID-Format: yyyy+ 4-stellig  "2002-0001"
        '********************************
        '0001          - Zustz   auto zu  0002  usw.
        '               Jahr wird ausgelassen
        strNewFallID = ""
        If pModulID = "BAKO" Then
            ' BAKO formatting: "nr" gives the bare number, "jnnn" gives yyyy-NNN, and anything
            ' else gives yyyy-NN. PadLeft never truncates, so counter 123 stays 123 under the
            ' two-digit format.
            If strFormatID.ToLower = "nr" Then
                strNewFallID = CStr(intNumHelp)
            ElseIf strFormatID.ToLower = "jnnn" Then    'VERSTECKT
                Dim strZeitz As String = "000"
                strZeitz = CStr(intNumHelp).PadLeft(3, "0")
                strNewFallID = strJahr & "-" & strZeitz
            Else
                Dim strZeitz As String = "00"
                strZeitz = CStr(intNumHelp).PadLeft(2, "0")
                strNewFallID = strJahr & "-" & strZeitz
            End If
        ElseIf pModulID = "RES" Then
            If strFormatID.ToLower = "nr" Then
                ' RES uses a four-digit counter, followed by "-yyyy" unless the format is "nr".
                strNewFallID = CStr(intNumHelp).PadLeft(4, "0")
            Else
                strNewFallID = CStr(intNumHelp).PadLeft(4, "0") & "-" & strJahr
            End If
        ElseIf pModulID = "PROJ" Then
            ' PROJ IDs are the counter padded to six digits, with no year.
            strNewFallID = CStr(intNumHelp).PadLeft(6, "0")
        Else
            Dim lenFormatID As Integer = 1
            ' Für Pendenzfälle: yymmdd-001 usw.  = > 7-stellig
            If pFormat.ToLower.StartsWith("y") Then
                ' The counter width is the format length minus two. A one-character "y" format
                ' gives -1, and PadLeft then throws ArgumentOutOfRangeException.
                lenFormatID = pFormat.Length - 2
                strNewFallID = strJahr & "-" & CStr(intNumHelp).PadLeft(lenFormatID, "0")
                ' für BegehrenID:  x082222-000011 usw.  = > 11-stellig
            ElseIf pFormat.ToLower.StartsWith("x") Then
                lenFormatID = pFormat.Length - 2
                ' Example: pFormat "x0000000" (length 8) gives width 6, so with pFallBereichID
                ' "AB" and counter 42 the ID is "AB-000042".
                strNewFallID = pFallBereichID & "-" & CStr(intNumHelp).PadLeft(lenFormatID, "0")
            ElseIf pFormat.ToLower = "nr" Then
                strNewFallID = intNumHelp.ToString()
            Else
                ' Plain padding to the format length; an empty pFormat leaves the number unpadded.
                lenFormatID = pFormat.Length
                strNewFallID = CStr(intNumHelp).PadLeft(lenFormatID, "0")
            End If
        End If

        Return strNewFallID
    End Get
    End Property

    ''' <summary>
    ''' Returns one more than the largest column value that parses as Int64, left-padded with zeros
    ''' to pTotalLength. Non-numeric values are skipped, and an empty table gives 1. Example: values
    ''' "12", "7" and "A3" with the default length 6 give "000013".
    ''' </summary>
    Public Shared Function GetNewID(tableName As String, colNAME As String, connectString As String, Optional pTotalLength As Integer = 6) As String
        Dim helpValue As Long
        Dim sqlCmd As String = "Select " & colNAME & " From " & tableName
        sqlCmd &= " Order By " & colNAME & " DESC"
        helpValue = 0

        ' Every row is examined and the maximum computed in code, so the ORDER BY does not
        ' influence the result, even on text columns that sort "9" above "12".
        Dim ar As ArrayList = LoadDataArray(sqlCmd, connectString)
        If ar Is Nothing = False Then
            For i As Integer = 0 To ar.Count - 1
                Dim value As Long
                Dim success As Boolean = Int64.TryParse(ar(i).ToString(), value)
                If success = True Then
                    helpValue = Math.Max(helpValue, value)
                End If
            Next
        End If
        helpValue = helpValue + 1

        Dim strNewID As String = String.Empty
        ' PadLeft only widens, so a value longer than pTotalLength is returned in full; a length
        ' of 1 or less returns the plain number.
        If pTotalLength > 1 Then
            strNewID = CStr(helpValue).PadLeft(pTotalLength, "0")
        Else
            strNewID = helpValue.ToString()
        End If

        Return strNewID
    End Function

    ''' <summary>
    ''' Returns a new GUID in its 36-character hyphenated form; an exception yields an empty string.
    ''' </summary>
    Public Shared Function GetNewID() As String
        Try
            Dim retValue As String = System.Guid.NewGuid().ToString()
            If retValue Is Nothing Then Return ""
            If retValue.Length > 40 Then Return ""

            Return retValue
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the lookup succeeds and finds no row whose pColName equals pColValue;
    ''' a Nothing result from LoadDataArray counts as not unique. The query reads column LC, so the
    ''' table must have it. ROWNUM limits Oracle to a single row, and TOP 1 does the same for the
    ''' others.
    ''' </summary>
    Public Shared Function IsUniqueRecord(tableName As String, pColName As String, pColValue As String, connectString As String) As Boolean
        Dim strsql As String = ""
        If Check.IsOracle(connectString) Then
            strsql = "SELECT LC FROM " & tableName
            strsql &= " WHERE ROWNUM<=1"
            strsql &= " AND " & pColName & "='" & Replace(pColValue, "'", "''") & "'"
        Else
            strsql = "SELECT TOP 1 LC FROM " & tableName
            strsql &= " WHERE " & pColName & "='" & Replace(pColValue, "'", "''") & "'"
        End If
        Dim blnIsUnique As Boolean = False

        Dim ar As ArrayList = LoadDataArray(strsql, connectString)
        If ar Is Nothing = False Then
            If ar.Count = 0 Then
                blnIsUnique = True
            End If
        End If
        Return blnIsUnique
    End Function

#End Region

End Class
End Namespace
