' Works out which external source system is configured, which import kinds that system allows, and
' how external codes map to internal IDs in lookup tables. GetUmsystem turns the configured system
' name into one of the Code constants. Check calls GetUmsystem without error text and turns the
' result into a user message or an empty string. HasFileDefinition reads a connection entry from
' the current configuration file. GetGeckoCode filters a DataTable and passes every filter value
' through EscapeFilterValue.
Option Strict On
Option Explicit On


Imports gecko.lib.Runtime.Umgebung
Imports gecko.lib.Karteien.Mandant
Imports gecko.lib.Ablauf.Leistung
Imports gecko.lib.Runtime.Utils

Namespace Umsystem
Public Class Vars
    ''' <summary>
    ''' Import categories that Check validates per system and that HasFileDefinition maps to
    ''' configuration entries.
    ''' </summary>
    Public Enum KindOfImport
        Subjekt
        Adressen
        Kontakte
        Parzellen
        Grundeigentümer
        BuchungenFiBu
    End Enum

    ''' <summary>
    ''' Canonical identifiers returned by GetUmsystem and compared in Check. The dummy field is
    ''' there because a Visual Basic structure needs at least one instance member.
    ''' </summary>
    Public Structure Code
        Public Const Gecko As String = "GECKO"
        Public Const Nest As String = "NEST"
        Public Const Ruf As String = "RUF"
        Public Const GemoWin As String = "GemoWin"
        Public Const VRSG As String = "VRSG"
        Public Const NSP As String = "NSP"

        Dim dummy As String
    End Structure
    ''' <summary>
    ''' Chooses the lookup strategy used by GetGeckoCode.
    ''' </summary>
    Friend Enum InternCodeCd
        Standard
        Nationalität
        Gemeinde
        Herkunftsstaat
    End Enum

    ''' <summary>
    ''' Matching ignores case through ToUpper and accepts aliases: "gemowinvx" returns "GemoWin" and
    ''' "gesoft" returns "RUF". An unknown or empty name returns either the error text or
    ''' String.Empty. Because the error text is non-empty, Check passes False so that it can detect
    ''' the empty case.
    ''' </summary>
    Public Shared ReadOnly Property GetUmsystem(ByVal retErrorMessage As Boolean, byVal params As CurrentParameter) As String
        Get
            Dim _Umsystem As String = params.Fachapplikation
            If _Umsystem.Length = 0 Then
                ' The application parameter takes precedence. The BAKO/pFirmaExtData entry is read
                ' only when that parameter is empty.
                _Umsystem = GetPrivateINIString("BAKO", "pFirmaExtData", "", "")
            End If

            If _Umsystem.ToUpper = Code.Nest Then
                Return Code.Nest
            ElseIf _Umsystem.ToUpper = ("GEMOWIN") Or
                    _Umsystem.ToUpper = ("GEMOWINVX") Then
                Return Code.GemoWin
            ElseIf _Umsystem.ToUpper = ("GESOFT") Or
                    _Umsystem.ToUpper = Code.Ruf Then
                Return Code.Ruf
            ElseIf _Umsystem.ToUpper = Code.VRSG Then
                Return Code.VRSG
            ElseIf _Umsystem.ToUpper = Code.NSP Then
                Return Code.NSP
            ElseIf _Umsystem.ToUpper = Code.Gecko Then
                Return Code.Gecko
            ElseIf retErrorMessage Then
                Dim ErrMsg As String = "Konfigurationsabschnitt [BAKO] pFirmaExtData: Verbindungsparameter nicht hinterlegt (NEST, NSP, RUF, GESOFT)"
                Return ErrMsg
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Kontakte, Adressen and Parzellen each have their own entry, while Subjekt, Grundeigentümer
    ''' and BuchungenFiBu share pConnectExtData. Any non-empty value counts as defined.
    ''' </summary>
    Public Shared ReadOnly Property HasFileDefinition(ByVal t As KindOfImport) As Boolean
        Get
            Dim _EntryName As String = "pConnectExtData"

            If t = KindOfImport.Kontakte Then
                _EntryName = "pConnectExtSubjekt"

            ElseIf t = KindOfImport.Adressen Then
                _EntryName = "pConnectExtAdresse"

            ElseIf t = KindOfImport.Parzellen Then
                _EntryName = "pConnectExtObjekt"

            End If

            Dim confFile As String = WinClient.CurrentConfigFile
            Dim result As String = GetPrivateINIString("BAKO", _EntryName, String.Empty, confFile)
            If result.Length = 0 Then
                Return False
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' An empty string means the import is allowed, and any other text is a message for the user.
    ''' VRSG allows only Grundeigentümer, Nest allows all but Kontakte, NSP allows all but Parzellen
    ''' and Subjekt, and Gecko allows none. For example, GemoWin with Kontakte returns "Funktion für
    ''' «GemoWin» nicht verfügbar.", while Nest with BuchungenFiBu returns empty.
    ''' </summary>
    Public Shared ReadOnly Property Check(ByVal t As KindOfImport, ByVal params As CurrentParameter) As String
        Get
            Dim _Umsystem As String = GetUmsystem(retErrorMessage:=False, params:=params)
            If _Umsystem.Length = 0 Then
                Return "ID Fremdsystem in Konfigurationsdatei nicht eingetragen."
            End If

            If _Umsystem = Code.VRSG AndAlso t <> KindOfImport.Grundeigentümer Then
                Return String.Concat("Funktion für «", Code.VRSG, "» nicht verfügbar.")
            End If

            If _Umsystem = Code.Nest AndAlso t = KindOfImport.Kontakte Then
                Return String.Concat("Funktion für «", Code.Nest, "» nicht verfügbar.")

            ElseIf _Umsystem = Code.Ruf AndAlso Not (t = KindOfImport.Adressen Or t = KindOfImport.Kontakte Or t = KindOfImport.Grundeigentümer Or t = KindOfImport.Parzellen) Then
                Return String.Concat("Funktion für «", Code.Ruf, "» nicht verfügbar.")

            ElseIf _Umsystem = Code.GemoWin AndAlso Not (t = KindOfImport.Adressen Or t = KindOfImport.Grundeigentümer Or t = KindOfImport.Subjekt) Then
                Return String.Concat("Funktion für «", Code.GemoWin, "» nicht verfügbar.")

            ElseIf _Umsystem = Code.NSP AndAlso (t = KindOfImport.Parzellen Or t = KindOfImport.Subjekt) Then
                Return String.Concat("Funktion für «newSystem Public» nicht verfügbar.")

            ElseIf _Umsystem = Code.Gecko AndAlso (t = KindOfImport.Adressen OrElse t = KindOfImport.Grundeigentümer) Then
                Return "Verwenden Sie Menü «Datei|Daten importieren», um Adressen oder EigentümerInnen zu aktualisieren."
            ElseIf _Umsystem = Code.Gecko Then
                Return "Funktion nicht verfügbar."
            End If

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns an ID only when exactly one row matches, so zero or several matches give "", and a
    ''' missing table also gives "".
    ''' </summary>
    Friend Shared Function GetGeckoCode(ByVal pCodeUmsystem As String, ByVal dt As DataTable, Optional ByVal pCodeCd As InternCodeCd = InternCodeCd.Standard) As String
        Dim ID As String = ""
        If dt Is Nothing = False Then
            Dim BlnGefunden As Boolean = True

            If pCodeCd = InternCodeCd.Gemeinde Then
                ' Prefix match on BEZ: "Bern" matches both "Bern" and "Bernex", which yields two
                ' rows and therefore no ID.
                Dim filterGemeinde As String = "BEZ LIKE '" & EscapeFilterValue(pCodeUmsystem) & "%'"
                Dim foundRows() As DataRow = dt.Select(filterGemeinde)
                If foundRows.Length = 1 Then
                    ID = CStr(foundRows(0)("ID"))
                End If
            ElseIf pCodeCd = InternCodeCd.Herkunftsstaat Then
                Dim filterNationalität As String = "BEZ LIKE '" & EscapeFilterValue(pCodeUmsystem) & "%'"
                Dim foundRows() As DataRow = dt.Select(filterNationalität)
                If foundRows.Length = 1 Then
                    ID = CStr(foundRows(0)("ID"))
                End If
            Else

                ' A two-character nationality code is first tried directly against the ID column.
                ' If that finds nothing, the code falls through to the OPTION1 lookup below.
                If pCodeCd = InternCodeCd.Nationalität And pCodeUmsystem.Length = 2 Then
                    Dim filterNationalität As String = "ID='" & EscapeFilterValue(pCodeUmsystem) & "'"
                    Dim foundRows() As DataRow = dt.Select(filterNationalität)
                    If foundRows.Length = 1 Then
                        ID = CStr(foundRows(0)("ID"))
                    End If
                End If

                If ID.Length = 0 Then
                    ' Standard lookups and unresolved nationalities match OPTION1 exactly.
                    Dim filterGemeinde As String = "OPTION1='" & EscapeFilterValue(pCodeUmsystem) & "'"
                    Dim foundRows() As DataRow = dt.Select(filterGemeinde)
                    If foundRows.Length = 1 Then
                        ID = CStr(foundRows(0)("ID"))
                    End If
                End If

            End If
        End If
        Return ID
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted DataTable.Select literal, turning
    ''' "a'b" into "a''b". A null value becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function
End Class

End Namespace
