' Deletes one master-data row by ID from a given table, but first asks whether other tables still
' point to it. Delete returns a two-element array: element 0 holds a user message and element 1
' the database error text, and both empty means success. HasReferenzItems builds one lookup query
' that depends on the table name and reports whether it returns any row. For a table name it does
' not handle it reports no references, so Delete goes straight on to RecDel.
Namespace Sozialhilfe
Partial Public Class Karteien

    ''' <summary>''' positionen
    ''' Name Kartei bearbeiten
    ''' </summary>
    Public Class Basis

#Region "NEW"

        ''' <summary>
        ''' An empty itemID returns at once with only rc(0) set. When references exist nothing is
        ''' deleted and rc(1) stays empty. Otherwise the row whose ID equals itemID is removed
        ''' through RecDel, and a non-empty error text from RecDel fills both slots.
        ''' </summary>
        Public Shared Function Delete(ByVal pTableName As String, ByVal itemID As String, ByVal connectString As String) As String()

            Dim fehlertext As String
            Dim fields() As String
            Dim values() As String
            Dim rc(1) As String
            rc(0) = ""
            rc(1) = ""
            If itemID.Length = 0 Then
                rc(0) = "ID nicht definiert."
                Return rc
            ElseIf Karteien.Basis.HasReferenzItems(pTableName, itemID, connectString) Then
                rc(0) = "Bei Eintrag " & itemID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Else
                ReDim fields(0)
                ReDim values(0)
                fields(0) = "ID"
                values(0) = itemID
                fehlertext = gecko.lib.Data.Db.RecDel(pTableName, fields, values, connectString)
                ' Length is used as a Boolean here, so any non-zero length of the error text
                ' counts as failure.
                If fehlertext.Length Then
                    rc(0) = "Datensatz konnte in der Datenbank nicht gelöscht werden."
                    rc(1) = fehlertext
                End If
            End If

            Return rc
        End Function

        ''' <summary>
        ''' Returns True if at least one row whose LC is not 'J' points to strID: in sh_Personen by
        ''' BRANCHE for sh_v_branche, and in sh_Dossier by SLT_ID for sh_v_sozialleistungstraeger.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal pTableName As String, ByVal strID As String, ByVal connectString As String) As Boolean


            Dim mySql(0) As String
            Dim z As Integer
            Dim myList As ArrayList

            If pTableName = "sh_v_branche" Then
                ' Oracle has no TOP clause, so there the query returns all matching rows; only
                ' whether any row comes back matters.
                If gecko.lib.Runtime.Check.IsOracle(connectString) Then
                    mySql(0) = "SELECT LC FROM sh_Personen"
                Else
                    mySql(0) = "SELECT TOP 1 LC FROM sh_Personen"
                End If

                mySql(0) &= " WHERE BRANCHE='" & Replace(strID, "'", "''") & "'"
                mySql(0) &= " AND LC<>'J'"


            ElseIf pTableName = "sh_v_sozialleistungstraeger" Then
                ' The ID is put into the SQL unquoted, so a non-numeric ID is reported as having
                ' no references, e.g. "A1" returns False without querying.
                If Not IsNumeric(strID) Then Return False
                If gecko.lib.Runtime.Check.IsOracle(connectString) Then
                    mySql(0) = "SELECT LC FROM sh_Dossier"
                Else
                    mySql(0) = "SELECT TOP 1 LC FROM sh_Dossier"
                End If


                mySql(0) &= " WHERE SLT_ID=" & strID
                mySql(0) &= " AND LC<>'J'"

            Else
                Return False
            End If

            ' Each non-empty query in the array runs in turn, and the first one that returns a row
            ' ends the loop with True. An entry that is Nothing becomes an empty string and is
            ' skipped.
            For z = 0 To mySql.Length - 1
                If mySql(z) = Nothing Then mySql(z) = ""
                If mySql(z).Length Then
                    myList = gecko.lib.Data.Db.LoadDataArray(mySql(z), connectString)
                    If Not myList Is Nothing Then
                        If myList.Count Then
                            Return True
                        End If
                    End If
                End If
            Next z

            Return False

        End Function

#End Region

    End Class
End Class
End Namespace
