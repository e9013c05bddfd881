Option Strict Off
Option Explicit On

Public Class HousingStat

    ''' <summary>
    ''' Returns the German user message for a register web service error code. A code not listed in
    ''' Fehlercode yields String.Empty, never Nothing, so callers can test the length to see whether
    ''' a message exists. Each check returns on its match, so their order does not matter as long as
    ''' the constant values stay distinct.
    ''' </summary>
    Public Shared Function GetFehlerText(ByVal errCode As Integer) As String
        ' *****************************************************************************
        ' Detail des Fehlercodes abfragen.
        ' *****************************************************************************
        If errCode = Fehlercode.OK Then Return "Die Operation wurde korrekt ausgeführt."
        If errCode = Fehlercode.RestriktionVerletzt Then Return "Die Einschränkungen der Methode wurden verletzt."
        ' The five minutes are fixed text, not read from the server, and must be edited by hand if
        ' the server limit changes.
        If errCode = Fehlercode.Timeout Then Return "Timeout erreicht. Die Transaktion wurde im GWR vollständig annulliert. Das Timeout auf dem Server beträgt 5 Minuten."
        If errCode = Fehlercode.UnknownUser Then
            Dim strError As String = "Benutzer/in unbekannt."
            strError &= " Prüfe die Angaben ('Web->Anmeldung') oder melde dich unter folgender Adresse an:"
            strError &= System.Environment.NewLine & "www.housing-stat.ch->Registrieren->Zugriff über Webservices'"
            Return strError
        End If
        If errCode = Fehlercode.NotAuthorized Then Return "Sie haben kein Zugriff auf diesen Web Service."
        If errCode = Fehlercode.PasswordTimeout Then
            ' Each possible cause goes on its own line. The last line ends without a line break.
            Dim strError As String = "Die Anforderung wurde abgelehnt. Mögliche Ursachen:" & System.Environment.NewLine
            strError &= "- die Uhrzeit am Arbeitsplatz/Server ist falsch eingestellt." & System.Environment.NewLine
            strError &= "- das Passwort ist nicht mehr gültig. Kontaktiere das BfS." & System.Environment.NewLine
            strError &= "- es kann keine Verbindung zum GWR hergestellt werden. Wiederhole den Vorgang später."
            Return strError
        End If
        If errCode = Fehlercode.InvalidSoftKey Then Return "Der gecko Schlüssel ist nicht oder nicht mehr gültig. Bitte mit dem GWR Kontakt aufnehmen (housing-stat@bfs.admin.ch)."
        If errCode = Fehlercode.BlockedSoftKey Then Return "Der gecko Schlüssel ist blockiert. Bitte mit dem GWR Kontakt aufnehmen (housing-stat@bfs.admin.ch)."
        If errCode = Fehlercode.InvalidLogin Then Return "Benutzername oder Passwort ist nicht korrekt ('Web->Anmeldung') Oder der gemeldete Anwender ist im GWR desaktiviert."
        If errCode = Fehlercode.EmptyCriteria Then Return "Du hast zuwenig Suchkriterien ausgesucht."
        If errCode = Fehlercode.EmptyResult Then Return "Es wurde kein Eintrag gemäss den Suchkriterien gefunden."
        If errCode = Fehlercode.MultipleResult Then Return "Die Abfrage entspricht mehreren Resultaten."
        If errCode = Fehlercode.ConcurrentChange Then Return "Das System hat einen zeitgleichen Zugriff auf den gleichen Datensatz festgestellt. Der Zugriff wurde verweigert. Bitte Operation wiederholen."
        If errCode = Fehlercode.MethodNotImplemented Then Return "Diese Methode ist im GWR noch nicht oder nicht mehr implementiert."
        ' The 500-record limit is fixed text only; nothing here counts records.
        If errCode = Fehlercode.TooManyResults Then Return "Die Anfrage liefert mehr als 500 Datensätze. Bitte Auswahl mit mehr Kriterien einschränken."
        If errCode = Fehlercode.Fehler Then Return "Nicht behandelte Ausnahme."
        If errCode = Fehlercode.InvalidErhebungsStellenNr Then Return "Erhebungsstellen-Nr. BfS nicht korrekt. Siehe Menü 'Extras->Programmoptionen'."
        If errCode = Fehlercode.MissingLoginAngaben Then Return "Anmeldung Webservice fehlt oder ist fehlerhaft. Siehe Menü 'Web->Anmeldung'."
        If errCode = Fehlercode.SoapResponseNothing Then Return "Die Methode gab keine Antwort (Soap-Response Null). Prüfe die Gemeindenummer Oder wiederhole den Vorgang später."
        Return String.Empty
    End Function

    ''' <summary>
    ''' Without As clauses and under Option Strict Off, each constant takes the type Integer from
    ''' its literal, so it compares directly with errCode.
    ''' </summary>
    Public Structure Fehlercode
        ''' <summary>
        ''' Required instance field of a structure. It carries no data.
        ''' </summary>
        Dim dummy As String

        Public Const OK = 0                     ' Die Operation wurde korrekt ausgeführt
        Public Const RestriktionVerletzt = 5    ' Die Einschränkungen der Methode wurden verletzt
        Public Const Timeout = 8                ' Es dauerte zu lange  Die Transaktion wurde vollständig annulliert. Das Timeout ist auf Server definiert und beträgt 5 Minuten.
        Public Const UnknownUser = 10           ' Der Anwender ist nicht korrekt identifiziert
        Public Const NotAuthorized = 11         ' Kein Zugriff
        Public Const PasswordTimeout = 12       ' Die Anforderung wurde abgelehnt. Mögliche Ursachen: die Uhrzeit am Server ist nicht korrekt gekoppelt - das Passwort ist nicht mehr gültig - es bestehen Probleme bei der Verbindung zum GWR).
        Public Const InvalidSoftKey = 13        ' Der Schlüssel ist nicht mehr gültig
        Public Const BlockedSoftKey = 14        ' Der Schlüssel ist blockiert
        Public Const InvalidLogin = 19          ' Ungültiger Benutzernahme / Passwort
        Public Const EmptyCriteria = 51         ' Unzureichende Anzahl selektierter Kriterien
        Public Const EmptyResult = 52           ' Keine Resultate gemäss den Selektionskriterien gefunden
        Public Const MultipleResult = 53        ' Mehrere Resultate gemäss den Selektionskriterien gefunden
        Public Const ConcurrentChange = 60      ' Die Operation wird verweigert. Pro Anfrage darf nur ein Objekt verarbeitet werden.
        Public Const MethodNotImplemented = 90  ' Noch nicht implementierte Methode
        Public Const TooManyResults = 98        ' Die Anfrage liefert mehr als 500 Records. Bitte die Kriterien einschränken.
        Public Const Fehler = 99                ' Nicht behandelte Ausnahme

        ''' <summary>
        ''' These three codes are numbered apart from the rest, and GetFehlerText handles them the
        ''' same way as the others.
        ''' </summary>
        Public Const InvalidErhebungsStellenNr = 3331  ' Ungültige Erhebungsstellen-Nr. (BfS)'
        Public Const MissingLoginAngaben = 3332  ' Anmeldung Webservice fehlt oder ist fehlerhaft
        Public Const SoapResponseNothing = 3333  ' Keine Antwort der Methode.


    End Structure

    ''' <summary>
    ''' The class has only shared members, so GetFehlerText is called without an instance.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
