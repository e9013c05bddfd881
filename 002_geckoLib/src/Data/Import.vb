Imports gecko.[lib].Runtime

Namespace Data
''' <summary>
''' Copies rows from a DataTable into a target table, optionally skipping rows whose key values
''' already exist.
''' </summary>
Public Class Import

    Private _mstrBenutzerID As String
    Private _mbCheckIfRecIsVorhanden As Boolean
    Private _mConnectString As String
    Private _mstrTableName As String
    'Tabelle "Import" muss gleich wie das Ziel aufgebaut sein, kopieren und Filter setzen
    Private _mdt As DataTable
    Private _mintAnzColums As Integer
    Public Sub New(dt As DataTable, strTableName As String, checkIfRecIsVorhanden As Boolean, benutzerLogin As String, connectString As String)
        _mdt = dt
        _mstrTableName = strTableName
        _mbCheckIfRecIsVorhanden = checkIfRecIsVorhanden
        _mstrBenutzerID = benutzerLogin
        _mConnectString = connectString
        ' Upper bound rather than count, because ReDim takes the last index. For example, 9
        ' columns give 8, which gives arrays of 9.
        _mintAnzColums = dt.Columns.Count - 1
    End Sub
    ''' <summary>
    ''' Returns "" when the row was written or skipped as existing, otherwise the error prefixed
    ''' with the table name.
    ''' </summary>
    Public Function SaveDatensatz(dr As DataRow, addWithParameter As Boolean) As String

        Dim intPos As Integer, strError As String
        Dim arrKeyFields$(), arrKeyValues$(), arrParamFields$(), arrParamValues$(), strPATABTYP$

        'Keyfields und Keyvalues suchen
        If _mstrTableName.ToUpper = "Stamm".ToUpper Then
            Dim strTYP As String = Check.IsVar(dr.Item("TYP"))
            arrKeyFields = Db.GetKeyFields(_mstrTableName, strTYP)
            ReDim arrKeyValues(CInt(arrKeyFields.Length - 1))
            For i As Integer = 0 To arrKeyFields.Length - 1
                arrKeyValues(i) = Check.IsVar(dr.Item(arrKeyFields(i)))
            Next
        ElseIf _mstrTableName.ToUpper = "PenAdr".ToUpper Then
            strPATABTYP = Check.IsVar(dr.Item("TYP"))
            If strPATABTYP = "U" Then
                arrKeyFields = Db.GetKeyFields(_mstrTableName, strPATABTYP)
                ReDim arrKeyValues(CInt(arrKeyFields.Length - 1))
                For i As Integer = 0 To arrKeyFields.Length - 1
                    arrKeyValues(i) = Check.IsVar(dr.Item(arrKeyFields(i)))
                Next
            Else
                arrKeyFields = Db.GetKeyFields(_mstrTableName, "")
                If arrKeyFields Is Nothing Then
                    Return "key values for table " & _mstrTableName & " not defined."
                Else
                    ReDim arrKeyValues(CInt(arrKeyFields.Length - 1))
                    For i As Integer = 0 To arrKeyFields.Length - 1
                        arrKeyValues(i) = Check.IsVar(dr.Item(arrKeyFields(i)))
                    Next
                End If
            End If
        Else
            arrKeyFields = Db.GetKeyFields(_mstrTableName, "")
            If arrKeyFields Is Nothing Then
                Return "key values for table " & _mstrTableName & " not defined."
            Else
                ReDim arrKeyValues(CInt(arrKeyFields.Length - 1))
                For i As Integer = 0 To arrKeyFields.Length - 1
                    arrKeyValues(i) = Check.IsVar(dr.Item(arrKeyFields(i)))
                Next
            End If
        End If

        'Datensatz schreiben
        intPos = 0
        ReDim arrParamFields(_mintAnzColums), arrParamValues(_mintAnzColums)
        For Each dc As DataColumn In _mdt.Columns
            Dim strValue As String = Check.IsVar(dr.Item(dc.ColumnName))
            'Defaultvalue definieren
            If strValue.Length = 0 Then strValue = Db.GetDefaultValue(dc.ColumnName, _mstrTableName)
            arrParamFields(intPos) = dc.ColumnName
            arrParamValues(intPos) = strValue
            intPos += 1
        Next
        strError = ""
        If _mbCheckIfRecIsVorhanden Then
            ' An existing record is skipped without an error.
            If Not Db.RecIsAdded(_mstrTableName, arrKeyFields, arrKeyValues, _mConnectString, Nothing) Then
                strError = Db.RecAdd(_mstrTableName, arrParamFields, arrParamValues, _mstrBenutzerID, _mConnectString, True)
            End If
        Else
            strError = Db.RecAdd(_mstrTableName, arrParamFields, arrParamValues, _mstrBenutzerID, _mConnectString, True)
        End If
        If strError.Length Then
            Return ("Tabelle " & _mstrTableName & ": " & strError)
        Else
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' Only .mdb files are accepted (extension compared case-insensitively) and opened through Jet
    ''' 4.0. Returns "" on success, otherwise the collected error texts.
    ''' </summary>
    Public Shared Function ImportFile(tableName As String, sourceFile As String, addWithParameter As Boolean, connectString As String) As String

        Dim strError As String, strError1 As String, strFile As String
        If tableName.Length = 0 Then Return "Table name not defined."
        If connectString.Length = 0 Or sourceFile.Length = 0 Then Return "Database Connection or File Name not defined."
        'Provider und Source
        strFile = ""
        If sourceFile.ToLower.EndsWith(".mdb") Then
            strFile = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sourceFile
        Else
            Return "File must be a Microsoft Access Database."
        End If

        Dim strSQL As String = ""
        strError = ""
        Try
            Dim toTry As New Update(strFile, Nothing)
            'Mit den aktuell gültigen Feldern des Updates abgleichen
            Dim sDummy$ = toTry.DeleteUnusedTablesAndFields
            If sDummy.Length Then
                strError = "DeleteUnusedTablesAndFields(): " & sDummy
                GoTo EndOfImport
            End If

            Dim bTableCreated As Boolean
            bTableCreated = False

            If Db.TableExists(tableName, connectString, Nothing) = False Then
                'Falls Tabelle nicht vorhanden ist, Tabelle anlegen
                sDummy = Db.DbTableCreate(tableName, connectString, Nothing)
                If sDummy.Length = 0 Then
                    bTableCreated = True
                Else
                    strError = "DbTableCreate(" & tableName & "): " & sDummy
                    GoTo EndOfImport
                End If
            End If

            'Die Source-Daten einlesen
            strSQL = "Select * From " & tableName
            Dim dtSource As DataTable = Db.GetDataTable(strSQL, strFile, Db.ConnectionType.Missing)
            If dtSource IsNot Nothing Then
                Dim bCheckIfRecIsVorhanden As Boolean = True
                ' A table created just now is empty, so the duplicate check is skipped.
                If bTableCreated Then bCheckIfRecIsVorhanden = False
                Dim importer As New Import(dtSource, tableName, bCheckIfRecIsVorhanden, "SYSTEM", connectString)
                For Each dr As DataRow In dtSource.Rows
                    strError1 = importer.SaveDatensatz(dr, addWithParameter)
                    If strError1.Length Then strError = strError & "ImportRow(" & tableName & "): " & strError1
                Next
            End If
        Catch ex As Exception
            strError = "Unexpected Error: " & ex.Message.ToString
        End Try
