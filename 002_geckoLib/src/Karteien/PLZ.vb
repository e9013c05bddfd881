' Reads and maintains postcode rows of the v_plz table through DataLayer, passing the shared
' provider type pt on every call. Most lookups build SQL text with values quoted through SqlValue
' and leave out rows whose LC is 'J'. Item carries one row's editable fields and writes them back
' keyed by ID (postcode) and ZNR (postcode addition). The lookups translate between postcode plus
' addition, place name, BFS postcode id and municipality id. Delete first resolves the BFS id with
' PlzIdBfs and then uses HasReferenzItems to look for sh_Personen rows that point to it.
Imports gecko.runtime
Namespace Karteien
Public Class PLZ

    ''' <summary>
    ''' Save, Delete, UpdatePlzNamen and the existence check in DeleteOldEntries use this constant,
    ''' while the SELECT and DELETE texts spell v_plz literally, so a table rename has to touch
    ''' both.
    ''' </summary>
    Private Const cTableName = "v_plz"
    ''' <summary>
    ''' Every DataLayer call in the class uses this provider type, including the queries in
    ''' HasReferenzItems, which reads the provider from the connect string only to decide how to
    ''' write TOP.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

#Region "Datenklasse"

    ''' <summary>
    ''' Holds one v_plz row for editing. Save writes the field defaults as they stand, so an Item
    ''' whose GemeindeID was never set stores "-1".
    ''' </summary>
    Public Class Item
        Public PLZ As String = ""
        Public PlzZusatz As Short = 0
        Public OrtsName As String = ""
        Public Kanton As String = ""
        Public Land As String = ""
        Public GemeindeID As Integer = -1
        Public PlzIdBfs As String = ""
        ''' <summary>
        ''' Gemeindename, z.B. "Bern" zu PLZ 3000/00.
        ''' </summary>
        ''' <remarks>Bei NONAME steht in der Gemeindetabelle "3000/K", der Name wäre "Bern-K"</remarks>
        Public Gemeinde_NamePolitisch As String = ""
        ''' <summary>
        ''' Ordnungsnummer der Gemeinde
        ''' </summary>
        Public OrdnungsNummerPost As Integer = -1

        ''' <summary>
        ''' Updates the v_plz row whose ID equals PLZ and whose ZNR equals PlzZusatz, and returns
        ''' DataLayer's error message. For example, PLZ "3000" with PlzZusatz 0 gives the key values
        ''' {"3000", "0"}.
        ''' </summary>
        Public Function Save(ByVal benutzerLogin As String, connectString As String) As String

            ' Only the postcode is checked here; an empty PLZ returns this message before any
            ' database call.
            If Me.PLZ.Length = 0 Then
                Return "PLZ nicht definiert."
            End If

            Dim where_fieldKeys() As String = {"ID", "ZNR"}
            Dim where_fieldValues() As String = {Me.PLZ, Me.PlzZusatz.ToString()}
            ' fieldNames and fieldValues are matched by position, so a new column must be added at
            ' the same index in both arrays.
            Dim fieldNames() As String = {"ORT", "KANTON", "LAND", "GEMEINDE_ID", "PLZ_ID_BFS", "NAME_POLITISCH", "ORDNUNGSNUMMER_POST"}
            Dim fieldValues() As String = {OrtsName, Me.Kanton, Me.Land, Me.GemeindeID.ToString(), Me.PlzIdBfs, Me.Gemeinde_NamePolitisch, Me.OrdnungsNummerPost.ToString()}
            Dim err = DataLayer.UpdateRow(cTableName, where_fieldKeys, where_fieldValues, fieldNames, fieldValues, benutzerLogin, connectString, Karteien.PLZ.pt, False, False)

            Return err.ErrorMessage
        End Function

        Public Sub New()

        End Sub
    End Class

#End Region

    ''' <summary>
    ''' Builds a new list on every call, so a caller may change it without affecting others. It
    ''' holds 26 pairs of canton abbreviation and German name, in this insertion order, which is not
    ''' strictly alphabetical by code (AR comes before AI, BL before BS).
    ''' </summary>
    Public Shared Function Kantone() As List(Of KeyValuePair(Of String, String))

        Dim tbResult = New List(Of KeyValuePair(Of String, String))
        tbResult.Add(New KeyValuePair(Of String, String)("AG", "Aargau"))
        tbResult.Add(New KeyValuePair(Of String, String)("AR", "Appenzell Ausserrhoden"))
        tbResult.Add(New KeyValuePair(Of String, String)("AI", "Appenzell Innerrhoden"))
        tbResult.Add(New KeyValuePair(Of String, String)("BL", "Basel-Land"))
        tbResult.Add(New KeyValuePair(Of String, String)("BS", "Basel-Stadt"))
        tbResult.Add(New KeyValuePair(Of String, String)("BE", "Bern"))
        tbResult.Add(New KeyValuePair(Of String, String)("FR", "Freiburg"))
        tbResult.Add(New KeyValuePair(Of String, String)("GE", "Genf"))
        tbResult.Add(New KeyValuePair(Of String, String)("GL", "Glarus"))
        tbResult.Add(New KeyValuePair(Of String, String)("GR", "Graubünden"))
        tbResult.Add(New KeyValuePair(Of String, String)("JU", "Jura"))
        tbResult.Add(New KeyValuePair(Of String, String)("LU", "Luzern"))
        tbResult.Add(New KeyValuePair(Of String, String)("NE", "Neuenburg"))
        tbResult.Add(New KeyValuePair(Of String, String)("NW", "Nidwalden"))
        tbResult.Add(New KeyValuePair(Of String, String)("OW", "Obwalden"))
        tbResult.Add(New KeyValuePair(Of String, String)("SG", "St.Gallen"))
        tbResult.Add(New KeyValuePair(Of String, String)("SH", "Schaffhausen"))
        tbResult.Add(New KeyValuePair(Of String, String)("SZ", "Schwyz"))
        tbResult.Add(New KeyValuePair(Of String, String)("SO", "Solothurn"))
        tbResult.Add(New KeyValuePair(Of String, String)("TG", "Thurgau"))
        tbResult.Add(New KeyValuePair(Of String, String)("TI", "Tessin"))
        tbResult.Add(New KeyValuePair(Of String, String)("UR", "Uri"))
        tbResult.Add(New KeyValuePair(Of String, String)("VD", "Waadt"))
        tbResult.Add(New KeyValuePair(Of String, String)("VS", "Wallis"))
        tbResult.Add(New KeyValuePair(Of String, String)("ZG", "Zug"))
        tbResult.Add(New KeyValuePair(Of String, String)("ZH", "Zürich"))

        Return tbResult
    End Function

    Public Class PostcodeType
        Public Property postcodeForAddress As String

        Public Property extensionOfPostcode As String

        Public Property nameOfPlace As String

        Public Property nameOfPlaceLong As String

        Public Property kantonForPlace As String
    End Class

    ''' <summary>
    ''' Wert für ein SQL-Textliteral aufbereiten (Hochkommas verdoppeln).
    ''' </summary>
    Private Shared Function SqlValue(value As String) As String
        ' Nothing becomes an empty string, so the query compares against '' instead of failing.
        ' Doubling a quote turns d'Or into d''Or, which keeps the literal closed.
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Lists ID, ZNR, ORT, KANTON and PLZ_ID_BFS for rows whose LC is not 'J', sorted by ID and
    ''' then ZNR. An empty argument drops its filter; pPlz and pKanton must not be Nothing because
    ''' their Length is read. Example: pPlz "3000" and pKanton "" give "... WHERE LC&lt;&gt;'J' AND
    ''' ID='3000' ORDER BY ID, ZNR".
    ''' </summary>
    Public Shared Function ToTable(pPlz As String, pKanton As String, connectString As String) As DataTable

        Dim sQuery As String = "SELECT ID"
        sQuery += ", ZNR"
        sQuery += ", ORT"
        sQuery += ", KANTON"
        sQuery += ", PLZ_ID_BFS"
        sQuery += " FROM v_plz"
        sQuery += " WHERE LC<>'J'"

        If pPlz.Length <> 0 Then
            sQuery += " AND ID='" & SqlValue(pPlz) & "'"
        End If
        If pKanton.Length <> 0 Then
            sQuery += " AND KANTON='" & SqlValue(pKanton) & "'"
        End If

        sQuery += " ORDER BY ID, ZNR"
        Return DataLayer.GetData(sQuery, Nothing, connectString, pt, "", Nothing)

    End Function

    ''' <summary>
    ''' Returns the complete row for one postcode and addition through DataLayer.GetDataRow. Rows
    ''' whose LC is 'J' are left out.
    ''' </summary>
    Public Shared Function ToRow(plz As String, plzZusatz As String, connectString As String) As DataRow

        Dim sQuery As String = "SELECT * FROM v_plz"

        sQuery += " WHERE ID='" & SqlValue(plz) & "'"
        sQuery += " AND ZNR='" & SqlValue(plzZusatz) & "'"
        sQuery += " AND LC<>'J'"
        sQuery += " ORDER BY ID"
        sQuery += ", ZNR"

        Return DataLayer.GetDataRow(sQuery, Nothing, connectString, pt, True, "", Nothing)
    End Function

    ''' <summary>
    ''' Works on a DataTable the caller has already loaded and never touches the database. The
    ''' values go unquoted into a DataTable.Select expression such as "ID=3000 AND ZNR=0". It
    ''' returns ORT of the first matching row, or an empty string when nothing matches.
    ''' </summary>
    Public Shared ReadOnly Property Ortsname_TOCHECK(pPLZ As String, pPlzZusatz As String, queryTablePLZ As DataTable) As String
        Get
            Dim sQuery As String
            Dim tbRows() As DataRow
            Dim sOrtsname As String = String.Empty

            sQuery = "ID=" & pPLZ
            sQuery &= " AND ZNR=" & pPlzZusatz
            tbRows = queryTablePLZ.Select(sQuery)
            If tbRows.Length <> 0 Then
                sOrtsname = Format.ToString(tbRows(0).Item("ORT"))
            End If
            Return sOrtsname
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other lookups, this query has no LC filter, so a row whose LC is 'J' can still
    ''' supply the place name.
    ''' </summary>
    Public Shared ReadOnly Property Ortsname(pPLZ As String, pPlzZusatz As String, connectString As String) As String
        Get
            Dim sQuery As String = "SELECT ORT"
            sQuery += " FROM v_plz"
            sQuery += " WHERE ID='" & SqlValue(pPLZ) & "'"
            sQuery += " AND ZNR='" & SqlValue(pPlzZusatz) & "'"

            Dim sOrtsname As String = DataLayer.GetSingleStringValue(sQuery, Nothing, connectString, pt, "", Nothing)
            Return sOrtsname
        End Get
    End Property

    ''' <summary>
    ''' BFS-Nr. aus Postleitzahl-Postleitzahlzusatz ermitteln.
    ''' </summary>
    Public Shared Function PlzIdBfs(pPlzNr As String, pPlzZusatz As String, connectString As String, Optional pPlzOrtName As String = "") As String

        ' When an addition is given and pPlzOrtName is empty, the first row's PLZ_ID_BFS is taken.
        ' Otherwise it takes the first row whose ORT contains pPlzOrtName, ignoring case. Because
        ' every string contains "", an empty name with an empty addition also yields the first
        ' row. Example: "3000", "", "bern" matches ORT "Bern". With no match the result stays
        ' empty.
        Dim nPlzIdBfs As String = ""
        Dim sQuery As String = "SELECT PLZ_ID_BFS"
        sQuery += ", ORT"
        sQuery += " FROM v_plz"
        sQuery += " WHERE ID='" & SqlValue(pPlzNr) & "'"
        If pPlzZusatz.Length <> 0 Then
            sQuery += " AND ZNR='" & SqlValue(pPlzZusatz) & "'"
        End If
        sQuery += " AND LC<>'J'"

        Dim tbQuery = DataLayer.GetData(sQuery, Nothing, connectString, pt, "", Nothing)

        If Not tbQuery Is Nothing Then

            For Each rRow As DataRow In tbQuery.Rows

                ' The VB And operator evaluates both conditions here, so pPlzOrtName must not be
                ' Nothing.
                If pPlzZusatz.Length <> 0 And pPlzOrtName.Length = 0 Then
                    nPlzIdBfs = Format.ToString(rRow.Item("PLZ_ID_BFS"))
                    Exit For
                Else
                    Dim l_OrtsnameAusTbPLZ As String = Format.ToString(rRow.Item("ORT"))
                    If l_OrtsnameAusTbPLZ.ToLower.Contains(pPlzOrtName.ToLower) Then
                        nPlzIdBfs = Format.ToString(rRow.Item("PLZ_ID_BFS"))
                        Exit For
                    End If
                End If
            Next 'rRow
        End If ' Not tbQuery is nothing Then
        Return nPlzIdBfs

    End Function

    ''' <summary>
    ''' ORT must match exactly, with the case handled by the database comparison, unlike the
    ''' substring match in PlzIdBfs. The single value comes from DataLayer.GetSingleStringValue.
    ''' </summary>
    Public Shared Function GemeindeIdByPlzAndOrt(pPLZ As String, pOrtsname As String, connectString As String) As String

        Dim sQuery As String = "SELECT GEMEINDE_ID"
        sQuery += " FROM v_plz"
        sQuery += " WHERE ID='" & SqlValue(pPLZ) & "'"
        sQuery += " AND ORT='" & SqlValue(pOrtsname) & "'"
        sQuery += " AND LC<>'J'"

        Dim nGemeindeID As String = DataLayer.GetSingleStringValue(sQuery, Nothing, connectString, pt, "", Nothing)
        Return nGemeindeID

    End Function


    ''' <summary>
    ''' Looks up the municipality id by BFS postcode id, leaving out rows whose LC is 'J'.
    ''' </summary>
    Public Shared Function GemeindeIdByBfsID(pPlzIdBfs As String, connectString As String) As String

        Dim sQuery As String = "SELECT GEMEINDE_ID"
        sQuery += " FROM v_plz"
        sQuery += " WHERE PLZ_ID_BFS='" & SqlValue(pPlzIdBfs) & "'"
        sQuery += " And LC<>'J'"

        Dim nGemeindeID As String = DataLayer.GetSingleStringValue(sQuery, Nothing, connectString, pt, "", Nothing)
        Return nGemeindeID

    End Function

    ''' <summary>
    ''' Public entry point that only forwards to the private PlzNrAndNameOrt.
    ''' </summary>
    Public Shared Function PlzNrAndNameOrtByPlzIdBfs(pPlzIdBfs As String, connectString As String) As String()

        Dim tbPLZNrAndNameOrt As String() = PlzNrAndNameOrt(pPlzIdBfs, connectString)
        Return tbPLZNrAndNameOrt

    End Function

    ''' <summary>
    ''' Returns {ID, ORT} from the row DataLayer.GetDataRow delivers, or {"", ""} when there is
    ''' none. The query has no ORDER BY, so if a municipality has several postcodes the query itself
    ''' does not fix which one is returned.
    ''' </summary>
    Public Shared Function PlzNrAndNameOrtByGemeindeID(pGemeindeID As String, connectString As String) As String()
        Dim sQuery As String
        Dim rrowPLZ As DataRow

        Dim tbPLZNrAndNameOrt() As String = {"", ""}

        sQuery = "SELECT v_plz.ID"
        sQuery &= ", v_plz.ORT"
        sQuery &= " FROM v_plz"
        sQuery &= " WHERE v_plz.GEMEINDE_ID='" & SqlValue(pGemeindeID) & "'"
        sQuery &= " AND v_plz.LC<>'J'"

        rrowPLZ = DataLayer.GetDataRow(sQuery, Nothing, connectString, pt, True, "", Nothing)
        If Not rrowPLZ Is Nothing Then
            tbPLZNrAndNameOrt(0) = Format.ToString(rrowPLZ.Item("ID"))
            tbPLZNrAndNameOrt(1) = Format.ToString(rrowPLZ.Item("ORT"))
        End If

        Return tbPLZNrAndNameOrt

    End Function

    ''' <summary>
    ''' Same two-element result as PlzNrAndNameOrtByGemeindeID, {postcode, place} or {"", ""}, but
    ''' selected by PLZ_ID_BFS.
    ''' </summary>
    Private Shared Function PlzNrAndNameOrt(pPlzIdBfs As String, connectString As String) As String()

        Dim sQuery As String
        Dim rRowPLZ As DataRow

        Dim tbPLZNrAndNameOrt() As String = {"", ""}

        sQuery = "SELECT ID"
        sQuery += ", ORT"
        sQuery += " FROM v_plz"
        sQuery += " WHERE PLZ_ID_BFS='" & SqlValue(pPlzIdBfs) & "'"
        sQuery += " AND LC<>'J'"

        rRowPLZ = DataLayer.GetDataRow(sQuery, Nothing, connectString, pt, True, "", Nothing)
        If Not rRowPLZ Is Nothing Then
            tbPLZNrAndNameOrt(0) = Format.ToString(rRowPLZ.Item("ID"))
            tbPLZNrAndNameOrt(1) = Format.ToString(rRowPLZ.Item("ORT"))
        End If

        Return tbPLZNrAndNameOrt

    End Function

    ''' <summary>
    ''' Returns a two-element array in which index 0 holds a summary message and index 1 holds
    ''' DataLayer's detail message. Both being empty means the delete call reported no error.
    ''' </summary>
    Public Shared Function Delete(pPLZ As String, pPlzZusatz As String, connectString As String) As String()

        ' Ort löschen. Dies kann nur Erfolgreich sein, wenn kein Eintrag auf den Ort verweist.
        '*********************************************************************************

        Dim dbResult As DataLayer.DbOperationResult
        Dim tbErrors() As String = {"", ""}
        Dim sPlz_ID_BFS As String

        '1. Falls vorhanden, Personentabelle auf Referenzen prüfen. Die Personentabelle enthält auch die Referenzen
        'von Unternehmungen. Falls ok, dann können alle anderen Tabellen keine Referenzen enthalten.
        '------------------------------------------------------------------------------------------------------------
        If DataLayer.DbTableExists("sh_Personen", connectString, pt, "LC") Then

            ' An empty place name is passed, so PlzIdBfs takes the first matching row. If no BFS
            ' id is found, the reference check is skipped and the delete goes ahead.
            sPlz_ID_BFS = Karteien.PLZ.PlzIdBfs(pPLZ, pPlzZusatz, connectString, "")
            If sPlz_ID_BFS.Length <> 0 Then
                If HasReferenzItems(sPlz_ID_BFS, connectString) Then
                    ' Only index 0 is filled in this case, and no delete is attempted.
                    tbErrors(0) = "Bei Eintrag " & sPlz_ID_BFS & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                    Return tbErrors
                End If
            End If
        End If

        '2. Eintrag löschen
        '------------------
        Dim where_fieldKeys() As String = {"ID", "ZNR"}
        Dim where_fieldValues() As String = {pPLZ, pPlzZusatz}
        ' Deletes by the same ID/ZNR key that Save and UpdatePlzNamen update.
        dbResult = DataLayer.DeleteRow(cTableName, where_fieldKeys, where_fieldValues, connectString, pt)
        'Check if problems
        '*****************
        If dbResult.ErrorMessage.Length <> 0 Then
            ' The summary shows the key as postcode/addition, for example "3000/0", and the
            ' provider's text goes to index 1.
            tbErrors(0) = pPLZ & "/" & pPlzZusatz & " konnte in der Datenbank nicht gelöscht werden."
            tbErrors(1) = dbResult.ErrorMessage
        End If

        Return tbErrors

    End Function

    ''' <summary>
    ''' Es wird überprüft, ob irgendwo (auch Historische Sätze) Referenzen zur PLZ bestehen.
    ''' </summary>
    ''' <param name="pPlzIdBfs">Primary Key bei der BFS Postleitzahl-Tabelle</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Ganz korrekt ist es nicht, da die ID_BFS historisch identisch bleibt.</remarks>
    Private Shared Function HasReferenzItems(pPlzIdBfs As String, connectString As String) As Boolean

        ' Checks three sh_Personen columns, one query each, and returns True as soon as one query
        ' yields a non-empty LC. The provider is read from the connect string and compared by its
        ' name "Firebird", which decides only whether TOP 1 is written into the query.
        Dim isFirebird As Boolean = False
        Dim tbReferenzFelder() As String

        'Bei Firebird ohne QueryHint TOP abfragen
        Dim providerType As DataLayer.ProviderType = DataLayer.GetProviderType(connectString)
        If providerType.ToString() = "Firebird" Then
            isFirebird = True
        End If

        Dim sQuery As String
        Dim sResult As String

        'Für alle Referenzen auf Dossier
        tbReferenzFelder = {"ZVR_PLZ_ID", "UST_PLZ_ID", "AUF_PLZ_ID"}
        For i As Integer = 0 To tbReferenzFelder.Length - 1
            sQuery = ""

            If isFirebird Then
                sQuery = "SELECT LC FROM sh_Personen"
            Else
                sQuery = "SELECT TOP 1 LC FROM sh_Personen"
            End If

            ' The column name comes from the fixed array and only the id passes through SqlValue.
            ' Example: "SELECT TOP 1 LC FROM sh_Personen WHERE ZVR_PLZ_ID='...' AND LC<>'J'".
            sQuery = sQuery & " WHERE " & tbReferenzFelder(i) & "='" & SqlValue(pPlzIdBfs) & "'"
            sQuery &= " AND LC<>'J'"
            sResult = DataLayer.GetSingleStringValue(sQuery, Nothing, connectString, pt, "", Nothing)
            ' An empty result from GetSingleStringValue counts as no reference, so a matching
            ' person row with an empty LC does not block the delete.
            If sResult.Length <> 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Delete all obsolet PLZ-Entries
    ''' </summary>
    ''' <remarks>
    ''' Alle Plz-Einträge, bei denen ZNR Null ist (importierte Gemeinden ohne Bezug zur PLZ-Tabelle)
    ''' </remarks>
    Public Shared Function DeleteOldEntries(connectString As String) As String

        ' Runs only when v_plz exists (checked with LC as the field argument) and has a ZNR
        ' column; otherwise it returns "" without touching the database.
        If DataLayer.DbTableExists(cTableName, connectString, pt, "LC") = True _
            AndAlso DataLayer.DbFieldExists(cTableName, "ZNR", connectString, pt) = True Then
            Dim dbresult As DataLayer.DbOperationResult
            ' Removes every row whose ZNR is NULL, whatever its LC value, and returns DataLayer's
            ' error message.
            Dim sQuery As String = "DELETE FROM v_plz"
            sQuery += " WHERE ZNR IS NULL"
            dbresult = DataLayer.ExecuteSqlCommand(sQuery, connectString, pt)
            Return dbresult.ErrorMessage
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Updates only ORT and ORTSNAME_LANG on the ID/ZNR key and always records "IMPORT" as the
    ''' user. The error message is returned unchanged.
    ''' </summary>
    Public Shared Function UpdatePlzNamen(plz As String, plzZusatz As String, nameKurz As String, nameLang As String, connectString As String) As String

        Dim where_fieldKeys() As String = {"ID", "ZNR"}
        Dim where_fieldValues() As String = {plz, plzZusatz.ToString()}
        Dim fieldNames() As String = {"ORT", "ORTSNAME_LANG"}
        Dim fieldValues() As String = {nameKurz, nameLang}
        ' Eintrag in Datenbank updaten
        Dim err = DataLayer.UpdateRow(cTableName, where_fieldKeys, where_fieldValues, fieldNames, fieldValues, "IMPORT", connectString, pt, False, False)

        ' Bei Fehler Meldung machen
        Return err.ErrorMessage
    End Function

    ''' <summary>
    ''' Returns True when no row with this ID/ZNR and an LC other than 'J' exists, meaning the key
    ''' can be used. A matching row whose LC is empty is treated the same as no row.
    ''' </summary>
    Public Shared Function IsUnique(pPLZ As String, pPlzZusatz As String, connectString As String) As Boolean

        Dim sLC As String
        Dim sQuery As String

        sQuery = "SELECT LC From v_plz"
        sQuery += " WHERE ID='" & SqlValue(pPLZ) & "'"
        sQuery += " AND ZNR='" & SqlValue(pPlzZusatz) & "'"
        sQuery += " AND LC<>'J'"
        sLC = DataLayer.GetSingleStringValue(sQuery, Nothing, connectString, pt, "", Nothing)
        If sLC.Length = 0 Then
            Return True
        End If

        Return False
    End Function

End Class
End Namespace
