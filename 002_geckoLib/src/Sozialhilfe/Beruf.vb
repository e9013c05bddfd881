' Reads and writes entries of sh_v_beruf, whose key is the pair ID and GESCHLECHT. The shared
' functions LoadData, IsUnique and Bezeichnung query only rows whose LC is not 'J', and each one
' replaces an empty gender code with "1". Item holds one entry. Its Save method validates the
' entry, checks uniqueness through IsUnique unless importing, and then updates an existing row or
' adds a new one.
Namespace Sozialhilfe
Partial Public Class Karteien

    Public Class Beruf

#Region "CONST"
        Private Const cTableName As String = "sh_v_beruf"

#End Region

        ''' <summary>
        ''' Returns ID and BEZ for one gender code, ordered by BEZ. An empty pGeschlechtCd falls
        ''' back to "1", so the default list is the one for code "1".
        ''' </summary>
        Public Shared Function LoadData(ByVal pGeschlechtCd As String, ByVal connectString As String) As DataTable

            If pGeschlechtCd.Length = 0 Then
                pGeschlechtCd = "1"
            End If
            Dim mySql As String

            mySql = "Select ID, BEZ From sh_v_beruf"
            mySql &= " Where LC<>'J'"
            mySql &= " And GESCHLECHT='" & Replace(pGeschlechtCd, "'", "''") & "'"
            mySql &= " Order By BEZ"
            LoadData = gecko.lib.Data.Db.GetDataTable(mySql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

        End Function

        ''' <summary>
        ''' True when at most one row matches ID and gender. Zero rows, as for a new entry, also
        ''' count as unique, while two or more give False. A Nothing result from LoadDataArray also
        ''' leaves False.
        ''' </summary>
        Public Shared Function IsUnique(ByVal pBerufID As String, ByVal pGeschlechtCd As String, ByVal connectString As String) As Boolean

            If pGeschlechtCd.Length = 0 Then
                pGeschlechtCd = "1"
            End If
            IsUnique = False
            Dim mySql As String

            mySql = "Select LC From sh_v_beruf"
            mySql &= " Where ID='" & Replace(pBerufID, "'", "''") & "'"
            mySql &= " And GESCHLECHT='" & Replace(pGeschlechtCd, "'", "''") & "'"
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count <= 1 Then
                    IsUnique = True
                End If
            End If

        End Function

        ''' <summary>
        ''' Returns BEZ of the first matching row, passed through IsVar, or an empty string when the
        ''' list is Nothing or empty.
        ''' </summary>
        Public Shared Function Bezeichnung(ByVal pBerufID As String, ByVal pGeschlechtCd As String, ByVal connectString As String) As String

            If pGeschlechtCd.Length = 0 Then
                pGeschlechtCd = "1"
            End If
            Bezeichnung = ""
            Dim mySql As String

            mySql = "Select BEZ From sh_v_beruf"
            mySql &= " Where ID='" & Replace(pBerufID, "'", "''") & "'"
            mySql &= " And GESCHLECHT='" & Replace(pGeschlechtCd, "'", "''") & "'"
            mySql &= " And LC<>'J'"

            Dim myList As ArrayList = gecko.lib.Data.Db.LoadDataArray(mySql, connectString)
            If Not myList Is Nothing Then
                If myList.Count Then
                    Bezeichnung = gecko.lib.Runtime.Check.IsVar(myList(0))
                End If
            End If

        End Function

        ''' <summary>
        ''' One entry; Save uses BerufID and GeschlechtCd together as the key.
        ''' </summary>
        Public Class Item

            Public BerufID As String = ""
            Public GeschlechtCd As String = ""
            Public Name As String = ""


            Sub New()

            End Sub


            ''' <summary>
            ''' Returns an empty string on success, otherwise a message. BerufID must be non-empty.
            ''' An empty GeschlechtCd is set to "1" on the item itself, so the field stays changed
            ''' after the call.
            ''' </summary>
            Public Function Save(ByVal isImport As Boolean, ByVal benutzerLogin As String, ByVal connectString As String) As String

                If BerufID.Length = 0 Then
                    Return "ID nicht definiert."
                End If
                If GeschlechtCd.Length = 0 Then
                    GeschlechtCd = "1"
                End If
                ' During import the uniqueness check is skipped, so the database is queried only
                ' by RecIsAdded.
                If isImport = False Then
                    If Karteien.Beruf.IsUnique(BerufID, GeschlechtCd, connectString) = False Then
                        Return "Beruf " & BerufID & " nicht eindeutig. Datensatz kann nicht gespeichert werden."
                    End If
                End If

                Dim fehlertext As String
                Dim fields() As String
                Dim values() As String
                Dim pkFld() As String = {"ID", "GESCHLECHT"}
                Dim pkWert() As String = {BerufID, GeschlechtCd}

                ReDim fields(2)
                ReDim values(2)

                fields(0) = "ID"
                fields(1) = "GESCHLECHT"
                fields(2) = "BEZ"

                values(0) = BerufID
                values(1) = GeschlechtCd
                values(2) = Name

                fehlertext = String.Empty

                ' When a row with the same ID and GESCHLECHT exists, it is updated only outside
                ' import. During import an existing row is left as it is and an empty string is
                ' returned. A missing row is added in both cases.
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


    End Class
End Class
End Namespace
