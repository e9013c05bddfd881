' Creates predefined controlling cards and their row structures: an employment-office card, a
' building card, and a building card with one block of rows per area loaded from the Bereich list.
' Each method first registers the card as a QKARTE entry in InternCode, then saves one Zeilen.Item
' per row from parallel arrays. The result is a two-element array: element 0 holds a readable
' message and element 1 the raw error text from the failed Save, both empty on success. Saving
' stops at the first failure, so rows saved before it remain.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Controlling
Partial Public Class Karten

    Public Shared Function AddDefaultKarteArbeitsamt(ByVal userName As String, ByVal connectString As String) As String()

        ' sErr(1) declares two elements (indices 0 and 1); both start empty so a full run returns
        ' two empty strings.
        Dim sErr(1) As String
        sErr(0) = "" : sErr(1) = ""

        'Vorher prüfen, ob die Karte bereits definiert ist:
        Dim sKarte As String = "Arbeitsamt"
        ' An existing card is reused without a message, and its rows are still saved below.
        If Not gecko.lib.Karteien.InternCode.IsExisting("QKARTE", sKarte, connectString) Then
            'Karte definieren:
            Dim objCode As New gecko.lib.Karteien.InternCode.Item

            With objCode
                .Gruppe = "QKARTE"
                .ID = sKarte
                .Bezeichnung = "Arbeitsamt"
            End With
            ' A failed card save returns before any row is written.
            sErr(1) = objCode.Save(userName, connectString)
            If sErr(1).Length <> 0 Then
                sErr(0) = "Karte ' " & sKarte & "' konnte nicht gespeichert werden."
                Return sErr
            End If
        End If

        'Zeilenstruktur:
        Dim sZ1S1_AA() As String = {"2.1", "2.1.1", "2.1.2", "2.2", "2.3"}
        ' The arrays are parallel: index i of each describes one row, so they must keep equal
        ' lengths and order.
        Dim sBez_AA() As String = {"Stellensuchende", "Neuanmeldungen", "Abmeldungen", _
                                   "Stellensuchende mit Zwischenverdienst", "Personen zur Stellenvermittlung"}
        Dim sCode_AA() As String = {"AL_BESTAND", "AL_ZUGANG", "AL_ABGANG", "AL_VERDIENST", "AL_BESTAND-SV"}

        'Arbeitsamt (Alle Grunddaten):
        Dim objItem As Zeilen.Item
        For i As Integer = 0 To sZ1S1_AA.Length - 1
            objItem = New Zeilen.Item

            With objItem
                .KarteID = sKarte
                ' ZeileID prefixes the row number, e.g. index 0 gives "LG5b:2.1" with Z1S1 "2.1".
                .ZeileID = "LG5b:" & sZ1S1_AA(i)
                .Z1S1 = sZ1S1_AA(i)
                .Einheit = "Anz."
                .Bezeichnung = sBez_AA(i)
                .SteuerCode = sCode_AA(i)

                ' Only the two sub-rows "2.1.1" and "2.1.2" (indices 1 and 2) get ZeilenArt "0";
                ' the others get "2".
                If i = 1 Or i = 2 Then
                    .ZeilenArt = "0"
                Else
                    .ZeilenArt = "2"
                End If
            End With

            ' A non-empty result counts as failure; the message in sErr(0) names the row's
            ' ZeileID.
            sErr(1) = objItem.Save(userName, connectString)
            If sErr(1).Length <> 0 Then
                sErr(0) = "Zeile '" & objItem.ZeileID & "' konnte nicht gespeichert werden."
                Return sErr
            End If
        Next

        Return sErr

    End Function

    ''' <summary>
    ''' Same flow as AddDefaultKarteArbeitsamt for the card "Bau", with six rows that all get
    ''' ZeilenArt "0" and their own units, e.g. "CHF" for the cost row.
    ''' </summary>
    Public Shared Function AddDefaultKarteBauamt(ByVal userName As String, ByVal connectString As String) As String()

        Dim sErr(1) As String
        sErr(0) = "" : sErr(1) = ""

        'Vorher prüfen, ob die Karte bereits definiert ist:
        Dim sKarte As String = "Bau"
        If Not gecko.lib.Karteien.InternCode.IsExisting("QKARTE", sKarte, connectString) Then
            'Karte definieren:
            Dim objCode As New gecko.lib.Karteien.InternCode.Item

            With objCode
                .Gruppe = "QKARTE"
                .ID = sKarte
                .Bezeichnung = "Private Bauten"
            End With

            sErr(1) = objCode.Save(userName, connectString)
            If sErr(1).Length <> 0 Then
                sErr(0) = "Karte ' " & sKarte & "' konnte nicht gespeichert werden."
                Return sErr
            End If
        End If


        'Zeilenstruktur:
        Dim sZ1S1() As String = {"2.1", "2.3", "2.3.1", "2.6.1", "2.6.2", "2.6.3"}
        Dim sBez() As String = {"Eingegangene Gesuche", "Bewilligungen", "Kosten bewilligte Bauten", _
                                   "Wohnungen bewilligt", "Wohnungen in Bau", "Wohnungen fertigerstellt"}
        Dim sEinheit() As String = {"Anz.", "Anz.", "CHF", _
                                    "Anz.", "Anz.", "Anz."}
        Dim sCode() As String = {"BAU_GE", "BAU_BE", "BAU_KOS", _
                                  "BAU_WHGBEW", "BAU_WHGBAU", "BAU_WHGFER"}

        'Bau:
        Dim objItem As Zeilen.Item
        For i As Integer = 0 To sZ1S1.Length - 1
            objItem = New Zeilen.Item

            With objItem
                .KarteID = sKarte
                .ZeileID = "LG7c:" & sZ1S1(i)
                .Z1S1 = sZ1S1(i)
                .Einheit = sEinheit(i)
                .Bezeichnung = sBez(i)
                .SteuerCode = sCode(i)
                .ZeilenArt = "0"
            End With

            sErr(1) = objItem.Save(userName, connectString)
            If sErr(1).Length <> 0 Then
                sErr(0) = "Zeile '" & objItem.ZeileID & "' konnte nicht gespeichert werden."
                Return sErr
            End If
        Next

        Return sErr

    End Function

    '''<summary>
    ''' Bauamt mit Baubereichen oder Wohnbauförderungsbereichen (200 (Legislatur 2002-2005: 1. v. 11))
    '''</summary>
    Public Shared Function AddDefaultKarteBauamtProLeitverfahren(ByVal userName As String, ByVal connectString As String) As String()

        Dim sErr(1) As String
        sErr(0) = "" : sErr(1) = ""

        'Vorher prüfen, ob die Karte bereits definiert ist:
        Dim sKarte As String = "Bauamt"
        ' Unlike the two methods above, an existing card ends the method with a message in sErr(0)
        ' and nothing is saved.
        If gecko.lib.Karteien.InternCode.IsExisting("QKARTE", sKarte, connectString) Then
            sErr(0) = "Karte '" & sKarte & "' besteht bereits."
            Return sErr
        End If

        'Karte definieren:
        Dim objCode As New gecko.lib.Karteien.InternCode.Item

        With objCode
            .Gruppe = "QKARTE"
            .ID = sKarte
            .Bezeichnung = "Bau, Planung"
        End With
        sErr(1) = objCode.Save(userName, connectString)
        If sErr(1).Length <> 0 Then
            sErr(0) = "Karte ' " & sKarte & "' konnte nicht gespeichert werden."
            Return sErr
        End If

        ' When LoadBereiche returns Nothing or an empty table, the card stays saved without rows
        ' and the method reports success.
        Dim tblBereich As DataTable = gecko.lib.Karteien.Bereich.LoadBereiche("BAKO", connectString)
        If tblBereich IsNot Nothing Then
            'Zeilenstruktur:
            Dim sZ1S1() As String = {"2.1", "2.2", "2.3", "2.4", "3.1", "4.1", "4.2"}
            Dim sBez() As String = {"Eingegangene Gesuche", "Pendente/Sistierte Gesuche", "Bewilligte/erledigte Gesuche", "Annullierte Gesuche", _
                                    "Bausumme", "Durchschnittliche Dauer", "Innerhalb Solltage erledigt"}
            Dim sEinheit() As String = {"Anz.", "Anz.", "Anz.", "Anz.", _
                                        "CHF", "AT", "%"}
            Dim sCode() As String = {"GE", "GT", "BE", "AN", "KOS", "DLZ", "DLZ%"}

            Dim objBereich As DataRow
            Dim sBereichID As String
            Dim sBereichBez As String
            Dim objItem As Zeilen.Item
            Dim iNr As Integer = 1
            ' The starting value is overwritten at the top of each loop pass, where sNr is rebuilt
            ' from iNr.
            Dim sNr As String = iNr.ToString & "." 'Ex. 1.

            For Each objBereich In tblBereich.Rows
                sBereichID = Check.IsVar(objBereich("ID"))
                sBereichBez = Check.IsVar(objBereich("BEZ"))

                'Überschrift:
                sNr = iNr.ToString & "."
                ' Each area first gets a heading row numbered N.0, e.g. the second area (iNr = 2)
                ' gets ZeileID "LG7_2:2.0" and Z1S1 "2.0".
                objItem = New Zeilen.Item

                With objItem
                    .KarteID = sKarte
                    .ZeileID = "LG7_" & iNr.ToString & ":" & sNr & "0"
                    .Z1S1 = sNr & "0" 'Auch Ziffer Total ist belegt um Gültigkeit hervorheben
                    .Bezeichnung = sBereichBez
                    .ZeilenArt = "9" 'Ohne Monatsdaten
                    .ZeileNichtDrucken = False 'Trotzdem prüfen!
                End With

                sErr(1) = objItem.Save(userName, connectString)
                If sErr(1).Length <> 0 Then
                    sErr(0) = "Zeile '" & objItem.ZeileID & "' konnte nicht gespeichert werden."
                    Return sErr
                End If

                'Details:
                For i As Integer = 0 To sZ1S1.Length - 1
                    objItem = New Zeilen.Item

                    With objItem
                        .KarteID = sKarte
                        .ZeileID = "LG7_" & iNr.ToString & ":" & sNr & sZ1S1(i)
                        .Z1S1 = sNr & sZ1S1(i)
                        .Einheit = sEinheit(i)
                        .Bezeichnung = sBez(i) & " " & sBereichBez
                        .SteuerCode = sBereichID & "_" & sCode(i)
                        .ZeilenArt = "0" 'Mit Monatsdaten
                    End With

                    sErr(1) = objItem.Save(userName, connectString)
                    If sErr(1).Length <> 0 Then
                        sErr(0) = "Zeile '" & objItem.ZeileID & "' konnte nicht gespeichert werden."
                        Return sErr
                    End If
                Next
                ' iNr advances once per area, so numbering follows the row order of the loaded
                ' table.
                iNr += 1
            Next
        End If

        Return sErr

    End Function

End Class
End Namespace
