' Reads and writes entries of sh_v_sozialleistungstraeger, whose ID is a number and goes into the
' SQL unquoted. LoadData, IsUnique and Bezeichnung query only rows whose LC is not 'J'. Item.Save
' rejects an ID of zero or less and checks uniqueness unless importing. It then updates an
' existing row or adds a new one with ID, BEZ, KANTON_ID and KANTON.
Namespace Sozialhilfe
Partial Public Class Karteien

    ''' <summary>'''  Kartei Sozialleistungsträger
    ''' </summary>
    Public Class Sozialleistungsträger

#Region "CONST"
        Private Const cTableName As String = "sh_v_sozialleistungstraeger"

#End Region

        ''' <summary>
        ''' Returns ID and BEZ of all rows whose LC is not 'J', ordered by BEZ.
        ''' </summary>
        Public Shared Function LoadData(ByVal connectString As String) As DataTable

            Dim mySql As String

            mySql = "Select ID, BEZ From sh_v_sozialleistungstraeger"
            mySql &= " Where LC<>'J'"
            mySql &= " Order By BEZ"
            LoadData = gecko.lib.Data.Db.GetDataTable(mySql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

        End Function

        ''' <summary>
        ''' pSltID is a Long, so ToString gives only digits, with a leading minus for negatives, and
        ''' needs no quoting. At most one matching row gives True, while a Nothing list gives False.
        ''' </summary>
        Public Shared Function IsUnique(ByVal pSltID As Long, ByVal connectString As String) As Boolean

            IsUnique = False
            Dim mySql As String

            mySql = "Select LC From sh_v_sozialleistungstraeger"
            mySql &= " Where ID=" & pSltID.ToString
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count <= 1 Then
                    IsUnique = True
                End If
            End If

        End Function

        ''' <summary>
        ''' Returns the BEZ of the first matching row, passed through IsVar, or an empty string when
        ''' nothing matches.
        ''' </summary>
        Public Shared Function Bezeichnung(ByVal pSltID As Long, ByVal connectString As String) As String

            Bezeichnung = ""
            Dim mySql As String

            mySql = "Select BEZ From sh_v_sozialleistungstraeger"
            mySql &= " Where ID=" & pSltID.ToString
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count Then
                    Bezeichnung = gecko.lib.Runtime.Check.IsVar(myList(0))
                End If
            End If

        End Function


        ''' <summary>
        ''' SltID defaults to 0, which Save treats as undefined. KantonID defaults to 0 and is
        ''' written as "0" when it is not set.
        ''' </summary>
        Public Class Item

            Public SltID As Long = 0
            Public Name As String = ""
            Public KantonID As Long = 0
            Public KantonsKürzel As String = ""

            Sub New()
            End Sub


            ''' <summary>
            ''' Returns an empty string on success. Unlike Beruf and Branche, an existing row is
            ''' updated during import as well; isImport only skips the uniqueness check.
            ''' </summary>
            Public Function Save(ByVal isImport As Boolean, ByVal benutzerLogin As String, ByVal connectString As String) As String

                If SltID <= 0 Then
                    Return "ID nicht definiert."
                ElseIf isImport = False Then
                    If Karteien.Sozialleistungsträger.IsUnique(SltID, connectString) = False Then
                        Return "Institutionscode " & SltID.ToString & " nicht eindeutig. Datensatz kann nicht gespeichert werden."
                    End If
                End If

                Dim fehlertext As String
                Dim fields() As String
                Dim values() As String
                Dim pkFld() As String = {"ID"}
                ' The key text is built the same way as values(0), so the key that is looked up
                ' and the ID that is written agree.
                Dim pkWert() As String = {SltID.ToString}

                ReDim fields(3)
                ReDim values(3)

                fields(0) = "ID"
                fields(1) = "BEZ"
                fields(2) = "KANTON_ID"
                fields(3) = "KANTON"

                values(0) = SltID.ToString
                values(1) = Name
                values(2) = KantonID.ToString
                values(3) = KantonsKürzel

                fehlertext = String.Empty

                If gecko.lib.Data.Db.RecIsAdded(cTableName, pkFld, pkWert, connectString, Nothing) Then
                    fehlertext = gecko.lib.Data.Db.RecEdit(cTableName, fields, values, pkFld, pkWert, benutzerLogin, connectString, False)
                Else
                    fehlertext = gecko.lib.Data.Db.RecAdd(cTableName, fields, values, benutzerLogin, connectString, False)
                End If

                Return fehlertext
            End Function

        End Class


    End Class
End Class
End Namespace
