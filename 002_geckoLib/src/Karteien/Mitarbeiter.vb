' Reads and writes employee records, which are rows of the Stamm table with TYP 'M', together with
' their per-year rows (StammJahr), per-month rows (StammMonat) and per-week rows (StammWoche). SQL
' is built as text: literals are escaped with SqlText, or values are bound through
' GetParameterPlaceholder, GetDataColumn and CollectKeyColumns, and the statements run through
' gecko.runtime.DataLayer with the shared provider type pt. Most reads skip rows whose LC is 'J'.
' Delete and Rename first check or rewrite the dependent tables through BearbeiteFolgeTabellen and
' SetFreigaben, and only then touch the Stamm row. TagesSoll combines week, month, year, hour plan
' and Mandant values in a fixed fallback order. The nested Item and Items classes load and save
' single records and lists.
Imports gecko.runtime.DataLayer
Imports gecko.lib.Leistungserfassung

Namespace Karteien
Public Class Mitarbeiter
    ''' <summary>
    ''' Table name passed to the RowIsAdded, DeleteRow and UpdateRow calls of the outer class and of
    ''' Item. The hand-written SQL in this class spells out Stamm directly, so changing this
    ''' constant alone does not move those queries.
    ''' </summary>
    Private Const cTableName As String = "Stamm"
    ''' <summary>
    ''' KORE value that marks an apprentice. LoadMitarbeiter filters on it when ohneLernende is set,
    ''' Item.CollectData turns it into the Lehrling flag, and Item.Save writes it instead of 'J'
    ''' when that flag is True.
    ''' </summary>
    Public Const Lehrling As String = "L"

    ''' <summary>
    ''' Provider type passed to the data-layer calls of this class and its nested classes. It is set
    ''' to SqlServer, which fits the TOP 1 syntax used in HasReferenzItems.
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer


    'Mitarbeiter
    Public Shared Function LoadMitarbeiter(ByVal bereichID As String, mitarbeiterGruppe As String, ByVal OnlyAktive As Boolean, ByVal ohneLernende As Boolean, ByVal connectString As String) As DataTable
        ' Runs the statement built by GetSql and returns the list columns of the matching employee
        ' rows in ID order, exactly as GetData delivers them.
        Dim strSql As String = GetSql(bereichID, mitarbeiterGruppe, OnlyAktive, ohneLernende)
        Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)


        Return dt
    End Function

    ''' <summary>
    ''' Makes a value usable inside a single-quoted SQL literal by doubling each apostrophe, so a'b
    ''' becomes a''b. Nothing yields an empty string, which then matches only empty column values.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds the SELECT for LoadMitarbeiter. bereichID and mitarbeiterGruppe must not be Nothing,
    ''' because their Length is read; an empty string drops that filter. Example: bereichID 'A', an
    ''' empty group, OnlyAktive True and ohneLernende False give ... WHERE TYP='M' AND BEREICH='A'
    ''' AND STATUS&lt;&gt;'1' AND LC&lt;&gt;'J' ORDER BY ID.
    ''' </summary>
    Private Shared Function GetSql(ByVal bereichID As String, mitarbeiterGruppe As String, ByVal OnlyAktive As Boolean, ByVal ohneLernende As Boolean) As String
        Dim strSql As String

        'Select
        strSql = "SELECT ID"
        strSql &= ", BEZ"
        strSql &= ", BEREICH"
        strSql &= ", VCODE"
        strSql &= ", URL"
        strSql &= ", GULTIGVON"
        strSql &= ", GULTIGBIS"
        strSql &= ", PERSNR"
        strSql &= ", MDATUM"

        'From
        strSql &= " FROM Stamm"

        'Where
        strSql &= " WHERE TYP='M'"

        If bereichID.Length <> 0 Then strSql &= " AND BEREICH='" & SqlText(bereichID) & "'"
        If mitarbeiterGruppe.Length <> 0 Then strSql &= " AND KATEGORIE='" & SqlText(mitarbeiterGruppe) & "'"

        ' STATUS '1' is Status.Inaktiv, which Item.Save writes once the exit date is on or before
        ' today.
        If OnlyAktive = True Then strSql &= " AND STATUS<>'1'"
        ' Lehrling is the constant 'L', so this drops rows whose KORE is 'L'. Item.Save writes 'J'
        ' for every employee who is not an apprentice.
        If ohneLernende = True Then strSql &= " AND KORE<>'" & Lehrling & "'"

        ' Rows with LC 'J' are left out of the list whatever the other flags say.
        strSql &= " AND LC<>'J'"

        'Order
        strSql &= " ORDER BY ID"

        Return strSql
    End Function

    ''' <summary>
    ''' Asks RowIsAdded whether a Stamm row with TYP 'M' and this ID exists. The last argument here
    ''' is False, while Rename and Item.IsAdded1 pass True to the same call.
    ''' </summary>
    Public Shared Function IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean

        Dim cols() As String = {"TYP", "ID"}
        Dim values() As String = {"M", strID}
        Return RowIsAdded(cTableName, cols, values, connectString, pt, False)

    End Function

    ''' <summary>
    ''' Finds the employee ID that belongs to a login name. Web logins are compared with URL through
    ''' a bound parameter. Windows logins are matched against GRUPPE2 as literal text, using both
    ''' the name as given and its lower-case form, so 'AbC' is tried as 'AbC' and as 'abc'.
    ''' </summary>
    Public Shared Function MitarbeiterID(ByVal anmeldeName As String, ByVal boolIsWebLogin As Boolean, ByVal connectString As String) As String
        Dim ph As String = GetParameterPlaceholder(connectString, pt)
        Dim whereCols As New List(Of GetDataColumnResult)

        Dim strSql As String = "SELECT ID"
        strSql &= " FROM Stamm"
        strSql &= " WHERE TYP='M'"

        Dim ColName As String = ""

        If boolIsWebLogin = True Then
            ColName = "URL"
            whereCols.Add(GetDataColumn(ColName, anmeldeName, False))
            strSql &= " AND " & ColName & "=" & ph
            ' When the provider's placeholder is the bare '@', the column name is appended to form
            ' a named parameter such as @URL; any other placeholder is used as returned.
            If ph = "@" Then strSql &= ColName
        Else
            ' anmeldeName must not be Nothing on this branch, because ToLower is called on it.
            strSql &= " AND GRUPPE2 IN ('" & SqlText(anmeldeName) & "','" & SqlText(anmeldeName.ToLower) & "')"
        End If
        strSql &= " AND LC<>'J'"

        ' Only the web-login branch adds a where column. For Windows logins the list stays empty
        ' and CollectKeyColumns receives no entries.
        Dim keyColumn As DataColumn() = CollectKeyColumns(whereCols)
        Return GetSingleStringValue(strSql, keyColumn, connectString, pt, "", Nothing)
    End Function

    ''' <summary>
    ''' Looks up an employee ID by personnel number. isPersonalNrLohn switches the searched column
    ''' from PERSNR to KONTO, the same two columns that PersonalNrPZ and PersonalNrLohn read back.
    ''' </summary>
    Public Shared Function MitarbeiterIdByPersonalNr(ByVal personalNr As String, ByVal isPersonalNrLohn As Boolean, ByVal connectString As String) As String
        Dim ph As String = GetParameterPlaceholder(connectString, pt)
        Dim whereCols As New List(Of GetDataColumnResult)

        Dim strSql As String = "SELECT ID"
        strSql &= " FROM Stamm"
        strSql &= " WHERE TYP='M'"

        Dim ColName As String = "PERSNR"
        If isPersonalNrLohn = True Then ColName = "KONTO"

        whereCols.Add(GetDataColumn(ColName, personalNr, False))
        strSql &= " AND " & ColName & "=" & ph
        If ph = "@" Then strSql &= ColName

        strSql &= " AND LC<>'J'"

        Dim keyColumn As DataColumn() = CollectKeyColumns(whereCols)
        Dim foundID As String = GetSingleStringValue(strSql, keyColumn, connectString, pt, "", Nothing)

        Return foundID
    End Function

    ''' <summary>
    ''' Each of the single-column getters below calls GetValue with a fixed column name. It returns
    ''' that column from the row with TYP 'M', the given ID and an LC other than 'J'.
    ''' </summary>
    Public Shared Function Bezeichnung(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("BEZ", strID, connectString)
    End Function

    Public Shared Function PersonalNrPZ(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("PERSNR", strID, connectString)
    End Function

    Public Shared Function PersonalNrLohn(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("KONTO", strID, connectString)
    End Function

    ''' <summary>
    ''' LoginID and LoginID_Web read the same columns that MitarbeiterID searches: GRUPPE2 for
    ''' Windows logins and URL for web logins.
    ''' </summary>
    Public Shared Function LoginID(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("GRUPPE2", strID, connectString)
    End Function

    Public Shared Function LoginID_Web(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("URL", strID, connectString)
    End Function

    Public Shared Function OrganisationsEinheit(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("BEREICH", strID, connectString)
    End Function

    Public Shared Function StammKoSt(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("GRUPPE3", strID, connectString)
    End Function

    ''' <summary>
    ''' AngestelltSeit and AustrittPer return GULTIGVON and GULTIGBIS as stored text. Item.Save
    ''' stores '-' for an empty date, so callers can receive '-' instead of a date.
    ''' </summary>
    Public Shared Function AngestelltSeit(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("GULTIGVON", strID, connectString)
    End Function

    Public Shared Function AustrittPer(ByVal strID As String, ByVal connectString As String) As String
        Return GetValue("GULTIGBIS", strID, connectString)
    End Function

    ''' <summary>
    ''' Shared lookup behind the getters above. columnBEZ is concatenated into the SELECT list
    ''' without escaping, so it must be a column name. The ID is bound as a parameter with the same
    ''' placeholder scheme MitarbeiterID uses.
    ''' </summary>
    Private Shared Function GetValue(ByVal columnBEZ As String, ByVal id As String, ByVal connectString As String) As String
        Dim ph As String = GetParameterPlaceholder(connectString, pt)
        Dim whereCols As New List(Of GetDataColumnResult)

        Dim strSql As String = "SELECT " & columnBEZ
        strSql &= " FROM Stamm"
        strSql &= " WHERE TYP='M'"

        Dim ColName As String = "ID"
        whereCols.Add(GetDataColumn(ColName, id, False))
        strSql &= " AND " & ColName & "=" & ph
        If ph = "@" Then strSql &= ColName
        strSql &= " AND LC<>'J'"

        Dim keyColumn As DataColumn() = CollectKeyColumns(whereCols)
        Dim value As String = GetSingleStringValue(strSql, keyColumn, connectString, pt, "", Nothing)
        Return value
    End Function

    ''' <summary>
    ''' Returns the employment percentage for a year and prefers month data. When a month is given,
    ''' all matching StammMonat rows are averaged. When no month is given, or no month row exists,
    ''' the StammJahr value is used. -1 means neither source had a usable value.
    ''' </summary>
    Public Shared Function Pensum(ByVal mitarbeiterID As String, jahr As String, monat As String, ByVal connectString As String) As Single
        Dim pensumResult As Single = -1
        If monat.Length <> 0 Then
            Dim sql As String = "SELECT PENSUM FROM StammMonat"
            sql &= " Where TYP='M'"
            sql &= " And ID='" & SqlText(mitarbeiterID) & "'"
            sql &= " And JAHR='" & SqlText(jahr) & "'"
            sql &= " And LC<>'J'"

            ' The month is padded to two digits before matching, so '3' and '03' both look up
            ' MONAT '03'.
            If monat.Length <> 0 Then sql &= " And MONAT='" & SqlText(monat.PadLeft(2, "0"c)) & "'"
            Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing AndAlso dt.Rows.Count <> 0 Then
                Dim summe As Single = 0
                ' Example: rows with PENSUM 80 and 100 give 180 / 2 = 90. A row whose PENSUM is
                ' not a valid Single adds nothing but still counts in the divisor, so 80 and an
                ' empty value give 40.
                For Each dr As DataRow In dt.Rows
                    If gecko.runtime.Validation.IsSingle(dr("PENSUM")) Then summe += Convert.ToSingle(dr("PENSUM"))
                Next
                pensumResult = summe / dt.Rows.Count
            End If
        End If

        ' The year fallback runs whenever the month step left the -1 sentinel in place, including
        ' when monat was empty.
        If pensumResult = -1 Then
            Dim sql As String = "SELECT PENSUM FROM StammJahr"
            sql &= " Where TYP='M'"
            sql &= " And ID='" & SqlText(mitarbeiterID) & "'"
            sql &= " And JAHR='" & SqlText(jahr) & "'"
            sql &= " And LC<>'J'"
            Dim value As String = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
            ' A missing year row, or an empty or non-numeric PENSUM in it, leaves -1 as the
            ' result.
            If value.Length <> 0 Then
                If gecko.runtime.Validation.IsSingle(value) Then
                    pensumResult = Convert.ToSingle(value)
                End If
            End If
        End If

        Return pensumResult
    End Function

    ''' <summary>
    ''' Returns LOHN from the year row as a Single. It returns 0 when the row is missing or the
    ''' value does not validate as a Single, so a stored 0 and a missing row look the same to the
    ''' caller.
    ''' </summary>
    Public Shared Function Jahreslohn(ByVal mitarbeiterID As String, jahr As String, ByVal connectString As String) As Single
        Dim sql As String = "Select LOHN From StammJahr"
        sql &= " Where TYP='M'"
        sql &= " And ID='" & SqlText(mitarbeiterID) & "'"
        sql &= " And JAHR='" & SqlText(jahr) & "'"
        sql &= " And LC<>'J'"
        Dim value As String = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
        If gecko.runtime.Validation.IsSingle(value) Then
            Return Convert.ToSingle(value)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns STDPLAN from the year row as text. TagesSoll uses this column to choose an hour plan
    ''' in SollStd, and Jahresdaten.Item.Save stores '-' when it is empty.
    ''' </summary>
    Public Shared Function Stundenplan(ByVal mitarbeiterID As String, jahr As String, ByVal connectString As String) As String
        Dim sql As String = "Select STDPLAN From StammJahr"
        sql &= " Where TYP='M'"
        sql &= " And ID='" & SqlText(mitarbeiterID) & "'"
        sql &= " And JAHR='" & SqlText(jahr) & "'"
        sql &= " And LC<>'J'"
        Dim value As String = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)

        Return value
    End Function

    ''' <summary>
    ''' Computes the target hours for one employee on one date. It tries sources in order until one
    ''' gives a non-zero value: week data, month STDSOLL, year STDSOLL, the weekday column of the
    ''' year's hour plan in SollStd, and finally Mandant.NormalArbeitszeit. Only the last two are
    ''' scaled by the percentage; the first three are returned as stored.
    ''' </summary>
    Public Shared Function TagesSoll(ByVal pMitarbeiterID As String, ByVal pDatum As String, ByVal connectString As String) As Single
        Dim datum As String = pDatum
        Dim buchungsjahr As String = ""
        Dim monat As String = ""

        ' An invalid date leaves year and month empty, which skips the month, year and plan
        ' lookups. Wochendaten.Tagessoll also returns 0 for such a date, so the result is the
        ' Mandant value at 100 percent.
        If gecko.runtime.Validation.IsDate(datum) Then
            buchungsjahr = Convert.ToDateTime(datum).Year.ToString
            monat = Convert.ToDateTime(datum).Month.ToString.PadLeft(2, "0"c)
        End If

        Dim normalArbeitszeit As Single = 0
        ' The default of 100 leaves a fallback value unscaled when neither the month row nor the
        ' year row supplies PENSUM.
        Dim pensumProzent As Single = 100

        'gemäss Stunden(pläne) der Woche (bei Monats- und Jahres-Überstunden)
        normalArbeitszeit = Mitarbeiter.Wochendaten.Tagessoll(pMitarbeiterID, datum, connectString)

        ' Both values come from the same parsed date, so they are either both set or both empty.
        If Not buchungsjahr.Length = 0 And Not monat.Length = 0 Then
            Dim sql As String = "Select STDSOLL, PENSUM From StammMonat"
            sql &= " Where ID='" & SqlText(pMitarbeiterID) & "'"
            sql &= " And TYP='M'"
            sql &= " And JAHR='" & buchungsjahr & "'"
            sql &= " And MONAT='" & monat & "'"
            sql &= " And LC<>'J'"
            Dim dr As DataRow = gecko.runtime.DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)
            If dr IsNot Nothing Then
                ' PENSUM is taken from the month row even when week data has already set the
                ' hours. It only matters if a later fallback scales by it.
                If gecko.runtime.Validation.IsSingle(dr("PENSUM")) Then pensumProzent = Convert.ToSingle(dr("PENSUM"))

                'monatliche Überstunden (wenn keine Wochen(-Pläne) / Ausnahme
                If normalArbeitszeit = 0 AndAlso gecko.runtime.Validation.IsSingle(dr("STDSOLL")) Then normalArbeitszeit = Convert.ToSingle(dr("STDSOLL"))
            End If
        End If

        Dim stundenplanID As String = ""
        ' Reached only when week and month data gave nothing. If a year row exists with a valid
        ' PENSUM, it replaces any percentage taken from the month row, because PENSUM is assigned
        ' again below.
        If normalArbeitszeit = 0 And Not buchungsjahr.Length = 0 Then
            Dim sql As String = "Select STDSOLL, PENSUM, STDPLAN From StammJahr"
            sql &= " Where ID='" & SqlText(pMitarbeiterID) & "'"
            sql &= " And TYP='M'"
            sql &= " And JAHR='" & buchungsjahr & "'"
            sql &= " And LC<>'J'"
            Dim dr As DataRow = gecko.runtime.DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)
            If dr IsNot Nothing Then
                'anhand Stundenplan
                stundenplanID = gecko.runtime.Format.ToString(dr("STDPLAN"))

                'jährliche Überstunden
                If gecko.runtime.Validation.IsSingle(dr("STDSOLL")) Then normalArbeitszeit = Convert.ToSingle(dr("STDSOLL"))
                'jährliches Pensum
                If gecko.runtime.Validation.IsSingle(dr("PENSUM")) Then pensumProzent = Convert.ToSingle(dr("PENSUM"))
            End If
        End If

        ' The hour plan is used only when the year row exists, has no usable STDSOLL and names a
        ' plan. stundenplanID is set only after a valid date, so the CDate calls below always see
        ' a valid date. The plan row is matched by plan ID and the same year; a stored plan '-' is
        ' looked up as ID '-'.
        If normalArbeitszeit = 0 And Not stundenplanID.Length = 0 Then
            Dim sql As String = "Select TAG1, TAG2, TAG3, TAG4, TAG5 From SollStd"
            sql &= " Where ID='" & SqlText(stundenplanID) & "'"
            sql &= " And JAHR='" & buchungsjahr & "'"
            sql &= " And LC<>'J'"
            Dim dr As DataRow = gecko.runtime.DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)
            If dr IsNot Nothing Then
                Dim Tag As String = ""
                ' Only Monday to Friday map to TAG1 to TAG5. For Saturday and Sunday Tag stays
                ' empty, the plan is ignored and the Mandant fallback below applies.
                If CDate(datum).DayOfWeek = DayOfWeek.Monday Then
                    Tag = "TAG1"
                ElseIf CDate(datum).DayOfWeek = DayOfWeek.Tuesday Then
                    Tag = "TAG2"
                ElseIf CDate(datum).DayOfWeek = DayOfWeek.Wednesday Then
                    Tag = "TAG3"
                ElseIf CDate(datum).DayOfWeek = DayOfWeek.Thursday Then
                    Tag = "TAG4"
                ElseIf CDate(datum).DayOfWeek = DayOfWeek.Friday Then
                    Tag = "TAG5"
                End If

                If Tag.Length <> 0 AndAlso gecko.runtime.Validation.IsSingle(dr(Tag)) Then
                    normalArbeitszeit = Convert.ToSingle(dr(Tag))
                    ' Example: TAG3 holds 8.4 and the percentage is 50, so a Wednesday yields 8.4
                    ' / 100 * 50 = 4.2.
                    normalArbeitszeit = (normalArbeitszeit / 100) * pensumProzent
                End If

            End If
        End If

        ' Last resort: the Mandant standard hours, scaled the same way, so 8.4 at 80 percent gives
        ' 6.72. If that value is also 0, the method returns 0.
        If normalArbeitszeit = 0 Then
            normalArbeitszeit = Mandant.NormalArbeitszeit(connectString)
            normalArbeitszeit = (normalArbeitszeit / 100) * pensumProzent
        End If

        Return normalArbeitszeit
    End Function

    ''' <summary>
    ''' Treats an employee as inactive only when GULTIGBIS holds a date whose year is more than
    ''' three years before the current year. In year Y an exit year of Y-4 returns True and Y-3
    ''' returns False. STATUS is not read, the stored '-' returns False, and this query has no LC
    ''' filter.
    ''' </summary>
    Public Shared Function IstInaktiv(ByVal id As String, ByVal connectString As String) As Boolean
        Dim ph As String = GetParameterPlaceholder(connectString, pt)
        Dim whereCols As New List(Of GetDataColumnResult)

        Dim strSql As String = "SELECT GULTIGBIS"
        strSql &= " FROM Stamm"
        strSql &= " WHERE TYP='M'"

        Dim ColName As String = "ID"
        whereCols.Add(GetDataColumn(ColName, id, False))
        strSql &= " AND " & ColName & "=" & ph
        If ph = "@" Then strSql &= ColName

        Dim keyColumn As DataColumn() = CollectKeyColumns(whereCols)
        Dim value As String = GetSingleStringValue(strSql, keyColumn, connectString, pt, "", Nothing)
        If gecko.runtime.Validation.IsDate(value) Then
            Dim dt As Date = value
            If dt.Year < Today.Year - 3 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Deletes an employee in a fixed order. It refuses if the ID is empty or still referenced in
    ''' Stunden, Faktura or Buchung, then removes the dependent rows, then the Stamm row. result(0)
    ''' holds a user message and result(1) any database detail; two empty strings mean success.
    ''' </summary>
    Public Shared Function Delete(ByVal mitarbeiterID As String, ByVal connectString As String) As String()
        Dim result() As String = {"", ""}

        If mitarbeiterID.Length = 0 Then
            result(0) = "ID Mitarbeiter nicht definiert."
            Return result
        End If

        ' References are checked before anything is removed, so a refused delete leaves every
        ' table as it was.
        If HasReferenzItems(mitarbeiterID, connectString) Then
            result(0) = "Bei Mitarbeiter " & mitarbeiterID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
            Return result
        End If

        ' With deleteRecords True this deletes from the five base tables, StammJahr, StammMonat
        ' and StammWoche, and removes the StdZugriff rows keyed by this ID. Statements that
        ' already ran before a failure are not undone here, and the Stamm row is then kept.
        Dim msg As String = BearbeiteFolgeTabellen(mitarbeiterID, String.Empty, True, connectString)
        If msg.Length <> 0 Then
            If msg.Length <> 0 Then
                result(0) = "Datenbank konnte nicht aktualisiert werden."
                result(1) = msg
            End If
            Return result
        End If

        Dim cols() As String = {"ID", "TYP"}
        Dim condition() As String = {mitarbeiterID, "M"}
        ' The Stamm row, keyed by ID and TYP 'M', is removed only after the dependent tables have
        ' been processed without error.
        Dim dbResult As DbOperationResult = DeleteRow(cTableName, cols, condition, connectString, pt)
        If dbResult.ErrorMessage.Length <> 0 Then
            result(0) = "Mitarbeiter konnte in der Datenbank nicht gelöscht werden."
            result(1) = dbResult.ErrorMessage
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes one year of an employee's rows from StammJahr, StammMonat and StammWoche, each keyed
    ''' by ID, TYP 'M' and JAHR. The month and week tables are touched only if they exist. Unlike
    ''' Jahresdaten.Delete, this deletes the year row first. It returns '' on success, or the first
    ''' error, and then stops.
    ''' </summary>
    Public Shared Function DeleteJahresdaten(ByVal mitarbeiterID As String, ByVal buchJahr As String, ByVal connectString As String) As String
        If mitarbeiterID.Length = 0 Then Return "ID Mitarbeiter nicht definiert"
        If buchJahr.Length = 0 Then Return "JAHR nicht definiert"

        Dim cols() As String = {"ID", "TYP", "JAHR"}
        Dim condition() As String = {mitarbeiterID, "M", buchJahr}

        Dim dbResult As DbOperationResult = DeleteRow("StammJahr", cols, condition, connectString, pt)
        If dbResult.ErrorMessage.Length <> 0 Then
            Return dbResult.ErrorMessage
        End If

        'Monatswerte 
        If DbTableExists("StammMonat", connectString, pt, "LC") = True Then
            dbResult = DeleteRow("StammMonat", cols, condition, connectString, pt)
            If dbResult.ErrorMessage.Length <> 0 Then
                Return dbResult.ErrorMessage
            End If
        End If

        'Wochenwerte 
        If DbTableExists("StammWoche", connectString, pt, "LC") = True Then
            dbResult = DeleteRow("StammWoche", cols, condition, connectString, pt)
            If dbResult.ErrorMessage.Length <> 0 Then
                Return dbResult.ErrorMessage
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns True as soon as one of Stunden, Faktura or Buchung has a row whose RESSOURCE equals
    ''' the ID and whose LC is not 'J'. Tables that do not exist are skipped, so a database without
    ''' any of them never blocks a delete.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal strID As String, ByVal connectString As String) As Boolean
        Dim tables() As String = {"Stunden", "Faktura", "Buchung"}

        For i As Integer = 0 To tables.Length - 1
            If gecko.runtime.DataLayer.DbTableExists(tables(i), connectString, pt, "LC") = True Then
                ' TOP 1 limits the probe to a single row. Any non-empty LC text that comes back
                ' counts as a reference.
                Dim strSql As String = "SELECT TOP 1 LC FROM " & tables(i)
                strSql &= " WHERE RESSOURCE='" & SqlText(strID) & "'"
                strSql &= " And LC<>'J'"
                Dim result As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                If result.Length <> 0 Then Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Checks whether the Windows login or the web login is already used by another employee. It
    ''' returns a message naming that login and the employee who holds it, or '' when the login is
    ''' free or both logins are empty. The comparison lower-cases both sides in code, so 'AbC'
    ''' collides with a stored 'abc'.
    ''' </summary>
    Public Shared Function LoginIsExisting(ByVal mitarbeiterID As String, loginWindows As String, loginWeb As String, ByVal connectString As String) As String
        Dim sresult As String = ""
        If loginWindows.Length = 0 And loginWeb.Length = 0 Then Return sresult

        Dim sql As String = "SELECT ID,GRUPPE2,URL"
        sql &= " FROM Stamm"
        sql &= " WHERE TYP='M'"
        ' Leaving out the employee's own ID lets a record be saved again with its unchanged
        ' logins. There is no LC filter, so rows with LC 'J' still count as holding a login.
        sql &= " AND ID<>'" & SqlText(mitarbeiterID) & "'"

        Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                Dim MitarbeiterID_Vergeben As String = gecko.runtime.Format.ToString(dr("ID"))
                Dim LoginID_Vergeben As String = gecko.runtime.Format.ToString(dr("GRUPPE2"))
                Dim LoginID_Web_Vergeben As String = gecko.runtime.Format.ToString(dr("URL"))

                ' Within each row the Windows login is tested before the web login. The first
                ' match ends the scan, so only one conflict is reported even when both logins
                ' collide.
                If Not loginWindows.Length = 0 And Not LoginID_Vergeben.Length = 0 Then
                    If loginWindows.ToLower = LoginID_Vergeben.ToLower Then
                        sresult = "Login " & LoginID_Vergeben & " für " & MitarbeiterID_Vergeben & " bereits vergeben."

                        Exit For
                    End If
                End If

                If Not loginWeb.Length = 0 And Not LoginID_Web_Vergeben.Length = 0 Then
                    If loginWeb.ToLower = LoginID_Web_Vergeben.ToLower Then
                        sresult = "Login " & LoginID_Web_Vergeben & " für " & MitarbeiterID_Vergeben & " bereits vergeben."

                        Exit For
                    End If
                End If
            Next
        End If

        Return sresult
    End Function

    ''' <summary>
    ''' Changes an employee ID. It checks that both IDs are set and that no Stamm row with the new
    ''' ID exists, then rewrites the dependent tables first and the Stamm row last. result(0) and
    ''' result(1) follow the same message and detail convention as Delete.
    ''' </summary>
    Public Shared Function Rename(ByVal newValueMitarbeiterID As String, ByVal oldValueMitarbeiterID As String, ByVal connectString As String) As String()
        Dim result() As String = {"", ""}

        If oldValueMitarbeiterID.Length = 0 Then
            result(0) = "ID Mitarbeiter nicht definiert."
            Return result
        End If

        If newValueMitarbeiterID.Length = 0 Then
            result(0) = "Neue ID Mitarbeiter nicht definiert."
            Return result
        End If

        ' A rename onto an existing ID is refused here, before any table is changed.
        Dim cols() As String = {"ID", "TYP"}
        Dim values() As String = {newValueMitarbeiterID, "M"}

        'Validation: Dublette?
        If RowIsAdded(cTableName, cols, values, connectString, pt, True) = True Then
            Dim msg As String = "Datensatz " & newValueMitarbeiterID & " besteht bereits."
            msg &= " Satz kann nicht auf einen bereits bestehenden Datensatz umgeteilt werden."
            result(0) = msg
            Return result
        End If

        ' If this step fails part-way, the tables processed so far already carry the new ID while
        ' Stamm still has the old one.
        Dim msgBE As String = BearbeiteFolgeTabellen(oldValueMitarbeiterID, newValueMitarbeiterID, False, connectString)
        If msgBE.Length <> 0 Then
            result(0) = "Rename: Datenbank konnte nicht aktualisiert werden."
            result(1) = msgBE
            Return result
        End If

        ' The UPDATE is limited to TYP 'M', so Stamm rows of other types with the same ID keep it.
        Dim strSql As String = "UPDATE Stamm"
        strSql &= " SET ID='" & SqlText(newValueMitarbeiterID) & "'"
        strSql &= " WHERE ID='" & SqlText(oldValueMitarbeiterID) & "'"
        strSql &= " AND TYP='M'"

        Dim dbResult As DbOperationResult = ExecuteSqlCommand(strSql, connectString, pt)
        If dbResult.ErrorMessage.Length <> 0 Then
            result(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
            result(1) = dbResult.ErrorMessage
        End If

        Return result
    End Function

    ''' <summary>
    ''' Applies a delete or an ID rename to every table that holds the employee. deleteRecords True
    ''' deletes by RESSOURCE in the five base tables; False updates RESSOURCE in fourteen tables.
    ''' Then StammJahr, StammMonat and StammWoche are deleted or re-keyed by ID and TYP 'M', and
    ''' SetFreigaben handles the ID column of StdZugriff. Returns '' or the first error, stopping
    ''' there.
    ''' </summary>
    Private Shared Function BearbeiteFolgeTabellen(ByVal mitarbeiterID As String, ByVal newValue As String, ByVal deleteRecords As Boolean, ByVal connectString As String) As String
        '   MANDANT löschen

        Dim tables() As String = {"StdSatz", "Sollzeit",
                                    "StdZugriff",
                                    "ProjSatz", "ProjRessource"}

        If deleteRecords = False Then
            ' ReDim Preserve grows the array from 5 to 14 entries and keeps the first five.
            ' Indices 5 to 13 are filled below, so a rename also reaches those nine tables.
            ReDim Preserve tables(13)
            'DIREKT
            tables(5) = "Stunden"
            tables(6) = "Faktura"
            tables(7) = "Buchung"
            'SECHSTUNDEN
            tables(8) = "StdMonatsWerte"
            tables(9) = "StdJahresWerte"
            tables(10) = "ZeitKarte"
            'PRAESENZ
            tables(11) = "PzStempel"
            tables(12) = "PzTgWerte"
            tables(13) = "PzMtWerte"
        End If

        Dim strSql As String
        Dim dbResult As DbOperationResult

        For i As Integer = 0 To tables.Length - 1
            ' Blank names and tables that do not exist in this database are skipped without error.
            ' The empty branches only serve to fall through to the next table.
            If tables(i).Trim.Length = 0 Then
            ElseIf Not gecko.runtime.DataLayer.DbTableExists(tables(i), connectString, pt, "LC") Then
            Else

                If deleteRecords = True Then
                    strSql = "DELETE FROM " & tables(i).ToString
                    strSql &= " Where RESSOURCE='" & SqlText(mitarbeiterID) & "'"
                Else
                    strSql = "UPDATE " & tables(i).ToString
                    strSql &= " Set RESSOURCE='" & SqlText(newValue) & "'"
                    strSql &= " Where RESSOURCE='" & SqlText(mitarbeiterID) & "'"
                End If

                dbResult = ExecuteSqlCommand(strSql, connectString, pt)
                If dbResult.ErrorMessage.Length <> 0 Then
                    Return dbResult.ErrorMessage
                End If
            End If

        Next

        'JAHRES Daten
        If deleteRecords = True Then
            ' Unlike the tables in the loop and the month and week tables below, StammJahr is
            ' processed without an existence check.
            strSql = "DELETE FROM StammJahr"
            strSql &= " Where ID='" & SqlText(mitarbeiterID) & "'"
            strSql &= " And TYP='M'"
        Else
            strSql = "UPDATE StammJahr"
            strSql &= " Set ID='" & SqlText(newValue) & "'"
            strSql &= " Where ID='" & SqlText(mitarbeiterID) & "'"
            strSql &= " And TYP='M'"
        End If

        dbResult = ExecuteSqlCommand(strSql, connectString, pt)
        If dbResult.ErrorMessage.Length <> 0 Then
            Return dbResult.ErrorMessage
        End If

        'Monatswerte 
        If DbTableExists("StammMonat", connectString, pt, "LC") = True Then
            If deleteRecords = True Then
                strSql = "DELETE FROM StammMonat"
                strSql &= " Where ID='" & SqlText(mitarbeiterID) & "'"
                strSql &= " And TYP='M'"
            Else
                strSql = "UPDATE StammMonat"
                strSql &= " Set ID='" & SqlText(newValue) & "'"
                strSql &= " Where ID='" & SqlText(mitarbeiterID) & "'"
                strSql &= " And TYP='M'"
            End If

            dbResult = ExecuteSqlCommand(strSql, connectString, pt)
            If dbResult.ErrorMessage.Length <> 0 Then
                Return dbResult.ErrorMessage
            End If
        End If

        'Wochenwerte 
        If DbTableExists("StammWoche", connectString, pt, "LC") = True Then
            If deleteRecords = True Then
                strSql = "DELETE FROM StammWoche"
                strSql &= " Where ID='" & SqlText(mitarbeiterID) & "'"
                strSql &= " And TYP='M'"
            Else
                strSql = "UPDATE StammWoche"
                strSql &= " Set ID='" & SqlText(newValue) & "'"
                strSql &= " Where ID='" & SqlText(mitarbeiterID) & "'"
                strSql &= " And TYP='M'"
            End If

            dbResult = ExecuteSqlCommand(strSql, connectString, pt)
            If dbResult.ErrorMessage.Length <> 0 Then
                Return dbResult.ErrorMessage
            End If
        End If

        'Freigaben
        If deleteRecords = True Then newValue = String.Empty
        ' On delete newValue has just been cleared, so SetFreigaben deletes the StdZugriff rows
        ' whose ID is this employee; on rename it rewrites that ID. The RESSOURCE column of
        ' StdZugriff was already handled in the loop above, so both of its columns follow the
        ' employee.
        Dim msg As String = SetFreigaben(mitarbeiterID, newValue, False, connectString)
        If msg.Length <> 0 Then Return msg

        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies the StammJahr rows of one year into another for every employee whose Stamm.STATUS is
    ''' '0' (Status.Aktiv). The target year is cleared first, then each source row is saved under
    ''' the new year. The first failed save ends the copy, and the rows already saved are kept.
    ''' </summary>
    Public Shared Function JahresdatenVortragen(ByVal strJahrFROM As String, ByVal strJahrTO As String, benutzerID As String, ByVal connectString As String) As String
        ' A year is accepted only if "01.01." followed by it passes gecko.runtime.Validation.IsDate.
        If Not gecko.runtime.Validation.IsDate("01.01." & strJahrFROM) Then Return "Von Jahr: Keine Jahreszahl"
        If Not gecko.runtime.Validation.IsDate("01.01." & strJahrTO) Then Return "Nach Jahr: Keine Jahreszahl"

        'Löschen
        Dim strSql As String = "DELETE FROM StammJahr"
        strSql &= " WHERE Jahr='" & SqlText(strJahrTO) & "'"
        strSql &= " And TYP='M'"
        ' This removes every TYP 'M' row of the target year, including rows of employees whose
        ' STATUS is not '0'. Those rows are not written again by the loop below.
        Dim dbResult As DbOperationResult = ExecuteSqlCommand(strSql, connectString, pt)
        If dbResult.ErrorMessage.Length <> 0 Then Return dbResult.ErrorMessage

        'Vorleseanweisung

        Dim filterExpression As String = "StammJahr.JAHR='" & SqlText(strJahrFROM) & "'"
        ' The filter names both tables because Jahresdaten.Items.Read joins StammJahr with Stamm
        ' and appends this text to the join condition.
        filterExpression &= " And Stamm.STATUS='0'"
        Dim itemsListe As New Karteien.Mitarbeiter.Jahresdaten.Items
        itemsListe.Read(filterExpression, "", connectString)
        For Each itemVorjahr As Karteien.Mitarbeiter.Jahresdaten.Item In itemsListe.List
            Dim itemNew As New Karteien.Mitarbeiter.Jahresdaten.Item

            ' This assignment makes itemNew refer to the same object as itemVorjahr. The Item
            ' created on the line before is dropped, and the list entry itself gets the new year
            ' before Save writes it under ID, TYP and the new JAHR.
            itemNew = itemVorjahr
            itemNew.Buchungsjahr = strJahrTO
            Dim msg As String = itemNew.Save(benutzerID, connectString)
            If msg.Length <> 0 Then
                Return msg
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Sets up an employee for a login in one pass. It makes sure the Stunden table exists, grants
    ''' the user's role the function 'rRapport' with AllowAdd, makes sure the default Bereich and
    ''' Leistungsart exist, and creates the Stamm employee if none has that ID. Returns '' on
    ''' success or the first error; steps already done are not undone.
    ''' </summary>
    Public Shared Function CreateAutoMitarbeiter(ByVal pModulID As String, ByVal pUserLogin As String, ByVal connectStringDB As String,
                                                 Optional ByVal pCreateForWeb As Boolean = False, Optional ByVal connectStringUserDB As String = "",
                                                 Optional pUserEmail As String = "") As String

        Dim errMsg As String = ""

        'DbTable Stunden vorhanden?  
        If DbTableExists("Stunden", connectStringDB, pt, "LC") = False Then
            ' DbTableCreate is called only when DbTableExists reports the table missing. A
            ' non-empty message stops the method before any access right is written.
            errMsg = Data.Db.DbTableCreate("Stunden", connectStringDB, Nothing)
            If errMsg.Length <> 0 Then
                Return errMsg
            End If
        End If

        'UserID -->Rolle--> Zugriff
        Dim UserId As String = ""
        ' When an e-mail is given it is used instead of the login to find the user. The user store
        ' is read through connectStringUserDB if that is set, otherwise through the main database.
        Dim findValue As String = pUserEmail
        If findValue.Length = 0 Then findValue = pUserLogin
        If connectStringUserDB.Length = 0 Then
            UserId = gecko.runtime.UsersModel.Users.UserId(findValue, connectStringDB, pt)
        Else
            UserId = gecko.runtime.UsersModel.Users.UserId(findValue, connectStringUserDB, pt)

        End If
        If UserId.Length = 0 Then Return "UserID für '" & pUserLogin & "' konnte nicht ermittelt werden."

        ' UserId is stored as the Rolle of the access entry. This Save runs on every call, not
        ' only when the employee is new.
        Dim zugriffItem As New gecko.lib.Sicherheit.Zugriff.Item
        zugriffItem.Rolle = UserId
        zugriffItem.Funktion = "rRapport"
        zugriffItem.AllowAdd = True

        errMsg = zugriffItem.Save(pUserLogin, connectStringDB)

        If errMsg.Length <> 0 Then Return errMsg

        ' Fixed default IDs. The Bereich is created under module 'RAPP' only if it is missing, so
        ' repeated calls reuse it.
        Dim BereichID As String = "X-STUNDENLEISTUNGEN"
        Dim LeistungsartID As String = "999.xx"

        'DEFAULT BEREICH und LEISTUNGSART die erste Ebene
        If Karteien.Bereich.IsExisting(BereichID, "RAPP", connectStringDB) = False Then
            Dim bereichItem As New Karteien.Bereich.Item
            bereichItem.ModulID = "RAPP"
            bereichItem.ID = BereichID
            bereichItem.Bezeichnung = BereichID
            errMsg = bereichItem.Save(pUserLogin, connectStringDB)
            If errMsg.Length <> 0 Then Return errMsg
        End If

        'Leistungsart
        If Not Karteien.Leistungsart.IsExisting(LeistungsartID, BereichID, connectStringDB) Then
            ' The Leistungsart is looked up within the default Bereich. Everything in this block,
            ' including the Bereich update below, runs only on the call that first creates it.
            Dim leistungsartItem As New Karteien.Leistungsart.Item(BereichID)
            leistungsartItem.ID = LeistungsartID
            leistungsartItem.BereichID = BereichID
            leistungsartItem.Bezeichnung = "Stundenleistung"
            leistungsartItem.KorePflichtig = "N"
            leistungsartItem.VerrechnungsCode = "V"
            errMsg = leistungsartItem.Save(pUserLogin, connectStringDB)
            If errMsg.Length <> 0 Then Return errMsg

            'BUCHART: NUR beim ersten
            If pModulID.Length <> 0 Then
                ' Sets KONTO3 of the given module's Bereich rows to the new Leistungsart, but only
                ' where KONTO3 is still '-' or '--', so values already chosen are kept.
                Dim strSql As String = "Update Bereich"
                strSql &= " SET KONTO3='" & LeistungsartID & "'"
                strSql &= " WHERE MODUL='" & SqlText(pModulID) & "'"
                strSql &= " AND KONTO3 In ('-','--')"
                Dim dbResult As DbOperationResult = ExecuteSqlCommand(strSql, connectStringDB, pt)
                ' This error is returned at once, before any employee is saved.
                errMsg = dbResult.ErrorMessage
                If errMsg.Length <> 0 Then Return errMsg
            End If
        End If

        ' The ID is the login cut to its first 20 characters, so a 25-character login keeps
        ' characters 1 to 20, while Bezeichnung below still gets the full login. Two logins that
        ' share those 20 characters map to the same ID, and the second call finds that employee
        ' already present.
        Dim idMitarbeiter As String = pUserLogin
        If idMitarbeiter.Length > 20 Then
            idMitarbeiter = pUserLogin.Substring(0, 20)
        End If

        If Not IsExisting(idMitarbeiter, connectStringDB) Then
            Dim itemMitarbeiter As New Mitarbeiter.Item
            itemMitarbeiter.Bereich = BereichID
            itemMitarbeiter.ID = idMitarbeiter
            itemMitarbeiter.Bezeichnung = pUserLogin
            ' pCreateForWeb decides whether the login is stored as the web login (URL) or as the
            ' Windows login (GRUPPE2), the two columns MitarbeiterID searches.
            If pCreateForWeb = True Then
                itemMitarbeiter.UserLoginExtern = pUserLogin
            Else
                itemMitarbeiter.UserLogin = pUserLogin
            End If
            itemMitarbeiter.Lehrling = False
            errMsg = itemMitarbeiter.Save(pUserLogin, connectStringDB)
        End If


        ' When the employee already existed, errMsg is still '' from the earlier steps, so the
        ' call succeeds without saving an employee.
        Return errMsg
    End Function

    ''' <summary>
    ''' Maintains StdZugriff for an employee in one of three ways. With bIsDependingFreigabe it
    ''' deletes the rows whose RESSOURCE is the ID. Otherwise an empty newMitarbeiterID deletes the
    ''' rows whose ID is the employee, and a non-empty one renames that ID. If StdZugriff does not
    ''' exist, nothing runs and '' is returned.
    ''' </summary>
    Private Shared Function SetFreigaben(ByVal mitarbeiterID As String, ByVal newMitarbeiterID As String, ByVal bIsDependingFreigabe As Boolean, ByVal connectString As String) As String
        Dim tabelle As String = "StdZugriff"
        If gecko.runtime.DataLayer.DbTableExists(tabelle, connectString, pt, "LC") = True Then

            Dim strSql As String = ""
            If bIsDependingFreigabe Then
                strSql = "DELETE FROM " & tabelle
                strSql &= " WHERE RESSOURCE='" & SqlText(mitarbeiterID) & "'"
            ElseIf newMitarbeiterID.Length = 0 Then
                strSql = "DELETE FROM " & tabelle
                strSql &= " WHERE ID='" & SqlText(mitarbeiterID) & "'"
            Else
                strSql = "UPDATE " & tabelle
                strSql &= " SET ID='" & SqlText(newMitarbeiterID) & "'"
                strSql &= " WHERE ID='" & SqlText(mitarbeiterID) & "'"
            End If
            Dim result As DbOperationResult = ExecuteSqlCommand(strSql, connectString, pt)

            Return result.ErrorMessage
        End If

        Return String.Empty
    End Function


    ''' <summary>
    ''' One employee record. CollectData maps a Stamm row onto the fields, and Save writes them back
    ''' under ID and TYP 'M'. Rates and balances are held as Double but exposed as formatted text.
    ''' </summary>
    Public Class Item


        Private Const _typ As String = "M"
        'DB-Props
        Private _id As String
        Private _bez As String
        Private _eintritt As String
        Private _austritt As String
        Private _stdsatz As Double

        Private _userLogin As String
        Private _userLoginExtern As String
        Private _stammKostenstelle As String
        Private _lohnKostenstelle As String
        Private _personalNrLohn As String
        Private _personalNrPZ As String
        Private _bereich As String
        Private _kategorie As String
        Private _bucheVerfallGLZ As Boolean

        Private _inaktiv As Boolean
        Private _lehrling As Boolean

        Private _saldoFerienStd As Double
        Private _saldoFerienTage As Double
        Private _saldoGleitzeit As Double
        Private _saldoKompensation As Double
        Private _saldoÜberzeit As Double

        Private _mutiertAm As String
        Private _mutiertDurch As String

        Public Property ID As String
            Get
                Return _id
            End Get
            Set(value As String)
                _id = value
            End Set
        End Property
        Public Property Bezeichnung As String
            Get
                Return _bez
            End Get
            Set(value As String)
                _bez = value
            End Set
        End Property
        ''' <summary>
        ''' Read as text with two decimals and group separators; 1234.5 reads as '1,234.50' under a
        ''' culture that uses ',' for groups and '.' for decimals. Setting text that fails IsDouble
        ''' stores 0.
        ''' </summary>
        Public Property Stundensatz As String
            Get
                Return _stdsatz.ToString("#,##0.00")
            End Get
            Set(value As String)
                _stdsatz = 0
                If gecko.runtime.Validation.IsDouble(value) Then _stdsatz = Convert.ToDouble(value)
            End Set
        End Property
        Public Property Eintritt As String
            Get
                Return _eintritt
            End Get
            Set(value As String)
                _eintritt = value
            End Set
        End Property
        Public Property Austritt As String
            Get
                Return _austritt
            End Get
            Set(value As String)
                _austritt = value
            End Set
        End Property

        Public Property UserLogin As String
            Get
                Return _userLogin
            End Get
            Set(value As String)
                _userLogin = value
            End Set
        End Property
        Public Property UserLoginExtern As String
            Get
                Return _userLoginExtern
            End Get
            Set(value As String)
                _userLoginExtern = value
            End Set
        End Property

        Public Property KostenstelleStamm As String
            Get
                Return _stammKostenstelle
            End Get
            Set(value As String)
                _stammKostenstelle = value
            End Set
        End Property
        Public Property PersonalNrLohn As String
            Get
                Return _personalNrLohn
            End Get
            Set(value As String)
                _personalNrLohn = value
            End Set
        End Property
        Public Property PersonalNrPZ As String
            Get
                Return _personalNrPZ
            End Get
            Set(value As String)
                _personalNrPZ = value
            End Set
        End Property
        Public Property KostenstelleLohn As String
            Get
                Return _lohnKostenstelle
            End Get
            Set(value As String)
                _lohnKostenstelle = value
            End Set
        End Property
        Public Property Kategorie As String
            Get
                Return _kategorie
            End Get
            Set(value As String)
                _kategorie = value
            End Set
        End Property
        Public Property Bereich As String
            Get
                Return _bereich
            End Get
            Set(value As String)
                _bereich = value
            End Set
        End Property
        ''' <summary>
        ''' Stored in VCODE as '1' when True and '0' when False.
        ''' </summary>
        Public Property BucheVerfallGLZ As Boolean
            Get
                Return _bucheVerfallGLZ
            End Get
            Set(value As Boolean)
                _bucheVerfallGLZ = value
            End Set
        End Property
        Public Property Inaktiv As Boolean
            Get
                Return _inaktiv
            End Get
            Set(value As Boolean)
                _inaktiv = value
            End Set
        End Property
        ''' <summary>
        ''' Set from KORE 'L' on load, and written back as KORE 'L' or 'J' on save.
        ''' </summary>
        Public Property Lehrling As Boolean
            Get
                Return _lehrling
            End Get
            Set(value As Boolean)
                _lehrling = value
            End Set
        End Property

        ''' <summary>
        ''' The balances below use the same text conversion as Stundensatz: two decimals on read,
        ''' and 0 when the written text is not a valid Double.
        ''' </summary>
        Public Property SaldoFerienTage As String
            Get
                Return _saldoFerienTage.ToString("#,##0.00")
            End Get
            Set(value As String)
                _saldoFerienTage = 0
                If gecko.runtime.Validation.IsDouble(value) Then _saldoFerienTage = Convert.ToDouble(value)
            End Set
        End Property
        Public Property SaldoFerienStd As String
            Get
                Return _saldoFerienStd.ToString("#,##0.00")
            End Get
            Set(value As String)
                _saldoFerienStd = 0
                If gecko.runtime.Validation.IsDouble(value) Then _saldoFerienStd = Convert.ToDouble(value)
            End Set
        End Property
        Public Property SaldoGleitzeit As String
            Get
                Return _saldoGleitzeit.ToString("#,##0.00")
            End Get
            Set(value As String)
                _saldoGleitzeit = 0
                If gecko.runtime.Validation.IsDouble(value) Then _saldoGleitzeit = Convert.ToDouble(value)
            End Set
        End Property
        Public Property SaldoKompensation As String
            Get
                Return _saldoKompensation.ToString("#,##0.00")
            End Get
            Set(value As String)
                _saldoKompensation = 0
                If gecko.runtime.Validation.IsDouble(value) Then _saldoKompensation = Convert.ToDouble(value)
            End Set
        End Property
        Public Property SaldoÜberzeit As String
            Get
                Return _saldoÜberzeit.ToString("#,##0.00")
            End Get
            Set(value As String)
                _saldoÜberzeit = 0
                If gecko.runtime.Validation.IsDouble(value) Then _saldoÜberzeit = Convert.ToDouble(value)
            End Set
        End Property

        ''' <summary>
        ''' Filled only by CollectData from MDATUM and BENUTZER. A newly constructed Item returns
        ''' Nothing here, because the constructor does not set them.
        ''' </summary>
        Public ReadOnly Property MutiertAm As String
            Get
                Return _mutiertAm
            End Get
        End Property
        Public ReadOnly Property MutiertDurch As String
            Get
                Return _mutiertDurch
            End Get
        End Property


        ''' <summary>
        ''' Starts every text field as '' and every number and flag as 0 or False, so the Length
        ''' checks in Save work on a fresh Item.
        ''' </summary>
        Public Sub New()
            _id = String.Empty
            _bez = String.Empty
            _eintritt = String.Empty
            _austritt = String.Empty
            _stdsatz = 0

            _userLogin = String.Empty
            _userLoginExtern = String.Empty

            _stammKostenstelle = String.Empty
            _lohnKostenstelle = String.Empty
            _personalNrLohn = String.Empty
            _personalNrPZ = String.Empty
            _bereich = String.Empty
            _kategorie = String.Empty
            _bucheVerfallGLZ = False
            _inaktiv = False
            _lehrling = False

            _saldoFerienStd = 0
            _saldoFerienTage = 0
            _saldoGleitzeit = 0
            _saldoKompensation = 0
            _saldoÜberzeit = 0

        End Sub
        ''' <summary>
        ''' Friend constructor used by Items.Read. It runs the default initialisation first and then
        ''' overwrites the fields from the row.
        ''' </summary>
        Friend Sub New(dr As DataRow)
            MyClass.New()
            Me.CollectData(dr)
        End Sub

        Private Sub CollectData(dr As DataRow)
            _id = gecko.runtime.Format.ToString(dr("ID"))
            _bez = gecko.runtime.Format.ToString(dr("BEZ"))

            _eintritt = gecko.runtime.Format.ToString(dr("GULTIGVON"))
            _austritt = gecko.runtime.Format.ToString(dr("GULTIGBIS"))

            _lohnKostenstelle = gecko.runtime.Format.ToString(dr("GRUPPE1"))
            _userLogin = gecko.runtime.Format.ToString(dr("GRUPPE2"))
            _userLoginExtern = gecko.runtime.Format.ToString(dr("URL"))
            _stammKostenstelle = gecko.runtime.Format.ToString(dr("GRUPPE3"))
            _personalNrLohn = gecko.runtime.Format.ToString(dr("KONTO"))
            _personalNrPZ = gecko.runtime.Format.ToString(dr("PERSNR"))
            _bereich = gecko.runtime.Format.ToString(dr("BEREICH"))
            _kategorie = gecko.runtime.Format.ToString(dr("KATEGORIE"))

            _stdsatz = gecko.runtime.Validation.ToDouble(dr("VSATZ"))
            _saldoFerienTage = gecko.runtime.Validation.ToDouble(dr("EsFERIEN"))
            _saldoFerienStd = gecko.runtime.Validation.ToDouble(dr("EsFerienStd"))
            _saldoGleitzeit = gecko.runtime.Validation.ToDouble(dr("EsGLZ"))
            _saldoKompensation = gecko.runtime.Validation.ToDouble(dr("EsKOMP"))
            _saldoÜberzeit = gecko.runtime.Validation.ToDouble(dr("EsMAZ"))

            If gecko.runtime.Format.ToString(dr("VCODE")) = "1" Then
                _bucheVerfallGLZ = True
            Else
                _bucheVerfallGLZ = False
            End If

            If gecko.runtime.Format.ToString(dr("STATUS")) = Mitarbeiter.Status.Inaktiv Then
                _inaktiv = True
            Else
                _inaktiv = False
            End If
            If gecko.runtime.Format.ToString(dr("KORE")) = Mitarbeiter.Lehrling Then
                _lehrling = True
            Else
                _lehrling = False
            End If


            _mutiertAm = gecko.runtime.Format.ToString(dr("MDATUM"))
            _mutiertDurch = gecko.runtime.Format.ToString(dr("BENUTZER"))

        End Sub

        ''' <summary>
        ''' Returns a message when the ID is empty or a Stamm row with TYP 'M' and this ID already
        ''' exists, otherwise ''. It writes nothing.
        ''' </summary>
        Public Function IsAdded1(ByVal connectString As String) As String
            If _id.Length = 0 Then Return "ID nicht definiert"
            Dim cols() As String = {"TYP", "ID"}
            Dim values() As String = {"M", _id}
            If RowIsAdded(cTableName, cols, values, connectString, pt, True) = True Then
                Return "Datensatz " & _id & " besteht bereits."
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Writes the record to Stamm under ID and TYP 'M'. An empty Bezeichnung falls back to the
        ''' ID, empty dates become '-', and dates that parse are rewritten as dd.MM.yyyy; other text
        ''' is stored as typed. These changes are made to the Item's own fields, so the object shows
        ''' them after Save.
        ''' </summary>
        Public Function Save(ByVal vBenutzerID As String, connectString As String) As String
            If _id.Length = 0 Then Return "ID Mitarbeiter nicht definiert."
            If _bez.Length = 0 Then _bez = _id

            If _eintritt.Length = 0 Then
                _eintritt = "-"
            ElseIf gecko.runtime.Validation.IsDate(_eintritt) Then
                _eintritt = Convert.ToDateTime(_eintritt).ToString("dd.MM.yyyy")
            End If
            If _austritt.Length = 0 Then
                _austritt = "-"
            ElseIf gecko.runtime.Validation.IsDate(_austritt) Then
                _austritt = Convert.ToDateTime(_austritt).ToString("dd.MM.yyyy")
            End If

            Dim cols() As String = {"ID", "TYP"}
            Dim condition() As String = {_id, "M"}

            ' dbCols and dbValues are parallel arrays of twenty entries each: entry n of dbCols
            ' names the column that receives entry n of dbValues.
            Dim dbCols(19) As String
            Dim dbValues(19) As String
            'Daten
            dbCols(0) = "BEZ"
            dbCols(1) = "GULTIGVON"
            dbCols(2) = "GULTIGBIS"
            dbCols(3) = "VSATZ"
            dbCols(4) = "GRUPPE1"
            dbCols(5) = "GRUPPE2"
            dbCols(6) = "GRUPPE3"
            dbCols(7) = "BEREICH"
            dbCols(8) = "URL"
            dbCols(9) = "VCODE"
            dbCols(10) = "STATUS"
            dbCols(11) = "KONTO"
            dbCols(12) = "PERSNR"
            dbCols(13) = "KORE"
            dbCols(14) = "KATEGORIE"
            dbCols(15) = "EsFERIEN"
            dbCols(16) = "EsFerienStd"
            dbCols(17) = "EsGLZ"
            dbCols(18) = "EsKOMP"
            dbCols(19) = "EsMAZ"

            dbValues(0) = _bez
            dbValues(1) = _eintritt
            dbValues(2) = _austritt
            dbValues(3) = _stdsatz.ToString

            dbValues(4) = _lohnKostenstelle
            dbValues(5) = _userLogin

            dbValues(6) = _stammKostenstelle
            dbValues(7) = _bereich
            dbValues(8) = _userLoginExtern

            ' VCODE carries the BucheVerfallGLZ flag as '1' or '0'.
            dbValues(9) = "0"
            If _bucheVerfallGLZ = True Then dbValues(9) = "1"

            ' STATUS is derived from the exit date at save time: '1' (Status.Inaktiv) when it is a
            ' valid date on or before today, otherwise '0'. A future exit date is therefore saved
            ' as '0'.
            dbValues(10) = "0"
            If Not _austritt = "-" Then
                If gecko.runtime.Validation.IsDate(_austritt) AndAlso CDate(_austritt) <= Today Then dbValues(10) = "1"
            End If

            dbValues(11) = _personalNrLohn
            dbValues(12) = _personalNrPZ
            ' KORE is 'J' for every employee except apprentices, who get Lehrling ('L'); that is
            ' the value LoadMitarbeiter excludes when ohneLernende is set.
            dbValues(13) = "J"
            If _lehrling Then dbValues(13) = Mitarbeiter.Lehrling
            dbValues(14) = _kategorie

            ' Balances are written with Double.ToString, so in the current culture's default
            ' number format rather than the '#,##0.00' format the properties show.
            dbValues(15) = _saldoFerienTage.ToString
            dbValues(16) = _saldoFerienStd.ToString
            dbValues(17) = _saldoGleitzeit.ToString
            dbValues(18) = _saldoKompensation.ToString
            dbValues(19) = _saldoÜberzeit.ToString

            ' ID and TYP go in only as the key and never appear in dbCols. Changing an employee's
            ' ID goes through Mitarbeiter.Rename.
            Dim dbResult As DbOperationResult = UpdateRow(cTableName, cols, condition,
                                                          dbCols, dbValues,
                                                          vBenutzerID, connectString, pt, False, False)
            Dim msg As String = dbResult.ErrorMessage
            If msg.Length = 0 Then
                ' Runs only when the save succeeded and the exit date is a
                ' valid date; "-" never qualifies. StdZugriff rows whose RESSOURCE equals the ID
                ' are then deleted.
                If gecko.runtime.Validation.IsDate(_austritt) Then
                    ' Freigabe löschen
                    msg = SetFreigaben(_id, "", True, connectString)
                End If

            End If

            Return msg
        End Function


    End Class

    ''' <summary>
    ''' Loads a list of employee Items. Read appends to List without clearing it, so calling it
    ''' twice on the same Items adds the rows twice.
    ''' </summary>
    Public Class Items
        Private _items As New ItemsCollection

        Public Sub New()
        End Sub

        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

        ''' <summary>
        ''' filterExpression is inserted as raw SQL after 'AND', so callers pass a complete
        ''' condition on Stamm columns. sortExpression falls back to ID when empty.
        ''' </summary>
        Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
            Dim orderString As String = sortExpression
            If orderString.Length = 0 Then orderString = "ID"

            Dim sql As String = "SELECT * FROM Stamm"
            sql &= " WHERE TYP='M'"
            If Not filterExpression.Length = 0 Then sql &= " AND " & filterExpression
            sql &= " ORDER BY " & orderString


            Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim MitarbeiterStammdaten As New Mitarbeiter.Item(dr)
                    List.Add(MitarbeiterStammdaten)
                Next
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Typed wrapper over CollectionBase. The indexer casts stored entries to Item, and Add is
    ''' Friend, so only code in this assembly fills the list.
    ''' </summary>
    Public Class ItemsCollection
        Inherits System.Collections.CollectionBase

        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return CType(List.Item(index), Item)
            End Get
            Set(ByVal value As Item)
                List.Item(index) = value
            End Set
        End Property

        Friend Function Add(ByVal value As Item) As Integer
            Return List.Add(value)
        End Function
    End Class

    ''' <summary>
    ''' Stamm column names for the Item properties. The private Dummy field is there because a VB
    ''' Structure must declare at least one instance member.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const TYP As String = "TYP"
        Public Const Identifikation As String = "ID"
        Public Const Bezeichnung As String = "BEZ"
        Public Const EintrittAm As String = "GULTIGVON"
        Public Const AustrittAm As String = "GULTIGBIS"
        Public Const Stundensatz As String = "VSATZ"

        Public Const Lohnkostenstelle As String = "GRUPPE1"
        Public Const UserIdWindows As String = "GRUPPE2"
        Public Const Stammkostenstelle As String = "GRUPPE3"

        Public Const Geschäftsbereich As String = "BEREICH"

        Public Const UserIdWeb As String = "URL"
        Public Const VerfallGlzBuchen As String = "VCODE"
        Public Const Status As String = "STATUS"

        Public Const PersonalNrLohn As String = "KONTO"
        Public Const PersonalNrPZ As String = "PERSNR"

        Public Const MitarbeiterGruppe As String = "KATEGORIE"
        Public Const KoreKontierung As String = "KORE"

        Public Const SaldoFerienTage As String = "EsFERIEN"
        Public Const SaldoFerienStd As String = "EsFerienStd"
        Public Const SaldoGleitzeit As String = "EsGLZ"
        Public Const SaldoKompensation As String = "EsKOMP"
        Public Const SaldoÜberzeit As String = "EsMAZ"

        Public Const MDATUM As String = "MDATUM"
        Public Const LC As String = "LC"
    End Structure

    ''' <summary>
    ''' STATUS values written by Item.Save and read by CollectData. LoadMitarbeiter's OnlyAktive
    ''' excludes Inaktiv, and JahresdatenVortragen copies only Aktiv.
    ''' </summary>
    Public Structure Status
        Private Dummy As String
        Public Const Aktiv As String = "0"
        Public Const Inaktiv As String = "1"
    End Structure

    ''' <summary>
    ''' Per-year employee data in StammJahr, keyed by ID, TYP 'M' and JAHR. It has the same Item,
    ''' Items, ItemsCollection and DefTbl layout as the employee record.
    ''' </summary>
    Public Class Jahresdaten
        Private Const cTableName As String = "StammJahr"


        ''' <summary>
        ''' Lists the years that have StammJahr rows for the ID, newest first, through
        ''' Helpers.Buchungsjahre, which also adds the current year when it is absent. This query
        ''' does not filter on TYP.
        ''' </summary>
        Public Shared Function Jahre(ByVal mitarbeiterID As String, ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
            Dim strSql As String = "SELECT JAHR,  COUNT(LC) AS TOTAL"
            strSql &= " FROM StammJahr"
            strSql &= " WHERE ID='" & SqlText(mitarbeiterID) & "'"
            strSql &= " AND LC<>'J'"
            strSql &= " GROUP BY JAHR"
            strSql &= " ORDER BY JAHR DESC"

            Dim keyValueList As List(Of KeyValuePair(Of String, String)) = Helpers.Buchungsjahre(strSql, connectString)
            Return keyValueList
        End Function

        ''' <summary>
        ''' Deletes an employee's data for one year from the finest level up: month rows, then week
        ''' rows of every month, then the year row. The first error stops the chain.
        ''' </summary>
        Public Shared Function Delete(ByVal mitarbeiterID As String, ByVal jahr As String, ByVal connectString As String) As String
            If mitarbeiterID.Length = 0 Then Return "ID Mitarbeiter nicht definiert."
            If jahr.Length = 0 Then Return "JAHR nicht definiert."

            Dim msg As String = Monatsdaten.Delete(mitarbeiterID, jahr, connectString)
            If msg.Length <> 0 Then Return msg

            ' An empty month makes Wochendaten.Delete remove the week rows of every month of that
            ' year.
            msg = Wochendaten.Delete(mitarbeiterID, jahr, "", connectString)
            If msg.Length <> 0 Then Return msg

            Dim strSql As String = "DELETE FROM StammJahr"
            strSql &= " WHERE TYP='M'"
            strSql &= " AND ID='" & SqlText(mitarbeiterID) & "'"
            strSql &= " AND JAHR='" & SqlText(jahr) & "'"

            Dim dbResult As DbOperationResult = ExecuteSqlCommand(strSql, connectString, pt)
            Return dbResult.ErrorMessage
        End Function

        ''' <summary>
        ''' One StammJahr row. Its numbers are plain Single properties, without the text formatting
        ''' used by the employee Item.
        ''' </summary>
        Public Class Item

            Private Const _typ As String = "M"

            'DB Props
            Private _id As String
            Private _buchungsjahr As String
            Private _ferienTage As Single = 0
            Private _ferienStd As Single = 0
            Private _pensum As Single = 0
            Private _stdSatz As Single = 0
            Private _jahreslohn As Single = 0
            Private _stdPlan As String = ""
            Private _normalarbeitszeit As Single = 0
            Private _minGLZ As Single = 0
            Private _maxGLZ As Single = 0

            Private _mutiertAm As String
            Private _mutiertDurch As String

            Public Property Buchungsjahr As String
                Get
                    Return _buchungsjahr
                End Get
                Set(value As String)
                    _buchungsjahr = value
                End Set
            End Property
            Public Property MitarbeiterID As String
                Get
                    Return _id
                End Get
                Set(value As String)
                    _id = value
                End Set
            End Property

            Public Property FerienTage As Single
                Get
                    Return _ferienTage
                End Get
                Set(value As Single)
                    _ferienTage = value
                End Set
            End Property
            Public Property FerienStunden As Single
                Get
                    Return _ferienStd
                End Get
                Set(value As Single)
                    _ferienStd = value
                End Set
            End Property
            Public Property Pensum As Single
                Get
                    Return _pensum
                End Get
                Set(value As Single)
                    _pensum = value
                End Set
            End Property
            Public Property Stundensatz As Single
                Get
                    Return _stdSatz
                End Get
                Set(value As Single)
                    _stdSatz = value
                End Set
            End Property
            Public Property Jahreslohn As Single
                Get
                    Return _jahreslohn
                End Get
                Set(value As Single)
                    _jahreslohn = value
                End Set
            End Property
            Public Property Normalarbeitszeit As Single
                Get
                    Return _normalarbeitszeit
                End Get
                Set(value As Single)
                    _normalarbeitszeit = value
                End Set
            End Property
            Public Property MinGleitzeit As Single
                Get
                    Return _minGLZ
                End Get
                Set(value As Single)
                    _minGLZ = value
                End Set
            End Property
            Public Property MaxGleitzeit As Single
                Get
                    Return _maxGLZ
                End Get
                Set(value As Single)
                    _maxGLZ = value
                End Set
            End Property
            Public Property Stundenplan As String
                Get
                    Return _stdPlan
                End Get
                Set(value As String)
                    _stdPlan = value
                End Set
            End Property

            Public ReadOnly Property MutiertAm As String
                Get
                    Return _mutiertAm
                End Get
            End Property
            Public ReadOnly Property MutiertDurch As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

            Public Sub New()
                _id = String.Empty
                _buchungsjahr = ""
                _ferienTage = 0
                _ferienStd = 0
                _pensum = 0
                _stdSatz = 0
                _jahreslohn = 0
                _stdPlan = ""
                _normalarbeitszeit = 0
                _minGLZ = 0
                _maxGLZ = 0
            End Sub
            Friend Sub New(dr As DataRow)
                MyClass.New()
                Me.CollectData(dr)
            End Sub

            ''' <summary>
            ''' Reads the StammJahr columns. Jahresdaten.Items.Read selects StammJahr.*, so all of
            ''' them are present in the row.
            ''' </summary>
            Private Sub CollectData(dr As DataRow)

                _buchungsjahr = gecko.runtime.Format.ToString(dr("JAHR"))
                _id = gecko.runtime.Format.ToString(dr("ID"))
                _stdPlan = gecko.runtime.Format.ToString(dr("STDPLAN"))
                _ferienTage = gecko.runtime.Validation.ToSingle(dr("FERIEN"))
                _ferienStd = gecko.runtime.Validation.ToSingle(dr("FERIENSTD"))
                _pensum = gecko.runtime.Validation.ToSingle(dr("PENSUM"))
                _stdSatz = gecko.runtime.Validation.ToSingle(dr("VSATZ"))
                _jahreslohn = gecko.runtime.Validation.ToSingle(dr("LOHN"))
                _normalarbeitszeit = gecko.runtime.Validation.ToSingle(dr("STDSOLL"))
                _minGLZ = gecko.runtime.Validation.ToSingle(dr("MINGLZ"))
                _maxGLZ = gecko.runtime.Validation.ToSingle(dr("MAXGLZ"))

                _mutiertAm = gecko.runtime.Format.ToString(dr("MDATUM"))
                _mutiertDurch = gecko.runtime.Format.ToString(dr("BENUTZER"))

            End Sub

            ''' <summary>
            ''' Writes the nine value columns keyed by ID, TYP 'M' and JAHR. ID and year are
            ''' required, and an empty hour plan is stored as '-', so Stundenplan then returns '-'
            ''' rather than ''.
            ''' </summary>
            Public Function Save(ByVal vBenutzerID As String, connectString As String) As String
                If _id.Length = 0 Then Return "ID Mitarbeiter nicht definiert."
                If _buchungsjahr.Length = 0 Then Return "JAHR nicht definiert."
                If _stdPlan.Length = 0 Then _stdPlan = "-"

                Dim cols() As String = {"ID", "TYP", "JAHR"}
                Dim condition() As String = {_id, "M", _buchungsjahr}

                ' Parallel arrays: dbCols(n) names the column that receives dbValues(n).
                Dim dbCols(8) As String
                Dim dbValues(8) As String
                'Daten
                dbCols(0) = "FERIEN"
                dbCols(1) = "FERIENSTD"
                dbCols(2) = "PENSUM"

                dbCols(3) = "VSATZ"
                dbCols(4) = "LOHN"

                dbCols(5) = "STDSOLL"

                dbCols(6) = "STDPLAN"
                dbCols(7) = "MINGLZ"
                dbCols(8) = "MAXGLZ"

                dbValues(0) = _ferienTage.ToString
                dbValues(1) = _ferienStd.ToString
                dbValues(2) = _pensum.ToString

                dbValues(3) = _stdSatz.ToString
                dbValues(4) = _jahreslohn.ToString

                dbValues(5) = _normalarbeitszeit.ToString

                dbValues(6) = _stdPlan
                dbValues(7) = _minGLZ.ToString
                dbValues(8) = _maxGLZ.ToString

                Dim dbResult As DbOperationResult = UpdateRow(cTableName, cols, condition,
                                                              dbCols, dbValues,
                                                              vBenutzerID, connectString, pt, False, False)
                Return dbResult.ErrorMessage
            End Function


        End Class

        ''' <summary>
        ''' Loads year rows joined to their Stamm employee row. Like the employee Items, Read
        ''' appends to List without clearing it.
        ''' </summary>
        Public Class Items
            Private _items As New ItemsCollection

            Public Sub New()
            End Sub

            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal Value As ItemsCollection)
                    _items = Value
                End Set
            End Property

            Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
                Dim orderString As String = sortExpression
                ' Without a sort expression the rows come ordered by year, then by employee ID.
                If orderString.Length = 0 Then orderString = "StammJahr.JAHR, StammJahr.ID"

                Dim sql As String = "SELECT StammJahr.*"
                sql &= " FROM StammJahr"
                sql &= " INNER JOIN Stamm ON (StammJahr.TYP=Stamm.TYP AND StammJahr.ID=Stamm.ID"
                sql &= " AND StammJahr.TYP='M')"
                ' The filter is appended after the closing parenthesis of the join condition, so
                ' it becomes part of the ON clause. With an INNER JOIN this filters the same as a
                ' WHERE would, and it may use columns of both tables, as JahresdatenVortragen
                ' does.
                If Not filterExpression.Length = 0 Then sql &= " AND " & filterExpression
                sql &= " ORDER BY " & orderString

                Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
                If dt IsNot Nothing Then
                    For Each dr As DataRow In dt.Rows
                        Dim bfItem As New Mitarbeiter.Jahresdaten.Item(dr)
                        List.Add(bfItem)
                    Next
                End If
            End Sub

        End Class
        ''' <summary>
        ''' Typed list of year Items; Add is Friend, so only this assembly fills it.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

            Default Public Property Item(ByVal index As Integer) As Item
                Get
                    Return CType(List.Item(index), Item)
                End Get
                Set(ByVal value As Item)
                    List.Item(index) = value
                End Set
            End Property

            Friend Function Add(ByVal value As Item) As Integer
                Return List.Add(value)
            End Function
        End Class

        ''' <summary>
        ''' StammJahr column names for the year Item properties.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String
            Public Const TYP As String = "TYP"
            Public Const Identifikation As String = "ID"
            Public Const Jahr As String = "JAHR"
            Public Const FerienTage As String = "FERIEN"
            Public Const FerienStd As String = "FERIENSTD"
            Public Const Pensum As String = "PENSUM"
            Public Const Stundensatz As String = "VSATZ"
            Public Const Jahreslohn As String = "LOHN"
            Public Const Tagessoll As String = "STDSOLL"
            Public Const Stundenplan As String = "STDPLAN"
            Public Const GlzMinimal As String = "MINGLZ"
            Public Const GlzMaximal As String = "MAXGLZ"
        End Structure

    End Class

    ''' <summary>
    ''' Month rows in StammMonat for one employee: read as a single month or as a whole year, and
    ''' deleted per year.
    ''' </summary>
    Public Class Monatsdaten

        Private Const cTableName As String = "StammMonat"

        Public Shared Function Jahre(ByVal mitarbeiterID As String, ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
            Dim strSql As String = "SELECT JAHR,  COUNT(LC) AS TOTAL"
            strSql &= " FROM StammMonat"
            strSql &= " WHERE ID='" & SqlText(mitarbeiterID) & "'"
            strSql &= " AND LC<>'J'"
            strSql &= " GROUP BY JAHR"
            strSql &= " ORDER BY JAHR DESC"

            Dim keyValueList As List(Of KeyValuePair(Of String, String)) = Helpers.Buchungsjahre(strSql, connectString)
            Return keyValueList
        End Function

        ''' <summary>
        ''' Returns PENSUM and STDSOLL of one month row, with -1 in each field that is missing or
        ''' not a valid Single; an empty ID skips the query. The month is matched as given, whereas
        ''' Pensum pads it to two digits first.
        ''' </summary>
        Public Shared Function GetData(ByVal pMitarbeiterID As String, ByVal pJahr As String, ByVal pMonat As String, ByVal connectString As String) As monthData
            Dim result As New monthData
            result.Pensum = -1
            result.Tagessoll = -1

            If pMitarbeiterID.Length <> 0 Then

                Dim strSql As String = "SELECT "
                strSql &= "STDSOLL"
                strSql &= ", PENSUM"
                strSql &= " FROM StammMonat"
                strSql &= " WHERE TYP='M'"
                strSql &= " AND ID='" & SqlText(pMitarbeiterID) & "'"
                strSql &= " AND JAHR='" & SqlText(pJahr) & "'"
                strSql &= " AND MONAT='" & SqlText(pMonat) & "'"
                strSql &= " AND LC<>'J'"
                Dim dr As DataRow = GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)
                If dr IsNot Nothing Then
                    If gecko.runtime.Validation.IsSingle(dr("PENSUM")) Then result.Pensum = dr("PENSUM")
                    If gecko.runtime.Validation.IsSingle(dr("STDSOLL")) Then result.Tagessoll = dr("STDSOLL")
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns an employee's month rows ordered by year and month, or Nothing when the ID is
        ''' empty, '-' or '--'. An empty jahr returns every year. includeAllColumns adds JAHR and ID
        ''' to the selected MONAT, STDSOLL and PENSUM.
        ''' </summary>
        Public Shared Function GetData(ByVal mitarbeiterID As String, ByVal jahr As String, ByVal connectString As String, Optional ByVal includeAllColumns As Boolean = True) As DataTable
            If mitarbeiterID.Length = 0 Or mitarbeiterID = "-" Or mitarbeiterID = "--" Then Return Nothing


            'Select

            Dim strSql As String = "SELECT MONAT"
            strSql &= ", STDSOLL"
            strSql &= ", PENSUM"
            If includeAllColumns Then
                strSql &= ", JAHR"
                strSql &= ", ID"
            End If

            'From
            strSql &= " FROM StammMonat"

            'Where
            strSql &= " WHERE TYP='M'"
            strSql &= " AND ID='" & SqlText(mitarbeiterID) & "'"
            If jahr.Length <> 0 Then strSql &= " AND JAHR='" & SqlText(jahr) & "'"
            strSql &= " AND LC<>'J'"

            'Order
            strSql &= " ORDER BY JAHR, MONAT"

            Dim dt As DataTable = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            Return dt
        End Function

        ''' <summary>
        ''' Deletes all of the employee's month rows for the year. Both arguments are required, so
        ''' the year condition below is always applied.
        ''' </summary>
        Public Shared Function Delete(ByVal mitarbeiterID As String, ByVal jahr As String, ByVal connectString As String) As String
            If mitarbeiterID.Length = 0 Then Return "ID Mitarbeiter nicht definiert."
            If jahr.Length = 0 Then Return "JAHR nicht definiert."

            Dim strSql As String = "DELETE FROM StammMonat"
            strSql &= " WHERE TYP='M'"
            strSql &= " AND ID='" & SqlText(mitarbeiterID) & "'"
            If jahr.Length <> 0 Then strSql &= " AND JAHR='" & SqlText(jahr) & "'"

            Dim dbResult As DbOperationResult = ExecuteSqlCommand(strSql, connectString, pt)
            Return dbResult.ErrorMessage
        End Function

        ''' <summary>
        ''' Result of the single-month GetData. -1 in a field means there was no usable value.
        ''' </summary>
        Public Class monthData
            Public Pensum As Single
            Public Tagessoll As Single
        End Class
        Public Structure DefTbl
            Private Dummy As String
            Public Const ID As String = "ID"
            Public Const TYP As String = "TYP"
            Public Const JAHR As String = "JAHR"
            Public Const MONAT As String = "MONAT"
            Public Const PENSUM As String = "PENSUM"
            Public Const STDSOLL As String = "STDSOLL"
        End Structure
    End Class
    ''' <summary>
    ''' Week rows in StammWoche hold target hours per weekday, WOTAG1 for Monday to WOTAG7 for
    ''' Sunday. A MONAT '00' row is used for any month that has no row of its own.
    ''' </summary>
    Public Class Wochendaten

        ''' <summary>
        ''' Returns an employee's week rows ordered by year and month, or Nothing for an empty, '-'
        ''' or '--' ID. An empty jahr or monat drops that filter.
        ''' </summary>
        Public Shared Function GetData(ByVal mitarbeiterID As String, ByVal jahr As String, ByVal monat As String, ByVal connectString As String) As DataTable
            If mitarbeiterID.Length = 0 Or mitarbeiterID = "-" Or mitarbeiterID = "--" Then Return Nothing

            'Select
            Dim strSql As String = "Select JAHR, MONAT, ID, WOTAG1, WOTAG2, WOTAG3, WOTAG4, WOTAG5, WOTAG6, WOTAG7"
            'From
            strSql &= " From StammWoche"
            'Where
            strSql &= " Where TYP='M'"
            strSql &= " And ID='" & SqlText(mitarbeiterID) & "'"
            If jahr.Length <> 0 Then strSql &= " And JAHR='" & SqlText(jahr) & "'"
            If monat.Length <> 0 Then strSql &= " And MONAT='" & SqlText(monat) & "'"
            strSql &= " And LC<>'J'"
            'Order
            strSql &= " Order By JAHR, MONAT"

            Dim dt As DataTable = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            Return dt
        End Function

        ''' <summary>
        ''' Returns the weekday's target hours from the week rows of the date's year. It returns 0
        ''' when the ID is empty, the date is invalid, or no row holds a valid Single. TagesSoll
        ''' tries this source first.
        ''' </summary>
        Friend Shared Function Tagessoll(ByVal pMitarbeiterID As String, ByVal pDatum As String, ByVal connectString As String) As Single
            Dim result As Single = 0
            If pMitarbeiterID.Length = 0 Or Not gecko.runtime.Validation.IsDate(pDatum) Then Return result

            Dim buchungsjahr As String = gecko.runtime.Extract.DatePart(pDatum, "y")
            Dim monat As String = gecko.runtime.Extract.DatePart(pDatum, "m")

            Dim tag As String = ""
            Select Case CDate(pDatum).DayOfWeek
                Case DayOfWeek.Monday
                    tag = "WOTAG1"
                Case DayOfWeek.Tuesday
                    tag = "WOTAG2"
                Case DayOfWeek.Wednesday
                    tag = "WOTAG3"
                Case DayOfWeek.Thursday
                    tag = "WOTAG4"
                Case DayOfWeek.Friday
                    tag = "WOTAG5"
                Case DayOfWeek.Saturday
                    tag = "WOTAG6"
                Case DayOfWeek.Sunday
                    tag = "WOTAG7"
            End Select

            Dim sql As String = "SELECT " & tag & " FROM StammWoche"
            sql &= " Where TYP='M'"
            sql &= " And ID='" & SqlText(pMitarbeiterID) & "'"
            sql &= " And JAHR='" & SqlText(buchungsjahr) & "'"
            ' Both the month's own row and the '00' row are fetched. In descending order the
            ' month's row sorts first, so with rows '05' and '00' the '05' row comes ahead.
            sql &= " And MONAT IN ('00','" & SqlText(monat) & "')"
            sql &= " And LC<>'J'"
            sql &= " Order By MONAT Desc"
            Dim value As String = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
            If value.Length <> 0 AndAlso gecko.runtime.Validation.IsSingle(value) Then
                result = value
            End If

            Return result
        End Function

        ''' <summary>
        ''' Deletes an employee's week rows for a year. An empty monat removes the rows of every
        ''' month of that year, including '00'.
        ''' </summary>
        Public Shared Function Delete(ByVal mitarbeiterID As String, ByVal jahr As String, ByVal monat As String, ByVal connectString As String) As String
            If mitarbeiterID.Length = 0 Then Return "ID Mitarbeiter nicht definiert."
            If jahr.Length = 0 Then Return "JAHR nicht definiert."

            Dim strSql As String = "Delete From StammWoche"
            strSql &= " Where TYP='M'"
            strSql &= " And ID='" & SqlText(mitarbeiterID) & "'"
            If jahr.Length <> 0 Then strSql &= " And JAHR='" & SqlText(jahr) & "'"
            If monat.Length <> 0 Then strSql &= " And MONAT='" & SqlText(monat) & "'"
            Dim dbResult As DbOperationResult = ExecuteSqlCommand(strSql, connectString, pt)
            Return dbResult.ErrorMessage
        End Function

        ''' <summary>
        ''' Writes one week row keyed by year, month, ID and TYP 'M'. pTagessoll must hold at least
        ''' seven entries, index 0 for Monday to 6 for Sunday, matching WOTAG1 to WOTAG7 as read by
        ''' Tagessoll.
        ''' </summary>
        Public Shared Function Save(ByVal pMitarbeiterID As String, ByVal pJahr As String, ByVal pMonat As String, ByVal pTagessoll() As Single, ByVal benutzerLogin As String, ByVal connectString As String) As String
            Dim cols() As String = {"JAHR", "MONAT", "ID", "TYP"}
            Dim condition() As String = {pJahr, pMonat, pMitarbeiterID, "M"}

            Dim dbCols(6) As String
            Dim dbValues(6) As String
            dbCols(0) = "WOTAG1"
            dbCols(1) = "WOTAG2"
            dbCols(2) = "WOTAG3"
            dbCols(3) = "WOTAG4"
            dbCols(4) = "WOTAG5"
            dbCols(5) = "WOTAG6"
            dbCols(6) = "WOTAG7"

            dbValues(0) = pTagessoll(0).ToString
            dbValues(1) = pTagessoll(1).ToString
            dbValues(2) = pTagessoll(2).ToString
            dbValues(3) = pTagessoll(3).ToString
            dbValues(4) = pTagessoll(4).ToString
            dbValues(5) = pTagessoll(5).ToString
            dbValues(6) = pTagessoll(6).ToString

            Dim dbResult As DbOperationResult = UpdateRow("StammWoche", cols, condition,
                                                          dbCols, dbValues,
                                                          benutzerLogin, connectString, pt, False, False)
            Return dbResult.ErrorMessage
        End Function


    End Class

    ''' <summary>
    ''' Shared helper for the Jahre lists of Jahresdaten and Monatsdaten.
    ''' </summary>
    Private Class Helpers


        ''' <summary>
        ''' Turns a query that returns a JAHR column into key/value pairs, with the year text as
        ''' both key and value, in the query's order. Rows whose JAHR converts to 0 are skipped. The
        ''' current year is always in the result: alone when no year was found, otherwise inserted
        ''' in place.
        ''' </summary>
        Friend Shared Function Buchungsjahre(sqlSelectCommand As String, ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
            Dim jahre As New List(Of KeyValuePair(Of String, String))
            Dim currentYear As Integer = Date.Today.Year
            ' Only compared with -1 afterwards, so it records whether the current year was among
            ' the rows.
            Dim currentIndex As Integer = -1

            Dim dt As DataTable = gecko.runtime.DataLayer.GetData(sqlSelectCommand, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim jahrIndex As Integer = 0
                For Each dr As DataRow In dt.Rows
                    Dim buchungsjahr As Integer = gecko.runtime.Validation.ToInteger(dr("JAHR"))
                    If Not buchungsjahr = 0 Then
                        jahre.Add(New KeyValuePair(Of String, String)(buchungsjahr.ToString, buchungsjahr.ToString))
                        If buchungsjahr = currentYear Then
                            currentIndex = jahrIndex
                        End If
                        jahrIndex += 1
                    End If
                Next
            End If

            If currentIndex = -1 Then
                If jahre.Count = 0 Then
                    jahre.Add(New KeyValuePair(Of String, String)(currentYear.ToString, currentYear.ToString))
                Else
                    ' The callers sort descending. The current year is inserted directly before the
                    ' first entry whose text is less than it. With current year Y and entries Y+1,
                    ' Y-1 the result is Y+1, Y, Y-1. If every entry is later than Y, Y is added at
                    ' the end.
                    Dim insertIndex As Integer = 0
                    For Each entry As KeyValuePair(Of String, String) In jahre
                        ' Compares year texts as strings; for four-digit years this gives the same
                        ' order as a numeric comparison.
                        If entry.Key < currentYear.ToString Then
                            Exit For
                        End If
                        insertIndex += 1
                    Next
                    jahre.Insert(insertIndex, New KeyValuePair(Of String, String)(currentYear.ToString, currentYear.ToString))
                End If
            End If

            Return jahre
        End Function

    End Class

End Class
End Namespace