EndOfImport:
        Return strError

    End Function
    Public Shared Function Delete(pType As String, connectString As String) As String
        Dim strSQL As String, strError As String
        ' Doubling single quotes keeps the type inside the SQL string literal.
        If pType IsNot Nothing Then pType = pType.Replace("'", "''")
        strSQL = "DELETE FROM Import"
        strSQL &= " WHERE TYPE='" & pType & "'"
        strError = Db.DbsExecuteNoneQuery(strSQL, connectString)
        Return strError
    End Function
    Public Shared Function Save(pType As String, pData As dataToSave, connectString As String) As String
        Dim strBenutzerID As String = "SYSTEM"
        Dim strError As String
        ' Field names and values are paired by position, so both arrays must keep the same order.
        Dim arr$() = {"TYPE", "ID", "BEZ1", "NACHNAME", "RUFNAME", "STRASSE", "PLZ", "ORT", "BEZ2"}
        Dim val$() = {pType, pData.Nummer, pData.Name, pData.Nachname, pData.Vorname, pData.Strasse, pData.PLZ, pData.Ort, pData.AdressZusatzzeile}
        strError = Db.RecAdd("Import", arr, val, strBenutzerID, connectString, False)
        If strError.Length Then Return strError
        Return strError
    End Function

    ''' <summary>
    ''' Maps to Import columns: Nummer to ID, Name to BEZ1, Nachname to NACHNAME, Vorname to
    ''' RUFNAME, Strasse to STRASSE, PLZ to PLZ, Ort to ORT, AdressZusatzzeile to BEZ2.
    ''' </summary>
    Public Structure dataToSave
        Public Nummer As String
        Public Name As String
        Public Nachname As String
        Public Vorname As String
        Public Strasse As String
        Public PLZ As String
        Public Ort As String
        Public AdressZusatzzeile As String
    End Structure

    ''' <summary>
    ''' Result of saving one address of an outside system: ErrMsg "" means success, AdressID is
    ''' the gecko Adresse.ID. A Structure, so callers can use it unassigned or set to Nothing.
    ''' </summary>
    Public Structure resultAdrSave
        Public HasError As Boolean
        Public ErrMsg As String
        Public AdressID As String
    End Structure

    ''' <summary>
    ''' Filled by SetRangeAdressID for one case as parenthesised lists of quoted values for an SQL
    ''' IN, e.g. "('12','34')", or "" when the case has none.
    ''' </summary>
    Public Shared m_InRangeSubjektID As String = ""
    Public Shared m_InRangeAdressID As String = ""

    ''' <summary>
    ''' Sets m_InRangeAdressID to the addresses of one case (module BAKO: PenAdr by FALLID,
    ''' otherwise PendenzAdr by BEREICH and FALLID) and m_InRangeSubjektID to their non-empty
    ''' external numbers (Adresse.ADRNREXT).
    ''' </summary>
    Public Shared Sub SetRangeAdressID(modulID As String, fallID As String, bereichID As String, connectString As String)
        m_InRangeSubjektID = ""
        m_InRangeAdressID = ""
        Dim keys As New List(Of DataColumn)
        Dim tbl As String = "PendenzAdr"
        If modulID = Karteien.Mandant.Gruppe.Baukontrolle Then tbl = "PenAdr"
        Dim sql As String = "SELECT DISTINCT " & tbl & ".ID, Adresse.ADRNREXT FROM " & tbl
        sql &= " LEFT JOIN Adresse ON (" & tbl & ".ID=Adresse.ID)"
        sql &= " WHERE " & tbl & ".FALLID=@FALLID"
        keys.Add(DataLayer.CreateDataColumn("FALLID", fallID))
        If tbl = "PendenzAdr" Then
            sql &= " AND PendenzAdr.BEREICH=@BEREICH"
            keys.Add(DataLayer.CreateDataColumn("BEREICH", bereichID))
        End If
        Dim dt As DataTable = DataLayer.GetData(sql, keys.ToArray, connectString, DataLayer.ProviderType.SqlServer, "", Nothing)
        If dt Is Nothing Then Return
        Dim ids As String = "", subjekte As String = ""
        For Each dr As DataRow In dt.Rows
            ids &= ",'" & Check.IsVar(dr("ID")).Replace("'", "''") & "'"
            Dim nr As String = Check.IsVar(dr("ADRNREXT")).Trim
            If nr.Length <> 0 And nr <> "-" Then subjekte &= ",'" & nr.Replace("'", "''") & "'"
        Next
        If ids.Length Then m_InRangeAdressID = "(" & ids.Substring(1) & ")"
        If subjekte.Length Then m_InRangeSubjektID = "(" & subjekte.Substring(1) & ")"
    End Sub

    ''' <summary>
    ''' Reference table gecko Adresse.ID (column ID) to external number (column AdrNrExt) of the
    ''' addresses that have one, optionally limited to an IN list of IDs and to one external number.
    ''' withNames adds BEZ1, NACHNAME, RUFNAME and PLZ for FindAdresse and then takes addresses
    ''' without an external number too. Always a table with these columns, possibly empty.
    ''' </summary>
    Public Shared Function GetAdressReferenzen(inRangeAdressID As String, connectString As String, subjektID As String, withNames As Boolean) As DataTable
        Dim keys As New List(Of DataColumn)
        Dim sql As String = "SELECT ID, ADRNREXT AS AdrNrExt"
        If withNames Then sql &= ", BEZ1, NACHNAME, RUFNAME, PLZ"
        sql &= " FROM Adresse WHERE 1=1"
        If Not withNames Then sql &= " AND ADRNREXT IS NOT NULL AND ADRNREXT<>'' AND ADRNREXT<>'-'"
        Dim inRange() As String = {}
        If inRangeAdressID.Length Then
            inRange = inRangeAdressID.Trim("("c, ")"c).Split(","c)
            For i As Integer = 0 To inRange.Length - 1
                inRange(i) = inRange(i).Trim("'"c).Replace("''", "'")
            Next
            sql &= DataLayer.CreateOperator(DataLayer.CreateWhereClauseRequest.And, DataLayer.CreateOperatorRequest.IN, "", "ID", "@", inRange)
        End If
        If subjektID.Length Then
            sql &= " AND ADRNREXT=@ADRNREXT"
            keys.Add(DataLayer.CreateDataColumn("ADRNREXT", subjektID))
        End If
        Dim dt As DataTable = DataLayer.GetData(sql, If(keys.Count, keys.ToArray, Nothing), connectString, DataLayer.ProviderType.SqlServer, "ID", inRange)
        If dt Is Nothing Then
            dt = New DataTable("Adresse")
            dt.Columns.Add("ID", GetType(String))
            dt.Columns.Add("AdrNrExt", GetType(String))
            If withNames Then
                For Each c As String In {"BEZ1", "NACHNAME", "RUFNAME", "PLZ"}
                    dt.Columns.Add(c, GetType(String))
                Next
            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' gecko ID for an external number in a table from GetAdressReferenzen, retried with the
    ''' alternative number when nothing is found. "" for no match, "none" for several.
    ''' </summary>
    Public Shared Function AdressIDGecko(adrNrExtern As String, dt As DataTable, adrNrExternAlt As String) As String
        If dt Is Nothing Then Return ""
        Dim rows() As DataRow = dt.Select("AdrNrExt='" & adrNrExtern.Replace("'", "''") & "'")
        If rows.Length = 0 And adrNrExternAlt.Length <> 0 Then rows = dt.Select("AdrNrExt='" & adrNrExternAlt.Replace("'", "''") & "'")
        If rows.Length = 1 Then Return Check.IsVar(rows(0)("ID"))
        If rows.Length > 1 Then Return "none"
        Return ""
    End Function

    ''' <summary>
    ''' Looks a person up in a table from GetAdressReferenzen(…, True): with a first name by
    ''' NACHNAME, RUFNAME and (when given) PLZ as Adresse.FindPerson, otherwise by BEZ1 and PLZ as
    ''' Adresse.FindKontaktByFullName. The ID of exactly one match, else "".
    ''' </summary>
    Public Shared Function FindAdresse(fullName As String, nachname As String, vorname As String, plz As String, dt As DataTable) As String
        If dt Is Nothing Then Return ""
        Dim filter As String
        If vorname.Length Then
            filter = "NACHNAME='" & nachname.Replace("'", "''") & "' AND RUFNAME='" & vorname.Replace("'", "''") & "'"
            If plz.Length Then filter &= " AND PLZ='" & plz.Replace("'", "''") & "'"
        Else
            filter = "BEZ1='" & fullName.Replace("'", "''") & "' AND PLZ='" & plz.Replace("'", "''") & "'"
        End If
        Dim rows() As DataRow = dt.Select(filter)
        If rows.Length = 1 Then Return Check.IsVar(rows(0)("ID"))
        Return ""
    End Function

    ''' <summary>
    ''' Result of OpenExcelFile: the sheet's rows, or Nothing when it could not be read.
    ''' </summary>
    Public Class ConnectExcel
        Public DataTable As DataTable
    End Class

    ''' <summary>
    ''' Reads one sheet of an Excel file through OLE DB; provider and version from section EXCEL
    ''' (pProvider, pVersion) of the config file. Windows only (OLE DB).
    ''' </summary>
    Public Shared Function OpenExcelFile(fileName As String, tableName As String, configFile As String) As ConnectExcel
        Dim result As New ConnectExcel
        Dim provider As String = Umgebung.GetPrivateINIString("EXCEL", "pProvider", "Microsoft.Jet.OLEDB.4.0", configFile)
        Dim version As String = Umgebung.GetPrivateINIString("EXCEL", "pVersion", "8.0", configFile)
        Dim conn As String = "Provider=" & provider & ";Data Source=" & fileName & ";Extended Properties=Excel " & version & ";"
        result.DataTable = Db.GetDataTable("Select * From [" & tableName & "$]", conn, Db.ConnectionType.Missing)
        Return result
    End Function
End Class
End Namespace
