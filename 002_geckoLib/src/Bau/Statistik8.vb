' Maps short construction-type labels, each a two-digit code followed by " - " and a brief German
' name, to longer German display names, and offers the whole set as an ordered list of key/value
' pairs. TypBauwerkeToList builds that list by passing each short label through TypBauwerkName, so
' both members must spell every label identically for a pair to get a non-empty Value. Both
' members are Shared and keep no state, so they can be called in any order and without a Projekt
' instance. The codes run from 11 to 99, and the first digit groups related types, such as 3x for
' roads and 7x for housing.
Namespace Bau
Partial Public Class Statistik8

    Partial Public Class Projekt

        ''' <summary>
        ''' Returns the long name for an exact short label and keeps the leading code, so "35 -
        ''' Parkhaus" gives "35 - Parkhäuser". Any text not listed falls through to Case Else and
        ''' yields "" rather than throwing. That includes the empty placeholder key, a label with an
        ''' extra space, or one in a different letter case under the default binary comparison. The
        ''' function is Private, so outside code reaches these names only through TypBauwerkeToList.
        ''' </summary>
        Private Shared Function TypBauwerkName(ByVal code As String) As String
            ' Select Case compares the whole string by the same rules as the = operator, so
            ' matching follows the file's Option Compare setting. A Nothing argument compares
            ' equal to "" in Visual Basic, and because no Case is "" it also ends in Case Else.
            Select Case code
                ' Each Case pairs one short label with its long form. The text on the left must
                ' match the key used in TypBauwerkeToList character for character, including
                ' umlauts, parentheses and abbreviation dots. Adding a new type therefore means
                ' adding a Case here and a matching Add call below.
                Case "11 - Wasserversorgungsanlage" : Return "11 - Wasserversorgungsanlagen"
                Case "12 - Elektrizitätswerk und -netz" : Return "12 - Elektrizitätswerke und -netze"
                Case "13 - Gaswerk und -netz" : Return "13 - 'Gaswerke und -netze, chemische Anlagen"
                Case "14 - Fernheizungsanlage" : Return "14 - Fernheizungsanlagen"
                Case "19 - übrige Versorgungsanlagen" : Return "19 - Übrige Versorgungsanlage"
                Case "21 - Wasserentsorgungsanlage" : Return "21 - Wasserentsorgungsanlagen"
                Case "22 - Kehrichtentsorgungsanlage" : Return "22 - Kehrichtentsorgungsanlagen"
                Case "23 - übrige Entsorgungsanlage" : Return "23 - Übrige Entsorgungsanlagen"
                Case "31 - Nationalstrasse" : Return "31 - Nationalstrassen"
                Case "32 - Kantonsstrasse" : Return "32 - Kantonsstrassen"
                Case "33 - Gemeindestrasse" : Return "33 - Gemeindestrassen"
                Case "34 - übrige Strasse, Parkplatz" : Return "34 - Übriger Strassenbau, Parkplätze"
                Case "35 - Parkhaus" : Return "35 - Parkhäuser"
                Case "41 - Bahnanlage" : Return "41 - Bahnanlagen"
                Case "42 - Bus- und Tramanlage" : Return "42 - Bus- und Tramanlagen"
                Case "43 - Schiffsverkehrsanlage" : Return "43 - Schiffsverkehrsanlagen"
                Case "44 - Flugverkehrsanlage" : Return "44 - Flugverkehrsanlagen"
                Case "45 - Kommunikationsanlage" : Return "45 - Kommunikationsanlagen"
                Case "49 - übrige Verkehrsanlage" : Return "49 - Übrige Verkehrsanlagen"
                ' From this group on, the long names often reword the type rather than just
                ' pluralising it: "51 - Schule (bis Maturastufe)" becomes "51 - Schulen,
                ' Bildungswesen (bis Maturastufe)". The display text therefore cannot be derived
                ' from the short label by rule and has to be listed here.
                Case "51 - Schule (bis Maturastufe)" : Return "51 - Schulen, Bildungswesen (bis Maturastufe)"
                Case "52 - Schule (höhere Bildung, Forschung)" : Return "52 - Höheres Bildungswesen und Forschung"
                Case "53 - Akutspital, Allg. Spital" : Return "53 - Akutspitäler, allgemeine Spitäler"
                Case "54 - Heim mit Unterkunft, Pflegedienst" : Return "54 - Heime mit Unterkunft, Pflegedienste und/oder Betreuung"
                Case "55 - übriges spez. Gesundheitswesen" : Return "55 - Übriges spezialisiertes Gesundheitswesen"
                Case "56 - Sport-, Freizeit-, Tourismusanlage" : Return "56 - Freizeit- und Tourismusanlagen"
                Case "57 - Kirchen- und Sakralbau" : Return "57 - Kirchen und Sakralbauten"
                Case "58 - Kulturbau" : Return "58 - Kulturbauten inkl. Museen, Bibliotheken und Denkmäler"
                Case "59 - Sportanlage" : Return "59 - Sporthallen und Sportplätze"
                Case "61 - Bach-, Fluss-, Seeuferverbauung" : Return "61 - Uferverbauungen, Staudämme"
                Case "62 - Landesverteidigungsbau" : Return "62 - Landesverteidigungsbauten"
                Case "69 - übrige Infrastruktur" : Return "69 - Übrige Infrastruktur"
                Case "71 - Einfamilienhaus (freistehend)" : Return "71 - Einfamilienhäuser freistehend"
                Case "72 - Einfamilienhaus (angebaut)" : Return "72 - Einfamilienhäuser angebaut"
                Case "73 - Mehrfamilienhaus (Wohnungen)" : Return "73 - Mehrfamilienhäuser (reine Wohngebäude)"
                Case "74 - Bauernhaus usw." : Return "74 - Wohngebäude mit Nebennutzung (inkl. Bauernhäuser)"
                Case "75 - Alterswohnung" : Return "75 - Alterswohnungen"
                Case "76 - Wohnheim ohne Pflegedienst" : Return "76 - Wohnheime ohne Pflegedienste und/oder Betreuung"
                Case "78 - Garage, Parkplatz, Einstellhalle" : Return "78 - Garagen, Parkplätze, Einstellhallen im Zus. mit Wohngebäuden"
                Case "79 - übriges Wohnen" : Return "79 - Übrige Bauten im Zusammenhang mit Wohngebäuden"
                Case "81 - Landwirtschaftsbau" : Return "81 - Landwirtschaftsbauten"
                Case "82 - Forstwirtschaftsbau" : Return "82 - Forstwirtschaftsbauten"
                Case "83 - Melioration" : Return "83 - Meliorationen"
                Case "91 - Werkstatt, Fabrikgebäude" : Return "91 - Werkstätten, Fabrikgebäude"
                Case "92 - Lagerhalle, Depot, Silo, Zisterne" : Return "92 - Lagerhallen, Depots, Silos, Zisternen"
                Case "93 - Büro-/Verwaltungsgebäude" : Return "93 - Bürogebäude, Verwaltungsgebäude"
                Case "94 - Kaufhaus, Geschäftsgebäude" : Return "94 - Kaufhäuser, Geschäftsgebäude"
                Case "95 - Restaurant, Hotel, Beherbergung" : Return "95 - Hotels, Restaurants"
                Case "96 - andere Beherbergung" : Return "96 - Andere Beherbergungen"
                Case "99 - übriges für wirtschaftl. Zwecke" : Return "99 - Übrige Verwendung für wirtschafliche Zwecke"
                ' The fallback is an empty string rather than Nothing, so callers can use the
                ' result in string operations without a null check. An empty result is the only
                ' signal that the label was not recognised.
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Builds a fresh list on every call, holding 50 pairs: one placeholder followed by 49
        ''' building types in ascending code order. Each Key is a short label, and each Value is
        ''' whatever TypBauwerkName returns for that same label. Because a new list is returned each
        ''' time, a caller may add, remove or reorder entries without affecting later calls or other
        ''' callers.
        ''' </summary>
        Public Shared Function TypBauwerkeToList() As List(Of KeyValuePair(Of String, String))
            Dim myList As New List(Of KeyValuePair(Of String, String))()
            ' The placeholder comes first, with an empty Key and "..." as its Value, and stands
            ' for "no type chosen". Its Value is a literal and is not looked up, since
            ' TypBauwerkName would return "" for an empty key.
            myList.Add(New KeyValuePair(Of String, String)("", "..."))
            ' The Key literal is repeated as the lookup argument, so both sides of the pair depend
            ' on the same label. Editing one copy without the other, or without the matching Case
            ' above, changes what the Value becomes. For example, this line adds ("11 -
            ' Wasserversorgungsanlage", "11 - Wasserversorgungsanlagen").
            myList.Add(New KeyValuePair(Of String, String)("11 - Wasserversorgungsanlage", TypBauwerkName("11 - Wasserversorgungsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("12 - Elektrizitätswerk und -netz", TypBauwerkName("12 - Elektrizitätswerk und -netz")))
            myList.Add(New KeyValuePair(Of String, String)("13 - Gaswerk und -netz", TypBauwerkName("13 - Gaswerk und -netz")))
            myList.Add(New KeyValuePair(Of String, String)("14 - Fernheizungsanlage", TypBauwerkName("14 - Fernheizungsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("19 - übrige Versorgungsanlagen", TypBauwerkName("19 - übrige Versorgungsanlagen")))
            myList.Add(New KeyValuePair(Of String, String)("21 - Wasserentsorgungsanlage", TypBauwerkName("21 - Wasserentsorgungsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("22 - Kehrichtentsorgungsanlage", TypBauwerkName("22 - Kehrichtentsorgungsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("23 - übrige Entsorgungsanlage", TypBauwerkName("23 - übrige Entsorgungsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("31 - Nationalstrasse", TypBauwerkName("31 - Nationalstrasse")))
            myList.Add(New KeyValuePair(Of String, String)("32 - Kantonsstrasse", TypBauwerkName("32 - Kantonsstrasse")))
            myList.Add(New KeyValuePair(Of String, String)("33 - Gemeindestrasse", TypBauwerkName("33 - Gemeindestrasse")))
            myList.Add(New KeyValuePair(Of String, String)("34 - übrige Strasse, Parkplatz", TypBauwerkName("34 - übrige Strasse, Parkplatz")))
            myList.Add(New KeyValuePair(Of String, String)("35 - Parkhaus", TypBauwerkName("35 - Parkhaus")))
            myList.Add(New KeyValuePair(Of String, String)("41 - Bahnanlage", TypBauwerkName("41 - Bahnanlage")))
            myList.Add(New KeyValuePair(Of String, String)("42 - Bus- und Tramanlage", TypBauwerkName("42 - Bus- und Tramanlage")))
            myList.Add(New KeyValuePair(Of String, String)("43 - Schiffsverkehrsanlage", TypBauwerkName("43 - Schiffsverkehrsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("44 - Flugverkehrsanlage", TypBauwerkName("44 - Flugverkehrsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("45 - Kommunikationsanlage", TypBauwerkName("45 - Kommunikationsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("49 - übrige Verkehrsanlage", TypBauwerkName("49 - übrige Verkehrsanlage")))
            myList.Add(New KeyValuePair(Of String, String)("51 - Schule (bis Maturastufe)", TypBauwerkName("51 - Schule (bis Maturastufe)")))
            myList.Add(New KeyValuePair(Of String, String)("52 - Schule (höhere Bildung, Forschung)", TypBauwerkName("52 - Schule (höhere Bildung, Forschung)")))
            myList.Add(New KeyValuePair(Of String, String)("53 - Akutspital, Allg. Spital", TypBauwerkName("53 - Akutspital, Allg. Spital")))
            myList.Add(New KeyValuePair(Of String, String)("54 - Heim mit Unterkunft, Pflegedienst", TypBauwerkName("54 - Heim mit Unterkunft, Pflegedienst")))
            myList.Add(New KeyValuePair(Of String, String)("55 - übriges spez. Gesundheitswesen", TypBauwerkName("55 - übriges spez. Gesundheitswesen")))
            myList.Add(New KeyValuePair(Of String, String)("56 - Sport-, Freizeit-, Tourismusanlage", TypBauwerkName("56 - Sport-, Freizeit-, Tourismusanlage")))
            myList.Add(New KeyValuePair(Of String, String)("57 - Kirchen- und Sakralbau", TypBauwerkName("57 - Kirchen- und Sakralbau")))
            myList.Add(New KeyValuePair(Of String, String)("58 - Kulturbau", TypBauwerkName("58 - Kulturbau")))
            myList.Add(New KeyValuePair(Of String, String)("59 - Sportanlage", TypBauwerkName("59 - Sportanlage")))
            myList.Add(New KeyValuePair(Of String, String)("61 - Bach-, Fluss-, Seeuferverbauung", TypBauwerkName("61 - Bach-, Fluss-, Seeuferverbauung")))
            myList.Add(New KeyValuePair(Of String, String)("62 - Landesverteidigungsbau", TypBauwerkName("62 - Landesverteidigungsbau")))
            myList.Add(New KeyValuePair(Of String, String)("69 - übrige Infrastruktur", TypBauwerkName("69 - übrige Infrastruktur")))
            ' The residential codes 71 to 79 start here. The order of these Add calls, not the
            ' order of the Select Case, decides the order callers see.
            myList.Add(New KeyValuePair(Of String, String)("71 - Einfamilienhaus (freistehend)", TypBauwerkName("71 - Einfamilienhaus (freistehend)")))
            myList.Add(New KeyValuePair(Of String, String)("72 - Einfamilienhaus (angebaut)", TypBauwerkName("72 - Einfamilienhaus (angebaut)")))
            myList.Add(New KeyValuePair(Of String, String)("73 - Mehrfamilienhaus (Wohnungen)", TypBauwerkName("73 - Mehrfamilienhaus (Wohnungen)")))
            myList.Add(New KeyValuePair(Of String, String)("74 - Bauernhaus usw.", TypBauwerkName("74 - Bauernhaus usw.")))
            myList.Add(New KeyValuePair(Of String, String)("75 - Alterswohnung", TypBauwerkName("75 - Alterswohnung")))
            myList.Add(New KeyValuePair(Of String, String)("76 - Wohnheim ohne Pflegedienst", TypBauwerkName("76 - Wohnheim ohne Pflegedienst")))
            myList.Add(New KeyValuePair(Of String, String)("78 - Garage, Parkplatz, Einstellhalle", TypBauwerkName("78 - Garage, Parkplatz, Einstellhalle")))
            myList.Add(New KeyValuePair(Of String, String)("79 - übriges Wohnen", TypBauwerkName("79 - übriges Wohnen")))
            myList.Add(New KeyValuePair(Of String, String)("81 - Landwirtschaftsbau", TypBauwerkName("81 - Landwirtschaftsbau")))
            myList.Add(New KeyValuePair(Of String, String)("82 - Forstwirtschaftsbau", TypBauwerkName("82 - Forstwirtschaftsbau")))
            myList.Add(New KeyValuePair(Of String, String)("83 - Melioration", TypBauwerkName("83 - Melioration")))
            myList.Add(New KeyValuePair(Of String, String)("91 - Werkstatt, Fabrikgebäude", TypBauwerkName("91 - Werkstatt, Fabrikgebäude")))
            myList.Add(New KeyValuePair(Of String, String)("92 - Lagerhalle, Depot, Silo, Zisterne", TypBauwerkName("92 - Lagerhalle, Depot, Silo, Zisterne")))
            myList.Add(New KeyValuePair(Of String, String)("93 - Büro-/Verwaltungsgebäude", TypBauwerkName("93 - Büro-/Verwaltungsgebäude")))
            myList.Add(New KeyValuePair(Of String, String)("94 - Kaufhaus, Geschäftsgebäude", TypBauwerkName("94 - Kaufhaus, Geschäftsgebäude")))
            myList.Add(New KeyValuePair(Of String, String)("95 - Restaurant, Hotel, Beherbergung", TypBauwerkName("95 - Restaurant, Hotel, Beherbergung")))
            myList.Add(New KeyValuePair(Of String, String)("96 - andere Beherbergung", TypBauwerkName("96 - andere Beherbergung")))
            ' This is the last entry, closing the range at code 99. Entries are added in code
            ' order, so the list needs no sorting before it is returned.
            myList.Add(New KeyValuePair(Of String, String)("99 - übriges für wirtschaftl. Zwecke", TypBauwerkName("99 - übriges für wirtschaftl. Zwecke")))
            Return myList
        End Function
    End Class

End Class
End Namespace
