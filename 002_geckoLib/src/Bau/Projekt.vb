' Translates building-project statistics codes between three forms: numeric BFS codes, the
' labelled strings shown in forms and combo boxes, and database rows. The nested Projekt class
' holds mostly lookup functions whose outputs feed one another. The list builders produce
' key/label pairs whose keys are the strings that the ToString and Resolve functions produce or
' accept, so a selected key can be turned back into a code. Two functions query the Stamm, PenKopf
' and MyInternCode tables through GetSingleStringValue, both using the shared provider type in pt.
' The outer class adds project status names and an SQL value list of status codes taken from the
' mandant parameters.
Imports gecko.runtime.DataLayer
Imports gecko.[lib].Karteien

Namespace Bau
Partial Public Class Statistik8
    ''' <summary>
    ''' Provider type passed to every database call in this file; both queries in Projekt read it,
    ''' so changing it switches them together.
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer

    Partial Public Class Projekt
        Private Const cConstructionProject As String = "BauPRO"

        Public Const defBUCHJAHR As String = "0000"

#Region "Kopie Statistik_8"
        Public Const BewilligungInnerhalbBauzone As String = "5000"

        ''' <summary>
        ''' Reduces an Art_der_Arbeit value, given either as label or as code, to one of three
        ''' codes. "5 - Umbau, Erweiterung usw." or "6002" gives "6002", and "7 - Abbruch oder
        ''' Abgang" or "6007" gives "6007". Everything else falls through to "6001", including "3 -
        ''' Neubau mit Abbruch", "6005", empty or unknown text.
        ''' </summary>
        Public Shared Function ResolveArtDerArbeit(ByVal code As String) As String
            If (code = "5 - Umbau, Erweiterung usw." Or code = "6002") Then Return "6002"
            If (code = "7 - Abbruch oder Abgang" Or code = "6007") Then Return "6007"
            Return "6001"
        End Function

        ''' <summary>
        ''' Liefert die ID des Produkts, wenn bekannt,
        ''' welches einen Art_der_Arbeit bez. Bereich hat.
        ''' </summary>
        ''' <param name="bfsCode">wie 6001</param>
        ''' <param name="bereich">wie BAU</param>
        ''' <param name="connectString">wie aus Config-Datei</param>
        ''' <returns>ID des product oder Empty</returns>
        Public Shared Function GetProduktIdForArtOfArbeit(ByVal bfsCode As String, _
                                               ByVal bereich As String, _
                                               ByVal connectString As String) As String

            ' Looks up the catalogue row of type C whose BEREICH and GRUPPE1 both match, e.g.
            ' BEREICH BAU and GRUPPE1 6001 finds the Neubau product from the summary example.
            ' Single quotes in both inputs are doubled so they stay inside the SQL literals. The
            ' query has no ORDER BY, so if several rows match it does not fix which ID comes back.
            Dim sql As String = "Select ID From Stamm"
            sql &= " Where TYP='C'"
            sql &= " And BEREICH='" & Replace(bereich, "'", "''") & "'"
            sql &= " And GRUPPE1='" & Replace(bfsCode, "'", "''") & "'" ' "6001"

            Dim prodID As String
            prodID = GetSingleStringValue(sql, Nothing, connectString, Statistik8.pt, "", Nothing)

            Return prodID
        End Function

        ''' <summary>
        ''' Liefert den BFS-Code für Grund_der_Arbeit. Die Grund_der_Arbeit kann im BauGesuch erst
        ''' festgelegt werden, wenn das COB für den Bereich und ein Produkt definiert wurde, denen
        ''' mit der PEN, welcher P4_Art_der_Arbeit zugewiesen ist:
        ''' Stamm   NAME=Art_der_Arbeit;   TYP=P4;   GR1=6001;   BEREICH=BAU;
        ''' Stamm   NAME=Neubau_Wohnhaus;  TYP=C;    GR1=6001;   BEREICH=BAU;
        ''' </summary>
        ''' <param name="fallID">ID der PEN</param>
        ''' <param name="fallZNR">ZNR der PEN</param>
        ''' <param name="connectString">z. B. gs_lib.My.MySettings.Default.gekoDB_ConnectString</param>
        ''' <returns>Allfälliger Klartext des Codes wie "6001"</returns>
        Public Shared Function GetCodeBfsArbeit(ByVal fallID As String, _
                                                ByVal fallZNR As String, _
                                                ByVal connectString As String) As String

            ' Goes from a case to its code text. The case's PRODUKT is joined to its Stamm product
            ' with the same BEREICH and type C, and that product's GRUPPE1 is joined to
            ' MyInternCode entries of group BFSARBEIT, whose BEZ is returned. This runs in the
            ' opposite direction to GetProduktIdForArtOfArbeit, which finds the product from a
            ' GRUPPE1 code.
            Dim sql As String = "SELECT MyInternCode.BEZ"
            sql &= " FROM PenKopf"
            sql &= " INNER JOIN Stamm ON (PenKopf.PRODUKT=Stamm.ID AND PenKopf.BEREICH=Stamm.BEREICH"
            sql &= " AND STAMM.TYP='C')"
            sql &= " INNER JOIN MyInternCode ON (Stamm.GRUPPE1=MyInternCode.ID"
            sql &= " AND MyInternCode.GRUPPE='BFSARBEIT')"
            ' Both keys are trimmed and quote-doubled before being embedded; because Trim is
            ' called on them, fallID and fallZNR must not be Nothing.
            sql &= " WHERE PenKopf.ID='" & Replace(fallID.Trim, "'", "''") & "'"
            sql &= " And PenKopf.ZNR='" & Replace(fallZNR.Trim, "'", "''") & "'"

            Dim barbeit As String
            barbeit = GetSingleStringValue(sql, Nothing, connectString, Statistik8.pt, "", Nothing)

            Return barbeit
        End Function

        ''' <summary>
        ''' Builds the Art_der_Arbeit choices; the first entry always has an empty key with "..." as
        ''' label, giving the combo box a no-selection entry.
        ''' </summary>
        Public Shared Function ArtOfArbeitToList(ByVal forMerkmalskatalog4 As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim lst As New List(Of KeyValuePair(Of String, String))

            lst.Add(New KeyValuePair(Of String, String)("", "..."))
            ' For Merkmalskatalog 4 the keys are the codes 6001, 6002 and 6007 with short labels
            ' from ArtOfArbeitFriendly. Otherwise key and label are both the full text, which is
            ' what ResolveArtDerArbeit accepts and ArtOfArbeitToString produces.
            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)("6001", ArtOfArbeitFriendly("6001")))
                lst.Add(New KeyValuePair(Of String, String)("6002", ArtOfArbeitFriendly("6002")))
                lst.Add(New KeyValuePair(Of String, String)("6007", ArtOfArbeitFriendly("6007")))
            Else
                lst.Add(New KeyValuePair(Of String, String)("3 - Neubau mit Abbruch", "3 - Neubau mit Abbruch"))
                lst.Add(New KeyValuePair(Of String, String)("4 - Neubau ohne Abbruch", "4 - Neubau ohne Abbruch"))
                lst.Add(New KeyValuePair(Of String, String)("5 - Umbau, Erweiterung usw.", "5 - Umbau, Erweiterung usw."))
                lst.Add(New KeyValuePair(Of String, String)("7 - Abbruch oder Abgang", "7 - Abbruch oder Abgang"))
            End If

            Return lst
        End Function

        ''' <summary>
        ''' Darstellung von Art_der_Arbeit in einer Combobox MKA, MKB und MKC.
        ''' </summary>
        ''' <param name="code">6001</param>
        ''' <returns>Klartext wie "Neubau"</returns>
        Public Shared Function ArtOfArbeitFriendly(ByVal code As String) As String
            ' Only the three Merkmalskatalog 4 codes have a label; any other value, including 6005
            ' or the empty placeholder key, yields "N/A".
            If code = "6002" Then Return "Umbau"
            If code = "6007" Then Return "Abbruch"
            If code = "6001" Then Return "Neubau"
            Return "N/A"
        End Function

        ''' <summary>
        ''' Darstellung von Art_der_Arbeit wie im Gesuch (bei der Publikation im Amtsblatt).
        ''' </summary>
        ''' <param name="codeBFS">wie 6005</param>
        ''' <returns>wie "5 - Umbau, Erweiterung usw."</returns>
        Public Shared Function ArtOfArbeitToString(ByVal codeBFS As String, ByVal forMerkmalskatalog4 As Boolean) As String
            ' In Merkmalskatalog 4 mode the result is always one of three codes: 6005 is folded
            ' into 6002, 6007 stays as it is, and every other input, e.g. 6003 or 6004, becomes
            ' 6001.
            If forMerkmalskatalog4 Then
                If codeBFS = "6002" Or codeBFS = "6005" Then Return "6002"
                If codeBFS = "6007" Then Return "6007"
                Return "6001"
            End If
            ' Outside Merkmalskatalog 4 mode only 6003, 6004, 6005 and 6007 have labels. The codes
            ' 6001 and 6002, and any unknown code, return String.Empty, which in ArtOfArbeitToList
            ' matches only the placeholder key.
            If codeBFS = "6003" Then Return "3 - Neubau mit Abbruch" ' Art_der_Arbeit
            If codeBFS = "6004" Then Return "4 - Neubau ohne Abbruch"
            If codeBFS = "6005" Then Return "5 - Umbau, Erweiterung usw."
            If codeBFS = "6007" Then Return "7 - Abbruch oder Abgang"
            Return String.Empty
        End Function

        ''' <summary>
        ''' Cuts a selected Bewilligungsart key back to its four-digit code, e.g. "5001 -
        ''' Ökonomiebauten ..." gives "5001". A value of exactly four characters passes unchanged
        ''' and a shorter one gives "". The value must not be Nothing, since Length is read first.
        ''' </summary>
        Public Shared Function BewilligungsartResolveForMerkmalskatalog4(ByVal value As String) As String
            If value.Length = 4 Then Return value
            If value.Length > 4 Then Return value.Substring(0, 4)
            Return ""
        End Function
        ''' <summary>
        ''' Keys are the labels returned by BewilligungsartToString1, so a stored label can be
        ''' selected directly. For 5007, 5041 and 5061 the displayed text differs from the key, so
        ''' the list shows other wording than BewilligungsartToString1 returns. The list starts with
        ''' the same empty placeholder as ArtOfArbeitToList.
        ''' </summary>
        Public Shared Function BewilligungsartToList(ByVal forMerkmalskatalog4 As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim lst As New List(Of KeyValuePair(Of String, String))
            lst.Add(New KeyValuePair(Of String, String)("", "..."))
            lst.Add(New KeyValuePair(Of String, String)("5001 - Ökonomiebauten für die bodenabhängige Landwirtschaft", "5001 - Ökonomiebauten für die bodenabhängige Landwirtschaft"))
            lst.Add(New KeyValuePair(Of String, String)("5002 - Landwirtschaftl. Bauten für Aufbereitung, Lagerung, Verkauf", "5002 - Landwirtschaftl. Bauten für Aufbereitung, Lagerung, Verkauf"))
            lst.Add(New KeyValuePair(Of String, String)("5003 - Wohnbauten für landwirtschaftliches Gewerbe", "5003 - Wohnbauten für landwirtschaftliches Gewerbe"))
            lst.Add(New KeyValuePair(Of String, String)("5004 - Gemeinschaftliche Stallbauten", "5004 - Gemeinschaftliche Stallbauten"))
            lst.Add(New KeyValuePair(Of String, String)("5005 - Innere Aufstockung (Schweineställe, Gefügelhallen)", "5005 - Innere Aufstockung (Schweineställe, Gefügelhallen)"))
            lst.Add(New KeyValuePair(Of String, String)("5006 - Innere Aufstockung (Gewächshäuser)", "5006 - Innere Aufstockung (Gewächshäuser)"))
            lst.Add(New KeyValuePair(Of String, String)("5007 - Bauten + Anlagen in Intensivlandwirtschaftszonen", "5007 - Bauten + Anlagen in Speziallandwirtschaftszonen"))

            ' Codes 5008, 5015, 5043, 5044, 5063, 5064 and 5090 appear only in Merkmalskatalog 4
            ' mode. They are inserted between the fixed entries so the list stays in ascending
            ' code order.
            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5008"), BewilligungsartToString1("5008")))
            End If

            lst.Add(New KeyValuePair(Of String, String)("5011 - Bauten + Anlagen in Spezialzonen (Deponie, Sport u.ä.)", "5011 - Bauten + Anlagen in Spezialzonen (Deponie, Sport u.ä.)"))
            lst.Add(New KeyValuePair(Of String, String)("5012 - Zonenkonforme Bauten in Weiler- oder Erhaltungszonen u. ä.", "5012 - Zonenkonforme Bauten in Weiler- oder Erhaltungszonen u. ä."))

            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5015"), BewilligungsartToString1("5015")))
            End If

            lst.Add(New KeyValuePair(Of String, String)("5021 - standortgebundene Bauten und Anlagen", "5021 - standortgebundene Bauten und Anlagen"))
            lst.Add(New KeyValuePair(Of String, String)("5022 - Vollst. Zweckänderung von Bauten in Streusiedlungsgebieten", "5022 - Vollst. Zweckänderung von Bauten in Streusiedlungsgebieten"))
            lst.Add(New KeyValuePair(Of String, String)("5023 - Vollständige Zweckänderung landschaftsprägender Bauten", "5023 - Vollständige Zweckänderung landschaftsprägender Bauten"))
            lst.Add(New KeyValuePair(Of String, String)("5031 - Zweckänderungen ohne bauliche Massnahmen", "5031 - Zweckänderungen ohne bauliche Massnahmen"))
            lst.Add(New KeyValuePair(Of String, String)("5041 - Nichtlandwirtschaftliche Nebenbetriebe zu Landwirtschaft", "5041 - Nichtlandw. Nebenbetriebe zur Existenzsicherung"))

            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5043"), BewilligungsartToString1("5043")))
            End If

            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5044"), BewilligungsartToString1("5044")))
            End If

            lst.Add(New KeyValuePair(Of String, String)("5051 - Änderung zonenwidrig gewordener Bauten und Anlagen", "5051 - Änderung zonenwidrig gewordener Bauten und Anlagen"))
            lst.Add(New KeyValuePair(Of String, String)("5061 - Zweckänderung von landw. zu landw.-fremder Wohnnutzung", "5061 - Änderung an ehem. landw. genutzten Wohnbauten"))
            lst.Add(New KeyValuePair(Of String, String)("5062 - Vollständige Zweckänderung geschützter Bauten", "5062 - Vollständige Zweckänderung geschützter Bauten"))

            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5063"), BewilligungsartToString1("5063")))
            End If

            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5064"), BewilligungsartToString1("5064")))
            End If

            lst.Add(New KeyValuePair(Of String, String)("5071 - Änderung zonenwidrig gewordener gewerblicher Bauten", "5071 - Änderung zonenwidrig gewordener gewerblicher Bauten"))

            If forMerkmalskatalog4 Then
                lst.Add(New KeyValuePair(Of String, String)(BewilligungsartToString1("5090"), BewilligungsartToString1("5090")))
            End If

            Return lst
        End Function
        ''' <summary>
        ''' Returns the combined "code - text" label that BewilligungsartToList uses as key. An
        ''' unknown code such as "5099" is returned unchanged, so the result is empty only when the
        ''' input is.
        ''' </summary>
        Public Shared Function BewilligungsartToString1(ByVal codeBFS As String) As String
            If codeBFS = "5001" Then Return "5001 - Ökonomiebauten für die bodenabhängige Landwirtschaft"
            If codeBFS = "5002" Then Return "5002 - Landwirtschaftl. Bauten für Aufbereitung, Lagerung, Verkauf"
            If codeBFS = "5003" Then Return "5003 - Wohnbauten für landwirtschaftliches Gewerbe"
            If codeBFS = "5004" Then Return "5004 - Gemeinschaftliche Stallbauten" ' Bewilligungsart
            If codeBFS = "5005" Then Return "5005 - Innere Aufstockung (Schweineställe, Gefügelhallen)"
            If codeBFS = "5006" Then Return "5006 - Innere Aufstockung (Gewächshäuser)"
            If codeBFS = "5007" Then Return "5007 - Bauten + Anlagen in Intensivlandwirtschaftszonen"
            If codeBFS = "5008" Then Return "5008 - Gewinnung von Energie aus Biomasse"
            If codeBFS = "5011" Then Return "5011 - Bauten + Anlagen in Spezialzonen (Deponie, Sport u.ä.)"
            If codeBFS = "5012" Then Return "5012 - Zonenkonforme Bauten in Weiler- oder Erhaltungszonen u. ä."
            If codeBFS = "5015" Then Return "5015 - Solaranlagen"
            If codeBFS = "5021" Then Return "5021 - standortgebundene Bauten und Anlagen"
            If codeBFS = "5022" Then Return "5022 - Vollst. Zweckänderung von Bauten in Streusiedlungsgebieten"
            If codeBFS = "5023" Then Return "5023 - Vollständige Zweckänderung landschaftsprägender Bauten"
            If codeBFS = "5031" Then Return "5031 - Zweckänderungen ohne bauliche Massnahmen"
            If codeBFS = "5041" Then Return "5041 - Nichtlandwirtschaftliche Nebenbetriebe zu Landwirtschaft"
            If codeBFS = "5043" Then Return "5043 - Nichtlandw. Nebenbetriebe mit Bezug zum landw. Gewerbe"
            If codeBFS = "5044" Then Return "5044 - Nichtlandw. Nebenbetriebe in temporären Betrieben"
            If codeBFS = "5051" Then Return "5051 - Änderung zonenwidrig gewordener Bauten und Anlagen"
            If codeBFS = "5061" Then Return "5061 - Zweckänderung von landw. zu landw.-fremder Wohnnutzung"
            If codeBFS = "5062" Then Return "5062 - Vollständige Zweckänderung geschützter Bauten"
            If codeBFS = "5063" Then Return "5063 - Hobbymässige Tierhaltung in nahe gelegenen Gebäuden"
            If codeBFS = "5064" Then Return "5064 - Aussenanlagen zur hobbymässigen Tierhaltung"
            If codeBFS = "5071" Then Return "5071 - Änderung zonenwidrig gewordener gewerblicher Bauten"
            If codeBFS = "5090" Then Return "5090 - Keine Angabe"
            Return codeBFS
        End Function

        ''' <summary>
        ''' Keys and labels equal the strings that ArtBauwerkToString returns, with Hochbau listed
        ''' first.
        ''' </summary>
        Public Shared Function ArtBauwerkeToList() As List(Of KeyValuePair(Of String, String))
            Dim lst As New List(Of KeyValuePair(Of String, String))
            lst.Add(New KeyValuePair(Of String, String)("H - Hochbau", "H - Hochbau"))
            lst.Add(New KeyValuePair(Of String, String)("T - Tiefbau", "T - Tiefbau"))
            Return lst
        End Function
        ''' <summary>
        ''' Maps the two BFS codes for the kind of structure to their list labels; any other code
        ''' gives String.Empty, which matches no entry of ArtBauwerkeToList.
        ''' </summary>
        Public Shared Function ArtBauwerkToString(ByVal codeBFS As String) As String
            If codeBFS = "6010" Then Return "T - Tiefbau"
            If codeBFS = "6011" Then Return "H - Hochbau"
            Return String.Empty
        End Function
