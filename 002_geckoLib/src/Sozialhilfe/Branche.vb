' Reads and writes entries of sh_v_branche, whose key is ID alone. LoadData lists ID and BEZ,
' while IsUnique, Bezeichnung and AlphaCode_NOTUSED each look up one ID, and all of them consider
' only rows whose LC is not 'J'. Item.Save checks the ID, tests uniqueness unless importing, and
' then edits or adds the row with ID, BEZ and ALPHA_CODE. DefTbl gives the table's column names as
' constants.
Namespace Sozialhilfe
Partial Public Class Karteien

    '''  KARTEIEN STAMMDATEN BRANCHE
    Public Class Branche

#Region "CONST"
        Private Const cTableName As String = "sh_v_branche"

#End Region

#Region "LOAD DATA"
        ''' <summary>
        ''' Returns all rows whose LC is not 'J', sorted by BEZ, with only the ID and BEZ columns.
        ''' </summary>
        Public Shared Function LoadData(ByVal connectString As String) As DataTable

            Dim mySql As String

            mySql = "Select ID, BEZ From sh_v_branche"
            mySql &= " Where LC<>'J'"
            mySql &= " Order By BEZ"
            LoadData = gecko.lib.Data.Db.GetDataTable(mySql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

        End Function

#End Region

        ''' <summary>
        ''' Zero or one matching row gives True and two or more give False. A Nothing list also
        ''' leaves the result False.
        ''' </summary>
        Public Shared Function IsUnique(ByVal pBrancheID As String, ByVal connectString As String) As Boolean

            IsUnique = False
            Dim mySql As String

            mySql = "Select LC From sh_v_branche"
            mySql &= " Where ID='" & Replace(pBrancheID, "'", "''") & "'"
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count <= 1 Then
                    IsUnique = True
                End If
            End If

        End Function

        ''' <summary>
        ''' Returns the BEZ of the first matching row, or an empty string when nothing matches.
        ''' </summary>
        Public Shared Function Bezeichnung(ByVal pBrancheID As String, ByVal connectString As String) As String

            Bezeichnung = ""
            Dim mySql As String

            mySql = "Select BEZ From sh_v_branche"
            mySql &= " Where ID='" & Replace(pBrancheID, "'", "''") & "'"
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count Then
                    Bezeichnung = gecko.lib.Runtime.Check.IsVar(myList(0))
                End If
            End If

        End Function

        ''' <summary>
        ''' ALPHA CODE WURDE NOCH NICHT EINGEFÜHRT
        ''' </summary>
        Public Shared Function AlphaCode_NOTUSED(ByVal pBrancheID As String, ByVal connectString As String) As String

            AlphaCode_NOTUSED = ""
            Dim mySql As String

            ' Same lookup as Bezeichnung, but reads ALPHA_CODE instead of BEZ. It returns an empty
            ' string when no row matches.
            mySql = "Select ALPHA_CODE From sh_v_branche"
            mySql &= " Where ID='" & Replace(pBrancheID, "'", "''") & "'"
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count Then
                    AlphaCode_NOTUSED = gecko.lib.Runtime.Check.IsVar(myList(0))
                End If
            End If

        End Function


        ''' <summary>
        ''' One entry; BrancheID is the only key column, and AlphaCode and Name fill ALPHA_CODE and
        ''' BEZ.
        ''' </summary>
        Public Class Item

            Public BrancheID As String = ""
            Public AlphaCode As String = ""
            Public Name As String = ""

            Sub New()
            End Sub


            ''' <summary>
            ''' An empty BrancheID returns a message before any database access. The result is empty
            ''' on success and otherwise the message or error text.
            ''' </summary>
            Public Function Save(ByVal isImport As Boolean, ByVal benutzerLogin As String, ByVal connectString As String) As String

                If BrancheID.Length = 0 Then
                    Return "ID nicht definiert."
                ElseIf isImport = False Then
                    If Karteien.Branche.IsUnique(BrancheID, connectString) = False Then
                        Return "Branche " & BrancheID & " nicht eindeutig. Datensatz kann nicht gespeichert werden."
                    End If
                End If

                Dim fehlertext As String
                Dim fields() As String
                Dim values() As String
                Dim pkFld() As String = {"ID"}
                Dim pkWert() As String = {BrancheID}

                ReDim fields(2)
                ReDim values(2)

                fields(0) = "ID"
                fields(1) = "BEZ"
                fields(2) = "ALPHA_CODE"

                values(0) = BrancheID
                values(1) = Name
                values(2) = AlphaCode

                fehlertext = String.Empty

                ' An existing row is updated only outside import, and during import it is left
                ' untouched with an empty result. A new row is always added, with ALPHA_CODE
                ' written on both paths.
                If gecko.lib.Data.Db.RecIsAdded(cTableName, pkFld, pkWert, connectString, Nothing) Then
                    If isImport = False Then
                        fehlertext = gecko.lib.Data.Db.RecEdit(cTableName, fields, values, pkFld, pkWert, benutzerLogin, connectString, False)
                    End If
                Else
                    fehlertext = gecko.lib.Data.Db.RecAdd(cTableName, fields, values, benutzerLogin, connectString, False)
                End If

                Return fehlertext
            End Function

        End Class

#Region "DefTbl"

        ''' <summary>
        ''' Column-name constants for sh_v_branche. The private field is there because a VB
        ''' structure must declare at least one instance member.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const ID = "ID"
            Public Const BEZ = "BEZ"
            Public Const ALPHA_CODE = "ALPHA_CODE"
        End Structure

#End Region

    End Class
End Class
End Namespace
