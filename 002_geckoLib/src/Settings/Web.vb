' Loads the per-user web options from the WebUserSets register of the Settings table into a value
' structure, and reads or clears entries of the Current register. UserSettings starts from fixed
' defaults set in its constructor. GetSettings then overlays each stored EINTRAG/WERT row whose
' key matches one of the recognised names, and returns a copy of the structure. Current offers
' shared helpers that query Settings directly. Every method here returns the defaults or an empty
' string without touching the database when the connection string is empty.
Imports gecko.runtime

Namespace Settings
Public Class Web

    Public Class UserSettings

        Structure webSettings
            Public Sprache As String
            Public Startmenü As String
            Public SaveSelectionsCriteria As Boolean
            Public PickSortByName As Boolean
            Public JumboGruppe As String
            Public JumboAnsicht As String
            Public PenViewSetFrist As Boolean
            Public PenViewShowNotiz As Boolean
            Public RappHideKoreKontierung As Boolean
            Public RappUpdatePZ As Boolean
            Public RappHideZeitVonBis As Boolean
            Public RappHideAnsatz As Boolean
            Public RappHideGeNr As Boolean
            Public RappHideAuftrag As Boolean
            Public RappHideProjekt As Boolean
        End Structure

        ''' <summary>
        ''' Holds the defaults from New plus whatever earlier GetSettings calls on this instance
        ''' loaded; it is returned by value, so callers cannot change it through the result.
        ''' </summary>
        Private mData As webSettings


        ''' <summary>
        ''' Defaults are language "de", empty texts and every flag False, and GetSettings overlays
        ''' stored values onto these.
        ''' </summary>
        Public Sub New()
            mData.Sprache = "de"
            mData.Startmenü = ""
            mData.SaveSelectionsCriteria = False

            mData.PickSortByName = False
            mData.JumboGruppe = String.Empty
            mData.JumboAnsicht = String.Empty
            mData.PenViewSetFrist = False
            mData.PenViewShowNotiz = False
            mData.RappHideKoreKontierung = False
            mData.RappUpdatePZ = False
            mData.RappHideZeitVonBis = False
            mData.RappHideAnsatz = False
            mData.RappHideGeNr = False
            mData.RappHideAuftrag = False
            mData.RappHideProjekt = False
        End Sub

        Public Function GetSettings(ByVal benutzerID As String, connectString As String) As webSettings
            Dim sql As String
            Dim dt As DataTable
            Dim key, value As String

            If connectString.Length = 0 Then
                Return Me.mData
            End If

            sql = "Select EINTRAG, WERT From Settings"
            sql += " Where ANWENDER='" & Replace(benutzerID, "'", "''") & "'"
            sql += " And REGISTER='WebUserSets'"
            ' Rows are sorted by key only, so among rows with the same EINTRAG the last one read
            ' wins for the text options.
            sql += " Order By EINTRAG"

            dt = DataLayer.GetData(sql, Nothing, connectString, DataLayer.ProviderType.SqlServer, "", Nothing)
            If Not dt Is Nothing Then
                For Each dr As DataRow In dt.Rows
                    key = Format.ToString(dr("EINTRAG"))
                    value = Format.ToString(dr("WERT"))
                    ' Text options are taken only when the stored value is non-empty, and Boolean
                    ' options are switched on only by "1". Any other value leaves the field as it
                    ' is. That is False unless an earlier call on this instance already set it to
                    ' True, because nothing here resets a flag.
                    If key = Web.key.Sprache Then
                        If value.Length <> 0 Then
                            Me.mData.Sprache = value
                        End If
                    ElseIf key = Web.key.StartMenü Then
                        If value.Length <> 0 Then
                            Me.mData.Startmenü = value
                        End If
                    ElseIf key = Web.key.SaveSelectionsCriteria Then
                        If value = "1" Then
                            Me.mData.SaveSelectionsCriteria = True
                        End If

                    ElseIf key = "PickByBez" Then
                        If value = "1" Then
                            Me.mData.PickSortByName = True
                        End If
                    ElseIf key = Web.key.JumboAnsicht Then
                        If value.Length <> 0 Then
                            Me.mData.JumboAnsicht = value
                        End If
                    ElseIf key = Web.key.JumboGruppe Then
                        If value.Length <> 0 Then
                            Me.mData.JumboGruppe = value
                        End If
                    ElseIf key = Web.key.PenViewSetFrist Then
                        If value = "1" Then
                            Me.mData.PenViewSetFrist = True
                        End If
                    ElseIf key = Web.key.PenViewShowNotiz Then
                        If value = "1" Then
                            Me.mData.PenViewShowNotiz = True
                        End If
                    ElseIf key = Web.key.RappHideKoreKontierung Then
                        If value = "1" Then
                            Me.mData.RappHideKoreKontierung = True
                        End If
                    ElseIf key = Web.key.RappHideGeNr Then
                        If value = "1" Then
                            Me.mData.RappHideGeNr = True
                        End If
                    ElseIf key = Web.key.RappUpdatePZ Then
                        If value = "1" Then
                            Me.mData.RappUpdatePZ = True
                        End If
                    ElseIf key = Web.key.RappHideZeitVonBis Then
                        If value = "1" Then
                            Me.mData.RappHideZeitVonBis = True
                        End If
                    ElseIf key = Web.key.RappHideAnsatz Then
                        If value = "1" Then
                            Me.mData.RappHideAnsatz = True
                        End If
                    ElseIf key = Web.key.RappHideAuftrag Then
                        If value = "1" Then
                            Me.mData.RappHideAuftrag = True
                        End If
                    ElseIf key = Web.key.RappHideProjekt Then
                        If value = "1" Then
                            Me.mData.RappHideProjekt = True
                        End If
                    End If
                Next
            End If
            Return Me.mData
        End Function
    End Class

    ''' <summary>
    ''' Stored EINTRAG names for the WebUserSets register, mostly named after the webSettings field
    ''' they fill; GetSettings compares each row's key with these constants, so changing a value
    ''' here changes which stored rows are read.
    ''' </summary>
    Public Structure key
        Public dummy As String
        Public Const Sprache As String = "Language"
        Public Const StartMenü As String = "StartMenue"
        Public Const SaveSelectionsCriteria As String = "SaveSelCriteria"
        Public Const JumboGruppe As String = "JumboGruppe"
        Public Const JumboAnsicht As String = "JumboAnsicht"
        Public Const PenViewSetFrist As String = "AuftragSetFrist"
        Public Const PenViewShowNotiz As String = "PenViewSetFrist"
        Public Const RappHideKoreKontierung As String = "RappHideKore"
        Public Const RappUpdatePZ As String = "RappUpdatePZ"
        Public Const RappHideZeitVonBis As String = "RappHideZeit"
        Public Const RappHideAnsatz As String = "RappHideAnsatz"
        Public Const RappHideGeNr As String = "RappHideGeNr"
        Public Const RappHideAuftrag As String = "RappHideAuftrag"
        Public Const RappHideProjekt As String = "RappHideProjekt"
    End Structure

    ''' <summary>
    ''' Verwaltung der Einstellungen im Register Current
    ''' </summary>
    Public Class Current

        ''' <summary>
        ''' Deletes the Current entries of every user, because the statement has no ANWENDER
        ''' condition. Returns DataLayer's error text, or "" when there is no connection string.
        ''' </summary>
        Public Shared Function Delete(ByVal connectString As String) As String
            Dim result As DataLayer.DbOperationResult

            If connectString.Length = 0 Then Return ""

            Dim strSql As String = "DELETE FROM Settings"
            strSql += " Where REGISTER='Current'"

            result = DataLayer.ExecuteSqlCommand(strSql, connectString, DataLayer.ProviderType.SqlServer)
            Return result.ErrorMessage
        End Function

        ''' <summary>
        ''' Reads one Current entry of one user with no default: the caller gets whatever
        ''' GetSingleStringValue returns for a missing row, and "" without a connection string.
        ''' </summary>
        Public Shared Function GetSetting(ByVal keyNameEintrag As String, ByVal benutzerID As String, ByVal connectString As String) As String
            Dim value As String

            If connectString.Length = 0 Then
                Return ""
            End If

            Dim strSql As String = "Select WERT From Settings"
            strSql += " WHERE ANWENDER='" & Replace(benutzerID, "'", "''") & "'"
            strSql += " And REGISTER='Current'"
            strSql += " And EINTRAG='" & Replace(keyNameEintrag, "'", "''") & "'"

            value = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, DataLayer.ProviderType.SqlServer, "", Nothing)
            Return value
        End Function

    End Class
End Class
End Namespace
