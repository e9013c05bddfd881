' Provides code-to-label catalogs for building attributes as shared members, each code paired with
' a German display label. The ToList functions build a fresh list of key/value pairs in display
' order for pickers, and the Friendly and ToString functions turn a stored code back into its
' label. InformationsquelleFriendly and GetEnergieträgerOldForHeizung take their text from another
' member, so edits there carry over. VolumenNormFriendly and WärmeerzeugerToString hold their own
' literal branches, so their labels change only when edited directly. Boolean parameters choose
' between two variants of one catalog, and no state is kept between calls.
Namespace Karteien

    Partial Public Class Gebäude

#Region "Merkmalskatalog 1"

#Region "Volumen Norm"

        ''' <summary>
        ''' Returns the volume-norm choices in display order, with the empty-key placeholder "..."
        ''' first. Each call builds a new list, so a caller that changes its copy does not affect
        ''' later calls.
        ''' </summary>
        Public Shared Function VolumenNormToList() As List(Of KeyValuePair(Of String, String))
            Dim retVal As New List(Of KeyValuePair(Of String, String))

            retVal.Add(New KeyValuePair(Of String, String)("", "..."))
            retVal.Add(New KeyValuePair(Of String, String)("962", "SIA-Norm 416"))
            retVal.Add(New KeyValuePair(Of String, String)("961", "SIA-Norm 116"))
            retVal.Add(New KeyValuePair(Of String, String)("969", "Unbekannt"))

            Return retVal
        End Function

        ''' <summary>
        ''' Maps only 961 and 962, and does not read VolumenNormToList. Any other code, including
        ''' 969, which the list labels "Unbekannt", yields an empty string. A norm added to the list
        ''' gets a label here only if a branch is added too.
        ''' </summary>
        Public Shared Function VolumenNormFriendly(code As String) As String
            If code = "961" Then
                Return "SIA-Norm 116"
            ElseIf code = "962" Then
                Return "SIA-Norm 416"
            Else
                Return ""
            End If
        End Function

#End Region

