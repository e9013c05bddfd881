' Exposes single desktop options as shared read-only properties, each reading one WERT from the
' Settings table through the private GetValue, plus one flag taken from an INI file. Boolean
' options in the Setup register count as set only when the stored text is "1". Text options from
' the Current register are returned as stored. PickSortByBezeichnung1 writes its option back
' through Data.WriteValue.
Option Strict Off
Option Explicit On

Imports gecko.runtime

Namespace Settings
Public Class Windows

    Public Shared ReadOnly Property HasExternePZ As Boolean
        Get
            ' Any non-empty value of pConnectExtPZ in section RAPP makes this True; the content
            ' itself is not examined.
            Dim value As String = Runtime.Umgebung.GetPrivateINIString("RAPP", "pConnectExtPZ", "", "")
            If value.Length = 0 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Shared ReadOnly Property DisplayFerienInTagen(ByVal strUserLoginID As String, connectString As String) As Boolean
        Get
            Dim value As String
            value = GetValue("Setup", "Option1", strUserLoginID, connectString)
            ' Only "1" means on; "0", "-" or a missing row all give False.
            If value = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property BelegActivateEingabeZeitVonBis(ByVal strUserLoginID As String, connectString As String) As Boolean
        Get
            Dim value As String
            value = GetValue("Setup", "Option6", strUserLoginID, connectString)
            If value = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property CurGeschäftsbereich(ByVal strUserLoginID As String, connectString As String) As String
        Get
            Dim value As String
            value = GetValue("Current", "Bereich", strUserLoginID, connectString)
            Return value
        End Get
    End Property

    Public Shared ReadOnly Property CurRegistergruppe(ByVal strUserLoginID As String, connectString As String) As String
        Get
            Dim value As String

            value = GetValue("Current", "RegGruppe", strUserLoginID, connectString)
            Return value
        End Get
    End Property

    Public Shared ReadOnly Property CurLeitverfahren(ByVal strUserLoginID As String, connectString As String) As String
        Get
            Dim value As String = GetValue("Current", "AuftragBereich", strUserLoginID, connectString)
            Return value
        End Get
    End Property

    Public Shared ReadOnly Property PickShowAll(ByVal strUserLoginID As String, connectString As String) As Boolean
        Get
            Dim value As String

            value = GetValue("Setup", "PickShowAll", strUserLoginID, connectString)
            If value = "1" Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Shared Sub PickSortByBezeichnung1(ByVal pValue As Boolean, ByVal strUserLoginID As String, connectString As String)
        If pValue Then
            ' Writes "1" or "0", never an empty value, so the "-" placeholder of Data.WriteValue
            ' does not apply; the entry lands in register Setup.
            Data.WriteValue(strUserLoginID, "Setup", "PickByBez", "1", connectString)
        Else
            Data.WriteValue(strUserLoginID, "Setup", "PickByBez", "0", connectString)
        End If
    End Sub

    ''' <summary>
    ''' Unlike Data.GetValue, this applies no default and no fallback to the Current register, so
    ''' every caller names the register itself.
    ''' </summary>
    Private Shared Function GetValue(ByVal vRegister As String, ByVal vKey As String, ByVal strUserLoginID As String, connectString As String) As String
        Dim value As String

        Dim strSql As String = "Select WERT From Settings"
        strSql += " Where ANWENDER='" & Replace(strUserLoginID, "'", "''") & "'"
        strSql += " And REGISTER='" & Replace(vRegister, "'", "''") & "'"
        strSql += " And EINTRAG='" & Replace(vKey, "'", "''") & "'"

        value = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, DataLayer.ProviderType.SqlServer, "", Nothing)
        Return value
    End Function
End Class
End Namespace