#End Region
    End Class

#Region "Zugriff auf Merkmale"
#Region "Merkmalskatalog zu Bauprojekten"
    ''' <summary>
    ''' In EP übertragen, um den Status für Projekte 
    ''' im KSI3 anzuzeigen.
    ''' Stand: 08.07.2013
    ''' </summary>
    ''' <param name="pCode"></param>
    ''' <returns></returns>
    Public Shared Function NameOfProjektStatus(ByVal pCode As String) As String
        ' Maps status codes to display text. The cases are not contiguous: 6700 is handled and
        ' 6705 is not. Any unmatched code returns "".
        Select Case pCode
            Case "6701" : Return "Gesuch eingereicht"
            Case "6702" : Return "Bewilligung erteilt"
            Case "6703" : Return "Projekt baubegonnen"
            Case "6704" : Return "Projekt abgeschlossen"
            Case "6706" : Return "Projekt sistiert"
            Case "6700" : Return "Projekt annulliert"
            Case "6707" : Return "Baugesuch abgelehnt"
            Case "6708" : Return "Projekt nicht realisiert"
            Case "6709" : Return "Projekt zurückgezogen"
        End Select
        Return ""
    End Function
#End Region


    ''' <summary>
    ''' Builds a parenthesized, quoted list for an SQL IN clause from four mandant parameters in
    ''' fixed order: BakoBauEingang, BakoBauBewilligung, BakoBauBeginn, BakoBauEnde. For example,
    ''' parameters 6701, 6702, 6703 and 6704 give ('6701','6702','6703','6704'), covering the
    ''' statuses that NameOfProjektStatus names from "Gesuch eingereicht" to "Projekt
    ''' abgeschlossen". The text is rebuilt on each access, so it follows the current parameter
    ''' values.
    ''' </summary>
    Public Shared ReadOnly Property InRangeBaustatus(params As gecko.[lib].Karteien.Mandant.CurrentParameter) As String
        Get
            Dim sql As String = "('" & params.BakoBauEingang & "','" & params.BakoBauBewilligung & "'" ' 6701, 6702
            sql &= ",'" & params.BakoBauBeginn & "','" & params.BakoBauEnde & "')" ' 6703, 6704
            Return sql
        End Get
    End Property
#End Region
End Class
End Namespace
