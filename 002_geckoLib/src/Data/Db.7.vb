Imports gecko.lib.Runtime.Check
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient

Namespace Data

    Partial Public Class Db

#Region " Structure "

        ''' <summary>
        ''' The constants are ordinal positions into rows of the column schema table. The dummy
        ''' field exists because a VB Structure must declare at least one instance member.
        ''' </summary>
        Private Structure DbSchema
            Dim dummy As String
            ''' <summary>
            ''' Name der Spalte
            ''' </summary>
            Const ColName As Integer = 3
            ''' <summary>
            ''' Dateityp der Spalte
            ''' </summary>
            Const ColType As Integer = 9
            ''' <summary>
            ''' Größe der Feldes
            ''' </summary>
            Const ColSize As Integer = 13
        End Structure


        ''' <summary>
        ''' Mapping der Transact-SQL Datentypen auf VB Datenttypen
        ''' </summary>
        ''' <remarks>
        ''' Quelle: SqlDbType Enumeration, 
        ''' </remarks>
        Public Enum DbType
            ''' <summary>
            ''' Schlüsselwort [char]. Ein nicht-Unicode Zeichen mit einer Länge: 1 bis 8,000 
            ''' Zeichen. Speichergröße: Länge in Bytes 
            ''' </summary>
            DbText = 0
            ''' <summary>
            ''' Schlüsselwort smallint. Ganzzahl mit 2 Byte Speichergröße (Wertebereich: -32768 
            ''' bis +32767) 
            ''' </summary>
            dbInt16 = 1
            ''' <summary>
            ''' Schlüsselwort int, Ganzzahl mit 4 Byte Speichergröße (Wertebereich: -2^31 (-2.147.483.648) 
            ''' bis 2^31-1 (2.147.483.647)) 
            ''' </summary>
            dbInt32 = 2
            ''' <summary>
            ''' Schlüsselwort bigint. Ganzzahl mit 8 Byte Speichergröße (Wertebereich: -2^63 
            ''' (-9.223.372.036.854.775.808) bis 2^63-1 (9.223.372.036.854.775.807)) 
            ''' </summary>
            dbInt64 = 3
            ''' <summary>
            ''' Schlüsselwort real. Gleitkommazahl im Bereich -3,40E+38 bis -1,18E-38, 0 und 
            ''' 1,18E-38 bis 3,40E+38. Arbeitet mit 7 signifikanten Stellen. Speichergröße 4 
            ''' Byte 
            ''' </summary>
            dbSingle = 4
            ''' <summary>
            ''' Schlüsselwort float (Series 53). Gleitkommazahl im Bereich von -1,79E+308 bis 
            ''' -2,23E-308, 0 und 2,23E-308 bis 1,79E+308. Arbeitet mit 15 Stellen. Speichergröße 
            ''' 8 Byte 
            ''' </summary>
            dbDouble = 5
            ''' <summary>
            ''' entspricht dem Transact-SQL Datentyp text. Ein Zeichendatentyp variabler Länge 
            ''' mit einer maximalen Länge von 2^31-1 (2.147.483.647) Bytes 
            ''' </summary>
            dbMemo = 6
            ''' <summary>
            ''' entspricht dem Transact-SQL Datentyp image. Ein Datentyp variabler Länge mit 
            ''' maximal 2^31-1 (2.147.483.647) Bytes. 
            ''' </summary>
            dbBlob = 7
            ''' <summary>
            ''' Schlüsselwort datetime. Daten von Tag und Uhrzeit vom 1. Januar 1753 bis 31. 
            ''' Dezember 9999. Genauigkeit 3,33 Millisekunden. Speichergröße ist 8 Byte 
            ''' </summary>
            dbDate = 8
        End Enum

#End Region

        Public Enum ConnectionType
            ''' <summary>
            ''' unbestimmt
            ''' </summary>
            Missing = 0
            ''' <summary>
            ''' OleDb 
            ''' </summary>
            OleDB = 1
            ''' <summary>
            ''' SQL-Server
            ''' </summary>
            SqlServer = 2
            ''' <summary>
            ''' Oracle
            ''' </summary>
            Oracle = 3
            ''' <summary>
            ''' ODBC
            ''' </summary>
            ODBC = 4
            ''' <summary>
            ''' XML
            ''' </summary>
            XML = 5
        End Enum

#Region " Schema "
        ''' <summary>
        ''' Ermitteln der Größe des Feldes
        ''' </summary>
        ''' <param name="tableName">Name der Tabelle</param>
        ''' <param name="columnName">Name der Spalte</param>
        ''' <returns>Größe des Feldes</returns>
        ''' <history>
        '''     07.05.2008 erstellt, zum Schema der Tabelle hinzugefügt.
        ''' </history>
        Public Shared ReadOnly Property FieldSize(ByVal tableName As String, _
          ByVal columnName As String, _
          ByVal connectString As String) As Integer
            Get
                ' Stays 0 when the schema lookup reports an error, returns no table, finds no
                ' matching column, or the size is not numeric.
                Dim ErgebnisRet As Integer = 0
                ' The name is fully qualified because, inside Db, the bare name DbSchema resolves
                ' to the private nested structure of column ordinals, which has no Result member.
                Dim schemaResult As gecko.lib.Data.DbSchema.Result
                schemaResult = gecko.lib.Data.DbSchema.GetTableColumnSchema(tableName, connectString)
                ' And evaluates both sides, so ErrorMessage must not be Nothing even when Tabelle
                ' is Nothing.
                If (schemaResult.ErrorMessage.Length = 0) And (Not schemaResult.Tabelle Is Nothing) Then
                    Dim I As Integer
                    For I = 0 To schemaResult.Tabelle.Rows.Count - 1
                        ' The match is case-insensitive, and the first matching row decides.
                        Dim cName As String = schemaResult.Tabelle.Rows(I).ItemArray(DbSchema.ColName).ToString
                        If cName.ToUpper = columnName.ToUpper Then
                            Dim cSize As String = schemaResult.Tabelle.Rows(I).ItemArray(DbSchema.ColSize).ToString
                            ' A null size becomes an empty string through ToString, so it ends the
                            ' search here with 0.
                            If Not gecko.lib.Runtime.Check.IsNumeric(cSize) Then
                                Exit For
                            End If
                            ErgebnisRet = CInt(cSize)
                            Exit For
                        End If
                    Next
                End If
                Return ErgebnisRet
            End Get
        End Property

        ''' <summary>
        ''' Returns the type name text for columnName from an OLE DB column schema table. It returns
        ''' an empty string when dtSchema is Nothing, when no row matches, or when a needed schema
        ''' column is absent or not convertible.
        ''' </summary>
        Public Shared ReadOnly Property FieldType1(ByVal tableName As String, _
                     ByVal columnName As String, _
                     ByVal dtSchema As DataTable) As String
            Get
                If dtSchema Is Nothing = True Then
                    Return String.Empty
                End If
                Dim strColumnName As String = ""
                Dim I As Integer = 0
                For I = 0 To dtSchema.Rows.Count - 1
                    strColumnName = dtSchema.Rows(I).ItemArray(DbSchema.ColName).ToString()
                    ' The match is case-insensitive, and the first matching row decides.
                    If strColumnName.ToUpper = columnName.ToUpper = True Then
                        Dim row As DataRow = dtSchema.Rows(I)
                        Try
                            Dim vType As Integer = Convert.ToInt32(row.Item("DATA_TYPE"))
                            ' These are size sentinels that GetDataType reads. COLUMN_FLAGS 122
                            ' gives "-1" and 90 gives "-2". Any other flag, or null length and
                            ' null flags, gives "-3". A non-null CHARACTER_MAXIMUM_LENGTH always
                            ' takes precedence over the flags.
                            Dim colSize As String = "-3"
                            Dim vNumericPrecision As Integer = 0
                            Dim vNumericScale As Integer = 0
                            If row("CHARACTER_MAXIMUM_LENGTH") IsNot DBNull.Value = True Then
                                colSize = row("CHARACTER_MAXIMUM_LENGTH").ToString()
                            Else
                                If row("COLUMN_FLAGS") IsNot DBNull.Value = True Then
                                    If Convert.ToInt32(row("COLUMN_FLAGS")) = 122 Then
                                        colSize = "-1"
                                    Else
                                        If Convert.ToInt32(row("COLUMN_FLAGS")) = 90 Then
                                            colSize = "-2"
                                        Else
                                            colSize = "-3"
                                        End If
                                    End If
                                End If
                            End If
                            ' A null precision or scale stays 0, so a type 131 column without them
                            ' yields "decimal(0,0)".
                            If row("NUMERIC_PRECISION") IsNot Convert.DBNull = True Then
                                vNumericPrecision = Convert.ToInt32(row("NUMERIC_PRECISION"))
                            End If
                            If row("NUMERIC_SCALE") IsNot Convert.DBNull = True Then
                                vNumericScale = Convert.ToInt32(row("NUMERIC_SCALE"))
                            End If
                            ' With DATA_TYPE 130 and CHARACTER_MAXIMUM_LENGTH 50 the result is
                            ' "VARCHAR(50)". With a null length and flags 122 it is "MEMO".
                            Dim dataTyp As String = GetDataType(vType, colSize, _
                                                    vNumericPrecision, vNumericScale)
                            Return dataTyp
                        Catch ex As Exception
                            Return String.Empty
                        End Try
                    End If
                Next
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Decides by the .NET type the provider reports for one fetched row, not by the schema.
        ''' Table and column names are concatenated unquoted, so they must be plain identifiers
        ''' valid for the target database. Returns False when GetDataRow returns Nothing.
        ''' </summary>
        Public Shared Function IsFieldTypeInt32(ByVal tableName As String, _
                         ByVal columnName As String, _
                         ByVal connectString As String) As Boolean
            Dim SqlSelect As String = ""
            ' Oracle has no TOP clause, so ROWNUM<=1 limits the result to one row instead.
            If gecko.lib.Runtime.Check.IsOracle(connectString) = True Then
                SqlSelect = "SELECT " & columnName & " FROM " & tableName
                SqlSelect += " WHERE ROWNUM<=1"
            Else
                SqlSelect = "SELECT TOP 1 " & columnName & " FROM " & tableName
            End If
            Dim r As DataRow = GetDataRow(SqlSelect, connectString, ConnectionType.Missing)
            If r IsNot Nothing Then
                ' The name must be exactly "Int32", so Int16 and Int64 columns give False.
                If r.Table.Columns(columnName).DataType.Name.Equals("Int32") Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Uses the same query and rules as IsFieldTypeInt32, but tests for Single.
        ''' </summary>
        Public Shared Function IsFieldTypeSingle(ByVal tableName As String, _
                 ByVal columnName As String, _
                 ByVal connectString As String) As Boolean

            Dim SqlSelect As String = ""
            If gecko.lib.Runtime.Check.IsOracle(connectString) = True Then
                SqlSelect = "SELECT " & columnName & " FROM " & tableName
                SqlSelect += " WHERE ROWNUM<=1"
            Else
                SqlSelect = "SELECT TOP 1 " & columnName & " FROM " & tableName
            End If
            Dim r As DataRow = GetDataRow(SqlSelect, connectString, ConnectionType.Missing)
            If r IsNot Nothing Then
                ' Only Single qualifies; a Double column gives False.
                If r.Table.Columns(columnName).DataType.Name.Equals("Single") Then
                    Return True
                End If
            End If
            Return False
        End Function

        Private Shared Function GetDataType(ByVal OLEDataType As Integer, _
                          ByVal ColumnSize As String, _
                          ByVal NumericPrecision As Integer, _
                          ByVal NumericScale As Integer) As String

            Select Case OLEDataType
                Case 2
                    Return "Integer"
                Case 3
                    ' For this code only "-2" changes the result, to counter(1,1). "-1", "-3" and
                    ' any length all give Long.
                    Select Case ColumnSize
                        Case "-1"
                            Return "Long"
                        Case "-2"
                            Return "counter(1,1)"
                        Case Else
                            Return "Long"
                    End Select
                Case 4
                    Return "Single"
                Case 5
                    Return "Double"
                Case 6
                    Return "Money"
                Case 7
                    Return "DATETIME"
                Case 11
                    Return "BIT"
                Case 17
                    Return "BYTE"
                Case 72
                    Return "MEMO"
                Case 130 '130
                    ' An empty size and "-1" both mean MEMO. Any other text is placed unchanged
                    ' into VARCHAR(...).
                    If ColumnSize.Length = 0 = True Then
                        Return "MEMO"
                    Else
                        If ColumnSize = "-1" = True Then
                            Return "MEMO"
                        Else
                            Return "VARCHAR(" & ColumnSize & ")"
                        End If

                    End If
                Case 131
                    ' Precision 18 and scale 2 give "decimal(18,2)".
                    Return "decimal(" & NumericPrecision & "," & NumericScale & ")"
                Case 128
                    ' For this code "0" also means MEMO, unlike code 130.
                    If ColumnSize = "-1" = True Then
                        Return "MEMO"
                    Else
                        If ColumnSize = "0" = True Then
                            Return "MEMO"
                        Else
                            Return "VARCHAR(" & ColumnSize & ")"
                        End If
                    End If
                ' Every unlisted code falls back to VARCHAR with the given size, so a size of "20"
                ' gives "VARCHAR(20)".
                Case Else
                    If ColumnSize = "-1" = True Then
                        Return "MEMO"
                    Else
                        Return "VARCHAR(" & ColumnSize & ")"
                    End If
            End Select

        End Function

#End Region

#Region " Typen "
        ''' <summary>
        ''' Mapping der OleDb Datentypen auf VB Datenttypen
        ''' </summary>
        Public Structure OleDbDataTyp
            ''' <summary>
            ''' The dummy field exists because a VB Structure must declare at least one instance
            ''' member.
            ''' </summary>
            Dim dummy As String
            ''' <summary>
            ''' Varchar
            ''' </summary>
            Const DB_TEXT As String = "System.String"
            ''' <summary>
            ''' Integer 
            ''' </summary>
            Const DB_SHORT As String = "System.Int16"
            ''' <summary>
            ''' Integer
            ''' </summary>
            Const DB_INTEGER As String = "System.Int32"
            ''' <summary>
            ''' 64-Bit Ganzzahl = System.Int64
            ''' </summary>
            Const DB_LONG As String = "System.Int64"
            ''' <summary>
            ''' gleitkommzahl
            ''' </summary>
            Const DB_SINGLE As String = "System.Single"
            ''' <summary>
            ''' gleitkommazahl
            ''' </summary>
            Const DB_DOUBLE As String = "System.Double"
            ''' <summary>
            ''' Datum, Zeit sind in im System.DateTime-Wert enthalten.
            ''' </summary>
            Const DB_DATE As String = "System.DateTime"

            Const DB_BINARY As String = "System.Byte[]"

            Const DB_DECIMAL As String = "System.Decimal"

            Const DB_BOOLEAN As String = "System.Boolean"

            ''' <summary>
            ''' Container für einen Globally Unique Identifier (GUID). 
            ''' </summary>
            Const DB_GUID As String = "System.Guid"

        End Structure