#Region "Informationsquelle"

        ''' <summary>
        ''' The forGebäudeVolumen flag picks one of two source catalogs. Both start with the
        ''' empty-key placeholder and end with 859 "Andere". The codes overlap but come in a
        ''' different order, and 870 means "Landschaftsmodell (TLM)" in the volume catalog but
        ''' "Versorgungswerk" in the other.
        ''' </summary>
        Public Shared Function InformationsQuelleToList(forGebäudeVolumen As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim retVal As New List(Of KeyValuePair(Of String, String))

            retVal.Add(New KeyValuePair(Of String, String)("", "..."))

            If forGebäudeVolumen Then
                retVal.Add(New KeyValuePair(Of String, String)("869", "Baubewilligung"))
                retVal.Add(New KeyValuePair(Of String, String)("853", "Gebäudeversicherung"))
                retVal.Add(New KeyValuePair(Of String, String)("852", "Amtlicher Schätzer"))
                retVal.Add(New KeyValuePair(Of String, String)("857", "Eigentümer/Verwaltung"))
                retVal.Add(New KeyValuePair(Of String, String)("851", "Amtliche Vermessung"))
                retVal.Add(New KeyValuePair(Of String, String)("870", "Landschaftsmodell (TLM)"))
                retVal.Add(New KeyValuePair(Of String, String)("878", "Nicht Bestimmbar"))
                retVal.Add(New KeyValuePair(Of String, String)("859", "Andere"))
            Else
                retVal.Add(New KeyValuePair(Of String, String)("852", "Amtlicher Schätzer"))
                retVal.Add(New KeyValuePair(Of String, String)("853", "Gebäudeversicherung"))
                retVal.Add(New KeyValuePair(Of String, String)("855", "Feuerungskontrolle"))
                retVal.Add(New KeyValuePair(Of String, String)("857", "Eigentümer/Verwaltung"))
                retVal.Add(New KeyValuePair(Of String, String)("858", "Energieausweis"))
                retVal.Add(New KeyValuePair(Of String, String)("860", "Volkszählung 2000"))
                retVal.Add(New KeyValuePair(Of String, String)("864", "Datengrundlage Kanton"))
                retVal.Add(New KeyValuePair(Of String, String)("869", "Baubewilligung"))
                retVal.Add(New KeyValuePair(Of String, String)("870", "Versorgungswerk"))
                retVal.Add(New KeyValuePair(Of String, String)("871", "Minergie"))
                retVal.Add(New KeyValuePair(Of String, String)("859", "Andere"))
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Scans a freshly built list from InformationsQuelleToList, so the label always matches
        ''' that list for the same flag, and the first key match wins. For example, "870" gives
        ''' "Landschaftsmodell (TLM)" with True and "Versorgungswerk" with False. "858" gives an
        ''' empty string with True, because only the non-volume catalog holds it.
        ''' </summary>
        Public Shared Function InformationsquelleFriendly(code As String, forGebäudeVolumen As Boolean) As String
            For Each kvp As KeyValuePair(Of String, String) In InformationsQuelleToList(forGebäudeVolumen)
                If kvp.Key = code Then Return kvp.Value
            Next

            Return ""
        End Function

#End Region

#End Region

#Region "Merkmalskatalog 4"

#Region "Wärmeerzeuger für Heizung"

        ''' <summary>
        ''' Always starts with 7400 "Kein" and ends with 7499 "Andere"; the flag changes only the
        ''' entries between them. With True, each base code 74x0 is followed by its "m. Gebäude"
        ''' variant 74x1, and extra boiler types are added. With False, 7431 is listed as
        ''' "Heizkessel kondensierend" and 7451 as "Elektrospeicher direkt", so the label shown for
        ''' these codes depends on the flag.
        ''' </summary>
        Public Shared Function WärmeerzeugerHeizungToList(forMerkmalskatalog4 As Boolean) As List(Of KeyValuePair(Of String, String))
            Dim retVal As New List(Of KeyValuePair(Of String, String))

            retVal.Add(New KeyValuePair(Of String, String)("7400", "Kein"))

            If forMerkmalskatalog4 Then
                ' The labels for 7410 and 7420 come from WärmeerzeugerToString, so changing that
                ' function's text for these codes changes both list variants.
                retVal.Add(New KeyValuePair(Of String, String)("7410", WärmeerzeugerToString("7410")))
                retVal.Add(New KeyValuePair(Of String, String)("7411", "Wärmepumpe m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7420", WärmeerzeugerToString("7420")))
                retVal.Add(New KeyValuePair(Of String, String)("7421", "Thermische Solaranlage m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7430", "Heizkessel (generisch)"))
                retVal.Add(New KeyValuePair(Of String, String)("7431", "Heizkessel (generisch) m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7432", "Heizkessel nicht kondensierend"))
                retVal.Add(New KeyValuePair(Of String, String)("7433", "Heizkessel nicht kondensierend m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7434", "Heizkessel kondensierend"))
                retVal.Add(New KeyValuePair(Of String, String)("7435", "Heizkessel kondensierend m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7436", "Ofen"))
                retVal.Add(New KeyValuePair(Of String, String)("7440", "Wärmekraftkoppelungsanlage"))
                retVal.Add(New KeyValuePair(Of String, String)("7441", "Wärmekraftkoppelungsanlage m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7450", "Elektrospeicher-Zentralheizung"))
                retVal.Add(New KeyValuePair(Of String, String)("7451", "Elektrospeicher-Zentralheizung m. Gebäude"))
                retVal.Add(New KeyValuePair(Of String, String)("7452", "Elektrospeicher direkt"))
                retVal.Add(New KeyValuePair(Of String, String)("7460", "Wärmetauscher, Fernwärme"))
                retVal.Add(New KeyValuePair(Of String, String)("7461", "Wärmetauscher, Fernwärme m. Gebäude"))
            Else
                retVal.Add(New KeyValuePair(Of String, String)("7410", WärmeerzeugerToString("7410")))
                retVal.Add(New KeyValuePair(Of String, String)("7420", WärmeerzeugerToString("7420")))
                retVal.Add(New KeyValuePair(Of String, String)("7430", "Heizkessel (generisch)"))
                retVal.Add(New KeyValuePair(Of String, String)("7431", "Heizkessel kondensierend"))
                retVal.Add(New KeyValuePair(Of String, String)("7440", "Wärmekraftkoppelungsanlage"))
                retVal.Add(New KeyValuePair(Of String, String)("7450", "Elektrospeicher-Zentralheizung"))
                retVal.Add(New KeyValuePair(Of String, String)("7451", "Elektrospeicher direkt"))
                retVal.Add(New KeyValuePair(Of String, String)("7460", "Wärmetauscher, Fernwärme"))
            End If

            retVal.Add(New KeyValuePair(Of String, String)("7499", "Andere"))

            Return retVal
        End Function

        ''' <summary>
        ''' Turns heating codes (74xx) and hot-water codes (76xx) into one shared label per
        ''' generator family. For example, 7410, 7411 and 7610 all read "Wärmepumpe". Any code that
        ''' no branch matches, including 7400 and 7600, returns "Kein Wärmeerzeuger".
        ''' </summary>
        Public Shared Function WärmeerzeugerToString(code As String) As String
            ' Every matched branch overwrites this initial empty value, and unmatched codes return
            ' early, so the function never returns an empty string.
            Dim retVal As String = ""

            ' Branches are tested top to bottom and the first match wins, so a code listed in two
            ' branches takes the earlier one. 7431 yields "Heizkessel (generisch)" and 7451 yields
            ' "Elektrospeicher-Zentralheizung". The Or operator evaluates every comparison, which
            ' is harmless here because none has side effects.
            If code = "7410" Or code = "7411" Or code = "7610" Then
                retVal = "Wärmepumpe"
            ElseIf code = "7420" Or code = "7421" Or code = "7620" Then
                retVal = "Thermische Solaranlage"
            ElseIf code = "7430" Or code = "7431" Or code = "7630" Then
                retVal = "Heizkessel (generisch)"
            ElseIf code = "7432" Or code = "7433" Or code = "7632" Then
                retVal = "Heizkessel n. kondensierend"
            ElseIf code = "7434" Or code = "7435" Or code = "7431" Or code = "7634" Then
                retVal = "Heizkessel kondensierend"
            ElseIf code = "7436" Then
                retVal = "Ofen"
            ElseIf code = "7440" Or code = "7441" Or code = "7640" Then
                retVal = "Wärmekraftkoppelungsanlage"
            ElseIf code = "7450" Or code = "7451" Then
                retVal = "Elektrospeicher-Zentralheizung"
            ElseIf code = "7650" Then
                retVal = "Zentraler Elektroboiler"
            ElseIf code = "7452" Or code = "7451" Then
                retVal = "Elektrospeicher direkt"
            ElseIf code = "7651" Then
                retVal = "Kleinboiler"
            ElseIf code = "7460" Or code = "7461" Or code = "7660" Then
                retVal = "Wärmetauscher"
            ElseIf code = "7499" Or code = "7699" Then
                retVal = "Andere"
            Else
                Return "Kein Wärmeerzeuger"
            End If

            Return retVal
        End Function

#End Region

#Region "Wärmeerzeuger für Warmwasser"

        ''' <summary>
        ''' Hot-water generator codes run from 7600 "Kein" to 7699 "Andere". The labels are literal
        ''' strings, not taken from WärmeerzeugerToString, which gives the same 76xx codes its own
        ''' family labels. For example, 7660 appears here as "Wärmetauscher inkl. Fernwärme" but
        ''' there as "Wärmetauscher".
        ''' </summary>
        Public Shared Function WärmeerzeugerWarmwasserToList() As List(Of KeyValuePair(Of String, String))
            Dim retVal As New List(Of KeyValuePair(Of String, String))

            retVal.Add(New KeyValuePair(Of String, String)("7600", "Kein"))
            retVal.Add(New KeyValuePair(Of String, String)("7610", "Wärmepumpe"))
            retVal.Add(New KeyValuePair(Of String, String)("7620", "Thermische Solaranlage"))
            retVal.Add(New KeyValuePair(Of String, String)("7630", "Heizkessel (generisch)"))
            retVal.Add(New KeyValuePair(Of String, String)("7632", "Heizkessel nicht kondensierend"))
            retVal.Add(New KeyValuePair(Of String, String)("7634", "Heizkessel kondensierend"))
            retVal.Add(New KeyValuePair(Of String, String)("7640", "Wärmekraftkoppelungsanlage"))
            retVal.Add(New KeyValuePair(Of String, String)("7650", "Zentraler Elektrospeicher"))
            retVal.Add(New KeyValuePair(Of String, String)("7651", "Kleinboiler"))
            retVal.Add(New KeyValuePair(Of String, String)("7660", "Wärmetauscher inkl. Fernwärme"))
            retVal.Add(New KeyValuePair(Of String, String)("7699", "Andere"))

            Return retVal
        End Function

#End Region

#Region "Energieträger -"

        ''' <summary>
        ''' Builds the older energy-carrier catalog, 7200 to 7209, as an untyped ArrayList of
        ''' gecko.runtime.myItems. Each label comes from EnergieträgerOldToStringFriendly, so the
        ''' text is kept in one place. A code added there shows up here only when a matching Add
        ''' line is added as well.
        ''' </summary>
        Public Shared Function GetEnergieträgerOldForHeizung() As ArrayList
            Dim la As New ArrayList

            la.Add(New gecko.runtime.myItems("7200", EnergieträgerOldToStringFriendly("7200")))
            la.Add(New gecko.runtime.myItems("7201", EnergieträgerOldToStringFriendly("7201")))
            la.Add(New gecko.runtime.myItems("7202", EnergieträgerOldToStringFriendly("7202")))
            la.Add(New gecko.runtime.myItems("7203", EnergieträgerOldToStringFriendly("7203")))
            la.Add(New gecko.runtime.myItems("7204", EnergieträgerOldToStringFriendly("7204")))
            la.Add(New gecko.runtime.myItems("7205", EnergieträgerOldToStringFriendly("7205")))
            la.Add(New gecko.runtime.myItems("7206", EnergieträgerOldToStringFriendly("7206")))
            la.Add(New gecko.runtime.myItems("7207", EnergieträgerOldToStringFriendly("7207")))
            la.Add(New gecko.runtime.myItems("7208", EnergieträgerOldToStringFriendly("7208")))
            la.Add(New gecko.runtime.myItems("7209", EnergieträgerOldToStringFriendly("7209")))

            Return la
        End Function

        ''' <summary>
        ''' A parameterized shared read-only property that is used like a lookup function. Each If
        ''' returns at once, and since the codes are distinct, their order does not change any
        ''' result. Codes outside 7200 to 7209, including the newer 75xx carriers, yield
        ''' String.Empty.
        ''' </summary>
        Public Shared ReadOnly Property EnergieträgerOldToStringFriendly(strCodeEnergie As String) As String
            Get
                If strCodeEnergie = "7200" Then Return CStr("Kein Energieträger")
                If strCodeEnergie = "7201" Then Return CStr("Heizöl")
                If strCodeEnergie = "7202" Then Return CStr("Kohle")
                If strCodeEnergie = "7203" Then Return CStr("Gas")
                If strCodeEnergie = "7204" Then Return CStr("Elektrizität")
                If strCodeEnergie = "7205" Then Return CStr("Holz")
                If strCodeEnergie = "7206" Then Return CStr("Wärmepumpe")
                If strCodeEnergie = "7207" Then Return CStr("Sonnenkollektor")
                If strCodeEnergie = "7208" Then Return CStr("Fernwärme")
                If strCodeEnergie = "7209" Then Return CStr("Andere Energieträger")

                Return String.Empty
            End Get
        End Property

#End Region

#End Region

#Region "Merkmalskatalog 6"

#Region "Energieträger"

        ''' <summary>
        ''' The newer energy-carrier catalog, 7500 to 7599, lists each generic entry (7510, 7540,
        ''' 7580) right before its specific subtypes. It starts with the code 7500 "Keine" rather
        ''' than an empty placeholder, so choosing "none" stores a real code instead of an empty
        ''' key.
        ''' </summary>
        Public Shared Function EnergieträgerToList() As List(Of KeyValuePair(Of String, String))
            Dim retVal As New List(Of KeyValuePair(Of String, String))

            retVal.Add(New KeyValuePair(Of String, String)("7500", "Keine"))
            retVal.Add(New KeyValuePair(Of String, String)("7501", "Luft"))
            retVal.Add(New KeyValuePair(Of String, String)("7510", "Erdwärme (generisch)"))
            retVal.Add(New KeyValuePair(Of String, String)("7511", "Erdwärmesonde"))
            retVal.Add(New KeyValuePair(Of String, String)("7512", "Erdregister"))
            retVal.Add(New KeyValuePair(Of String, String)("7513", "Wasser"))
            retVal.Add(New KeyValuePair(Of String, String)("7520", "Gas"))
            retVal.Add(New KeyValuePair(Of String, String)("7530", "Heizöl"))
            retVal.Add(New KeyValuePair(Of String, String)("7540", "Holz (generisch)"))
            retVal.Add(New KeyValuePair(Of String, String)("7541", "Stückholz"))
            retVal.Add(New KeyValuePair(Of String, String)("7542", "Holzpellets"))
            retVal.Add(New KeyValuePair(Of String, String)("7543", "Holzschnitzel"))
            retVal.Add(New KeyValuePair(Of String, String)("7550", "Abwärme"))
            retVal.Add(New KeyValuePair(Of String, String)("7560", "Elektrizität"))
            retVal.Add(New KeyValuePair(Of String, String)("7570", "Sonne (thermisch)"))
            retVal.Add(New KeyValuePair(Of String, String)("7580", "Fernwärme (generisch)"))
            retVal.Add(New KeyValuePair(Of String, String)("7581", "Fernwärme (Hochtemparatur)"))
            retVal.Add(New KeyValuePair(Of String, String)("7582", "Fernwärme (Niedertemparatur)"))
            retVal.Add(New KeyValuePair(Of String, String)("7598", "Unbestimmt"))
            retVal.Add(New KeyValuePair(Of String, String)("7599", "Andere"))

            Return retVal
        End Function

#End Region

#End Region

    End Class

End Namespace
