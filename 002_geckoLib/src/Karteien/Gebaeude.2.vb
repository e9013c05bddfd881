' Supplies the code and label pairs that fill building class selection lists, and maps period
' codes to year-range text. Klassen and KlassenDependingKategorie both build lists of KeyValuePair
' whose key is a four-digit class code and whose value comes from NameKlasse with the code
' prefixed, so both lists take their labels from one lookup table. Klassen filters the full set of
' classes by two flags, while KlassenDependingKategorie picks a subset based on a category code.
' Periode is independent of the class members and turns a period code into a fixed range string.
' All members are Shared and keep no state, so they can be called in any order.
Namespace Karteien
Partial Public Class Gebäude

#Region "   --- Klassen ---   "
    ''' <summary>
    ''' List of Klassen to populated comboBoxes.
    ''' </summary>
    ''' <param name="restricted">True => empty entry '...', '1242' (Garagengebäude) and '1273' (Denkmal) excluded.</param>
    Public Shared Function Klassen(ByVal includeMerkmalskatalog4 As Boolean,
                                        Optional ByVal restricted As Boolean = False) As List(Of KeyValuePair(Of String, String))
        ' Entries are added in ascending code order, so a bound comboBox shows them sorted without
        ' further work; each value reads "code - name", e.g. ("1110", "1110 - Gebäude mit einer
        ' Wohnung").
        Dim klassenList As New List(Of KeyValuePair(Of String, String))

        ' The placeholder lets a caller show "no selection"; with restricted True the first entry
        ' is already a real class (1110).
        If Not restricted Then
            klassenList.Add(New KeyValuePair(Of String, String)("", "..."))
        End If

        klassenList.Add(New KeyValuePair(Of String, String)("1110", NameKlasse("1110", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1121", NameKlasse("1121", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1122", NameKlasse("1122", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1130", NameKlasse("1130", True)))

        klassenList.Add(New KeyValuePair(Of String, String)("1211", NameKlasse("1211", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1212", NameKlasse("1212", True)))

        klassenList.Add(New KeyValuePair(Of String, String)("1220", NameKlasse("1220", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1230", NameKlasse("1230", True)))
        ' 1231 and 1275 to 1278 appear only when includeMerkmalskatalog4 is True; with both flags
        ' False the list holds 22 entries (placeholder plus 21 classes), and the flag adds five
        ' more.
        If includeMerkmalskatalog4 Then
            klassenList.Add(New KeyValuePair(Of String, String)("1231", NameKlasse("1231", True)))
        End If

        klassenList.Add(New KeyValuePair(Of String, String)("1241", NameKlasse("1241", True)))
        ' restricted drops 1242 here and 1273 further down, so restricted True with the catalog
        ' flag False yields 19 entries.
        If Not restricted Then
            klassenList.Add(New KeyValuePair(Of String, String)("1242", NameKlasse("1242", True)))
        End If

        klassenList.Add(New KeyValuePair(Of String, String)("1251", NameKlasse("1251", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1252", NameKlasse("1252", True)))

        klassenList.Add(New KeyValuePair(Of String, String)("1261", NameKlasse("1261", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1262", NameKlasse("1262", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1263", NameKlasse("1263", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1264", NameKlasse("1264", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1265", NameKlasse("1265", True)))

        klassenList.Add(New KeyValuePair(Of String, String)("1271", NameKlasse("1271", True)))
        klassenList.Add(New KeyValuePair(Of String, String)("1272", NameKlasse("1272", True)))
        If Not restricted Then
            klassenList.Add(New KeyValuePair(Of String, String)("1273", NameKlasse("1273", True)))
        End If
        klassenList.Add(New KeyValuePair(Of String, String)("1274", NameKlasse("1274", True)))
        If includeMerkmalskatalog4 Then
            klassenList.Add(New KeyValuePair(Of String, String)("1275", NameKlasse("1275", True)))      ' NEU
            klassenList.Add(New KeyValuePair(Of String, String)("1276", NameKlasse("1276", True)))      ' NEU
            klassenList.Add(New KeyValuePair(Of String, String)("1277", NameKlasse("1277", True)))      ' NEU
            klassenList.Add(New KeyValuePair(Of String, String)("1278", NameKlasse("1278", True)))      ' NEU
        End If

        Return klassenList
    End Function

    ''' <summary>
    ''' Language dependent name for Klasse
    ''' </summary>
    Public Shared ReadOnly Property NameKlasse(ByVal strCodeKlasse As String, ByVal pIncludeCode As Boolean) As String
        Get
            ' Starting from an empty name means any code not matched by the Select below yields an
            ' empty result.
            Dim name As String = ""

            ' Matching is an exact string comparison, so a code with surrounding spaces or an
            ' already prefixed label such as "1110 - ..." finds no name.
            Select Case strCodeKlasse
                Case "1110" : name = "Gebäude mit einer Wohnung"
                Case "1121" : name = "Gebäude mit zwei Wohnungen"
                Case "1122" : name = "Gebäude mit drei oder mehr Wohnungen"
                Case "1130" : name = "Wohngebäude für Gemeinschaften"

                Case "1211" : name = "Hotelgebäude"
                Case "1212" : name = "Andere Gebäude für kurzfristige Beherbergung"

                Case "1220" : name = "Bürogebäude"
                Case "1230" : name = "Gross- und Einzelhandelsgebäude"
                Case "1231" : name = "Restaurants und Bars"

                Case "1241" : name = "Gebäude des Verkehrs- und Nachrichtenwesens"
                Case "1242" : name = "Garagengebäude"

                Case "1251" : name = "Industriegebäude"
                Case "1252" : name = "Behälter, Silos und Lagergebäude"

                Case "1261" : name = "Gebäude für Kultur- und Freizeitzwecke"
                Case "1262" : name = "Museen und Bibliotheken"
                Case "1263" : name = "Schul- und Hochschulgebäude, Forschung"
                Case "1264" : name = "Krankenhaus, Facdalvetotung Gesundheitswesen"
                Case "1265" : name = "Sporthallen"

                Case "1271" : name = "Landwirtschaftliche Betriebsgebäude"
                Case "1272" : name = "Kirchen und sonstige Kultgebäude"
                Case "1273" : name = "Denkmal oder unter Denkmalschutz stehend"
                Case "1274" : name = "Sonstige Hochbauten, anderweitig nicht genannt"
                Case "1275" : name = "Gebäude für die kollektive Unterkunft"
                Case "1276" : name = "Gebäude für die Tierhaltung"
                Case "1277" : name = "Gebäude für den Pflanzenbau"
                Case "1278" : name = "Andere landwirtschaftliche Gebäude"
            End Select

            ' The prefix is added only for known codes, so an unknown code returns an empty string
            ' rather than the code followed by " - ".
            If name.Length <> 0 Then
                If pIncludeCode Then
                    name = strCodeKlasse & " - " & name
                End If
            End If

            Return name
        End Get
    End Property

    ''' <summary>
    ''' Returns a List(Of KeyValuePair(Of String, String)) depending on provided Kategorie.
    ''' </summary>
    Public Shared Function KlassenDependingKategorie(ByVal selectedKategorie As String) As List(Of KeyValuePair(Of String, String))
        ' Category 1010 and any category not tested below leave this list empty, so callers always
        ' receive a list, possibly with no entries, never Nothing.
        Dim klassenList As New List(Of KeyValuePair(Of String, String))

        ' Anlagen
        If selectedKategorie = "1010" Then

            ' Alle Gebäude
        ElseIf selectedKategorie = "1020" Or selectedKategorie = "1030" Then
            ' Categories 1020 and 1030 offer only the three residential classes 1110, 1121 and
            ' 1122.
            klassenList.Add(New KeyValuePair(Of String, String)("1110", NameKlasse("1110", True)))
            klassenList.Add(New KeyValuePair(Of String, String)("1121", NameKlasse("1121", True)))
            klassenList.Add(New KeyValuePair(Of String, String)("1122", NameKlasse("1122", True)))

            ' Hauptgebäude, Gebäudeteile, Pavillon'
        ElseIf (selectedKategorie = "1040" Or selectedKategorie = "1060" Or selectedKategorie = "1080") Then
            ' Wohnhaus'
            If selectedKategorie = "1040" Then
                ' Only category 1040 gets the community, hotel and short-stay classes.
                klassenList.Add(New KeyValuePair(Of String, String)("1130", NameKlasse("1130", True)))      ' Wohngebäude für Gemeinschaften'
                ' Hotel
                klassenList.Add(New KeyValuePair(Of String, String)("1211", NameKlasse("1211", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1212", NameKlasse("1212", True)))      ' Andere Gebäude für kurzfristige Beherbergung'
            End If
            ' Büro- und Verwaltungsgebäude'
            If (selectedKategorie = "1040" Or selectedKategorie = "1060") Then
                ' Bürogebäude'
                klassenList.Add(New KeyValuePair(Of String, String)("1220", NameKlasse("1220", True)))
                ' Categories 1040 and 1060 share this block of office, trade, industry, culture,
                ' health, sport and church classes; 1080 skips it.
                klassenList.Add(New KeyValuePair(Of String, String)("1230", NameKlasse("1230", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1251", NameKlasse("1251", True)))
                ' Kulturbauten'
                klassenList.Add(New KeyValuePair(Of String, String)("1261", NameKlasse("1261", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1262", NameKlasse("1262", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1263", NameKlasse("1263", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1264", NameKlasse("1264", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1265", NameKlasse("1265", True)))      ' Sporthallen'
                klassenList.Add(New KeyValuePair(Of String, String)("1272", NameKlasse("1272", True)))
            End If

            ' Verkehrsbauten
            klassenList.Add(New KeyValuePair(Of String, String)("1241", NameKlasse("1241", True)))
            ' From here on every entry is added for all three categories 1040, 1060 and 1080; 1275
            ' to 1278 are included without any catalog flag, unlike in Klassen.
            klassenList.Add(New KeyValuePair(Of String, String)("1242", NameKlasse("1242", True)))

            klassenList.Add(New KeyValuePair(Of String, String)("1271", NameKlasse("1271", True)))
            klassenList.Add(New KeyValuePair(Of String, String)("1274", NameKlasse("1274", True)))      ' Spezielle Bauten
            klassenList.Add(New KeyValuePair(Of String, String)("1275", NameKlasse("1275", True)))
            klassenList.Add(New KeyValuePair(Of String, String)("1276", NameKlasse("1276", True)))
            klassenList.Add(New KeyValuePair(Of String, String)("1277", NameKlasse("1277", True)))
            klassenList.Add(New KeyValuePair(Of String, String)("1278", NameKlasse("1278", True)))
            ' The result is not in code order, because for 1060 and 1080 the classes 1231 and 1252
            ' are appended after 1278. For example, 1080 yields 1241, 1242, 1271, 1274, 1275 to
            ' 1278, 1231, 1252, 1273 (11 entries), while 1060 yields 20 and 1040 yields 21.
            If selectedKategorie = "1060" Or selectedKategorie = "1080" Then
                klassenList.Add(New KeyValuePair(Of String, String)("1231", NameKlasse("1231", True)))
                klassenList.Add(New KeyValuePair(Of String, String)("1252", NameKlasse("1252", True)))
            End If
            ' 1273 is offered only for category 1080, the one category that gets neither the
            ' office block nor the hotel block.
            If selectedKategorie = "1080" Then
                klassenList.Add(New KeyValuePair(Of String, String)("1273", NameKlasse("1273", True)))
            End If

        End If

        ' The caller owns the returned list; each call builds a new one, so modifying it does not
        ' affect later calls.
        Return klassenList
    End Function
#End Region

#Region "Perioden"
    ''' <summary>
    ''' Returns the specific, language depending name for periode.
    ''' </summary>
    Public Shared ReadOnly Property Periode(ByVal strCodePeriode As String) As String
        Get
            ' Each matching case returns at once, and codes are compared as exact strings.
            Select Case strCodePeriode
                ' 8011 and 8023 are open-ended at either end, and 8012 through 8022 are closed
                ' ranges, so a year maps to exactly one code, e.g. 1975 falls under 8015.
                Case "8011" : Return "vor 1919"
                Case "8012" : Return "1919 - 1945"
                Case "8013" : Return "1946 - 1960"
                Case "8014" : Return "1961 - 1970"
                Case "8015" : Return "1971 - 1980"
                Case "8016" : Return "1981 - 1985"
                Case "8017" : Return "1986 - 1990"
                Case "8018" : Return "1991 - 1995"
                Case "8019" : Return "1996 - 2000"
                Case "8020" : Return "2001 - 2005"
                Case "8021" : Return "2006 - 2010"
                Case "8022" : Return "2011 - 2015"
                Case "8023" : Return "nach 2015"
            End Select
            ' Any code not listed falls through to String.Empty, the same empty result NameKlasse
            ' gives for an unknown class code.
            Return String.Empty
        End Get
    End Property

#End Region

End Class
End Namespace
