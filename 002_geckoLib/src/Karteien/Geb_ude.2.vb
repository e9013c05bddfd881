' Builds the pick lists and display texts for a building's heating, hot-water, installation and
' category fields, all keyed by four-digit code strings. The two Energieträger functions take the
' code chosen for the heat generator and return only the energy-source codes that fit it, as
' key/label pairs. The hot-water variant takes its labels from EnergiequelleToString, while the
' heating variant writes its labels inline. The heating-type and category lists take their labels
' from the matching lookup properties Heizungsart and NameKategorie. No member keeps state, so the
' functions can be called in any order and each call returns a freshly built list.
Imports gecko.runtime

Namespace Karteien

Partial Public Class Gebäude


    ''' <summary>
    ''' Returns key/label pairs for the heating energy sources allowed with the given generator
    ''' code. The first entry is always the placeholder pair with an empty key, so callers get a "no
    ''' choice yet" row at index 0. Codes handled by the three outer branches give that placeholder
    ''' plus a single source. Every other code reaches the outer Else, including unknown codes and
    ''' Nothing, which VB compares as an empty string.
    ''' </summary>
    Public Shared Function EnergieträgerHeizungDependingWärmeerzeuger(selectedWärmeerzeuger As String) As List(Of KeyValuePair(Of String, String))
        Dim list = New List(Of KeyValuePair(Of String, String))()

        'Grundauswahl
        list.Add(New KeyValuePair(Of String, String)("", "..."))

        If (selectedWärmeerzeuger = "7400") Then
            ' Keine
            list.Add(New KeyValuePair(Of String, String)("7500", "Keine"))
        ElseIf (selectedWärmeerzeuger = "7420" Or selectedWärmeerzeuger = "7421") Then
            ' Sonnenkollektor, Sonnenkollektor
            list.Add(New KeyValuePair(Of String, String)("7570", "Sonne (thermisch)"))

        ElseIf (selectedWärmeerzeuger = "7450" Or selectedWärmeerzeuger = "7451" Or selectedWärmeerzeuger = "7452") Then
            ' Heizstab/Heizpatrone
            list.Add(New KeyValuePair(Of String, String)("7560", "Elektrizität"))
        Else
            ' Wärmepumpe, Wärmepumpe
            If (selectedWärmeerzeuger = "7410" Or selectedWärmeerzeuger = "7411") Then

                ' Heat-pump branch: offers air, the four ground and water codes, gas and two of
                ' the district-heating codes, but not the high-temperature one.
                list.Add(New KeyValuePair(Of String, String)("7501", "Luft"))

                list.Add(New KeyValuePair(Of String, String)("7510", "Erdwärme (generisch)"))
                list.Add(New KeyValuePair(Of String, String)("7511", "Erdwärmesonde"))
                list.Add(New KeyValuePair(Of String, String)("7512", "Erdregister"))
                list.Add(New KeyValuePair(Of String, String)("7513", "Wasser"))

                list.Add(New KeyValuePair(Of String, String)("7520", "Gas"))

                list.Add(New KeyValuePair(Of String, String)("7580", "Fernwärme (generisch)"))
                list.Add(New KeyValuePair(Of String, String)("7582", "Fernwärme (Niedertemparatur)"))

                ' Gas-/Ölkessel, Gas-/Ölkessel mit Kondensationsnutzung, Holzheizkessel, Stückholzheizkessel, Pelletheizkessel, Hackschnitzelheizkessel
            ElseIf (selectedWärmeerzeuger = "7430" Or selectedWärmeerzeuger = "7431" Or selectedWärmeerzeuger = "7432" Or
                    selectedWärmeerzeuger = "7433" Or selectedWärmeerzeuger = "7434" Or selectedWärmeerzeuger = "7435" Or
                    selectedWärmeerzeuger = "7436" Or selectedWärmeerzeuger = "7440" Or selectedWärmeerzeuger = "7441") Then

                ' The whole boiler group shares one set of gas, oil and the four wood codes, so
                ' the list is not narrowed per boiler code; a gas boiler code also lists wood
                ' here.
                list.Add(New KeyValuePair(Of String, String)("7520", "Gas"))
                list.Add(New KeyValuePair(Of String, String)("7530", "Heizöl"))
                list.Add(New KeyValuePair(Of String, String)("7540", "Holz (generisch)"))
                list.Add(New KeyValuePair(Of String, String)("7541", "Stückholz"))
                list.Add(New KeyValuePair(Of String, String)("7542", "Holzpellets"))
                list.Add(New KeyValuePair(Of String, String)("7543", "Holzschnitzel"))

                ' BHKW, Alle weiteren Anlagen/Kombinationen
            ElseIf (selectedWärmeerzeuger = "7460" Or selectedWärmeerzeuger = "7461") Then
                ' The 7460/7461 branch offers waste heat, solar thermal and all three
                ' district-heating codes.
                list.Add(New KeyValuePair(Of String, String)("7550", "Abwärme"))
                list.Add(New KeyValuePair(Of String, String)("7570", "Sonne (thermisch)"))

                list.Add(New KeyValuePair(Of String, String)("7580", "Fernwärme (generisch)"))
                list.Add(New KeyValuePair(Of String, String)("7581", "Fernwärme (Hochtemparatur)"))
                list.Add(New KeyValuePair(Of String, String)("7582", "Fernwärme (Niedertemparatur)"))

            End If

            ' These two rows are added after the inner If for every code in the outer Else, even
            ' when no inner branch matched. For example, an unknown code "1234" yields exactly
            ' "...", "Unbestimmt" and "Andere".
            list.Add(New KeyValuePair(Of String, String)("7598", "Unbestimmt"))
            list.Add(New KeyValuePair(Of String, String)("7599", "Andere"))


        End If

        If (list.Count = 0) Then
            list = EnergieträgerToList()
        End If


        Return list
    End Function

    ''' <summary>
    ''' Hot-water counterpart of the heating list. It has no placeholder row, so a code matched by
    ''' no branch leaves the list empty and the fallback below supplies the result. Except for the
    ''' literal "Keine" row, labels come from EnergiequelleToString, so changing a text there
    ''' changes this list but not the heating list.
    ''' </summary>
    Public Shared Function EnergieträgerWarmwasserDependingWärmeerzeuger(selectedWärmeerzeuger As String) As List(Of KeyValuePair(Of String, String))
        Dim list = New List(Of KeyValuePair(Of String, String))()

        If (selectedWärmeerzeuger = "7600") Then
            ' Keine
            list.Add(New KeyValuePair(Of String, String)("7500", "Keine"))
        ElseIf (selectedWärmeerzeuger = "7610") Then
            ' Wärmepumpe
            list.Add(New KeyValuePair(Of String, String)("7501", EnergiequelleToString("7501")))
            ' The heat-pump set mirrors the heating variant, with Unbestimmt and Andere added
            ' inside this branch rather than after it.
            list.Add(New KeyValuePair(Of String, String)("7510", EnergiequelleToString("7510")))
            list.Add(New KeyValuePair(Of String, String)("7511", EnergiequelleToString("7511")))
            list.Add(New KeyValuePair(Of String, String)("7512", EnergiequelleToString("7512")))
            list.Add(New KeyValuePair(Of String, String)("7513", EnergiequelleToString("7513")))
            list.Add(New KeyValuePair(Of String, String)("7520", EnergiequelleToString("7520")))
            list.Add(New KeyValuePair(Of String, String)("7580", EnergiequelleToString("7580")))
            list.Add(New KeyValuePair(Of String, String)("7582", EnergiequelleToString("7582")))
            list.Add(New KeyValuePair(Of String, String)("7598", EnergiequelleToString("7598")))
            list.Add(New KeyValuePair(Of String, String)("7599", EnergiequelleToString("7599")))

        ElseIf (selectedWärmeerzeuger = "7620") Then
            ' Sonnenkollektor
            list.Add(New KeyValuePair(Of String, String)("7570", EnergiequelleToString("7570")))

        ElseIf (selectedWärmeerzeuger = "7630" Or selectedWärmeerzeuger = "7632" Or
                selectedWärmeerzeuger = "7634" Or selectedWärmeerzeuger = "7640") Then
            ' - Gas-/Ölkessel 
            ' - Gas-/Ölkessel mit Kondensationsnutzung
            ' - Holzheizkessel
            ' - Pelletheizkessel                
            list.Add(New KeyValuePair(Of String, String)("7520", EnergiequelleToString("7520")))
            ' This is the same gas, oil and wood set as the heating boiler branch, used for four
            ' hot-water generator codes.
            list.Add(New KeyValuePair(Of String, String)("7530", EnergiequelleToString("7530")))
            list.Add(New KeyValuePair(Of String, String)("7540", EnergiequelleToString("7540")))
            list.Add(New KeyValuePair(Of String, String)("7541", EnergiequelleToString("7541")))
            list.Add(New KeyValuePair(Of String, String)("7542", EnergiequelleToString("7542")))
            list.Add(New KeyValuePair(Of String, String)("7543", EnergiequelleToString("7543")))
            list.Add(New KeyValuePair(Of String, String)("7598", EnergiequelleToString("7598")))
            list.Add(New KeyValuePair(Of String, String)("7599", EnergiequelleToString("7599")))

        ElseIf (selectedWärmeerzeuger = "7650") Then
            ' Heizstab/Heizpatrone
            list.Add(New KeyValuePair(Of String, String)("7560", EnergiequelleToString("7560")))
        ElseIf (selectedWärmeerzeuger = "7651") Then
            ' Kombination Heizstab/Heizpatrone 
            list.Add(New KeyValuePair(Of String, String)("7520", EnergiequelleToString("7520")))
            ' The combination code offers gas as well as electricity, whereas the plain
            ' heating-rod code 7650 offers electricity only.
            list.Add(New KeyValuePair(Of String, String)("7560", EnergiequelleToString("7560")))
        ElseIf (selectedWärmeerzeuger = "7660") Then
            ' Alle weiteren Anlagen/Kombinationen
            list.Add(New KeyValuePair(Of String, String)("7550", EnergiequelleToString("7550")))

            list.Add(New KeyValuePair(Of String, String)("7570", EnergiequelleToString("7570")))

            list.Add(New KeyValuePair(Of String, String)("7580", EnergiequelleToString("7580")))
            list.Add(New KeyValuePair(Of String, String)("7581", EnergiequelleToString("7581")))
            list.Add(New KeyValuePair(Of String, String)("7582", EnergiequelleToString("7582")))

            list.Add(New KeyValuePair(Of String, String)("7598", EnergiequelleToString("7598")))
            list.Add(New KeyValuePair(Of String, String)("7599", EnergiequelleToString("7599")))

        End If

        ' Reached for any code no branch matched, e.g. a heating-side code such as "7400", an
        ' empty string or Nothing. The list then comes from EnergieträgerToList, whose contents
        ' are defined there.
        If (list.Count = 0) Then
            list = EnergieträgerToList()
        End If


        Return list
    End Function

    ''' <summary>
    ''' Maps an energy-source code to its display text by exact string comparison. Any code not
    ''' listed, including "7500", "" and Nothing, falls through to "Keine". A caller therefore
    ''' cannot tell an unknown code from the explicit none code by the returned text.
    ''' </summary>
    Public Shared Function EnergiequelleToString(code As String) As String
        If (code = "7501") Then
            Return "Luft"
        ElseIf (code = "7510") Then
            Return "Erdwärme (generisch)"
        ElseIf (code = "7511") Then
            Return "Erdwärmesonde"
        ElseIf (code = "7512") Then
            Return "Erdregister"
        ElseIf (code = "7513") Then
            Return "Wasser"
        ElseIf (code = "7520") Then
            Return "Gas"
        ElseIf (code = "7530") Then
            Return "Heizöl"
        ElseIf (code = "7540") Then
            Return "Holz (generisch)"
        ElseIf (code = "7541") Then
            Return "Stückholz"
        ElseIf (code = "7542") Then
            Return "Holzpellets"
        ElseIf (code = "7543") Then
            Return "Holzschnitzel"
        ElseIf (code = "7550") Then
            Return "Abwärme"
        ElseIf (code = "7560") Then
            Return "Elektrizität"
        ElseIf (code = "7570") Then
            Return "Sonne (thermisch)"
        ElseIf (code = "7580") Then
            Return "Fernwärme (generisch)"
        ElseIf (code = "7581") Then
            Return "Fernwärme (Hochtemparatur)"
        ElseIf (code = "7582") Then
            Return "Fernwärme (Niedertemparatur)"
        ElseIf (code = "7598") Then
            Return "Unbestimmt"
        ElseIf (code = "7599") Then
            Return "Andere"
        End If

        Return "Keine"
    End Function

    ''' <summary>
    ''' Builds an ArrayList of myItems for the seven heating-type codes, with labels taken from
    ''' Heizungsart. All seven are codes Heizungsart recognises, so none gets an empty label. A code
    ''' added here must also be added to Heizungsart, or it shows with empty text.
    ''' </summary>
    Public Shared Function HeizungToArray() As ArrayList
        Dim array = New ArrayList()
        array.Add(New myItems("7100", Heizungsart("7100")))
        array.Add(New myItems("7101", Heizungsart("7101")))
        array.Add(New myItems("7102", Heizungsart("7102")))
        array.Add(New myItems("7103", Heizungsart("7103")))
        array.Add(New myItems("7104", Heizungsart("7104")))
        array.Add(New myItems("7105", Heizungsart("7105")))
        array.Add(New myItems("7109", Heizungsart("7109")))
        Return array
    End Function

    ''' <summary>
    ''' Unknown codes return String.Empty here, unlike EnergiequelleToString, which returns "Keine".
    ''' </summary>
    Public Shared ReadOnly Property Heizungsart(strCodeHeizung As String) As String
        Get
            If (strCodeHeizung = "7100") Then
                Return "Keine Heizung"
            ElseIf (strCodeHeizung = "7101") Then
                Return "Einzelofenheizung"
            ElseIf (strCodeHeizung = "7102") Then
                Return "Etagenheizung"
            ElseIf (strCodeHeizung = "7103") Then
                Return "Zentralheizung für das Gebäude"
            ElseIf (strCodeHeizung = "7104") Then
                Return "Zentralheizung für mehrere Gebäude"
            ElseIf (strCodeHeizung = "7105") Then
                Return "Öffentliche Fernwärmeversorgung"
            ElseIf (strCodeHeizung = "7109") Then
                Return "Andere Heizungsart"
            End If

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' These labels are written inline rather than taken from InstallationsartToString1, so the
    ''' texts differ. For example, "7701" shows "Für ein Gebäude" here but "Zentrale Installation"
    ''' from InstallationsartToString1.
    ''' </summary>
    Public Shared Function InstallationsartToArray1() As ArrayList
        Dim array = New ArrayList()
        array.Add(New myItems("7700", "Keine Installation"))
        array.Add(New myItems("7701", "Für ein Gebäude"))
        array.Add(New myItems("7702", "Pro Wohnraum"))
        Return array
    End Function

    ''' <summary>
    ''' Only 7701 and 7702 get their own text; "7700", any other code and Nothing all return "Keine
    ''' Installation".
    ''' </summary>
    Public Shared Function InstallationsartToString1(code As String) As String
        If (code = "7701") Then
            Return "Zentrale Installation"
        End If
        If (code = "7702") Then
            Return "Installation pro Wohnraum"
        End If

        Return "Keine Installation"
    End Function

    ''' <summary>
    ''' Returns the building-category choices, led by the empty-key placeholder. With the flag False
    ''' the list has 8 entries: the placeholder, 1010, 1021, 1025, 1030, 1040, 1060 and 1080. With
    ''' True it has 7, because 1020 replaces the 1021/1025 pair.
    ''' </summary>
    Public Shared Function Kategorien(Optional includeMerkmalskatalog4 As Boolean = False) As List(Of KeyValuePair(Of String, String))


        Dim liste = New List(Of KeyValuePair(Of String, String))()


        liste.Add(New KeyValuePair(Of String, String)("", "..."))

        ' Labels are requested with pIncludeCode True, so each shows as "code - name", e.g. "1010
        ' - Prov. Unterkunft".
        liste.Add(New KeyValuePair(Of String, String)("1010", NameKategorie("1010", True)))

        ' The combined residential code and the split pair of single- and multi-family codes never
        ' appear together, so a stored 1021 or 1025 value has no matching row when the flag is
        ' True, and 1020 has none when it is False.
        If (includeMerkmalskatalog4) Then
            liste.Add(New KeyValuePair(Of String, String)("1020", NameKategorie("1020", True)))
        Else

            liste.Add(New KeyValuePair(Of String, String)("1021", NameKategorie("1021", True)))
            liste.Add(New KeyValuePair(Of String, String)("1025", NameKategorie("1025", True)))

        End If


        liste.Add(New KeyValuePair(Of String, String)("1030", NameKategorie("1030", True)))
        liste.Add(New KeyValuePair(Of String, String)("1040", NameKategorie("1040", True)))

        liste.Add(New KeyValuePair(Of String, String)("1060", NameKategorie("1060", True)))
        liste.Add(New KeyValuePair(Of String, String)("1080", NameKategorie("1080", True)))

        Return liste
    End Function

    ''' <summary>
    ''' Looks up a category name by exact code match and, when pIncludeCode is True, prefixes the
    ''' code.
    ''' </summary>
    Public Shared ReadOnly Property NameKategorie(strCodeKategorie As String, pIncludeCode As Boolean) As String
        Get
            Dim returnValue As String = ""

            If (strCodeKategorie = "1010") Then
                returnValue = "Prov. Unterkunft"
            ElseIf (strCodeKategorie = "1020") Then
                returnValue = "Gebäude mit ausschliesslicher Wohnnutzung"
            ElseIf (strCodeKategorie = "1021") Then
                returnValue = "Einfamilienhaus"
            ElseIf (strCodeKategorie = "1025") Then
                returnValue = "Mehrfamilienhaus"
            ElseIf (strCodeKategorie = "1030") Then
                returnValue = "Wohngebäude mit Nebennutzung"
            ElseIf (strCodeKategorie = "1040") Then
                returnValue = "Gebäude mit teilweiser Wohnnutzung"
            ElseIf (strCodeKategorie = "1060") Then
                returnValue = "Gebäude ohne Wohnnutzung"
            ElseIf (strCodeKategorie = "1080") Then
                returnValue = "Sonderbau"

            End If


            ' The prefix is added only when a name was found, so an unknown code returns ""
            ' regardless of pIncludeCode rather than something like "9999 - ".
            If (returnValue.Length <> 0) Then
                If (pIncludeCode) Then
                    ' Example: "1025" with pIncludeCode True becomes "1025 - Mehrfamilienhaus";
                    ' with False it is just "Mehrfamilienhaus".
                    returnValue = strCodeKategorie + " - " + returnValue
                End If
            End If


            Return returnValue
        End Get
    End Property

End Class

End Namespace
