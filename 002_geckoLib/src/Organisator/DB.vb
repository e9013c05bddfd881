' Loads organs, their members, role names, two kinds of rate and a list of upcoming birthdays.
' Each call builds SQL text and reads a DataTable or a value through the shared gecko.lib.Data.Db
' helper. Every method and property is Shared and keeps no state, so the connection string is
' passed into each call. Text values are inlined into SQL through SqlText, and only the name
' search in GetItems is passed as a parameter. Validity periods in GULTIGVON and GULTIGBIS are
' checked in code after loading, so the member, rate and role lookups filter rows on the client.
' AnsatzStunde and AnsatzSeite share AnsatzFetchValue, which falls back from the member's own rate
' to the dated role rates and then to the role's base rate.
Option Strict On
Option Explicit On
Imports System.Data
Imports gecko.lib.Data

Namespace Organisator

Public Class DB

    ''' <summary>
    ''' Kommissionen laden
    ''' </summary>
    ''' <param name="userID">userID leer= alle oder Anmeldung</param>
    ''' <param name="onlyAktive">True = nur aktive laden</param>
    Public Shared Function GetItems(ByVal userID As String, _
                                    ByVal pSearchForName As String, _
                                    ByVal onlyAktive As Boolean, _
                                    ByVal connectString As String) As DataTable
        '-------------------------------------------------------------------------------------------
        Dim colplaceholder As String = gecko.lib.Data.Db.GetParameterPlaceholder(connectString)
        ' GetSql receives the placeholder taken from the connection string, so it can write the
        ' LIKE clause in the syntax that connection expects.
        Dim sql As String = GetSql(userID, pSearchForName, colplaceholder)
        Dim params(0) As DataColumn
        ' The search term travels as a one-element DataColumn array. The column name BEZ is the
        ' parameter name, DefaultValue holds the value wrapped in %, and MaxLength is 50. The %
        ' signs let LIKE match the term anywhere inside BEZ.
        If pSearchForName.Length <> 0 Then
            Dim col As New DataColumn("BEZ", Type.GetType("System.String"))
            col.DefaultValue = "%" & pSearchForName & "%"
            col.MaxLength = 50
            params(0) = col
        Else
            ' Without search text no parameter array is passed, and GetSql then adds no WHERE
            ' clause in its unfiltered branch.
            params = Nothing
        End If

        Dim dt As DataTable = gecko.lib.Data.Db.GetDataTableWithParameter(sql, params, connectString, "", Nothing, gecko.lib.Data.Db.ConnectionType.Missing)
        ' When the helper yields Nothing, that Nothing is returned unchanged and the activity
        ' filter is skipped.
        If dt IsNot Nothing Then
            If onlyAktive Then
                For Each rw As DataRow In dt.Rows
                    ' Each row that RecIsGültig rejects is deleted.
                    If Not gecko.lib.Runtime.Check.RecIsGültig(rw, False, "") Then
                        rw.Delete()
                    End If
                Next
                ' AcceptChanges commits the deletions, so the caller gets only the accepted rows
                ' and no rows in the Deleted state.
                dt.AcceptChanges()
            End If
        End If
        Return dt
    End Function
    '-------------------------------------------------------------------------------------
    Private Shared Function GetSql(ByVal userID As String, _
                            Optional ByVal pSearchForName As String = "", _
                            Optional ByVal placeholder As String = "") As String
        '-------------------------------------------------------------------------------------
        Dim sql As String
        ' An empty userID lists all organs, sorted by name. Otherwise only organs linked to that
        ' user through SitzZugriff are returned, and the search text is not used in that branch.
        If userID.Length = 0 Then
            sql = "SELECT ID, BEZ, GULTIGVON, GULTIGBIS"
            sql &= " FROM Org_Organe"
            ' The LIKE filter is written only when both the search text and a placeholder are
            ' present. The named placeholder "@" becomes @BEZ, which matches the parameter column
            ' name. Any other placeholder string is inserted unchanged.
            If pSearchForName.Length <> 0 And placeholder.Length <> 0 Then
                If placeholder = "@" Then
                    sql &= " WHERE BEZ LIKE " & placeholder & "BEZ"
                Else
                    sql &= " WHERE BEZ LIKE " & placeholder
                End If
            End If
            sql &= " ORDER BY BEZ"
        Else
            '******************************************************************
            sql = "SELECT Org_Organe.ID, Org_Organe.BEZ, Org_Organe.GULTIGVON, Org_Organe.GULTIGBIS"
            ' The join is written in the WHERE clause, so an organ without a SitzZugriff row for
            ' this user is not returned.
            sql &= " FROM Org_Organe, SitzZugriff"
            sql &= " WHERE (Org_Organe.ID=SitzZugriff.ORGAN)"
            ' The user ID is inlined as a quoted literal, with any single quotes doubled by
            ' SqlText.
            sql &= " And SitzZugriff.USERID='" & SqlText(userID) & "'"
            sql &= " ORDER BY Org_Organe.BEZ"
        End If
        Return sql
    End Function
    ''' <summary>
    ''' Mitglieder (Personen) einer Kommission, Behörde, Firma etc.) per Datum
    ''' </summary>
    ''' <param name="excludeNichtStändigeMembers">true = only Mitglieder Ständig</param>
    ''' <param name="strDatumPer">Datum für Gültig-Prüfung; leer = nur heute gültige ausgeben</param>
    ''' <param name="pGetFriendlyVersion">true = Spalten mit Anzeigenamen; GULTIGVON und GULTIGBIS werden entfernt</param>
    Public Shared Function GetMembers(ByVal kommissionId As String, _
                                       ByVal excludeNichtStändigeMembers As Boolean, _
                                       ByVal strDatumPer As String, _
                                       ByVal connectString As String, _
                                       Optional ByVal pGetFriendlyVersion As Boolean = False) As DataTable
        '----------------------------------------------------------------------------------------------
        Dim dt As DataTable
        Dim sql As String
        Dim conString As String = connectString
        ' An empty connection string returns Nothing before any query runs.
        If conString.Length = 0 Then Return Nothing
        ' A value that is not a date is reset to empty, and the filter loop below then treats an
        ' empty value as a check against today.
        If Not gecko.lib.Runtime.Check.IsDate(strDatumPer) Then
            strDatumPer = ""
        End If
        sql = "Select "

        ' The friendly variant selects display column names. It still needs GULTIGVON and
        ' GULTIGBIS for the date filter and removes them after that filter has run.
        If pGetFriendlyVersion Then
            sql &= "Org_Mitglieder.GULTIGVON, "
            sql &= "Org_Mitglieder.GULTIGBIS, "
            sql &= "Org_Rollen.BEZ As Rolle, "
            sql &= "Adresse.NACHNAME As Nachname, "
            sql &= "Adresse.RUFNAME As Vorname, "
            sql &= "Adresse.STRASSE As Strasse, "
            sql &= "Adresse.PLZ, "
            sql &= "Adresse.ORT As Ortschaft, "
            sql &= "Adresse.TEL As [Tel P], "
            sql &= "Adresse.FAX As [Tel G], "
            sql &= "Adresse.NATEL As Mobile, "
            sql &= "Adresse.EMAIL"
        Else
            ' The raw variant exposes the person ID under the name ID, together with the role ID
            ' and the address fields under their column names.
            sql &= "Org_Mitglieder.PERSON As ID, "
            sql &= "Org_Mitglieder.ROLLE, "
            sql &= "Org_Mitglieder.GULTIGVON, "
            sql &= "Org_Mitglieder.GULTIGBIS, "
            sql &= "Adresse.BEZ, "
            sql &= "Adresse.NACHNAME, "
            sql &= "Adresse.RUFNAME As VORNAME, "
            sql &= "Adresse.TEL, "
            sql &= "Adresse.FAX, "
            sql &= "Adresse.NATEL, "
            sql &= "Adresse.EMAIL, "
            sql &= "Adresse.STRASSE, "
            sql &= "Adresse.PLZ, "
            sql &= "Adresse.ORT, "
            sql &= "Org_Rollen.BEZ As ROLLE"
        End If
        sql &= " FROM (Org_Mitglieder"
        ' The INNER JOIN drops members without a matching Adresse row. The LEFT JOIN keeps members
        ' whose role is missing, with NULL in the role columns.
        sql &= " INNER JOIN Adresse ON Org_Mitglieder.PERSON=Adresse.ID)"
        sql &= " LEFT JOIN Org_Rollen ON Org_Mitglieder.ROLLE=Org_Rollen.ID"
        sql &= " WHERE Org_Mitglieder.ORGAN='" & SqlText(kommissionId) & "'"
        If excludeNichtStändigeMembers Then
            ' Members with INTERN = 1 are excluded. Under SQL comparison rules a NULL INTERN does
            ' not satisfy <>1 either, so those rows are dropped as well.
            sql &= " AND Org_Mitglieder.INTERN<>1"
        End If
        ' Rows are sorted by the role's SORT value, then by last name. Members without a role have
        ' a NULL SORT through the LEFT JOIN.
        sql &= " ORDER BY Org_Rollen.SORT, Adresse.NACHNAME"
        dt = gecko.lib.Data.Db.GetDataTable(sql, conString, gecko.lib.Data.Db.ConnectionType.Missing)

        If dt IsNot Nothing Then
            Dim strVon As String
            Dim strBis As String
            For Each rw As DataRow In dt.Rows
                strVon = gecko.lib.Runtime.Check.IsVar(rw("GULTIGVON"))
                strBis = gecko.lib.Runtime.Check.IsVar(rw("GULTIGBIS"))
                ' With no date, each bound is checked against today on its own, and a bound that
                ' is not a date sets no limit. Example: a member whose GULTIGVON is tomorrow is
                ' removed, while one whose GULTIGBIS is today stays, because only a GULTIGBIS
                ' before today fails.
                If strDatumPer.Length = 0 Then    '-- kein Datum angegeben; nur gültige ausgeben
                    '-------------------------- nicht mehr gültige disqualifizieren
                    If gecko.lib.Runtime.Check.IsDate(strVon) Then
                        If CDate(strVon) > Date.Today Then
                            rw.Delete()
                        End If
                    End If
                    If gecko.lib.Runtime.Check.IsDate(strBis) Then
                        If CDate(strBis) < Date.Today Then
                            rw.Delete()
                        End If
                    End If
                Else
                    ' With a date given, StammSatzIsValid decides from both bounds whether the row
                    ' is valid on that day.
                    If Not gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, strDatumPer) Then
                        rw.Delete()
                    End If
                End If
            Next
            With dt.Columns
                ' The columns are removed only after the loop, because the loop still reads both
                ' of them.
                If pGetFriendlyVersion Then
                    .Remove("GULTIGVON")
                    .Remove("GULTIGBIS")
                End If
            End With
            ' AcceptChanges removes the rows marked as deleted. Copy then hands back a new
            ' DataTable holding only the remaining rows and columns.
            dt.AcceptChanges()
            dt = dt.Copy
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Geburtsdatum ermitteln
    ''' </summary>
    ''' <param name="pFormatForWindows">true: Liste mit Spalte Name,Datum for Listview</param>
    ''' <param name="pOnlyMitarbeitende">true bei nur Mitarbeitende</param>
    ''' <remarks>pFormatForWindows = false; kombinierte Liste mit &lt;br&gt; und &lt;small&gt;</remarks>
    Public Shared Function GetGeburtstage( _
        ByVal pFormatForWindows As Boolean, _
        ByVal pOnlyMitarbeitende As Boolean, _
        ByVal pPlzFirma As String, _
        ByVal connectString As String) As DataTable
        '-------------------------------------------------------------------------------------------
        Dim dt As DataTable = Nothing
        ' Today, tomorrow and the day after are each written as two-digit day, dot, two-digit
        ' month. Example: day 5 of month 3 gives 05.03. The WHERE clause matches GEBDATUM text
        ' that starts with one of these, so a match does not depend on the year.
        Dim strMatchtoJetzt As String = Date.Today.Day.ToString.PadLeft(2, "0"c) & "." & _
                                        Date.Today.Month.ToString.PadLeft(2, "0"c)
        Dim strMatchtoMorgen As String = Date.Today.AddDays(1).Day.ToString.PadLeft(2, "0"c) & "." & _
                                        Date.Today.AddDays(1).Month.ToString.PadLeft(2, "0"c)
        Dim strMatchtoÜbermorgen As String = Date.Today.AddDays(2).Day.ToString.PadLeft(2, "0"c) & "." & _
                                        Date.Today.AddDays(2).Month.ToString.PadLeft(2, "0"c)

        Dim sql As String
        sql = "SELECT "
        sql &= "Adresse.BEZ1, "
        sql &= "Adresse.RUFNAME, "
        sql &= "Adresse.VORNAME, "
        sql &= "Adresse.NACHNAME, "
        sql &= "Adresse.GEBDATUM, "
        sql &= "Adresse.EMAIL, "
        sql &= "Adresse.ID, "
        sql &= "Adresse.TYP, "
        sql &= "Adresse.TODESDATUM, "
        sql &= "Adresse.GULTIGBIS, "
        sql &= "Adresse.PLZ"
        sql &= " FROM Adresse"
        sql &= " WHERE (Adresse.GEBDATUM LIKE '" & strMatchtoJetzt & "%'"
        sql &= " OR Adresse.GEBDATUM LIKE '" & strMatchtoMorgen & "%'"
        sql &= " OR Adresse.GEBDATUM LIKE '" & strMatchtoÜbermorgen & "%'"
        sql &= " )"
        ' The SQL admits TYP I, 1 and 2, while the PLZ filter applies only when the list is not
        ' limited to staff.
        If pOnlyMitarbeitende Then
            Dim strMatchtoTyp As String = "('I','1','2')"
            sql &= " AND Adresse.TYP IN " & strMatchtoTyp
        Else
            If pPlzFirma.Length <> 0 Then   'nur Firma mit PLZ selektieren; Mitarbeitende alle
                sql &= " And Adresse.PLZ='" & SqlText(pPlzFirma) & "'"
            End If
        End If
        sql = sql & " ORDER BY Adresse.GEBDATUM"
        ' A failed query leaves dt as Nothing, which is returned. An empty result gives an empty
        ' table with the chosen columns.
        Dim dt1 As DataTable = gecko.lib.Data.Db.GetDataTable(sql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
        If dt1 IsNot Nothing Then
            dt = New DataTable
            ' The Windows layout has NAME, GEBDATUM, ID and ALTER, and its GEBDATUM column holds
            ' the formatted weekday text, not the birth date. The web layout has one column with
            ' an HTML fragment per person.
            If pFormatForWindows Then
                With dt
                    .Columns.Add("NAME", Type.GetType("System.String"))
                    .Columns.Add("GEBDATUM", Type.GetType("System.String"))
                    .Columns.Add("ID", Type.GetType("System.String"))
                    .Columns.Add("ALTER", Type.GetType("System.Int16"))
                End With
            Else
                dt.Columns.Add("Liste", Type.GetType("System.String"))
            End If
            '-- gültige Person  ------------------------------------------------

            Dim strTypValue As String
            Dim strTodesdatum As String
            Dim strGültigBis As String
            Dim strGebdatum As String
            Dim strID As String
            Dim strBEZ As String
            Dim strNachname As String
            Dim strRufname As String
            Dim strEmail As String
            Dim strPLZ As String
            Dim isOK As Boolean
            For Each rw As DataRow In dt1.Rows
                '------------ Typ ---------------------------
                strTodesdatum = gecko.lib.Runtime.Check.IsVar(rw("TODESDATUM"))
                ' A person is skipped when a death date or a GULTIGBIS is recorded, or when
                ' GEBDATUM is not a valid date.
                If strTodesdatum.Length = 0 Then
                    strGültigBis = gecko.lib.Runtime.Check.IsVar(rw("GULTIGBIS"))
                    If strGültigBis.Length = 0 Then
                        strGebdatum = gecko.lib.Runtime.Check.IsVar(rw("GEBDATUM"))
                        If gecko.lib.Runtime.Check.IsDate(strGebdatum) Then
                            strTypValue = gecko.lib.Runtime.Check.IsVar(rw("TYP"))
                            strPLZ = gecko.lib.Runtime.Check.IsVar(rw("PLZ"))
                            strID = gecko.lib.Runtime.Check.IsVar(rw("ID"))
                            strBEZ = gecko.lib.Runtime.Check.IsVar(rw("BEZ1"))
                            strNachname = gecko.lib.Runtime.Check.IsVar(rw("NACHNAME"))
                            strRufname = gecko.lib.Runtime.Check.IsVar(rw("RUFNAME"))
                            ' The display name starts as BEZ1 and becomes Rufname plus Nachname
                            ' when both exist. VORNAME stands in when RUFNAME is empty.
                            If strRufname.Length = 0 Then
                                strRufname = gecko.lib.Runtime.Check.IsVar(rw("VORNAME"))
                            End If
                            If (strRufname.Length <> 0) And (strNachname.Length <> 0) Then
                                strBEZ = strRufname & " " & strNachname
                            End If
                            strEmail = gecko.lib.Runtime.Check.IsVar(rw("EMAIL"))
                            ' An invalid e-mail is cleared, so no mailto link is built for it
                            ' further down.
                            If strEmail.Length <> 0 Then
                                If Not gecko.lib.Runtime.Check.IsEmail(strEmail) Then
                                    strEmail = ""
                                End If
                            End If
                            '-------------------
                            isOK = True
                            If pOnlyMitarbeitende Then
                                If strTypValue <> "I" Then
                                    isOK = False
                                End If
                            Else
                                If pPlzFirma.Length <> 0 Then
                                    If pPlzFirma <> strPLZ Then
                                        isOK = False
                                    End If
                                End If
                            End If
                            If isOK Then
                                Dim blnHit As Boolean = False
                                Dim intAlter As Integer = 200
                                Dim strAlter As String = String.Empty
                                Dim tag As String = gecko.lib.Runtime.Extrakt.Datum(strGebdatum, "d")
                                Dim monat As String = gecko.lib.Runtime.Extrakt.Datum(strGebdatum, "m")
                                Try
                                    ' The birthday is rebuilt in the current year from day and
                                    ' month only, or in the next year when it has already passed.
                                    ' If CDate fails, for example for 29.02 in a year
                                    ' without that day, the Catch below skips the person silently.
                                    Dim datumGeb As Date = CDate(tag & "." & monat & "." & Date.Today.Year)
                                    ' Example: on the last day of a year, a birthday on the first
                                    ' day of the next month is first built as a past date. It then
                                    ' moves forward one year and equals tomorrow. After this step
                                    ' datumGeb is never before today.
                                    If datumGeb < Date.Today Then datumGeb = datumGeb.AddYears(1)
                                    If datumGeb >= Date.Today Then
                                        If datumGeb = Date.Today Then
                                            If strTypValue = "I" Then
                                                blnHit = True
                                            Else
                                                Dim differenz As Integer = Date.Today.Year - CDate(strGebdatum).Year
                                                If differenz = 50 Or differenz = 60 Or differenz = 70 Or differenz = 80 Or differenz = 90 Or differenz >= 100 Then
                                                    blnHit = True
                                                    intAlter = differenz
                                                End If
                                            End If
                                        ElseIf (Date.Today.DayOfWeek = DayOfWeek.Friday) And _
                                           strTypValue = "I" Then
                                            ' The weekday text uses de-CH formatting. The Windows
                                            ' variant uses the short month name, and the web
                                            ' variant uses the full month name inside a small tag
                                            ' after a line break.
                                            Dim cultureInfo = New System.Globalization.CultureInfo("de-CH")
                                            If pFormatForWindows Then
                                                strAlter = datumGeb.ToString("dddd, d. MMM", cultureInfo)
                                            Else
                                                strAlter = "<br /><small> [" & datumGeb.ToString("dddd, d. MMMM", cultureInfo) & "]</small>"
                                            End If
                                            If datumGeb = Date.Today.AddDays(1) Then
                                                blnHit = True
                                            ElseIf datumGeb = Date.Today.AddDays(2) Then
                                                blnHit = True
                                            End If
                                        End If
                                    End If
                                    ' A row is added only when there is a hit and a display name
                                    ' is present.
                                    If (blnHit And strBEZ.Length <> 0) Then
                                        Dim row As DataRow = dt.NewRow
                                        ' ALTER holds the round age for a non-staff hit and keeps
                                        ' its starting value for staff hits. GEBDATUM stays empty
                                        ' for birthdays today, because strAlter is set only in the
                                        ' Friday branch.
                                        If pFormatForWindows Then
                                            row(0) = strBEZ
                                            row(1) = strAlter
                                            row(2) = strID
                                            row(3) = intAlter
                                        Else
                                            ' The name is HTML-encoded, but strAlter is appended
                                            ' as markup. With a valid e-mail the entry is wrapped
                                            ' in a mailto link that opens in a new window and
                                            ' carries a preset subject.
                                            If strEmail.Length <> 0 Then
                                                Dim htmlString As String = "<a href=" & """" & "mailto:" & strEmail
                                                htmlString &= "?subject=Alles Gute zum Geburtstag" & """" & " target='_blank' title='Gratuliere dieser Person'>"
                                                htmlString &= System.Net.WebUtility.HtmlEncode(strBEZ) & strAlter
                                                htmlString &= "</a>"
                                                row(0) = htmlString
                                            Else
                                                row(0) = System.Net.WebUtility.HtmlEncode(strBEZ) & strAlter
                                            End If
                                        End If
                                        dt.Rows.Add(row)
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Organe/Behörden: Stundenansatz 1
    ''' Ansatz über Mitglied oder Person/Rolle)
    ''' </summary>
    Public Shared ReadOnly Property AnsatzStunde(ByVal strOrganID As String, _
                                                 ByVal strPersonID As String, _
                                                 ByVal strDatumPer As String, _
                                                 ByVal connectString As String) As Double
        Get
            '----------------------------------------------------------------------------------------------
            Dim dValue As Double = 0
            Dim sql As String
            Dim dt As DataTable
            ' Member rows for this organ and person are joined to their role in the WHERE clause.
            ' A membership without a matching role therefore returns no row, and the rate stays 0.
            sql = "Select "
            sql &= "Org_Mitglieder.ANSATZ1 As AnsatzMitglied, "
            sql &= "Org_Mitglieder.GULTIGVON, "
            sql &= "Org_Mitglieder.GULTIGBIS, "
            sql &= "Org_Mitglieder.ROLLE, "
            sql &= "Org_Rollen.ANSATZ As AnsatzRolle"
            sql &= " From Org_Mitglieder, Org_Rollen"
            sql &= " Where (Org_Mitglieder.ROLLE=Org_Rollen.ID)"
            sql &= " And Org_Mitglieder.ORGAN='" & SqlText(strOrganID) & "'"
            sql &= " And Org_Mitglieder.PERSON='" & SqlText(strPersonID) & "'"
            dt = gecko.lib.Data.Db.GetDataTable(sql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                Dim strVon As String
                Dim strBis As String
                For Each rw As DataRow In dt.Rows
                    strVon = gecko.lib.Runtime.Check.IsVar(rw("GULTIGVON"))
                    strBis = gecko.lib.Runtime.Check.IsVar(rw("GULTIGBIS"))
                    ' Without a date, the first row valid today is taken. Empty bounds count as
                    ' open, and today itself is valid on both ends.
                    If strDatumPer.Length = 0 Then    '-- kein Datum angegeben; nur gültige ausgeben
                        ' The first row that passes the validity check supplies the rate and ends
                        ' the loop. No ORDER BY is given, so when several rows pass, the row order
                        ' from the database decides.
                        If gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, "") Then
                            ' "ANSATZ" is the column AnsatzFetchValue reads from Org_RolleAnsatz
                            ' when the member row has no rate of its own.
                            dValue = AnsatzFetchValue(rw, "ANSATZ", strDatumPer, connectString)
                            Exit For
                        End If
                    Else
                        If gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, strDatumPer) Then
                            dValue = AnsatzFetchValue(rw, "ANSATZ", strDatumPer, connectString)
                            Exit For
                        End If
                    End If
                Next
            End If
            ' The result is 0 when no row is found or no row is valid.
            Return dValue
        End Get
    End Property
    ''' <summary>
    ''' Organe/Behörden: Stundenansatz 2
    ''' Ansatz über Mitglied oder Person/Rolle)
    ''' </summary>
    Public Shared ReadOnly Property AnsatzSeite(ByVal strOrganID As String, _
                                                  ByVal strPersonID As String, _
                                                 ByVal strDatumPer As String, _
                                                 ByVal connectString As String) As Double
        Get
            Dim dValue As Double = 0
            Dim sql As String = ""
            Dim dt As DataTable
            ' This is the same lookup as AnsatzStunde, but for the second rate: ANSATZ2 on the
            ' member, on the role and in Org_RolleAnsatz.
            sql &= "Select "
            sql &= "Org_Mitglieder.ANSATZ2 As AnsatzMitglied, "
            sql &= "Org_Mitglieder.GULTIGVON, "
            sql &= "Org_Mitglieder.GULTIGBIS, "
            sql &= "Org_Mitglieder.ROLLE, "
            sql &= "Org_Rollen.ANSATZ2 As AnsatzRolle"
            sql &= " From Org_Mitglieder, Org_Rollen"
            sql &= " Where (Org_Mitglieder.ROLLE=Org_Rollen.ID)"
            sql &= " And Org_Mitglieder.ORGAN='" & SqlText(strOrganID) & "'"
            sql &= " And Org_Mitglieder.PERSON='" & SqlText(strPersonID) & "'"
            dt = gecko.lib.Data.Db.GetDataTable(sql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                Dim strVon As String
                Dim strBis As String
                For Each rw As DataRow In dt.Rows
                    strVon = gecko.lib.Runtime.Check.IsVar(rw("GULTIGVON"))
                    strBis = gecko.lib.Runtime.Check.IsVar(rw("GULTIGBIS"))
                    If strDatumPer.Length = 0 Then
                        '-- kein Datum angegeben; nur gültige ausgeben
                        If gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, "") Then
                            ' Passing "ANSATZ2" makes any history lookup in AnsatzFetchValue read
                            ' the second rate column.
                            dValue = AnsatzFetchValue(rw, "ANSATZ2", strDatumPer, connectString)
                            Exit For
                        End If
                    Else
                        If gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, strDatumPer) Then
                            dValue = AnsatzFetchValue(rw, "ANSATZ2", strDatumPer, connectString)
                            Exit For
                        End If
                    End If
                Next
            End If
            Return dValue
        End Get
    End Property
    '---------------------------------------------
    Private Shared Function AnsatzFetchValue(ByVal drSrc As DataRow, _
                                            ByVal colName As String, _
                                            ByVal pDatumPer As String, _
                                            ByVal connectString As String) As Double
        ' drSrc must carry the aliases AnsatzMitglied, AnsatzRolle and ROLLE that the queries in
        ' AnsatzStunde and AnsatzSeite set. Empty or non-numeric values count as 0.
        Dim dAnsatz As Double = 0
        Dim strValue As String = gecko.lib.Runtime.Check.IsVar(drSrc("AnsatzMitglied"))
        If gecko.lib.Runtime.Check.IsNumeric(strValue) Then
            dAnsatz = CDbl(strValue)
        End If
        Dim dRolle As Double = 0
        strValue = gecko.lib.Runtime.Check.IsVar(drSrc("AnsatzRolle"))
        If gecko.lib.Runtime.Check.IsNumeric(strValue) Then
            dRolle = CDbl(strValue)
        End If
        ' A member rate of 0 falls through to the dated role rates. These are looked up only when
        ' pDatumPer is a valid date and the member has a role ID.
        If dAnsatz = 0 Then
            Dim strRolleID As String = gecko.lib.Runtime.Check.IsVar(drSrc("ROLLE"))
            If gecko.lib.Runtime.Check.IsDate(pDatumPer) And strRolleID.Length <> 0 Then
                Dim sql As String = "SELECT " & colName & ", DATUM"
                sql &= " FROM Org_RolleAnsatz"
                sql &= " WHERE ROLLE='" & SqlText(strRolleID) & "'"
                sql &= " Order By DATSORT Asc"
                Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(sql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
                If dt IsNot Nothing Then
                    Dim strDatum As String
                    ' Rows are read in ascending DATSORT order, and each row dated on or before
                    ' pDatumPer overwrites dAnsatz, so the last such row wins. Example: rates 80
                    ' and 90 dated T1 and T2, with T1 before T2, give 90 after T2 and 80 between
                    ' them. A later non-numeric value does not reset an earlier one.
                    For Each rw As DataRow In dt.Rows
                        strDatum = gecko.lib.Runtime.Check.IsVar(rw("DATUM"))
                        If gecko.lib.Runtime.Check.IsDate(strDatum) Then
                            If CDate(pDatumPer) >= CDate(strDatum) Then
                                strValue = gecko.lib.Runtime.Check.IsVar(rw(colName))
                                If gecko.lib.Runtime.Check.IsNumeric(strValue) Then
                                    dAnsatz = CDbl(strValue)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' If neither the member nor the dated role rates give a nonzero value, the role's base
        ' rate is returned, and that may also be 0.
        If dAnsatz = 0 Then
            dAnsatz = dRolle
        End If
        Return dAnsatz
    End Function
    ''' <summary>
    ''' Organe/Behörden: rolle_Bezeichnung zu person im organ für datum gültig anzeigen
    ''' </summary>
    Public Shared ReadOnly Property RolleBezeichnung(ByVal strOrganID As String, _
                                                     ByVal strPersonID As String, _
                                                     ByVal strDatumPer As String, _
                                                     ByVal connectString As String) As String
        Get
            '----------------------------------------------------------------------------------------------
            Dim strValue As String = ""
            Dim sql As String = ""
            Dim dt As DataTable
            ' The result is the BEZ of the role from the first membership row of this person in
            ' this organ that passes StammSatzIsValid for the given day, or for an empty date when
            ' none is given. It is an empty string when no row qualifies.
            sql &= "SELECT "
            sql &= "Org_Mitglieder.GULTIGVON, "
            sql &= "Org_Mitglieder.GULTIGBIS, "
            sql &= "Org_Rollen.BEZ"
            sql &= " From Org_Mitglieder, Org_Rollen"
            sql &= " Where (Org_Mitglieder.ROLLE=Org_Rollen.ID)"
            sql &= " And Org_Mitglieder.ORGAN='" & SqlText(strOrganID) & "'"
            sql &= " And Org_Mitglieder.PERSON='" & SqlText(strPersonID) & "'"
            dt = gecko.lib.Data.Db.GetDataTable(sql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)
            If dt IsNot Nothing Then
                Dim strVon As String
                Dim strBis As String
                For Each rw As DataRow In dt.Rows
                    strVon = gecko.lib.Runtime.Check.IsVar(rw("GULTIGVON"))
                    strBis = gecko.lib.Runtime.Check.IsVar(rw("GULTIGBIS"))
                    If strDatumPer.Length = 0 Then    '-- kein Datum angegeben; nur gültige ausgeben
                        If gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, "") Then
                            strValue = gecko.lib.Runtime.Check.IsVar(rw("BEZ"))
                            Exit For
                        End If
                    Else
                        If gecko.lib.Runtime.Check.StammSatzIsValid(strVon, strBis, strDatumPer) Then
                            strValue = gecko.lib.Runtime.Check.IsVar(rw("BEZ"))
                            Exit For
                        End If
                    End If
                Next
            End If
            Return strValue
        End Get
    End Property
    '--------------------------------------
    Private Shared Function GetValue(ByVal strColumnBEZ As String, _
                                           ByVal strOrganID As String, _
                                           ByVal strPersonID As String, _
                                           ByVal connectString As String) As String
        ' Single value von Organe Mitglied 
        Dim sql As String
        Dim data As ArrayList
        ' strColumnBEZ is inserted into the SQL as it stands, so it must be a column name such as
        ' one of the Mitglied constants. Only the two IDs go through SqlText.
        sql = "SELECT " & strColumnBEZ & " FROM Org_Mitglieder"
        sql &= " WHERE Org_Mitglieder.ORGAN='" & SqlText(strOrganID) & "'"
        sql &= " And Org_Mitglieder.PERSON='" & SqlText(strPersonID) & "'"
        data = gecko.lib.Data.Db.LoadDataArray(sql, connectString)
        If data IsNot Nothing Then
            ' The first entry of the loaded list is returned, or an empty string when the list is
            ' Nothing or empty.
            If data.Count <> 0 Then
                Dim strValue As String = gecko.lib.Runtime.Check.IsVar(data(0))
                Return strValue
            End If
        End If
        Return ""
    End Function
    '--------------------------------------
    Private Shared Function SqlText(ByVal value As String) As String
        ' Hochkomma für SQL-Textliterale verdoppeln
        If value Is Nothing Then Return ""
        ' Example: ab'c becomes ab''c, which the database reads back as ab'c inside the
        ' surrounding quotes.
        Return value.Replace("'", "''")
    End Function


