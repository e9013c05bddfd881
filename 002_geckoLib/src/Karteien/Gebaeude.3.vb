' Checks one building, its first entrance and all of its dwellings against a set of data rules,
' and returns every finding as one newline-separated message string. An empty string means nothing
' was found. The building is read first, and all further checks run only if exactly one row
' matches the ID. Building years parsed at the start are reused later when checking dwelling
' years. The dwelling loop counts the dwellings that matter, and that count is then compared with
' the building's class and category. The errorstring accumulator is the only state shared across
' the steps. params.FirmaKanton switches on the "ZH"-only rules, and the three project parameters
' from the caller switch on the renovation-year and class/category rules.
Imports Microsoft.Win32
Imports gecko.runtime

Namespace Karteien
Partial Public Class Gebäude

    ''' <summary>
    ''' The optional statusBauprojekt and artDerArbeit default to "". With those defaults the
    ''' renovation-year rule never fires, and a project-linked call skips the class/category checks.
    ''' </summary>
    Public Shared Function CheckQualiAnforderung(ByVal strGebäudeID As String, ByVal params As Mandant.CurrentParameter, ByVal connectString As String, ByVal mitBauprojektVerbunden As Boolean, Optional ByVal statusBauprojekt As String = "", Optional artDerArbeit As String = "") As String
        Dim errorstring As String
        ' This local shadows the Visual Basic vbCrLf constant, so every message in this method
        ' ends with Environment.NewLine instead.
        Dim vbCrLf As String = Environment.NewLine
        Dim strFilter As String
        Dim gList As gecko.[lib].Karteien.Gebäude.Items
        Dim gb As gecko.[lib].Karteien.Gebäude.Item
        Dim wList As gecko.[lib].Karteien.Wohnung.Items
        Dim w As gecko.[lib].Karteien.Wohnung.Item
        Dim einList As gecko.[lib].Karteien.GebEingang.Items
        Dim ein As gecko.[lib].Karteien.GebEingang.Item
        Dim strStrID As String

        Dim anzWohnungen As Integer

        Dim onlyWarning As Boolean

        Dim gebJahr As Integer
        Dim gebJahrRenovation As Integer
        Dim gebJahrAbbruch As Integer
        Dim wJahr As Integer
        Dim wJahrAbbruch As Integer
        Dim wEwidLocal As String


        errorstring = ""
        ' Single quotes in the ID are doubled, so an ID of 12'3 becomes '12''3' and the literal
        ' stays intact. The entrance and dwelling filters below escape the ID the same way.
        strFilter = "Gebaeude.ID='" & Replace(strGebäudeID, "'", "''") & "'"
        gList = New Gebäude.Items
        gList.Read(strFilter, String.Empty, connectString)

        ' If the ID matches zero rows or several rows, every check is skipped. The function then
        ' returns "", which looks the same as a building with no findings.
        If gList.List.Count = 1 Then
            gb = gList.List(0)

            ' This rule applies only for canton "ZH". A number such as "0123" is reported, while
            ' an empty number is not checked.
            If Not gb.GebVersNr.Length = 0 And params.FirmaKanton = "ZH" Then
                If gb.GebVersNr.StartsWith("0") Then
                    errorstring &= "- Gebäude " & gb.GebVersNr & ": Führende Nullen bei der Gebäude-Nr. nicht zulässig." & vbCrLf
                End If
            End If

            'Jahr Bau
            gebJahr = 0
            ' A year text that IsGanzzahl rejects is left at 0. Throughout the method, 0 means "no
            ' year given" for build, renovation and demolition years.
            If gecko.runtime.Validation.IsGanzzahl(gb.JahrBau) Then
                gebJahr = CInt(gb.JahrBau)
            End If
            'Jahr Renovation
            gebJahrRenovation = 0
            If gecko.runtime.Validation.IsGanzzahl(gb.JahrRenovation) Then
                gebJahrRenovation = CInt(gb.JahrRenovation)
            End If
            'Jahr Abbruch
            gebJahrAbbruch = 0
            If gecko.runtime.Validation.IsGanzzahl(gb.JahrAbbruch) Then
                gebJahrAbbruch = CInt(gb.JahrAbbruch)
            End If

            ' A parcel ID of "0" and an empty parcel ID are both reported as invalid.
            If gb.ParzelleID = "0" Or gb.ParzelleID.Length = 0 Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Parzellen-Nr. ungültig." & vbCrLf

            ' Status 1007 and status 1009 may have no category and no class. Every other status
            ' needs both fields.
            If gb.Status = "1007" Or gb.Status = "1009" Then
                'kann leer sein
            Else
                If gb.Kategorie.Length = 0 Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Kategorie zuweisen." & vbCrLf

                If gb.Klasse.Length = 0 Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Klasse zuweisen." & vbCrLf
            End If


            ' The heating and energy-carrier codes are checked only when the Warmwasser flag is
            ' set. Each of the two conditions adds its own message.
            If gb.Warmwasser Then
                If gb.HeizungsartVersion2 = "7100" Then
                    errorstring &= "- Gebäude " & gb.GebVersNr & ": Warmwasserversorgung ohne Heizung nicht möglich." & vbCrLf
                End If

                If gb.WarmwasserEnergieträgerVersion21 = "7200" Then
                    errorstring &= "- Gebäude " & gb.GebVersNr & ": Energieträger Warmwasserversorgung muss angegeben sein." & vbCrLf
                End If
            End If

            ' Year rules depend on the building status. A status not listed here gets no year
            ' check at all.
            Select Case gb.Status
                Case "1007" 'abgebrochen
                    If gebJahrAbbruch = 0 Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Abbruchjahr muss bei abgebrochenen Gebäuden hinterlegt sein." & vbCrLf
                Case "1009"
                    'Erfassung (kann leer sein)
                Case "1001", "1002", "1003"
                    'projektiert, bewilligt, in Bau befunden
                    'bei diesen Status kein Jahr
                    If (gebJahr <> 0 Or gebJahrRenovation <> 0 Or gebJahrAbbruch <> 0) Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Jahr (Bau, Umbau oder Abbruch) bei projektierten, bewilligten oder in Bau befindlichen Gebäuden nicht möglich." & vbCrLf
                ' For an existing building in "ZH", the official number must also be an integer.
                ' The build year is required in every canton.
                Case "1004" 'bestehend
                    'bei diesen Status immer Jahr
                    If params.FirmaKanton = "ZH" Then
                        If Not gecko.runtime.Validation.IsGanzzahl(gb.GebVersNr) Then
                            errorstring &= "- Gebäude " & gb.GebVersNr & ": Amtliche Gebäudenummer muss numerisch sein." & vbCrLf
                        End If
                    End If
                    'gebJahr immer vorhanden
                    If gebJahr = 0 Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Angabe Baujahr erforderlich." & vbCrLf
                    ' The renovation year is required only for a project-linked call where
                    ' statusBauprojekt is "6704". artDerArbeit must then be either the code "6002"
                    ' or the text "5 - Umbau, Erweiterung usw.", and both forms are accepted.
                    If mitBauprojektVerbunden Then
                        'Umbaujahr für Status=Projekt verlangen
                        If statusBauprojekt = "6704" And (artDerArbeit = "6002" Or artDerArbeit = "5 - Umbau, Erweiterung usw.") Then
                            If gebJahrRenovation = 0 Then errorstring &= "- Gebäude " & gb.GebVersNr & ": Angabe Umbaujahr erforderlich." & vbCrLf
                        End If
                    Else
                        'gebJahrAbbruch darf gesetzt sein
                    End If
                    'Fläche wird nicht geprüft
                    If gb.Fläche = 0 Then
                        'Im ganzen Kanton Zug sind Flächen nur für 4 Gebäude erfasst (11.03.2013)
                    End If


                    'Geschossanzahl
                    If gb.Geschosse = 0 Then
                        ' For existing buildings, a storey count of 0 is the only storey finding
                        ' that adds a message. The stored storey count is used again for the
                        ' dwelling storey check below.
                        errorstring &= "- Gebäude " & gb.GebVersNr & ": Anzahl Geschosse muss grösser 0 sein." & vbCrLf
                    Else
                        If gb.Kategorie = "1021" Then 'Einfamilienhaus 
                            '0 kann aus Ausnahmefällen auftreten, z. B. bei Hochwasserschutz ohne EG
                            '06.03.2013: einheitlich für alle Kantone
                            If gb.Geschosse > 3 Then
                            End If
                        Else
                            If gb.Geschosse > 20 Then
                            End If
                        End If
                    End If
            End Select

            ' strStrID stays "" when there is no entrance or when the street is unknown. The test
            ' below treats both cases as an undefined entrance.
            strStrID = ""

            'GebEingang
            strFilter = "GebEingang.GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
            einList = New GebEingang.Items
            ' Only the first entrance row is examined, even if the building has several. Its
            ' StrassenID counts only if Strasse.IsExisting confirms it.
            einList.Read_TOCHECK(strFilter, String.Empty, connectString, False, False)
            ein = Nothing

            If einList.List.Count <> 0 Then
                ein = einList.List(0)
                strStrID = ein.StrassenID
                If Not gecko.[lib].Karteien.Strasse.IsExisting(strStrID, connectString) Then
                    strStrID = ""
                End If
            End If

            ' Or evaluates both operands. This is harmless here, because strStrID is "" and never
            ' Nothing whenever ein is Nothing.
            If ein Is Nothing Or strStrID.Length = 0 Then
                errorstring &= "- Gebäudeeingang nicht definiert." & vbCrLf
            Else
                ' DSTRID is required for every entrance unless the building category is "1080".
                If Not gb.Kategorie = "1080" And ein.DSTRID.Length = 0 Then 'Kiesgrube oder Steinbruch
                    'Strasse ist für alle Gebäudeeingänge zwingend, ausser für Eingänge bei Sonderrbauten!
                    errorstring &= "- Strasse ist für bestehende Gebäudeeingänge mit Ausnahme von Sonderbauten obligatorisch." & vbCrLf
                End If

                ' Entrances with status 2009 or 2007 skip the street detail checks. For any other
                ' status with a DSTRID, the postcode, place name, long name, short name and index
                ' must each be filled, and each missing value adds its own message naming the
                ' DSTRID.
                Select Case ein.Status
                    Case "2009" 'Erfassung, als Ausnahmezustand zugelassen
                        'ev. Konstruktion aus Bauprojekt bzw. Parzelle zu Gebäude
                    Case "2007" 'in Bau oder projektiert
                        'ev. Konstruktion aus Bauprojekt bzw. Parzelle zu Gebäude
                    Case Else
                        If ein.DSTRID.Length <> 0 Then
                            If ein.PostCode.postcodeForAddress.Length = 0 Then errorstring &= "- PLZ für Strasse " & ein.DSTRID & " nicht definiert." & vbCrLf
                            If ein.PostCode.nameOfPlace.Length = 0 Then errorstring &= "- Ortschaft für Strasse " & ein.DSTRID & " nicht definiert." & vbCrLf
                            If ein.StrassenameLang.Length = 0 Then errorstring &= "- Name für Strasse " & ein.DSTRID & " nicht definiert." & vbCrLf
                            If ein.StrassenameKurz.Length = 0 Then errorstring &= "- Kurzer Name für Strasse " & ein.DSTRID & " nicht definiert." & vbCrLf
                            If ein.StrassenameIndex.Length = 0 Then errorstring &= "- Index für Strasse " & ein.DSTRID & " nicht definiert." & vbCrLf

                        Else
                            'erlaubt
                        End If
                End Select
            End If

            'Wohnung
            strFilter = "Wohnung.GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
            wList = New Wohnung.Items
            ' All dwellings with this building ID are read. The loop below checks them one at a
            ' time and also counts them.
            wList.Read(strFilter, String.Empty, connectString, False)

            If Not wList Is Nothing Then
                anzWohnungen = 0
                For Each w In wList.List
                    'wohnung Jahre versorgen
                    wJahr = 0
                    If gecko.runtime.Validation.IsGanzzahl(w.JahrBau) Then
                        wJahr = CInt(w.JahrBau)
                    End If
                    'Jahr Abbruch
                    wJahrAbbruch = 0
                    If gecko.runtime.Validation.IsGanzzahl(w.JahrAbbruch) Then
                        wJahrAbbruch = CInt(w.JahrAbbruch)
                    End If
                    'EWID auffüllen
                    wEwidLocal = w.EWID
                    If Not gecko.runtime.Validation.IsGanzzahl(wEwidLocal) Then wEwidLocal = "0"

                    ' Every dwelling except those with status 3007 or 3009 needs a storey code of
                    ' exactly four characters. For example, "3102" passes and "31" is reported.
                    If w.Status = "3007" Or w.Status = "3009" Then
                        'ok, nichts zu prüfen
                    Else
                        If w.Stockwerk.Length <> 4 Then errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Stockwerkangabe erforderlich." & vbCrLf
                    End If
                    Select Case w.Status
                        Case "3009", "3007" 'Aufgehoben, Annulliert
                            'bei diesen Status EWID immer vorhanden sein
                            If CInt(wEwidLocal) = 0 Then errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": bei aufgehobenen oder annullierten Wohnungen ist EWID erforderlich." & vbCrLf
                            If wJahr <> 0 Then
                                If wJahr < gebJahr Then
                                    errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Baujahr muss nach " & gebJahr.ToString & " sein." & vbCrLf
                                End If
                            End If
                            ' The demolition years are compared only when both are non-zero. For
                            ' example, a building demolished in 2000 with a dwelling demolished in
                            ' 2005 is reported.
                            If Not wJahrAbbruch = 0 And Not gebJahrAbbruch = 0 Then
                                If wJahrAbbruch > gebJahrAbbruch Then
                                    errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Abbruchjahr darf nicht nach " & gebJahrAbbruch.ToString & " sein." & vbCrLf
                                End If
                            End If

                        ' Projected dwellings and dwellings under construction may carry no build
                        ' year and no demolition year.
                        Case "3001", "3003"
                            'bei diesen Status kein Jahr
                            If wJahr <> 0 Or wJahrAbbruch <> 0 Then
                                errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Jahr (Bau oder Abbruch) bei projektierten oder in Bau befindlichen Wohnungen nicht möglich." & vbCrLf
                            End If
                        Case "3004" 'bestehend
                            ' The kitchen field must be filled for an existing dwelling. The same
                            ' field later decides whether the dwelling is counted.
                            If w.Küche.Length = 0 Then errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Kocdalvetotung ist erforderlich." & vbCrLf
                            If w.Fläche <= 0 Then
                            End If
                            'stockwerk
                            If w.Stockwerk.Length >= 4 AndAlso w.Stockwerk.Substring(0, 2) = "31" Then
                                If CInt(w.Stockwerk.Substring(2, 2)) > gb.Geschosse Then
                                    errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Stockwerkangabe höher als Anzahl Geschosse." & vbCrLf
                                End If
                            End If

                            'Anzahl Zimmer
                            If w.AnzahlZimmer = 0 Then
                                errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Anzahl Zimmer muss grösser 0 sein." & vbCrLf
                            Else
                                If gb.Kategorie = "1021" Then
                                    If w.AnzahlZimmer = 1 Or w.AnzahlZimmer > 24 Then
                                        errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": EFH mit nur 1 Zimmer oder mehr als 24 Zimmern." & vbCrLf
                                    End If
                                Else
                                    If w.AnzahlZimmer > 10 Then
                                    End If
                                End If
                            End If

                            ' The / operator divides in floating point. For example, 60 m² over 10
                            ' rooms gives 6, which is below 7 and is reported. 21 m² over 3 rooms
                            ' gives exactly 7 and passes. More than 60 m² per room adds no
                            ' message.
                            If w.Fläche <= 0 Then
                                errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Angabe Wohnungsfläche ist obligatorisch." & vbCrLf
                            Else
                                'Wohnungsfläche pro Zimmer testen 
                                '< 60 m2! (24.03.2013)
                                If w.Fläche / w.AnzahlZimmer > 60 Then
                                    'Jeweils 20 m2 Fläche pro Wohnzimmer mit: LawiG, Anhang hindernisfreies Bauen SIA 500 und Merkblatt Erwachsene Behinderte
                                Else
                                    'SIA 500: mind. 9 m2 pro Zimmer (ausser Küche)
                                    'Merkblatt Env: 11 m2 pro Zimmer
                                    If w.Fläche / w.AnzahlZimmer < 7 Then
                                        '07.04.2014: beim Einführungstermin 23.04.2014 Mindestfläche von 11 auf 7 gesenkt!
                                        errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Wohnungsfläche kleiner als 7 m2 pro Zimmer." & vbCrLf
                                    End If
                                End If
                            End If

                            ' An existing dwelling needs a build year that is not earlier than the
                            ' building's build year.
                            If wJahr = 0 Then
                                errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Baujahr ist erforderlich." & vbCrLf
                            Else
                                If wJahr < gebJahr Then
                                    errorstring &= "- Wohnung " & w.WohnungsNrGecko & ": Baujahr muss nach " & gebJahr.ToString & " sein." & vbCrLf
                                End If
                            End If

                        Case Else
                            'andere
                    End Select

                    'Anzahl Wohnungen im Gebäude berechnen
                    'aufgehobene, annullierte Wohnungen und Wohnungen, ohne Küchen, die nicht bestehend sind, werden
                    'für die gesamtzahl nicht bentöigt
                    'Beispiel BA-434; BA-444p920
                    If w.Status = "3009" Or w.Status = "3007" Then
                        'aufgehoben oder annulliert
                    Else
                        If w.Küche <> "7300" Then
                            anzWohnungen = anzWohnungen + 1
                        End If
                    End If
                Next

                'Logik im Gebäude-Kategorie. Klasse und Anzahl Wohnungen
                onlyWarning = False

                If mitBauprojektVerbunden Then
                    If gb.Status = "1004" And statusBauprojekt = "6704" Then 'für Bauprojekte obligatorisch!
                        onlyWarning = True
                    End If
                Else
                    If gb.Status = "1004" Then onlyWarning = True
                End If

                If onlyWarning Then
                    ' The class must match the count. Class 1110 needs exactly one dwelling, 1121
                    ' needs exactly two, and 1122 needs three or more. For example, class 1122
                    ' with two counted dwellings is reported.
                    If gb.Klasse = "1110" And anzWohnungen <> 1 Then
                        errorstring &= "- Gebäudeklasse mit einer Wohnung. Es sind aber " & anzWohnungen.ToString & " Wohnung(en) hinterlegt." & vbCrLf
                    ElseIf gb.Klasse = "1121" And anzWohnungen <> 2 Then
                        errorstring &= "- Gebäudeklasse mit zwei Wohnungen. Es sind aber " & anzWohnungen.ToString & " Wohnung(en) hinterlegt." & vbCrLf
                    ElseIf gb.Klasse = "1122" And anzWohnungen <= 2 Then
                        errorstring &= "- Gebäudeklasse mit drei oder mehr Wohnungen. Es sind aber " & anzWohnungen.ToString & " Wohnung(en) hinterlegt." & vbCrLf
                    End If

                    ' The category is checked against both the count and the class, so one
                    ' building can get messages from this block and from the class block above.
                    ' Categories not listed here are not checked.
                    Select Case gb.Kategorie
                        Case "1021" 'Einfamilienhaus
                            If anzWohnungen <> 1 Then errorstring &= "- Einfamilienhäuser haben genau eine Wohnung." & vbCrLf
                            If Not gb.Klasse = "1110" Then errorstring &= "- Gebäudeklasse falsch definiert. EFH haben eine Wohnung." & vbCrLf
                        Case "1025" 'Mehrfamilienhaus
                            If anzWohnungen <= 1 Then errorstring &= "- Mehrfamilienhäuser haben mehr als eine Wohnung." & vbCrLf
                            If Not gb.Klasse = "1121" And Not gb.Klasse = "1122" Then errorstring &= "- Gebäudeklasse falsch definiert. MFH haben Wohnungen." & vbCrLf
                        Case "1030" 'Wohngebäude mit Nebennutzung
                            If anzWohnungen = 0 Then errorstring &= "- Wohngebäude mit Nebennutzung haben mind. eine Wohnung." & vbCrLf
                            If Not gb.Klasse = "1110" And Not gb.Klasse = "1121" And Not gb.Klasse = "1122" Then errorstring &= "- Gebäudeklasse falsch definiert. Wohngebäude mit Nebennutzung haben Wohnungen." & vbCrLf
                        ' Categories "1010", "1060" and "1080" must have no counted dwellings.
                        Case "1010", "1060", "1080" ' Hallenbad, Reithalle, Scheune, Verkaufsgeschäft, Gewächshaus, Galerie, Industriegebäude, Kiesgrube oder Steinbruch); Lagerhalle
                            If anzWohnungen <> 0 Then errorstring &= "- Wohnungen für diese Gebäudekategorie nicht zulässig." & vbCrLf
                    End Select
                End If
            End If
        End If

        ' The result is every message collected above, each ending with a line break, or "" if
        ' nothing was added.
        Return errorstring
    End Function

End Class
End Namespace
