' Maintains two per-user lists: StdZugriff links an ID to RESSOURCE values, and ZugriffDokument
' links a user to DOKGRUPPE values. Both SetNewTable methods replace the whole list in two steps:
' a DELETE of every row for the ID, then one AddRow per selected item. They return the first error
' text, or "" on success. LoadZugriffe reads a StdZugriff list back, joined to Stamm for the
' names.
Option Strict Off
Option Explicit On

Imports gecko.runtime

Namespace Sicherheit
''' <summary>
''' Bestimmt den Zugriff auf Manager Ressourcen.
''' </summary>
Public Class ZugriffRapporte

    ''' <summary>
    ''' Column names of StdZugriff as used in LoadZugriffe.
    ''' </summary>
    Public Structure DefTbl
        Public Dummy As String
        Public Const ID As String = "ID"
        Public Const RESSOURCE As String = "RESSOURCE"
        Public Const AREAID As String = "AREAID"
    End Structure

    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer
    Public Shared Function SetNewTable(ByVal mitarbeiterID As String, ByVal selectedMitarbeiter As ArrayList,
                                       ByVal benutzerLogin As String, connectString As String) As String
        Dim sql As String
        Dim result As DataLayer.DbOperationResult
        Dim columns(), values() As String
        Dim mitarbeiterIDToAdd As String
        Dim i As Integer

        sql = "DELETE FROM StdZugriff"
        sql += " WHERE ID='" & Replace(mitarbeiterID, "'", "''") & "'"
        result = DataLayer.ExecuteSqlCommand(sql, connectString, pt)
        ' If the delete fails, nothing is inserted and the old list stays. If an insert fails
        ' later, the loop stops there and the list holds only the rows added so far.
        If result.ErrorMessage.Length <> 0 Then
            Return result.ErrorMessage
        End If

        For i = 0 To selectedMitarbeiter.Count - 1
            ' An empty selection leaves the ID with no rows at all.
            mitarbeiterIDToAdd = Format.ToString(selectedMitarbeiter.Item(i))

            columns = New String() {"ID", "RESSOURCE"}
            values = New String() {mitarbeiterID, mitarbeiterIDToAdd}
            result = DataLayer.AddRow("StdZugriff", columns, values, benutzerLogin, connectString, pt, False)
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If
        Next
        Return ""
    End Function

    Public Shared Function LoadZugriffe(ByVal mitarbeiterID As String, ByVal areaID As String, connectString As String) As DataTable
        Dim result As DataTable
        Dim strSql As String

        strSql = "SELECT StdZugriff.RESSOURCE AS ID"
        strSql += ", Stamm.BEZ"
        strSql += " FROM StdZugriff"
        strSql += " INNER JOIN Stamm ON (StdZugriff.RESSOURCE=Stamm.ID"
        strSql += " AND Stamm.TYP='M'"
        ' With an area ID, both the join and the WHERE clause require that area, so only Stamm
        ' entries in the same area are returned; without one, areas are ignored.
        If areaID.Length <> 0 Then
            strSql += " AND StdZugriff.AREAID=Stamm.AREAID"
        End If
        strSql += ")"
        strSql += " WHERE StdZugriff.ID='" & Replace(mitarbeiterID, "'", "''") & "'"
        ' Only Stamm rows with GULTIGBIS '-' or '--' and StdZugriff rows whose LC is not 'J' are
        ' kept; under SQL comparison rules a NULL LC also fails the <> test.
        strSql += " AND Stamm.GULTIGBIS IN ('-', '--')"
        strSql += " AND StdZugriff.LC<>'J'"
        If areaID.Length <> 0 Then
            strSql += " AND StdZugriff.AREAID='" & Replace(areaID, "'", "''") & "'"
        End If
        strSql += " ORDER BY StdZugriff.RESSOURCE"

        result = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
        Return result
    End Function

End Class
''' <summary>
''' Bestimmt den Zugriff auf Manager Dokumentzugriffe
''' </summary>
Public Class ZugriffDokumente

    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer
    Public Shared Function SetNewTable(ByVal userID As String, ByVal selectedItems As ArrayList,
                                       ByVal benutzerLogin As String, connectString As String) As String
        Dim strSql As String
        Dim result As DataLayer.DbOperationResult
        Dim columns(), values() As String
        Dim itemToAdd As String
        Dim i As Integer

        strSql = "Delete From ZugriffDokument"
        strSql += " Where USERID='" & Replace(userID, "'", "''") & "'"
        ' Same replace-all sequence as ZugriffRapporte.SetNewTable, with the same outcome when a
        ' step fails.
        result = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            Return result.ErrorMessage
        End If

        For i = 0 To selectedItems.Count - 1
            itemToAdd = Format.ToString(selectedItems.Item(i))

            columns = New String() {"USERID", "DOKGRUPPE"}
            values = New String() {userID, itemToAdd}

            result = DataLayer.AddRow("ZugriffDokument", columns, values, benutzerLogin, connectString, pt, False)
            If result.ErrorMessage.Length <> 0 Then
                Return result.ErrorMessage
            End If
        Next
        Return ""
    End Function
End Class
End Namespace