#Region "Konstanten Organisator"


    ''' <summary>
    ''' Konstanten in Org_Mitglieder
    ''' </summary>
    Structure Mitglied
        '------------------------------------------      
        Public dummy As String
        ''' <summary>
        ''' These are the column names of Org_Mitglieder used in the queries above. The instance
        ''' field dummy is there because a Visual Basic Structure must declare at least one instance
        ''' member.
        ''' </summary>
        Public Const OrganID As String = "ORGAN"
        Public Const RolleID As String = "ROLLE"
        Public Const PersonID As String = "PERSON"
        Public Const Funktion As String = "FUNKTION"
        Public Const GültigVon As String = "GULTIGVON"
        Public Const GültigBis As String = "GULTIGBIS"
        Public Const Ansatz1 As String = "ANSATZ1"
        Public Const Ansatz2 As String = "ANSATZ2"
        Public Const Intern As String = "INTERN"
        'Sekundär
        Public Const RolleBEZ As String = "RolleBEZ"
        Public Const PersonBEZ As String = "PersonBEZ"
        Public Const PersonNachname As String = "pNachname"
        Public Const PersonVorname As String = "pVorname"
        Public Const PersonTelPrivat As String = "pTelP"
        Public Const PersonTelGeschäft As String = "pTelG"
        Public Const PersonNatel As String = "pNatel"
        Public Const PersonEmail As String = "pEmail"
        Public Const PersonStrasse As String = "pStrasse"
        Public Const PersonPlz As String = "pPLZ"
        Public Const PersonOrt As String = "pOrt"
        Public Const PersonFunktion As String = "pFunktion"
        Public Const PersonAnrede As String = "pAnrede"
        Public Const PersonBankname As String = "pBank"
        Public Const PersonBankkonto As String = "pBankKto"
        Public Const PersonPcKonto As String = "pPCKto"
        Public Const PersonGebDatum As String = "pGebDatum"
        Public Const PersonKreditorNr As String = "pKreditorNr"
        Public Const PersonPartei As String = "pPartei"
    End Structure

    ''' <summary>
    ''' Konstanten in Org_Organe
    ''' </summary>
    Structure Organ
        ''' <summary>
        ''' dummy meets the instance-member rule for structures, and the constants name columns of
        ''' Org_Organe.
        ''' </summary>
        Public dummy As String
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const GÜLTIGVON As String = "GULTIGVON"
        Public Const GÜLTIGBIS As String = "GULTIGBIS"
        Public Const GRUPPE As String = "GRUPPE"
        Public Const SORT As String = "SORT"

        Public Const GruppeBezeichnung As String = "iBezeichnung"
    End Structure

    ''' <summary>
    ''' COnstanten in Org_Rollen
    ''' </summary>
    Structure Rolle
        Public dummy As String
        ''' <summary>
        ''' ANSATZ1 maps to the column ANSATZ, which is the role rate AnsatzStunde reads. ANSATZ2 is
        ''' the role rate AnsatzSeite reads.
        ''' </summary>
        Public Const ID As String = "ID"
        Public Const BEZ As String = "BEZ"
        Public Const ANSATZ1 As String = "ANSATZ"
        Public Const ANSATZ2 As String = "ANSATZ2"
        Public Const SORT As String = "SORT"
    End Structure

    ''' <summary>
    ''' Konstanten in Org_RolleAnsatz
    ''' </summary>
    Structure RolleAnsatz
        Public dummy As String
        ''' <summary>
        ''' ANSATZ1 and ANSATZ2 are the colName values AnsatzFetchValue reads from Org_RolleAnsatz,
        ''' where DATUM orders a role's rates over time.
        ''' </summary>
        Public Const ID As String = "ID"
        Public Const RolleID As String = "ROLLE"
        Public Const DATUM As String = "DATUM"
        Public Const ANSATZ1 As String = "ANSATZ"
        Public Const ANSATZ2 As String = "ANSATZ2"
    End Structure

#End Region


End Class
End Namespace
