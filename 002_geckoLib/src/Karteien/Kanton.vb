' Reads and writes records in v_kanton, in the same way Gemeinde does: Item saves by
' update-or-insert on ID, shared functions load active code lists, and Delete first checks
' v_gemeinde for references. GetKürzel is a fixed in-code mapping from ID to short code that needs
' no database; Gemeinde.Item.Save uses it. The Kürzel property instead reads BEZ from the table.
' Reads skip rows whose LC is 'J'.
Imports gecko.lib.Data

Namespace Karteien

    Public Class Kanton
        Private Const cTableName As String = "v_kanton"

        Public Class Item
            Public Kanton_ID As Long = 0
            Public Kanton_Kürzel As String = ""
            Public Kanton_Name As String = ""
            Public Kanton_GültigVon As String = ""
            Public Kanton_GültigBis As String = ""

            ''' <summary>
            ''' Writes ID, with the short code in BEZ and the long name in NAME. It returns "ID
            ''' nicht definiert." when the ID is below 1; otherwise it returns the result of RecEdit
            ''' or RecAdd.
            ''' </summary>
            Public Function Save(ByVal benutzerLogin As String, ByVal connectString As String) As String
                If Kanton_ID < 1 Then Return "ID nicht definiert."
                Dim resp As String

                Dim keyFieldNames(0) As String
                keyFieldNames(0) = "ID"
                Dim keyValue(0) As String
                keyValue(0) = Kanton_ID.ToString
                Dim tblFields(2) As String
                Dim tblValues(2) As String
                tblFields(0) = "ID"
                tblFields(1) = "BEZ"
                tblFields(2) = "NAME"
                tblValues(0) = Kanton_ID.ToString
                tblValues(1) = Kanton_Kürzel
                tblValues(2) = Kanton_Name

                resp = String.Empty
                ' An existing row with this ID is edited; otherwise a new row is added.
                If Db.RecIsAdded(cTableName, keyFieldNames, keyValue, connectString, Nothing) Then
                    resp = Db.RecEdit(cTableName, tblFields, tblValues, keyFieldNames, keyValue, benutzerLogin, connectString, False)
                Else
                    resp = Db.RecAdd(cTableName, tblFields, tblValues, benutzerLogin, connectString, False)
                End If
                Return resp
            End Function
        End Class

        Public Structure DefTbl
            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"
            Public Const NAME As String = "NAME"
            Public Const GULTIGVON As String = "GULTIGVON"
            Public Const GULTIGBIS As String = "GULTIGBIS"
        End Structure

        ''' <summary>
        ''' Maps IDs 1 to 26, 30 and 99 to fixed codes without querying the database. Any other ID,
        ''' e.g. 0 or 27, returns "-1", so callers always get a non-empty string.
        ''' </summary>
        Public Shared Function GetKürzel(ByVal kantonID As Long) As String
            Select Case kantonID
                Case 1 : Return "ZH"
                Case 2 : Return "BE"
                Case 3 : Return "LU"
                Case 4 : Return "UR"
                Case 5 : Return "SZ"
                Case 6 : Return "OW"
                Case 7 : Return "NW"
                Case 8 : Return "GL"
                Case 9 : Return "ZG"
                Case 10 : Return "FR"
                Case 11 : Return "SO"
                Case 12 : Return "BS"
                Case 13 : Return "BL"
                Case 14 : Return "SH"
                Case 15 : Return "AR"
                Case 16 : Return "AI"
                Case 17 : Return "SG"
                Case 18 : Return "GR"
                Case 19 : Return "AG"
                Case 20 : Return "TG"
                Case 21 : Return "TI"
                Case 22 : Return "VD"
                Case 23 : Return "VS"
                Case 24 : Return "NE"
                Case 25 : Return "GE"
                Case 26 : Return "JU"
                Case 30 : Return "FL"
                Case 99 : Return "99"
                Case Else : Return "-1"
            End Select
        End Function

        ''' <summary>
        ''' Reads the code from v_kanton instead of the fixed mapping. Returns an empty string when
        ''' no active row matches or the result is Nothing.
        ''' </summary>
        Public Shared ReadOnly Property Kürzel(ByVal kantonID As Long, ByVal connectString As String) As String
            Get
                Dim resp As String = ""
                Dim sqlStmt = "Select BEZ From v_kanton"
                sqlStmt += " Where ID=" & kantonID.ToString
                sqlStmt += " And LC<>'J'"
                Dim rc As ArrayList
                rc = Db.LoadDataArray(sqlStmt, connectString)
                If rc Is Nothing OrElse rc.Count = 0 Then Return resp
                resp = Runtime.Check.IsVar(rc.Item(0))
                Return resp
            End Get
        End Property

        Public Shared Function LoadCodes(ByVal connectString As String) As DataTable
            Dim dt As DataTable
            Dim sqlStmt = "Select ID, BEZ From v_kanton"
            sqlStmt += " Where LC<>'J'"
            ' Sorted by the code, unlike the Gemeinde lists, which are sorted by ID.
            sqlStmt += " Order By BEZ"
            dt = Db.GetDataTable(sqlStmt, connectString, Db.ConnectionType.Missing)
            Return dt
        End Function

        Public Shared Function LoadCodesToMyItems(ByVal connectString As String) As ArrayList
            Dim sqlStmt = "SELECT ID, BEZ FROM v_kanton"
            sqlStmt += " Where LC<>'J'"
            sqlStmt += " Order By BEZ"
            Dim fields As String()
            Dim defTbl = {"ID", "BEZ"}
            fields = defTbl
            Dim rc As ArrayList
            rc = Db.GetDataToMyItems(sqlStmt, Nothing, fields, connectString)
            Return rc
        End Function

        ''' <summary>
        ''' Same contract as Gemeinde.Delete: [0] is the user message and [1] is the database error
        ''' text. Both empty means the row was removed.
        ''' </summary>
        Public Shared Function Delete(ByVal kantonID As Long, ByVal connectString As String) As String()
            Dim deleted(1) As String
            deleted(0) = ""
            deleted(1) = ""
            '** Referenzierende Items gefunden
            If HasReferenzItems(kantonID, connectString) Then
                deleted(0) = "Bei Eintrag " & kantonID.ToString & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                Return deleted
            End If
            '** Satz löschen
            Dim sqlStmt As String = "DELETE FROM v_kanton"
            sqlStmt += " WHERE ID=" & kantonID.ToString
            Dim fehler As String = Db.DbsExecuteNoneQuery(sqlStmt, connectString)
            If fehler.Length > 0 Then
                deleted(0) = kantonID.ToString & " konnte in der Datenbank nicht gelöscht werden."
                deleted(1) = fehler
            End If
            Return deleted
        End Function

        ''' <summary>
        ''' Only v_gemeinde.KANTON_ID is checked, compared as a number. If v_gemeinde does not
        ''' exist, no references are reported.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal pKantonID As Long, ByVal connectString As String) As Boolean
            '** Zu prüfende Tabellen ...
            Dim tables() = {"v_gemeinde"}
            Dim fields() = {"KANTON_ID"}
            Dim add As Boolean
            Dim i As Integer
            For i = 0 To tables.Length - 1
                add = Db.TableExists(tables(i), connectString, Nothing)
                If add Then
                    Dim sqlStmt As String = ""
                    ' Without TOP 1, the Oracle query may return several rows. The check below
                    ' only tests for at least one.
                    If Runtime.Check.IsOracle(connectString) Then
                        sqlStmt = "SELECT LC FROM " & tables(i)
                    Else
                        sqlStmt = "SELECT TOP 1 LC FROM " & tables(i)
                    End If
                    sqlStmt += " WHERE " & fields(i) & "=" & pKantonID.ToString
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