#End Region

        ''' <summary>
        ''' Datestyle
        ''' </summary>
        ''' <remarks>
        ''' Referenz: SQL_Server_Books_Online -> Performance_and_Tuning -> Optimizing_Transact_SQL
        ''' </remarks>
        Public Structure styleValueDateTime
            ''' <summary>
            ''' The dummy field exists because a VB Structure must declare at least one instance
            ''' member.
            ''' </summary>
            Dim dummy As String

            ''' <summary>
            ''' dd.mm.yyyy 
            ''' </summary>
            Const German As String = "104"
            ''' <summary>
            ''' ODBC, used in Gecko MSSQL-Trace 
            ''' </summary>
            Const ODBC As String = "120"
            ''' <summary>
            ''' mm/dd/yyyy
            ''' </summary>
            Const USA As String = "101"
        End Structure

        ''' <summary>
        ''' Hinzufügen einer Datespalte in die DataTable
        ''' </summary>
        ''' <param name="dt">Datatable</param>
        ''' <param name="columNameDestination">Name der zu erstellende Date-Spalte wird in der Datatable angelegt</param>
        ''' <param name="columNameSource">Varchar-Spalte beinhalten String-Werte im Datumsformat</param>
        ''' <returns>Datatable mit Datum-Spalte</returns>
        ''' <example>
        ''' '--- Anlegen der Datumfelder ---(hochq.CPO_FromDate,hochq.CPO_ToDate)
        ''' '
        ''' 'Neue Spalten mit Werten
        ''' '---------------------------------------
        ''' dt = AddDateTimeColumn(dt, "CPO_FromDate", "CPO_FromDate_String")
        ''' dt = AddDateTimeColumn(dt, "CPO_ToDate", "CPO_ToDate_String")
        ''' </example>
        Public Shared Function AddDateTimeColumn(dt As DataTable, columNameDestination As String, columNameSource As String) As DataTable
            ' A Nothing table is returned unchanged.
            If dt Is Nothing = True Then
                Return dt
            End If
            ' Columns.Add throws if a column with this name already exists, so call this only once
            ' per destination name.
            dt.Columns.Add(columNameDestination, Type.GetType("System.DateTime"))
            For Each r As DataRow In dt.Rows()
                ' Rows whose source text is not a date get this fallback instead of DBNull.
                ' Afterwards they cannot be told apart from a real value equal to it.
                Dim dt1 As New DateTime(1900, 1, 1)
                Dim sdt As String = gecko.lib.Runtime.Check.IsVar(r(columNameSource))
                If gecko.lib.Runtime.Check.IsDate(sdt) = True Then
                    ' CDate parses with the current thread culture, so the day and month order
                    ' expected in the source text depends on the running culture.
                    dt1 = CDate(sdt)
                End If
                r(columNameDestination) = dt1
            Next
            ' AcceptChanges marks every row Unchanged. A later DataAdapter update therefore sends
            ' none of the new date values, and it treats any earlier pending edits in the table as
            ' already saved.
            dt.AcceptChanges()
            Return dt
        End Function


    End Class

End Namespace
