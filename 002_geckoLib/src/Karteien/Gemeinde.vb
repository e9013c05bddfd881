' Reads and writes records in v_gemeinde. Item holds one record and saves it as an update when the
' ID already exists, or as an insert when it does not. The shared functions load code lists, look
' up a name, check that an ID is unique, and delete an ID only when no referencing rows are found.
' Rows whose LC is 'J' are excluded from every read here, but Delete removes rows by ID alone.
' Item.Save fills a missing Kanton code with Kanton.GetKürzel.
Imports gecko.lib.Data

Namespace Karteien
    Public Class Gemeinde
        ''' <summary>
        ''' Used by Item.Save; the queries in the shared functions name v_gemeinde directly.
        ''' </summary>
        Private Const cTableName As String = "v_gemeinde"

        Public Class Item
            ''' <summary>
            ''' KeinImport turns on the uniqueness check and the writing of the two validity columns
            ''' in Save; VerzeichnisBfs skips both.
            ''' </summary>
            Public Enum KindOfImport
                KeinImport = 0
                VerzeichnisBfs = 1
            End Enum

            Public Gemeinde_ID As Long = 0
            Public Gemeinde_Name As String = ""
            Public Gemeinde_Kanton As String = ""
            Public Gemeinde_KantonID As Long = 0
            Public Gemeinde_GültigVon As String = ""
            Public Gemeinde_GültigBis As String = ""

            ''' <summary>
            ''' Returns its own message when the ID is below 1 or is not unique; otherwise it
            ''' returns whatever Db.RecEdit or Db.RecAdd returns.
            ''' </summary>
            Public Function Save(ByVal typeOfImport As KindOfImport, ByVal benutzerLogin As String,
                                 ByVal connectString As String) As String
                If Gemeinde_ID < 1 Then Return "ID nicht definiert."
                ' An empty Kanton code is derived from the numeric ID, e.g. KantonID 2 gives "BE"
                ' and an unknown ID gives "-1".
                If Gemeinde_Kanton.Length = 0 Then Gemeinde_Kanton = Kanton.GetKürzel(Gemeinde_KantonID)
                If typeOfImport = KindOfImport.KeinImport AndAlso
                    Not GemeindeIdIsUnique(Gemeinde_ID, connectString) Then
                    Return "Gemeinde " & Gemeinde_ID.ToString & " nicht eindeutig. Datensatz kann nicht gespeichert werden."
                End If

                Dim keyFieldNames() As String = {DefTbl.ID}
                Dim keyValue() As String = {Gemeinde_ID.ToString()}
                Dim fields() As String
                Dim values() As String
                fields = {DefTbl.ID, DefTbl.BEZ, DefTbl.KANTON, DefTbl.KANTON_ID}
                values = {Gemeinde_ID.ToString(), Gemeinde_Name, Gemeinde_Kanton, Gemeinde_KantonID.ToString()}
                If typeOfImport = KindOfImport.KeinImport Then
                    ' ReDim Preserve grows both arrays from 4 to 6 elements and keeps the first
                    ' four, so fields(i) stays paired with values(i).
                    ReDim Preserve fields(5) : ReDim Preserve values(5)
                    fields(4) = "GULTIGVON" : fields(5) = "GULTIGBIS"
                    values(4) = Gemeinde_GültigVon : values(5) = Gemeinde_GültigBis
                End If

                Dim resp As String = String.Empty
                ' The existence check on the ID decides between editing the existing row and
                ' adding a new one.
                If Db.RecIsAdded(cTableName, keyFieldNames, keyValue, connectString, Nothing) Then
                    resp = Db.RecEdit(cTableName, fields, values, keyFieldNames, keyValue, benutzerLogin, connectString, False)
                Else
                    resp = Db.RecAdd(cTableName, fields, values, benutzerLogin, connectString, False)
                End If
                Return resp
            End Function
        End Class

        Public Structure DefTbl
            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const KANTON As String = "KANTON"
            Public Const KANTON_ID As String = "KANTON_ID"
            Public Const GULTIGVON As String = "GULTIGVON"
            Public Const GULTIGBIS As String = "GULTIGBIS"
        End Structure

        Public Shared Function LoadCodes(ByVal connectString As String) As DataTable
            Dim dt As DataTable
            ' Sorted by ID, whereas the Kanton lists are sorted by BEZ.
            Dim sqlStmt = "Select ID, BEZ From v_gemeinde"
            sqlStmt += " Where LC<>'J'"
            sqlStmt += " Order By ID"
            dt = Db.GetDataTable(sqlStmt, connectString, Db.ConnectionType.Missing)
            Return dt
        End Function

        Public Shared Function LoadCodesToMyItems(ByVal connectString As String) As ArrayList
            Dim sqlStmt = "Select ID, BEZ From v_gemeinde"
            sqlStmt += " Where LC<>'J'"
            sqlStmt += " Order By ID"
            Dim fields As String()
            ' The column names must match the SELECT column order for Db.GetDataToMyItems.
            Dim defTbl = {"ID", "BEZ"}
            fields = defTbl
            Dim rc As ArrayList
            rc = Db.GetDataToMyItems(sqlStmt, Nothing, fields, connectString)
            Return rc
        End Function

        ''' <summary>
        ''' Returns an empty string when the query result is Nothing or has no rows; otherwise it
        ''' returns the first value, which is BEZ.
        ''' </summary>
        Public Shared ReadOnly Property Name(ByVal pGemeindeID As Long, ByVal connectString As String) As String
            Get
                Dim resp As String = ""
                Dim rc As ArrayList

                Dim sqlStmt = "SELECT BEZ FROM v_gemeinde"
                sqlStmt += " Where ID=" & pGemeindeID.ToString
                sqlStmt += " And LC<>'J'"
                rc = Db.LoadDataArray(sqlStmt, connectString)
                If rc Is Nothing Then Return resp
                If rc.Count = 0 Then Return resp
                resp = Runtime.Check.IsVar(rc.Item(0))
                Return resp
            End Get
        End Property


        ''' <summary>
        ''' One or zero active rows count as unique, so an ID not yet stored passes. A Nothing
        ''' result returns False, which makes Save refuse a KeinImport save.
        ''' </summary>
        Public Shared Function GemeindeIdIsUnique(ByVal pGemeindeID As Long, ByVal connectString As String) As Boolean
            Dim resp As Boolean = False
            Dim rc As ArrayList

            Dim sqlStmt = "Select LC From v_gemeinde"
            sqlStmt += " Where ID=" & pGemeindeID.ToString
            sqlStmt += " And LC<>'J'"
            rc = Db.LoadDataArray(sqlStmt, connectString)
            If rc Is Nothing Then Return resp
            If rc.Count <= 1 Then
                '** eindeutig
                resp = True
            End If
            Return resp
        End Function


        ''' <summary>
        ''' Returns a two-element array: [0] is the message for the user and [1] is the database
        ''' error text. When both are empty, the row was deleted.
        ''' </summary>
        Public Shared Function Delete(ByVal pGemeindeID As Long, ByVal connectString As String) As String()
            Dim deleted(1) As String
            deleted(0) = ""
            deleted(1) = ""
            '** Referenzierende Items gefunden
            If HasReferenzItems(pGemeindeID, connectString) Then
                deleted(0) = "Bei Eintrag " & pGemeindeID.ToString & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                Return deleted
            End If
            '** Satz löschen
            Dim sqlStmt As String = "DELETE FROM v_gemeinde"
            sqlStmt += " WHERE ID=" & pGemeindeID.ToString
            Dim fehler As String = Db.DbsExecuteNoneQuery(sqlStmt, connectString)
            If fehler.Length > 0 Then
                deleted(0) = pGemeindeID.ToString & " konnte in der Datenbank nicht gelöscht werden."
                deleted(1) = fehler
            End If
            Return deleted
        End Function


        Private Shared Function HasReferenzItems(ByVal pGemeindeID As Long, ByVal connectString As String) As Boolean
            '** Zu prüfende Tabellen ...
            Dim tables() = {"Adresse", "Adresse", "sh_Dossier"}
            Dim fields() = {"BUERGER_GEMEINDE_ID", "ZUZUG_GEM_GEMEINDE_ID", "GEMEINDE_ID"}
            Dim add As Boolean
            Dim i As Integer
            For i = 0 To tables.Length - 1
                add = False
                ' Only sh_Dossier is checked for existence first; Adresse is queried without that
                ' check.
                If tables(i) = "sh_Dossier" Then
                    add = Db.TableExists(tables(i), connectString, Nothing)
                Else
                    add = True
                End If
                If add Then
                    Dim sqlStmt As String = ""
                    ' The Oracle branch has no TOP 1 and may return several rows. Only whether any
                    ' row comes back matters.
                    If Runtime.Check.IsOracle(connectString) Then
                        sqlStmt = "SELECT LC FROM " & tables(i)
                    Else
                        sqlStmt = "SELECT TOP 1 LC FROM " & tables(i)
                    End If
                    ' The Adresse columns are compared against a quoted string value, while
                    ' sh_Dossier is compared against a bare number.
                    If tables(i) = "sh_Dossier" Then
                        sqlStmt += " WHERE " & fields(i) & "=" & pGemeindeID.ToString
                    Else
                        sqlStmt += " WHERE " & fields(i) & "='" & pGemeindeID.ToString & "'"
                    End If
                    sqlStmt += " AND LC<>'J'"
                    Dim rc As ArrayList
                    rc = Db.LoadDataArray(sqlStmt, connectString)
                    If rc IsNot Nothing AndAlso rc.Count > 0 Then Return True
                End If
            Next

            Return False
        End Function

    End Class

End Namespace
