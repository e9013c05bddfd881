' Maps a two-letter language code to day and month name arrays in German, English, French, Italian
' or Spanish, and maps module identifier strings to German display names. Each public Get function
' lowercases the code, compares it with the constants in Sprache and returns the matching private
' property, using German for any code it does not recognise. The private properties build a new
' array on every call, so callers share no state and may change the returned array. The module
' name lookups do not use a language code and always return German text.
Namespace Runtime
''' <summary>
''' Every member is Shared, so the class is used without creating an instance.
''' </summary>
Public Class Kultur
    Public Structure Info
        ''' <summary>
        ''' A Visual Basic Structure must declare at least one instance field, so this field lets
        ''' the structure hold the constants below.
        ''' </summary>
        Public dummy As String
        ''' <summary>
        ''' These are full culture names, not the two-letter codes in Sprache. Passed to
        ''' GetDayNames, "en-US" lowercases to "en-us", which matches no branch, so German names
        ''' come back.
        ''' </summary>
        Public Const CH As String = "de-CH"
        Public Const US As String = "en-US"
    End Structure

    ''' <summary>
    ''' These codes must stay lowercase, because the Get functions lowercase the caller's code
    ''' before comparing it with them.
    ''' </summary>
    Public Structure Sprache
        Public dummy As String
        Public Const Deutsch As String = "de"
        Public Const English As String = "en"
        Public Const Französisch As String = "fr"
        Public Const Italienisch As String = "it"
        Public Const Spanisch As String = "es"
    End Structure

    ''' <summary>
    ''' Returns the seven full weekday names for the language. If startWithMonday is False, Sunday
    ''' comes first; if True, Monday comes first and Sunday is last.
    ''' </summary>
    Public Shared Function GetDayNames(sprachCode As String, startWithMonday As Boolean) As String()
        ' ToLower is called on the argument itself, so a Nothing code throws instead of reaching
        ' the German fallback.
        If sprachCode.ToLower = Sprache.English Then
            Return DayNames_EN(startWithMonday)
        ElseIf sprachCode.ToLower = Sprache.Französisch Then
            Return DayNames_FR(startWithMonday)
        ElseIf sprachCode.ToLower = Sprache.Italienisch Then
            Return DayNames_IT(startWithMonday)
        ElseIf sprachCode.ToLower = Sprache.Spanisch Then
            Return DayNames_ES(startWithMonday)
        Else
            ' Every unrecognised code lands here, including "de", an empty string and full culture
            ' names like "de-CH".
            Return DayNames_DE(startWithMonday)
        End If
    End Function

    ''' <summary>
    ''' Uses the same dispatch as GetDayNames but returns the short weekday forms in the same order.
    ''' </summary>
    Public Shared Function GetAbbreviatedDayNames(sprachCode As String, startWithMonday As Boolean) As String()
        If sprachCode.ToLower = Sprache.English Then
            Return AbbreviatedDayNames_EN(startWithMonday)
        ElseIf sprachCode.ToLower = Sprache.Französisch Then
            Return AbbreviatedDayNames_FR(startWithMonday)
        ElseIf sprachCode.ToLower = Sprache.Italienisch Then
            Return AbbreviatedDayNames_IT(startWithMonday)
        ElseIf sprachCode.ToLower = Sprache.Spanisch Then
            Return AbbreviatedDayNames_ES(startWithMonday)
        Else
            Return AbbreviatedDayNames_DE(startWithMonday)
        End If
    End Function

    ''' <summary>
    ''' Month order does not depend on the start of the week, so there is no startWithMonday flag
    ''' here.
    ''' </summary>
    Public Shared Function GetMonthNames(sprachCode As String) As String()
        If sprachCode.ToLower = Sprache.English Then
            Return MonthNames_EN
        ElseIf sprachCode.ToLower = Sprache.Französisch Then
            Return MonthNames_FR
        ElseIf sprachCode.ToLower = Sprache.Italienisch Then
            Return MonthNames_IT
        ElseIf sprachCode.ToLower = Sprache.Spanisch Then
            Return MonthNames_ES
        Else
            Return MonthNames_DE
        End If
    End Function

    Public Shared Function GetAbbreviatedMonthNames(sprachCode As String) As String()
        If sprachCode.ToLower = Sprache.English Then
            Return AbbreviatedMonthNames_EN
        ElseIf sprachCode.ToLower = Sprache.Französisch Then
            Return AbbreviatedMonthNames_FR
        ElseIf sprachCode.ToLower = Sprache.Italienisch Then
            Return AbbreviatedMonthNames_IT
        ElseIf sprachCode.ToLower = Sprache.Spanisch Then
            Return AbbreviatedMonthNames_ES
        Else
            Return AbbreviatedMonthNames_DE
        End If
    End Function

    ''' <summary>
    ''' In Sunday-first order, index 0 is Sunday, which matches the numeric values of .NET's
    ''' DayOfWeek enum. A caller can therefore index with CInt(date.DayOfWeek) only when
    ''' startWithMonday is False.
    ''' </summary>
    Private Shared ReadOnly Property DayNames_DE(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Sonntag", "Montag", "Dienstag", "Mittwoch", "Donnerstag", "Freitag", "Samstag"}
            ' All seven slots are overwritten, so Monday moves from index 1 to 0 and Sunday from 0
            ' to 6. For example, Mittwoch goes from index 3 to 2.
            If startWithMonday Then
                names(0) = "Montag"
                names(1) = "Dienstag"
                names(2) = "Mittwoch"
                names(3) = "Donnerstag"
                names(4) = "Freitag"
                names(5) = "Samstag"
                names(6) = "Sonntag"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives German two-letter weekday forms and uses the same reordering rule as DayNames_DE.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedDayNames_DE(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"So", "Mo", "Di", "Mi", "Do", "Fr", "Sa"}
            If startWithMonday Then
                names(0) = "Mo"
                names(1) = "Di"
                names(2) = "Mi"
                names(3) = "Do"
                names(4) = "Fr"
                names(5) = "Sa"
                names(6) = "So"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives the English counterpart of DayNames_DE and keeps the same index layout in both orders.
    ''' </summary>
    Private Shared ReadOnly Property DayNames_EN(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
            If startWithMonday Then
                names(0) = "Monday"
                names(1) = "Tuesday"
                names(2) = "Wednesday"
                names(3) = "Thursday"
                names(4) = "Friday"
                names(5) = "Saturday"
                names(6) = "Sunday"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives three-letter English forms, with Sunday at index 0 unless startWithMonday moves it to
    ''' 6.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedDayNames_EN(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat"}
            If startWithMonday Then
                names(0) = "Mon"
                names(1) = "Tue"
                names(2) = "Wed"
                names(3) = "Thu"
                names(4) = "Fri"
                names(5) = "Sat"
                names(6) = "Sun"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives French names, capitalised the same way as the other languages.
    ''' </summary>
    Private Shared ReadOnly Property DayNames_FR(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Dimanche", "Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi"}
            If startWithMonday Then
                names(0) = "Lundi"
                names(1) = "Mardi"
                names(2) = "Mercredi"
                names(3) = "Jeudi"
                names(4) = "Vendredi"
                names(5) = "Samedi"
                names(6) = "Dimanche"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives French three-letter forms. In Monday-first order, "Mar" and "Mer" stay at indexes 1
    ''' and 2.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedDayNames_FR(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Dim", "Lun", "Mar", "Mer", "Jeu", "Ven", "Sam"}
            If startWithMonday Then
                names(0) = "Lun"
                names(1) = "Mar"
                names(2) = "Mer"
                names(3) = "Jeu"
                names(4) = "Ven"
                names(5) = "Sam"
                names(6) = "Dim"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives Italian names, with accented characters kept in the string literals.
    ''' </summary>
    Private Shared ReadOnly Property DayNames_IT(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Domenica", "Lunedì", "Martedì", "Mercoledì", "Giovedì", "Venerdì", "Sabato"}
            If startWithMonday Then
                names(0) = "Lunedì"
                names(1) = "Martedì"
                names(2) = "Mercoledì"
                names(3) = "Giovedì"
                names(4) = "Venerdì"
                names(5) = "Sabato"
                names(6) = "Domenica"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives Italian short forms and uses the same reordering rule as the other languages.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedDayNames_IT(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Dom", "Lun", "Mar", "Mer", "Gio", "Ven", "Sab"}
            If startWithMonday Then
                names(0) = "Lun"
                names(1) = "Mar"
                names(2) = "Mer"
                names(3) = "Gio"
                names(4) = "Ven"
                names(5) = "Sab"
                names(6) = "Dom"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives Spanish names, keeping accented characters in the literals.
    ''' </summary>
    Private Shared ReadOnly Property DayNames_ES(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Domingo", "Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado"}
            If startWithMonday Then
                names(0) = "Lunes"
                names(1) = "Martes"
                names(2) = "Miércoles"
                names(3) = "Jueves"
                names(4) = "Viernes"
                names(5) = "Sábado"
                names(6) = "Domingo"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Gives Spanish short forms, keeping accents such as in "Mié" and "Sáb".
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedDayNames_ES(startWithMonday As Boolean) As String()
        Get
            Dim names = New String(6) {"Dom", "Lun", "Mar", "Mié", "Jue", "Vie", "Sáb"}
            If startWithMonday Then
                names(0) = "Lun"
                names(1) = "Mar"
                names(2) = "Mié"
                names(3) = "Jue"
                names(4) = "Vie"
                names(5) = "Sáb"
                names(6) = "Dom"
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' New String(12) makes thirteen slots, numbered 0 to 12, so January is at 0, month m is at
    ''' index m-1, and the last slot is empty. This is the same layout as .NET's
    ''' DateTimeFormatInfo.MonthNames.
    ''' </summary>
    Private Shared ReadOnly Property MonthNames_DE() As String()
        Get
            Return New String(12) {"Januar", "Februar", "März", "April", "Mai", "Juni", "Juli", "August", "September", "Oktober", "November", "Dezember", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives German short month forms in the same thirteen-slot layout with an empty last entry.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedMonthNames_DE() As String()
        Get
            Return New String(12) {"Jan", "Feb", "Mar", "Apr", "Mai", "Jun", "Jul", "Aug", "Sep", "Okt", "Nov", "Dez", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives English month names. Index 11 is December and index 12 is the empty filler.
    ''' </summary>
    Private Shared ReadOnly Property MonthNames_EN() As String()
        Get
            Return New String(12) {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives English three-letter month forms in the thirteen-slot layout.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedMonthNames_EN() As String()
        Get
            Return New String(12) {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives French month names, keeping accents such as in "Février" and "Août".
    ''' </summary>
    Private Shared ReadOnly Property MonthNames_FR() As String()
        Get
            Return New String(12) {"Janvier", "Février", "Mars", "Avril", "Mai", "Juin", "Juillet", "Août", "Septembre", "Octobre", "Novembre", "Décembre", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives French short month forms. Both June and July begin "Jui", so they are written "Jun"
    ''' and "Jul" here.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedMonthNames_FR() As String()
        Get
            Return New String(12) {"Jan", "Fév", "Mar", "Avr", "Mai", "Jun", "Jul", "Aoû", "Sep", "Oct", "Nov", "Déc", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives Italian month names in the thirteen-slot layout.
    ''' </summary>
    Private Shared ReadOnly Property MonthNames_IT() As String()
        Get
            Return New String(12) {"Gennaio", "Febbraio", "Marzo", "Aprile", "Maggio", "Giugno", "Luglio", "Agosto", "Settembre", "Ottobre", "Novembre", "Dicembre", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives Italian short month forms, such as "Mag", "Giu" and "Lug" for May to July.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedMonthNames_IT() As String()
        Get
            Return New String(12) {"Gen", "Feb", "Mar", "Apr", "Mag", "Giu", "Lug", "Ago", "Set", "Ott", "Nov", "Dic", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives Spanish month names in the thirteen-slot layout.
    ''' </summary>
    Private Shared ReadOnly Property MonthNames_ES() As String()
        Get
            Return New String(12) {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre", ""}
        End Get
    End Property

    ''' <summary>
    ''' Gives Spanish short month forms in the same layout as the other languages.
    ''' </summary>
    Private Shared ReadOnly Property AbbreviatedMonthNames_ES() As String()
        Get
            Return New String(12) {"Ene", "Feb", "Mar", "Abr", "May", "Jun", "Jul", "Ago", "Sep", "Oct", "Nov", "Dic", ""}
        End Get
    End Property

    ''' <summary>
    ''' Shortens the label for five module identifiers and hands every other identifier, known or
    ''' not, to ModulName. For example, "FIBU" gives "Finanzen", while "RES" goes on to ModulName
    ''' and gives "Reservationen".
    ''' </summary>
    Public Shared ReadOnly Property ModulNameShort(pModulID As String) As String
        Get
            ' The identifiers are matched with the = operator against fixed strings, and the first
            ' match wins.
            If pModulID = "ANBU" Then
                Return "Anlagen"
            ElseIf pModulID = "PROJ" Then
                Return "Projekte"
            ElseIf pModulID = "QMS" Then
                Return "Qualität, Controlling"
            ElseIf pModulID = "FIBU" Then
                Return "Finanzen"
            ElseIf pModulID = "KEYMGT" Then
                Return "Schlüssel"
            Else
                ' Sending the rest to ModulName means an unknown identifier still gets the
                ' "Einstellungen" label, not Nothing.
                Return ModulName(pModulID)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives the full German name for each known module identifier. "PEKO" and its suffixed
    ''' variants like "PEKO_SH" are separate exact matches, so a prefix alone selects nothing.
    ''' </summary>
    Public Shared ReadOnly Property ModulName(pModulID As String) As String
        Get
            If pModulID = "RAPP" Then
                Return "Zeit, Spesen und Leistungen"
            ElseIf pModulID = "BAKO" Then
                Return "Bauadministration"
            ElseIf pModulID = "PEKO" Then
                Return "Fallführung"
            ElseIf pModulID = "PEKO_SH" Then
                Return "Sozialhilfe"
            ElseIf pModulID = "PEKO_FR" Then
                Return "Friedhofsverwaltung"
            ElseIf pModulID = "PEKO_PF" Then
                Return "Pflegefinanzierung"
            ElseIf pModulID = "KEYMGT" Then
                Return "Schlüsselverwaltung"
            ElseIf pModulID = "ANBU" Then
                Return "Anlagenbewirtschaftung"
            ElseIf pModulID = "RES" Then
                Return "Reservationen"
            ElseIf pModulID = "PROJ" Then
                Return "Projektmanagement"
            ElseIf pModulID = "QMS" Then
                Return "Qualität und Controlling"
            ElseIf pModulID = "FIBU" Then
                Return "Finanzbuchhaltung"
            Else
                ' Any other input ends here, including an empty string and Nothing, which Visual
                ' Basic's string = treats as empty.
                Return "Einstellungen"
            End If

        End Get
    End Property

End Class
End Namespace
