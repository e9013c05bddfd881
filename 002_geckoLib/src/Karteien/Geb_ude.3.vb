' Holds the plausibility and lifecycle rules for buildings. CheckQualiAnforderungMerkmalskatalog4
' loads one building, then its entrances, then its apartments. It returns the first rule that
' fails as a message, or "" when nothing fails. The heat-generator helpers check, derive and
' compare the four-digit heating codes: heating codes start with 74 and their hot-water
' counterparts with 76. Deaktivieren, Reaktivieren and Delete work through the building's
' dependent tables and the building row itself. Each returns a two-element array: a user message
' first, then the database error.
Imports gecko.runtime

Namespace Karteien
    Partial Public Class Gebäude

        ''' <summary>
        ''' Names the building table in the UPDATE and DELETE statements built below; dependent
        ''' tables are instead matched through their GEBID column.
        ''' </summary>
        Private Const mTableName As String = "Gebaeude"


        ''' <summary>
        ''' Runs its checks in a fixed order and returns at the first failure, so a caller sees at
        ''' most one message per building. An empty string means every check passed.
        ''' </summary>
        Public Shared Function CheckQualiAnforderungMerkmalskatalog4(ByVal strGebäudeID As String, ByVal params As Mandant.CurrentParameter,
                                             ByVal connectString As String) As String

            Dim strWhere As String = "Gebaeude.ID='" & Replace(strGebäudeID, "'", "''") & "'"
            Dim items As New Items()
            items.Read(strWhere, String.Empty, connectString)

            ' If the ID matches no building, or more than one, nothing is checked and the result
            ' is the same "" that a passing building gets.
            If items.List.Count <> 1 Then Return ""
            Dim gebItem As Item = items.List(0)

            ' Applies only to canton ZH and only when a number is present. For example, GebVersNr
            ' "012" is rejected, while "12" passes.
            If gebItem.GebVersNr.Length <> 0 And params.FirmaKanton = "ZH" Then
                If gebItem.GebVersNr.StartsWith("0") Then Return "Gebäude " & gebItem.GebVersNr & ": Führende Nullen bei der Gebäude-Nr. nicht zulässig."
            End If

            ' Each year becomes 0 when its field is not an integer, and all later checks treat 0
            ' as "no year given".
            Dim iJahrBauGebäude As Integer = 0
            If Validation.IsGanzzahl(gebItem.JahrBau) Then iJahrBauGebäude = gebItem.JahrBau
            Dim iJahrRenovationGebäude As Integer = 0
            If Validation.IsGanzzahl(gebItem.JahrRenovation) Then iJahrRenovationGebäude = gebItem.JahrRenovation
            Dim iJahrAbbruchGebäude As Integer = 0
            If Validation.IsGanzzahl(gebItem.JahrAbbruch) Then iJahrAbbruchGebäude = gebItem.JahrAbbruch

            If gebItem.ParzelleID = "0" Or gebItem.ParzelleID.Length = 0 Then Return "Gebäude " & gebItem.GebVersNr & ": Parzellen-Nr. ungültig."

            ' Buildings with status 1007 or 1009 skip the category and class requirements
            ' entirely.
            If gebItem.Status = "1007" Or gebItem.Status = "1009" Then
            Else
                'Gebäude mit Status > "in Bau"
                If gebItem.Kategorie.Length = 0 Then
                    Return "Gebäude " & gebItem.GebVersNr & ": Kategorie zuweisen."
                End If

                ' Category 1010 is the one category that needs no class.
                If gebItem.Kategorie <> "1010" Then
                    If gebItem.Klasse.Length = 0 Then
                        Return "Gebäude " & gebItem.GebVersNr & ": Klasse zuweisen."
                    End If
                End If
            End If

            Select Case gebItem.Status
                Case "1007" 'abgebrochen
                    If iJahrAbbruchGebäude = 0 Then
                        Return "Gebäude " & gebItem.GebVersNr & ": Abbruchjahr muss bei abgebrochenen Gebäuden hinterlegt sein."
                    End If
                Case "1009" 'prov. genehmigt

                ' For example, a building in status 1003 with JahrBau 2020 fails here, because
                ' projected, approved and under-construction buildings must carry no year at all.
                Case "1001", "1002", "1003" 'projektiert, bewilligt geplant, in Bau
                    ' Construction, renovation and demolition years are all part of this test.
                    If Not iJahrBauGebäude = 0 Or Not iJahrRenovationGebäude = 0 Or Not iJahrAbbruchGebäude = 0 Then
                        Return "Gebäude " & gebItem.GebVersNr & ": Jahr (Bau, Umbau oder Abbruch) bei projektierten, bewilligten oder in Bau befindlichen Gebäuden nicht möglich."
                    End If
                Case "1004" 'bestehend
                    ' Applies only to canton ZH: an existing building's number must parse as an
                    ' integer, so "12a" fails here.
                    If params.FirmaKanton = "ZH" Then
                        If Validation.IsGanzzahl(gebItem.GebVersNr) = False Then Return "Gebäude " & gebItem.GebVersNr & ": Amtliche Gebäudenummer muss numerisch sein."
                    End If

                    ' A missing construction year is tolerated only for category 1010; every other
                    ' existing building returns here.
                    If iJahrBauGebäude <> 0 Then
                        'ok
                    Else
                        'JAHR_BAU fehlt für bestehendes Gebäude, Überprüfungen:

                        'Wenn Gebäude in Kategorie "nicht klassierter Gebäudeteil" ist, muss das Jahr nicht eingegeben werden.
                        If gebItem.Kategorie = "1010" Then
                        Else
                            Return "Gebäude " & gebItem.GebVersNr & ": Angabe Baujahr erforderlich."
                        End If
                    End If
            End Select

            'Gebäudeeingänge Prüfungen

            Dim strStrID As String = ""

            ' Entrances are loaded by GEBID. Only the first one returned is examined, and its
            ' street ID is kept only if Strasse.IsExisting confirms it.
            strWhere = "GebEingang.GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
            Dim geItems As New GebEingang.Items
            geItems.Read_TOCHECK(strWhere, String.Empty, connectString, True, False)
            Dim geItem As GebEingang.Item = Nothing
            ' A non-zero Count converts to True, so this branch runs whenever at least one
            ' entrance was read.
            If geItems.List.Count Then
                geItem = geItems.List(0)
                strStrID = geItem.StrassenID

                If Strasse.IsExisting(strStrID, connectString) = False Then strStrID = ""
            End If

            ' This fires both when no entrance exists and when the first entrance points to an
            ' unknown street. Because of that, geItem is known to be non-null in the lines that
            ' follow.
            If geItem Is Nothing Or strStrID.Length = 0 Then Return "Gebäudeeingang nicht definiert."
            ' Every category except 1080 needs a DSTRID on its entrance.
            If Not gebItem.Kategorie = "1080" And geItem.DSTRID.Length = 0 Then Return "Strasse ist für bestehende Gebäudeeingänge mit Ausnahme von Sonderbauten obligatorisch."

            ' Entrances in status 2009 or 2007 skip the address detail checks. All other statuses
            ' need postcode, place, long name, short name and index once a DSTRID is set.
            Select Case geItem.Status
                Case "2009" 'provisorisch genehmigt

                Case "2007" 'projektiert

                Case Else
                    If geItem.DSTRID.Length Then
                        If geItem.PostCode.postcodeForAddress.Length = 0 Then Return "PLZ für Strasse " & geItem.DSTRID & " nicht definiert."
                        If geItem.PostCode.nameOfPlace.Length = 0 Then Return "Ortschaft für Strasse " & geItem.DSTRID & " nicht definiert."
                        If geItem.StrassenameLang.Length = 0 Then Return "Name für Strasse " & geItem.DSTRID & " nicht definiert."
                        If geItem.StrassenameKurz.Length = 0 Then Return "Kurzer Name für Strasse " & geItem.DSTRID & " nicht definiert."
                        If geItem.StrassenameIndex.Length = 0 Then Return "Index für Strasse " & geItem.DSTRID & " nicht definiert."
                    End If
            End Select

            'Wohnungen
            strWhere = "Wohnung.GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
            Dim whItems As New Wohnung.Items
            ' Apartments are read by GEBID, and each one is checked in the order they are
            ' returned. The first failing apartment ends the whole check.
            whItems.Read(strWhere, String.Empty, connectString, False)


            If Not whItems Is Nothing Then
                For Each whItem As Wohnung.Item In whItems.List

                    Dim iJahrBauWohnung As Integer = 0
                    If Validation.IsGanzzahl(whItem.JahrBau) Then iJahrBauWohnung = whItem.JahrBau
                    Dim iJahrAbbruchWohnung As Integer = 0
                    If Validation.IsGanzzahl(whItem.JahrAbbruch) Then iJahrAbbruchWohnung = whItem.JahrAbbruch

                    Dim strEWID As String = whItem.EWID
                    ' A non-numeric EWID is replaced with "0" so that the CInt call below receives
                    ' an integer string and treats the value as missing.
                    If Validation.IsGanzzahl(strEWID) = False Then strEWID = "0"

                    ' Apart from statuses 3007 and 3009, every apartment needs a Stockwerk value
                    ' exactly four characters long.
                    If whItem.Status = "3007" Or whItem.Status = "3009" Then     'nur OK bei "projektiert" und "annulliert"
                    Else
                        If whItem.Stockwerk.Length <> 4 Then Return "Wohnung " & whItem.WohnungsNrGecko & ": Stockwerkangabe erforderlich."
                    End If

                    Select Case whItem.Status
                        Case "3009", "3007" 'ausser Betrieb, aufgehoben
                            If CInt(strEWID) = 0 Then Return "Wohnung " & whItem.WohnungsNrGecko & ": bei aufgehobenen oder annullierten Wohnungen ist EWID erforderlich."
                            If Not iJahrBauWohnung = 0 Then
                                ' The apartment's construction year may not be earlier than the
                                ' building's. When the building has no year (0), any positive
                                ' apartment year passes.
                                If iJahrBauWohnung < iJahrBauGebäude Then
                                    Return " Wohnung " & whItem.WohnungsNrGecko & ": Baujahr muss nach " & iJahrBauGebäude.ToString & " sein."
                                End If
                            End If
                            ' Demolition years are compared only when both the apartment and the
                            ' building have one.
                            If Not iJahrAbbruchWohnung = 0 And Not iJahrAbbruchGebäude = 0 Then
                                If iJahrAbbruchWohnung > iJahrAbbruchGebäude Then
                                    Return "Wohnung " & whItem.WohnungsNrGecko & ": Abbruchjahr darf nicht nach " & iJahrAbbruchGebäude.ToString & " sein."
                                End If
                            End If

                        Case "3001", "3003" 'projektiert und im Bau
                            ' Apartments in status 3001 or 3003 must carry neither a construction
                            ' year nor a demolition year.
                            If Not iJahrBauWohnung = 0 Or Not iJahrAbbruchWohnung = 0 Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": Jahr (Bau oder Abbruch) bei projektierten oder in Bau befindlichen Wohnungen nicht möglich."
                            End If

                        Case "3004" 'bestehend

                            If whItem.Küche.Length = 0 Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": Kocdalvetotung ist erforderlich."
                            End If

                            ' A Stockwerk value starting with "31" carries a storey number in its
                            ' last two characters. For example, "3105" gives 5, which fails when
                            ' the building has only 4 Geschosse.
                            If whItem.Stockwerk.Length >= 4 AndAlso whItem.Stockwerk.Substring(0, 2) = "31" Then
                                Dim iAnzahlGeschosseInGebaeude As Integer = CInt(whItem.Stockwerk.Substring(2, 2))
                                If iAnzahlGeschosseInGebaeude > gebItem.Geschosse Then
                                    Return "Wohnung " & whItem.WohnungsNrGecko & ": Stockwerkangabe höher als Anzahl Geschosse"
                                End If
                            End If

                            ' This check runs before the area-per-room division below, so
                            ' AnzahlZimmer is known to be non-zero there.
                            If whItem.AnzahlZimmer = 0 Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": Anzahl Zimmer muss grösser 0 sein."
                            End If

                            ' Category 1021 rejects exactly 1 room or more than 24 rooms. For
                            ' example, 2 rooms and 24 rooms both pass.
                            If gebItem.Kategorie = "1021" AndAlso (whItem.AnzahlZimmer = 1 Or whItem.AnzahlZimmer > 24) Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": EFH mit nur 1 Zimmer oder mehr als 24 Zimmern."
                            End If

                            If whItem.Fläche <= 0 Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": Angabe Wohnungsfläche ist obligatorisch."
                            End If

                            ' For example, 20 m2 over 3 rooms gives about 6.67 m2 per room, which
                            ' is below 7 and is rejected, while 21 m2 over 3 rooms passes.
                            If whItem.Fläche / whItem.AnzahlZimmer < 7 Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": Wohnungsfläche kleiner als 7 m2 pro Zimmer."
                            End If

                            ' Existing apartments need their own construction year, and it may not
                            ' be earlier than the building's year.
                            If iJahrBauWohnung = 0 Then
                                Return "Wohnung " & whItem.WohnungsNrGecko & ": Baujahr ist erforderlich."
                            Else
                                If iJahrBauWohnung < iJahrBauGebäude Then
                                    Return "Wohnung " & whItem.WohnungsNrGecko & ": Baujahr muss nach " & iJahrBauGebäude.ToString & " sein."
                                End If
                            End If

                    End Select
                Next
            End If

            Return ""

        End Function

        'Checks für Workflow vorbereiten
        Public Shared Function PlausiWärmeerzeugerUndQuelle(ByVal wärmeErzeuger As String, ByVal energieQuelle As String) As String

            ' If both inputs are empty there is nothing to check. If only one is empty, the
            ' pairing rules below still apply.
            If wärmeErzeuger.Length = 0 And energieQuelle.Length = 0 Then Return String.Empty

            ' Codes 7400 and 7500 must appear together. For example, generator 7400 with source ""
            ' fails here, and generator "" with source 7500 fails on the next check.
            If wärmeErzeuger = "7400" And Not energieQuelle = "7500" Then
                Return "Angabe einer Energiequelle ohne Wärmeerzeugung nicht möglich."
            End If
            If Not wärmeErzeuger = "7400" And energieQuelle = "7500" Then
                Return "Angabe einer Energiequelle erforderlich."
            End If

            ' Each generator limits its allowed sources. Heat pumps (7410) work by exclusion,
            ' while the other generators list the sources they accept. Any generator code not
            ' listed here passes without further checks.
            Select Case wärmeErzeuger
                Case "7410" 'Wärmepumpe
                    Select Case energieQuelle
                        Case "7530", "7540", "7541", "7542", "7543", "7550", "7560", "7570"
                            Return "Angabe der Energiequelle für Wärmepumpen nicht möglich."
                    End Select
                Case "7420" 'thermische Solaranlage
                    If Not energieQuelle = "7570" Then
                        Return "Angabe der Energiequelle für Thermische Solaranlagen nicht möglich."
                    End If
                Case "7430", "7434", "7436", "7440" 'Heizkessel
                    Select Case energieQuelle
                        ' Boiler codes accept only these sources, so 7570 and every other unlisted
                        ' source fall into the error below.
                        Case "7520", "7530", "7540", "7541", "7542", "7543", "7598", "7599"  'auch "Sonne" ist nicht erlaubt
                            'ok
                        Case Else
                            Return "Angabe der Energiequelle für Heizkessel nicht möglich."
                    End Select
                Case "7450" 'Elektrospeicher
                    If Not energieQuelle = "7560" Then
                        Return "Angabe der Energiequelle für Elektrospeicher nicht möglich; nur Elektrizität erlaubt."
                    End If
                Case "7452" 'Elektro direct
                    If energieQuelle = "7520" Or energieQuelle = "7560" Then 'Gas und El
                        'ok
                    Else
                        Return "Angabe der Energiequelle für 'Elektro direct' nicht möglich; nur Gas oder Elektrizität erlaubt."
                    End If
                Case "7460" 'Wärmetauscher
                    Select Case energieQuelle
                        Case "7550", "7570", "7580", "7581", "7582", "7598", "7599"  'nur Ab-/Fernwärme, Sonne und andere erlaubt
                            'ok
                        Case Else
                            Return "Angabe der Energiequelle für Wärmetauscher nicht möglich; nur Ab-/Fernwärme, Sonne und andere erlaubt."
                    End Select

                Case "7499"
                    If energieQuelle = "7500" Then
                        Return "Angabe der Energiequelle erforderlich."
                    End If

            End Select

            Return String.Empty

        End Function


        ''' <summary>
        ''' Derives the hot-water generator code from the heating code. Every "74" becomes "76", and
        ''' heating variants ending in 1 are folded onto their base code. For example, 7441 becomes
        ''' 7641 and then 7640. Codes 7433 and 7435 are instead mapped directly to 7632 and 7634.
        ''' </summary>
        Public Shared Function ResolveWärmeerzeugerForWarmwasser(ByVal wärmeerzeugerHeizung As String) As String
            'Gegeben  Wärmeerzeugung für Heizung, Ableitung Wärmeerzeugung Warmwasser und Energieträger

            Dim tmpWärmeerzeuger As String = wärmeerzeugerHeizung.Replace("74", "76")
            If wärmeerzeugerHeizung.EndsWith("1") Then
                tmpWärmeerzeuger = tmpWärmeerzeuger.Substring(0, 3) & "0"
            ElseIf wärmeerzeugerHeizung = "7433" Then
                tmpWärmeerzeuger = "7632"
            ElseIf wärmeerzeugerHeizung = "7435" Then
                tmpWärmeerzeuger = "7634"
            End If

            Return tmpWärmeerzeuger

        End Function

        ''' <summary>
        ''' Electric heating codes 7450, 7451 and 7452 never count as the same generator. The other
        ''' heating variants are first reduced to their base code, and the hot-water code is mapped
        ''' back from 76 to 74 before comparing. For example, hot water 7632 against heating 7433
        ''' becomes 7432 = 7432, which gives True.
        ''' </summary>
        Private Shared Function IsSameWärmeerzeuger(ByVal wärmeerzeugerWarmwasser As String, ByVal wärmeerzeugerHeizung As String) As Boolean
            If wärmeerzeugerHeizung = "7450" Or wärmeerzeugerHeizung = "7451" Or wärmeerzeugerHeizung = "7452" Then Return False

            Dim tmpWärmeerzeuger As String = wärmeerzeugerHeizung
            Select Case tmpWärmeerzeuger
                Case "7411" : tmpWärmeerzeuger = "7410"
                Case "7421" : tmpWärmeerzeuger = "7420"
                Case "7431" : tmpWärmeerzeuger = "7430"
                Case "7433" : tmpWärmeerzeuger = "7432"
                Case "7435" : tmpWärmeerzeuger = "7434"
                Case "7441" : tmpWärmeerzeuger = "7440"
                Case "7461" : tmpWärmeerzeuger = "7460"
            End Select

            Dim tmpWärmeerzeugerResolvedFromWarmwasser As String = wärmeerzeugerWarmwasser.Replace("76", "74")

            Return tmpWärmeerzeugerResolvedFromWarmwasser = tmpWärmeerzeuger

        End Function

        ''' <summary>
        ''' Maps an older energy-carrier code to a heating generator code. Empty input and 7200 map
        ''' to 7400. Codes 7201 and 7203 map to 7430, and 7204 maps to 7450. When installationsArt
        ''' is 7104, the result moves to the variant ending in 1. Any other carrier code yields
        ''' 7499, which PlausiWärmeerzeugerUndQuelle accepts as long as some source other than 7500
        ''' is given.
        ''' </summary>
        Private Shared Function ResolveHeizungsartToWärmeerzeuger(ByVal energieTrägerVersion2 As String, ByVal installationsArt As String) As String

            If energieTrägerVersion2.Length = 0 Or energieTrägerVersion2 = "7200" Then
                Return "7400"
            ElseIf energieTrägerVersion2 = "7201" Or energieTrägerVersion2 = "7203" Then
                If installationsArt = "7104" Then Return "7431"
                Return "7430"
            ElseIf energieTrägerVersion2 = "7204" Then 'Elektro Direkt
                If installationsArt = "7104" Then Return "7451"
                Return "7450"
            Else
                'ungültiger Status ?!?
                Return "7499"
            End If

        End Function

        ''' <summary>
        ''' Setzt für ein Gebäude und alle Elemente darunter im Baum den Löschcode auf J.
        ''' </summary>
        ''' <param name="strGebäudeID"></param>
        ''' <param name="connectString"></param>
        ''' <returns>Entweder eine Fehlermeldung oder "" (Zweiter Wert für genaue Fehlermeldung)</returns>
        Public Shared Function Deaktivieren(ByVal strGebäudeID As String,
                    ByVal connectString As String) As String()

            ' result(0) holds the message to show and result(1) the database error text. Both stay
            ' "" on success.
            Dim result(1) As String : result(0) = "" : result(1) = ""
            If strGebäudeID.Length = 0 Then
                result(0) = "Gebäude: ID nicht definiert"
                Return result
            End If

            Dim strTableName As String
            ' The dependent tables are marked before the building row. Each table is updated only
            ' when DbTableExists reports true for it together with "LC", so tables without that
            ' entry are skipped. The first failing UPDATE returns at once, so tables later in the
            ' list and the building row itself are left unchanged.
            Dim tables As ArrayList = GetDependingTables(True, False)
            For i As Integer = 0 To tables.Count - 1

                strTableName = tables(i).ToString
                If DataLayer.DbTableExists(strTableName, connectString, pt, "LC") Then

                    'Löschcode setzen
                    Dim sqlcmd As String
                    sqlcmd = "UPDATE " & strTableName
                    sqlcmd &= " SET LC='J'"
                    sqlcmd &= " WHERE GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
                    Dim r As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlcmd, connectString, pt)
                    If r.ErrorMessage.Length Then
                        result(0) = "Löschcode konnte in der Tabelle " & strTableName & " nicht gesetzt werden."
                        result(1) = r.ErrorMessage
                        Return result
                    End If
                End If
            Next

            'Gebäude mit Lööschcode' = 'J' setzen
            Dim sqlcmd2 As String
            ' The building row is marked last, after all of its dependent rows were set to 'J'.
            sqlcmd2 = "UPDATE " & mTableName
            sqlcmd2 &= " SET LC='J'"
            sqlcmd2 &= " WHERE ID='" & Replace(strGebäudeID, "'", "''") & "'"
            Dim r2 As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlcmd2, connectString, pt)
            If r2.ErrorMessage.Length Then
                result(0) = "Löschcode konnte in der Tabelle Gebaeude nicht gesetzt werden."
                result(1) = r2.ErrorMessage
                Return result
            End If

            Return result
        End Function

        ''' <summary>
        ''' Setzt für ein Gebäude und alle Elemente darunter im Baum den Löschcode auf N.
        ''' </summary>
        ''' <param name="strGebäudeID"></param>
        ''' <param name="connectString"></param>
        ''' <returns>Entweder eine Fehlermeldung oder "" (Zweiter Wert für genaue Fehlermeldung)</returns>
        Public Shared Function Reaktivieren(ByVal strGebäudeID As String,
                    ByVal connectString As String) As String()

            ' Runs in the reverse order of Deaktivieren. The building row is set back to 'N'
            ' first, and if that fails no dependent table is touched.
            Dim result(1) As String : result(0) = "" : result(1) = ""
            If strGebäudeID.Length = 0 Then
                result(0) = "Gebäude: ID nicht definiert"
                Return result
            End If

            'Gebäude mit Lööschcode' = 'N' setzen
            Dim sqlcmd2 As String
            sqlcmd2 = "UPDATE " & mTableName
            sqlcmd2 &= " SET LC='N'"
            sqlcmd2 &= " WHERE ID='" & Replace(strGebäudeID, "'", "''") & "'"
            Dim r2 As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlcmd2, connectString, pt)
            If r2.ErrorMessage.Length Then
                result(0) = "Löschcode konnte in der Tabelle Gebaeude nicht zurückgesetzt werden."
                result(1) = r2.ErrorMessage
                Return result
            End If

            Dim strTableName As String
            ' Dependent tables are reset in list order. The loop returns at the first failing
            ' UPDATE, leaving the remaining tables still marked 'J'.
            Dim tables As ArrayList = GetDependingTables(True, False)
            For i As Integer = 0 To tables.Count - 1

                strTableName = tables(i).ToString
                If DataLayer.DbTableExists(strTableName, connectString, pt, "LC") Then

                    'Löschcode setzen
                    Dim sqlcmd As String
                    sqlcmd = "UPDATE " & strTableName
                    sqlcmd &= " SET LC='N'"
                    sqlcmd &= " WHERE GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
                    Dim r As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlcmd, connectString, pt)
                    If r.ErrorMessage.Length Then
                        result(0) = "Löschcode konnte in der Tabelle " & strTableName & " nicht zurückgesetzt werden."
                        result(1) = r.ErrorMessage
                        Return result
                    End If
                End If
            Next

            Return result
        End Function

        Public Shared Function Delete(ByVal strGebäudeID As String,
                            ByVal connectString As String) As String()

            Dim result(1) As String : result(0) = "" : result(1) = ""
            If strGebäudeID.Length = 0 Then
                result(0) = "Gebäude: ID nicht definiert"
                Return result
            End If

            ' HasReferenzItems returns the name of a table that still references this building, or
            ' "" when there is none. Any name found blocks the deletion before anything is
            ' removed.
            Dim strTableName As String = HasReferenzItems(strGebäudeID, connectString)
            If strTableName.Length Then
                result(0) = "Bei diesem Gebäude sind Referenzen in der Tabelle '" & strTableName & "' vorhanden. Satz kann nicht entfernt werden."
                Return result
            End If


            ' The rows in these child tables are removed by GEBID before the building row. Each
            ' table is processed only when DbTableExists reports true for it with "LC". The first
            ' failing DELETE returns at once and keeps the building row in place.
            Dim tables() As String = {"GebEingang", "Wohnung", "GwrZuweisung", "GebKataster", "KeyPlanGebRel"}

            For i As Integer = 0 To tables.Length - 1
                If DataLayer.DbTableExists(tables(i), connectString, pt, "LC") Then

                    Dim sqlcmd0 As String
                    sqlcmd0 = "DELETE FROM " & tables(i)
                    sqlcmd0 &= " WHERE GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
                    Dim r0 As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sqlcmd0, connectString, pt)
                    If r0.ErrorMessage.Length Then
                        result(0) = "Gebäude konnte in der Tabelle " & tables(i) & " nicht gelöscht werden."
                        result(1) = r0.ErrorMessage
                        Return result
                    End If
                End If
            Next

            'Gebäude selbst löschen
            Dim fieldNames() As String = {"ID"}
            Dim newValues() As String = {strGebäudeID}

            ' The building row itself is removed by matching its ID column, through DeleteRow
            ' rather than a hand-built statement.
            Dim r As DataLayer.DbOperationResult = DataLayer.DeleteRow(mTableName, fieldNames, newValues, connectString, pt)

            If r.ErrorMessage.Length Then
                result(0) = "Gebäude konnte in der Tabelle Gebaeude nicht gelöscht werden."
                result(1) = r.ErrorMessage
                Return result
            End If

            Return result
        End Function

    End Class



End Namespace
