' Computes time-report figures for employees from the Stunden and Stamm tables: daily and monthly
' hour totals, target hours, hourly rates, account-assignment checks and posting locks. Each query
' is built as concatenated SQL text, with string values passed through SqlText, and sent through
' gecko.runtime.DataLayer using the shared provider type. Several methods chain fallbacks.
' StdAnsatz tries project, yearly and master rates in turn. BucheVerfallGLZ reads a saldo, walks
' through the months, calls StdAnsatz and saves a Stunden.Item. Settings come from a
' CurrentParameter, which callers pass in or KontoIsGesperrt builds itself.
Imports gecko.runtime
Imports gecko.runtime.DataLayer
Imports gecko.lib.Karteien.Mandant

Namespace Rapport
''' <summary>
''' Shared query helpers; every database call goes through the SQL Server provider in pt.
''' </summary>
Public Class Data
    ''' <summary>
    ''' Provider type handed to every DataLayer call in the class. It is Shared and not ReadOnly, so
    ''' assigning it changes the provider for every method and every caller at once.
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer

    ''' <summary>
    ''' Escapes a value for single-quoted SQL literals and DataTable.Select filters by doubling each
    ''' apostrophe, so a'b becomes a''b. Nothing becomes an empty string, so the concatenations
    ''' below never receive a null.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Sums MENGE over one employee's Stunden rows for one date. Rows with LC 'J' are skipped, and
    ''' only VERRECH 'N' or 'A' is kept. A sum that Validation.IsDouble rejects, such as the NULL
    ''' produced when no rows match, leaves the result at 0.0.
    ''' </summary>
    Public Shared ReadOnly Property TagesTotal(strMitarbeiterID As String, strDatum As Date, connectString As String) As Double
        Get
            Dim strSql As String
            Dim total As Double = 0.0

            strSql = "SELECT SUM(MENGE) AS Stunden"
            strSql &= " FROM Stunden"
            strSql &= " WHERE RESSOURCE='" & SqlText(strMitarbeiterID) & "'"
            strSql &= " AND LC<>'J'"
            ' DATUM is compared as text, so the dd.MM.yyyy rendering must match how dates are
            ' stored. Day 5 of month 3 renders as '05.03.' followed by the four-digit year.
            strSql &= " AND DATUM='" & strDatum.ToString("dd.MM.yyyy") & "'"
            strSql &= " AND VERRECH IN ('N', 'A')"

            ' The scalar comes back as text and is parsed only after it validates as a double.
            ' Otherwise total keeps its initial 0.0.
            Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt)
            If Validation.IsDouble(str) Then
                total = System.Convert.ToDouble(str)
            End If

            Return total
        End Get
    End Property

    ''' <summary>
    ''' Same daily sum as TagesTotal, restricted to hours whose account has a Stamm row of TYP 'K'
    ''' in the same BEREICH with VCODE 'V', 'P' or 'I'. The VERRECH filter of TagesTotal is not
    ''' applied here.
    ''' </summary>
    Public Shared ReadOnly Property TagesTotalAnwesend(strMitarbeiterID As String, strDatum As Date, connectString As String) As Double
        Get
            Dim strSql As String

            strSql = "SELECT SUM(Stunden.MENGE) AS Stunden"
            strSql &= " FROM Stunden"
            ' The inner join drops hour rows whose KONTO has no matching Stamm account in the same
            ' BEREICH, so such rows never contribute to the sum.
            strSql &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH AND Stunden.KONTO=Stamm.ID AND Stamm.TYP='K')"
            strSql &= " WHERE Stunden.LC<>'J'"
            strSql &= " AND Stunden.RESSOURCE='" & SqlText(strMitarbeiterID) & "'"
            strSql &= " AND Stunden.DATUM='" & strDatum.ToString("dd.MM.yyyy") & "'"
            strSql &= " AND Stamm.VCODE IN ('V', 'P', 'I')"

            Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt)
            If Validation.IsDouble(str) Then
                Return CDbl(str)
            End If

            Return 0.0
        End Get
    End Property

    ''' <summary>
    ''' Sums one day's hours for the employee, limited to the accounts that
    ''' Leistungsart.KontoAbsenzen returns for the area. That list is appended verbatim after IN, so
    ''' it has to arrive as a ready SQL list, for example ('A1','A2').
    ''' </summary>
    Public Shared ReadOnly Property TotalStdABS(bereichID As String, strMitarbeiterID As String, strDatum As Date, connectString As String) As Double
        Get
            Dim strSql As String
            Dim total As Double = 0.0
            Dim strKonten As String

            strKonten = gecko.lib.Karteien.Leistungsart.KontoAbsenzen(bereichID, connectString)
            ' An empty account list means no IN clause could be formed, so 0 is returned without
            ' running a query.
            If strKonten.Length = 0 Then
                Return total
            End If

            strSql = "SELECT SUM(Stunden.MENGE) AS Stunden"
            strSql &= " FROM Stunden"
            strSql &= " WHERE Stunden.LC<>'J'"
            strSql &= " AND Stunden.RESSOURCE='" & SqlText(strMitarbeiterID) & "'"
            strSql &= " AND Stunden.DATUM='" & strDatum.ToString("dd.MM.yyyy") & "'"
            strSql &= " AND Stunden.VERRECH IN ('N', 'A')"
            strSql &= " AND Stunden.KONTO IN " & strKonten

            Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt)
            If Validation.IsDouble(str) Then
                total = CDbl(str)
            End If

            Return total
        End Get
    End Property

    ''' <summary>
    ''' Decides whether benutzerID is barred from editing the reports of mitarbeiterID. An empty
    ''' employee ID is never barred, and neither is the user's own employee record. For another
    ''' employee's reports, a user whom HasZugriff denies for area 'rEditFremdeRapp' and function
    ''' 'XEDIT' gets True. When access is granted, the function reaches its end without a Return and
    ''' yields the Boolean default False.
    ''' </summary>
    Public Shared Function EditierenIstGesperrt(mitarbeiterID As String, benutzerID As String, connectString As String) As Boolean
        If mitarbeiterID.Length = 0 Then
            Return False
        End If

        ' Resolves the user to an employee ID, so that a user opening their own reports matches
        ' mitarbeiterID and passes.
        Dim id As String = Karteien.Mitarbeiter.MitarbeiterID(benutzerID, False, connectString)
        If mitarbeiterID = id Then
            Return False
        End If

        Dim retval As Boolean
        Dim appBereich As String
        Dim appFunction As String
        appBereich = "rEditFremdeRapp"
        appFunction = "XEDIT"
        retval = Sicherheit.Zugriff.HasZugriff(benutzerID, appBereich, appFunction, "", connectString)
        If retval = False Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when postings to kontoID are locked. When canEditRecGesperrt is True, every
    ''' other check is bypassed. Otherwise the GLZ expiry and GLZ credit accounts from the
    ''' parameters are always locked. The remaining rules apply only when RappKontierungAbwGesperrt
    ''' is set, and then they lock accounts whose code from Leistungsart.VerrechnungsCode is F, U,
    ''' C, B, K, G or T.
    ''' </summary>
    Public Shared Function KontoIsGesperrt(kontoID As String, bereichID As String, canEditRecGesperrt As Boolean,
                                           connectString As String,
                                           Optional ByVal params As CurrentParameter = Nothing) As Boolean
        If canEditRecGesperrt = True Then
            Return False
        End If
        ' Callers that check many accounts can pass a preloaded CurrentParameter. Otherwise a new
        ' one is built for group RAPP on every call.
        If params Is Nothing Then
            params = New CurrentParameter(GruppeCd.RAPP, connectString)
        End If

        'GLZ-Konti
        If kontoID = params.RappKtoVerfallGLZ Or kontoID = params.RappKtoGutschriftGLZ Then
            Return True
        End If

        ' With RappKontierungAbwGesperrt false, only the two GLZ accounts checked above stay
        ' locked.
        If params.RappKontierungAbwGesperrt = False Then
            Return False
        End If

        Dim strVerrech As String
        ' The code comparisons are case-sensitive, so a lowercase letter matches no branch and
        ' ends in False.
        strVerrech = Karteien.Leistungsart.VerrechnungsCode(kontoID, bereichID, connectString)
        If strVerrech = "F" Or strVerrech = "U" Then
            'Fremdprojekte, Unterprojekte
            Return True
        ElseIf strVerrech = "C" Or strVerrech = "B" Then
            'Kompensationen
            Return True
        ElseIf strVerrech = "K" Or strVerrech = "G" Then
            'Korrekturen
            Return True
        ElseIf strVerrech = "T" Then
            'Not Bez
            Return True
        End If

        ' Any other code, including an empty string, leaves the account open.
        Return False
    End Function

    '[gibt die fehlerhaften Eintragungen] zurück
    Public Shared Function GetFehlerhafteEintragungen(mitarbeiterID As String, connectString As String) As DataTable
        ' Lists one employee's faulty hour entries. Each Stunden row lands in at most one
        ' category, tested in this order: a bad date; an account missing from Stamm for its area;
        ' both KOST and KTR filled; neither filled while the account's KORE is not 'N'. The last
        ' two tests run only when the client requires cost accounting. Values are copied as text
        ' into a new six-column table, with the reason in NOTIZ.
        Dim DtStamm As DataTable
        Dim dtHidSun As DataTable
        Dim strSql As String
        Dim koPflichtig As Boolean

        ' Read once before the loop. This flag switches the KOST/KTR tests on or off for every
        ' row.
        koPflichtig = gecko.lib.Karteien.Mandant.RappKorePflichtig(connectString)
        'Bereich/Konto/Kostenrechnung
        strSql = "SELECT ID"
        strSql &= ", BEREICH"
        strSql &= ", KORE"
        strSql &= " FROM Stamm"
        strSql &= " WHERE TYP='K'"
        strSql &= " ORDER BY BEREICH,ID"

        ' All accounts are loaded once, so each hour row is matched in memory with Select instead
        ' of one query per row. If this returns Nothing, the account and KOST/KTR tests are
        ' skipped for every row, and only the date test runs.
        DtStamm = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt)

        strSql = "SELECT ID"
        strSql &= ", DATUM"
        strSql &= ", KOST"
        strSql &= ", KTR"
        strSql &= ", KONTO"
        strSql &= ", BUCHTXT"
        strSql &= ", MENGE"
        strSql &= ", BEREICH"
        strSql &= " FROM Stunden"
        strSql &= " WHERE RESSOURCE='" & SqlText(mitarbeiterID) & "'"
        strSql &= " AND LC<>'J'"
        ' Sorted by DATSORT descending, so the newest entries come first in the returned table.
        strSql &= " ORDER BY DATSORT DESC"

        dtHidSun = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt)

        ' Without hour data, Nothing is returned rather than an empty table, so callers must
        ' handle both.
        If dtHidSun Is Nothing Then Return Nothing

        ' Every column is typed as String, so each value is stored as the text Format.ToString
        ' produced, including MENGE.
        Dim StundenView As New DataTable

        With StundenView
            .Columns.Add("ID", Type.GetType("System.String"))
            .Columns.Add("DATUM", Type.GetType("System.String"))
            .Columns.Add("KONTO", Type.GetType("System.String"))
            .Columns.Add("BUCHTXT", Type.GetType("System.String"))
            .Columns.Add("MENGE", Type.GetType("System.String"))
            .Columns.Add("NOTIZ", Type.GetType("System.String"))
        End With

        For Each recS As DataRow In dtHidSun.Rows
            Dim dr As DataRow
            Dim DatumStunden As String
            Dim KontoStunden As String
            Dim BereichStunden As String
            Dim Filter As String
            Dim xFilter As DataRow()
            Dim KOST As String
            Dim KTR As String
            Dim KORE As String

            'Fehlerhaft falsches Buchungsdatum
            DatumStunden = gecko.runtime.Format.ToString(recS("DATUM"))
            ' The date text is dd.MM.yyyy, so characters 6-7 are the first two year digits. For
            ' example, "20" in a four-digit year starting with 20. Any year outside 19xx or 20xx
            ' is flagged, and so is a text of six or seven characters, which holds no such year.
            If DatumStunden.Length >= 6 AndAlso (DatumStunden.Length < 8 OrElse (DatumStunden.Substring(6, 2) <> "19" And DatumStunden.Substring(6, 2) <> "20")) Then
                ' Each fault branch copies the same five source fields and differs only in the
                ' NOTIZ text.
                dr = StundenView.NewRow
                dr.Item("ID") = gecko.runtime.Format.ToString(recS("ID"))
                dr.Item("DATUM") = gecko.runtime.Format.ToString(recS("DATUM"))
                dr.Item("KONTO") = gecko.runtime.Format.ToString(recS("KONTO"))
                dr.Item("MENGE") = gecko.runtime.Format.ToString(recS("MENGE"))
                dr.Item("BUCHTXT") = gecko.runtime.Format.ToString(recS("BUCHTXT"))
                dr.Item("NOTIZ") = "Falsches Buchungsdatum"
                StundenView.Rows.Add(dr)
            Else
                'Fehlerhaft Id nicht definiert
                If DtStamm IsNot Nothing Then
                    KontoStunden = gecko.runtime.Format.ToString(recS("KONTO"))
                    BereichStunden = gecko.runtime.Format.ToString(recS("BEREICH"))
                    ' Both values are escaped, because Select parses quoted literals like SQL.
                    ' Account 10 in area A gives the filter ID='10' And BEREICH='A'.
                    Filter = "ID='" & SqlText(KontoStunden) & "' And BEREICH='" & SqlText(BereichStunden) & "'"
                    xFilter = DtStamm.Select(Filter)
                    ' No Stamm row for this account and area means the entry points to an
                    ' undefined account.
                    If xFilter.Length = 0 Then
                        dr = StundenView.NewRow
                        dr.Item("ID") = gecko.runtime.Format.ToString(recS("ID"))
                        dr.Item("DATUM") = gecko.runtime.Format.ToString(recS("DATUM"))
                        dr.Item("KONTO") = gecko.runtime.Format.ToString(recS("KONTO"))
                        dr.Item("MENGE") = gecko.runtime.Format.ToString(recS("MENGE"))
                        dr.Item("BUCHTXT") = gecko.runtime.Format.ToString(recS("BUCHTXT"))
                        dr.Item("NOTIZ") = "ID Leistungsart nicht definiert"
                        StundenView.Rows.Add(dr)
                    Else
                        If koPflichtig = True Then
                            'Fehlerhaft Doppelkontierung Kostennummer oder Träger
                            KOST = gecko.runtime.Format.ToString(recS("KOST"))
                            KTR = gecko.runtime.Format.ToString(recS("KTR"))
                            ' Filling both KOST and KTR counts as a double assignment. Filling
                            ' exactly one of them passes without a message.
                            If KOST.Length <> 0 And KTR.Length <> 0 Then
                                dr = StundenView.NewRow
                                dr.Item("ID") = gecko.runtime.Format.ToString(recS("ID"))
                                dr.Item("DATUM") = gecko.runtime.Format.ToString(recS("DATUM"))
                                dr.Item("KONTO") = gecko.runtime.Format.ToString(recS("KONTO"))
                                dr.Item("MENGE") = gecko.runtime.Format.ToString(recS("MENGE"))
                                dr.Item("BUCHTXT") = gecko.runtime.Format.ToString(recS("BUCHTXT"))
                                dr.Item("NOTIZ") = "Doppelkontierung Kostenrechnung"
                                StundenView.Rows.Add(dr)
                            ElseIf KOST.Length = 0 And KTR.Length = 0 Then
                                'Fehlerhaft Kontierung Kostenrechnung fehlt
                                KORE = gecko.runtime.Format.ToString(xFilter(0).Item("KORE"))
                                ' Any KORE other than 'N' (in either case), including an empty
                                ' value, requires an assignment, so the entry is reported.
                                If KORE.ToUpper <> "N" Then
                                    dr = StundenView.NewRow
                                    dr.Item("ID") = gecko.runtime.Format.ToString(recS("ID"))
                                    dr.Item("DATUM") = gecko.runtime.Format.ToString(recS("DATUM"))
                                    dr.Item("KONTO") = gecko.runtime.Format.ToString(recS("KONTO"))
                                    dr.Item("MENGE") = gecko.runtime.Format.ToString(recS("MENGE"))
                                    dr.Item("BUCHTXT") = gecko.runtime.Format.ToString(recS("BUCHTXT"))
                                    dr.Item("NOTIZ") = "Fehlende Kontierung Kostenrechnung"
                                    StundenView.Rows.Add(dr)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return StundenView
    End Function

    ''' <summary>
    ''' Validates the KOST/KTR assignment of a posting. Returns the first error text found, or an
    ''' empty string when the assignment passes. A project's own S or T rule replaces the account's
    ''' rule. Otherwise the account's KoreKontierung decides: S needs KOST, T needs KTR, J needs at
    ''' least one, N forbids both. The checks stop at the first failure.
    ''' </summary>
    Public Shared Function CheckKoreKontierungWindowsClient(bereichID As String, kontoID As String,
                                                 projektID As String, _kostenstelleID As String, _kostenträgerID As String,
                                                 connectString As String) As String
        Dim error_message As String = String.Empty
        Dim bereich As String = bereichID.Trim
        Dim konto As String = kontoID.Trim
        Dim projekt As String = projektID.Trim
        Dim koSt As String = _kostenstelleID.Trim
        Dim koTr As String = _kostenträgerID.Trim

        ' A single or double dash from the input is treated as an empty selection for all three
        ' fields.
        If projekt = "-" Or projekt = "--" Then projekt = ""
        If koSt = "-" Or koSt = "--" Then koSt = ""
        If koTr = "-" Or koTr = "--" Then koTr = ""

        ' Setting both KOST and KTR is rejected before any lookup, whatever the project or account
        ' rules say.
        If koSt.Length <> 0 And koTr.Length <> 0 Then
            error_message = "Doppelkontierung Kostenrechnung nicht möglich."
            Return error_message
        End If

        ' Stays True unless the project supplies an S or T rule, so the account rule is consulted
        ' only as a fallback.
        Dim fInLeistung As Boolean = True

        'Kontierung Projekt
        If projekt.Length <> 0 Then
            Dim strKORE As String = Karteien.Auftrag.KoreKontierung(projekt, bereich, connectString)
            ' Only S and T from the project are binding. Any other project value, including empty,
            ' falls through to the account check.
            If strKORE = "S" Or strKORE = "T" Then
                Dim strKonto As String
                strKonto = Karteien.Auftrag.KoreKonto(projekt, bereich, connectString)
                If strKORE = "S" Then
                    ' The entered value must equal the project's KoreKonto exactly after trimming.
                    ' A project requiring 4000 rejects 4001, and it also rejects an empty entry.
                    If koSt <> strKonto Then
                        error_message = "Kontierung KORE falsch."
                        error_message &= " Für Auftrag " & projekt & " ist KOST " & strKonto & " erforderlich."
                        Return error_message
                    End If
                Else
                    If koTr <> strKonto Then
                        error_message = "Kontierung KORE falsch."
                        error_message &= " Für Auftrag " & projekt & " ist KTR " & strKonto & " erforderlich."
                        Return error_message
                    End If
                End If
                fInLeistung = False
            End If
        End If

        If fInLeistung = True Then
            Dim strKORE As String = Karteien.Leistungsart.KoreKontierung(konto, bereich, connectString)
            ' S and T are compared case-sensitively, while J and N accept either case. An unknown
            ' or empty code allows any combination that passed the double-assignment check.
            If strKORE = "S" Then
                If koSt.Length = 0 Then
                    error_message = "Kontierung Kostenstelle erforderlich."
                    Return error_message
                End If
            ElseIf strKORE = "T" Then
                If koTr.Length = 0 Then
                    error_message = "Kontierung Kostenträger erforderlich."
                    Return error_message
                End If
            ElseIf strKORE.ToUpper = "J" Then
                If koSt.Length = 0 And koTr.Length = 0 Then
                    error_message = "Kontierung Kostenstelle oder -träger erforderlich."
                    Return error_message
                End If
            ElseIf strKORE.ToUpper = "N" Then
                If koSt.Length <> 0 Then
                    error_message = "Kontierung Kostenstelle nicht erlaubt."
                    Return error_message
                End If
                If koTr.Length <> 0 Then
                    error_message = "Kontierung Kostenträger nicht erlaubt."
                    Return error_message
                End If
            End If
        End If
        ' Reaching this line means every applicable rule passed, so the still empty message is
        ' returned.
        Return error_message
    End Function


    ''' <summary>
    ''' Builds a default assignment string from a master record. Type K reads the Leistungsart item,
    ''' Z the Auftrag item and F the Projekt item. Parts carry a caret tag and are joined with
    ''' semicolons. KorePflichtig S with KoreKonto 4000 and AuftragID 12 gives
    ''' '^Kore=S4000;^Auftrag=12'. An empty result means there is no default.
    ''' </summary>
    Public Shared Function GetDefaultKontierung(pTableTyp As String,
                                                strID As String,
                                                pBereichID As String,
                                                pMitarbeiterID As String,
                                                connectString As String) As String
        ' The ID '...' returns an empty default without any lookup.
        If strID = "..." Then Return ""

        Dim kto_kontierung As String = String.Empty
        If pTableTyp = "K" Then
            Dim la As Karteien.Leistungsart.Item = Karteien.Leistungsart.GetItem(pBereichID, strID, True, connectString)
            If la IsNot Nothing Then
                If la.KorePflichtig = "S" Then
                    ' The account's own KoreKonto wins. Only when it is empty is the employee's
                    ' StammKoSt used, and when that is empty too no Kore part is written.
                    If la.KoreKonto.Length <> 0 Then
                        kto_kontierung = "^Kore=S" & la.KoreKonto
                    Else
                        Dim koSt As String = Karteien.Mitarbeiter.StammKoSt(pMitarbeiterID, connectString)
                        If koSt.Length <> 0 Then
                            kto_kontierung = "^Kore=S" & koSt
                        End If
                    End If
                ElseIf la.KorePflichtig = "T" Then
                    ' For T, KoreKonto is appended even when empty, which leaves just '^Kore=T'.
                    kto_kontierung = "^Kore=T" & la.KoreKonto
                ElseIf la.KorePflichtig.ToUpper = "J" Then
                    kto_kontierung = "^Kore=J"
                Else
                    kto_kontierung = "^Kore=N"
                End If
                If la.AuftragID.Length <> 0 Then
                    ' The string is empty here only when the S branch found no value. This check
                    ' avoids a leading semicolon in that case.
                    If kto_kontierung.Length = 0 Then
                        kto_kontierung = "^Auftrag=" & la.AuftragID
                    Else
                        kto_kontierung &= ";^Auftrag=" & la.AuftragID
                    End If
                End If
            End If

        ElseIf pTableTyp = "Z" Then
            Dim auftrag As Karteien.Auftrag.Item = Karteien.Auftrag.GetItem(pBereichID, strID, True, connectString)
            If auftrag IsNot Nothing Then
                If auftrag.KoreTyp.ToUpper = "S" Then
                    kto_kontierung = "^Kore=S"
                ElseIf auftrag.KoreTyp.ToUpper = "T" Then
                    kto_kontierung = "^Kore=T"
                End If
                ' Without a KoreKonto, the whole default is discarded even if a type was set. With
                ' a KoreKonto but a type other than S or T, the result is the bare value without
                ' any tag.
                If auftrag.KoreKonto.Length = 0 Then
                    kto_kontierung = String.Empty
                Else
                    kto_kontierung &= auftrag.KoreKonto
                End If
            End If

        ElseIf pTableTyp = "F" Then
            Dim projekt As Karteien.Projekt.Item = Karteien.Projekt.GetItem(strID, True, connectString)
            If projekt IsNot Nothing Then
                If projekt.KoreTyp.ToUpper = "S" Then
                    kto_kontierung = "^Kore=S"
                ElseIf projekt.KoreTyp.ToUpper = "T" Then
                    kto_kontierung = "^Kore=T"
                End If
                ' Same rules as the Z branch, but applied to the Projekt record, which is looked
                ' up by ID alone without an area.
                If projekt.KoreKonto.Length = 0 Then
                    kto_kontierung = String.Empty
                Else
                    kto_kontierung &= projekt.KoreKonto
                End If
            End If
        End If

        Return kto_kontierung
    End Function

    ''' <summary>
    ''' Finds an employee's hourly rate by trying three sources until one gives a nonzero value. The
    ''' sources, in order: the project resource rate, StammJahr's VSATZ for the year of datum, and
    ''' Stamm's VSATZ. Returns 0 when none of them yields a usable value.
    ''' </summary>
    Public Shared Function StdAnsatz(mitarbeiterID As String, datum As String, projektID As String, connectString As String) As Single
        Dim projekt As String = projektID.Trim
        ' Only a single dash is cleared here. Any other value is used as the project ID.
        If projekt = "-" Then projekt = ""

        'Projektabhängigen Stundensatz probieren
        Dim ansatz As Single = 0.0!
        If projekt.Length <> 0 Then
            ansatz = Karteien.Projekt.Ressourcen.Stundenansatz(projekt, mitarbeiterID, connectString)
        End If
        If ansatz <> 0.0! Then Return ansatz

        'Stundensatz pro Jahr
        Dim strJahr As String
        ' Convert.ToDateTime parses with the current culture. A date that cannot be parsed skips
        ' the yearly lookup instead of raising an error.
        Try
            strJahr = System.Convert.ToString(System.Convert.ToDateTime(datum.Trim).Year)
        Catch
            strJahr = ""
        End Try

        Dim strStdSatz As String

        If strJahr.Length <> 0 Then
            Dim sqlStdSatz As String
            sqlStdSatz = "SELECT VSATZ"
            sqlStdSatz &= " FROM StammJahr"
            sqlStdSatz &= " WHERE ID='" & SqlText(mitarbeiterID) & "'"
            sqlStdSatz &= " AND TYP='M'"
            ' The year comes from an integer rendered by the code, so it is not passed through
            ' SqlText.
            sqlStdSatz &= " AND JAHR='" & strJahr & "'"

            strStdSatz = gecko.runtime.DataLayer.GetSingleStringValue(sqlStdSatz, Nothing, connectString, pt)
            If Validation.IsSingle(strStdSatz) Then ansatz = System.Convert.ToSingle(strStdSatz)
        End If

        If ansatz <> 0.0! Then Return ansatz

        Dim sqlSatz As String
        sqlSatz = "SELECT VSATZ"
        sqlSatz &= " FROM Stamm"
        sqlSatz &= " WHERE ID='" & SqlText(mitarbeiterID) & "'"
        sqlSatz &= " AND TYP='M'"

        ' The last fallback ignores the year and reads the employee's master rate.
        strStdSatz = gecko.runtime.DataLayer.GetSingleStringValue(sqlSatz, Nothing, connectString, pt)
        If Validation.IsSingle(strStdSatz) Then ansatz = System.Convert.ToSingle(strStdSatz)

        Return ansatz
    End Function

    ''' <summary>
    ''' Overload keyed by order and area. It tries StdSatz for employee, area, order and year. Next,
    ''' ProjRessource without a year, if that table exists. Then StammJahr for the year, and finally
    ''' Stamm. The order sources are tried only when both an order and a parseable year are given. A
    ''' zero at any stage passes control to the next.
    ''' </summary>
    Public Shared Function StdAnsatz(pMitarbeiter As String, pDatum As String,
                                     pAuftrag As String, pBereich As String,
                                     connectString As String) As Single
        'STundensatz eines Mitarbeiters aus Tabell Auftr.ressourcen
        Dim strJahr As String
        Dim strAuftrag As String

        Dim resStdSatz As Single = 0.0!

        strAuftrag = pAuftrag.Trim
        If strAuftrag = "-" Or strAuftrag = "--" Then strAuftrag = ""

        Try
            strJahr = System.Convert.ToString(System.Convert.ToDateTime(pDatum.Trim).Year)
        Catch
            strJahr = ""
        End Try

        ' Without both an order and a year, the two order-based lookups are skipped and control
        ' goes straight to the employee fallbacks.
        If Not (strAuftrag.Length = 0 Or strJahr.Length = 0) Then
            If strJahr.Length <> 0 Then
                Dim sqlSatz As String
                sqlSatz = "SELECT VSATZ From StdSatz"
                sqlSatz &= " WHERE RESSOURCE='" & SqlText(pMitarbeiter) & "'"
                sqlSatz &= " And BEREICH='" & SqlText(pBereich) & "'"
                sqlSatz &= " And AUFTRAG='" & SqlText(pAuftrag) & "'"
                sqlSatz &= " And JAHR='" & strJahr & "'"

                Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(sqlSatz, Nothing, connectString, pt)
                If Validation.IsSingle(str) = True Then
                    resStdSatz = System.Convert.ToSingle(str)
                End If
            End If

            ' AndAlso makes DbTableExists run only when StdSatz gave nothing. ProjRessource is
            ' queried only if that check confirms the table.
            If resStdSatz = 0.0! AndAlso gecko.runtime.DataLayer.DbTableExists("ProjRessource", connectString, pt, "LC") Then
                Dim sqlProjRes As String
                sqlProjRes = "SELECT VSATZ FROM ProjRessource"
                sqlProjRes &= " WHERE RESSOURCE='" & SqlText(pMitarbeiter) & "'"
                sqlProjRes &= " And BEREICH='" & SqlText(pBereich) & "'"
                sqlProjRes &= " And AUFTRAG='" & SqlText(pAuftrag) & "'"

                Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(sqlProjRes, Nothing, connectString, pt)
                If Validation.IsSingle(str) = True Then
                    resStdSatz = System.Convert.ToSingle(str)
                End If
            End If
        End If

        ' With an empty year this stage is skipped, leaving only the undated Stamm rate.
        If resStdSatz = 0.0! AndAlso strJahr.Length <> 0 Then
            Dim sqlStdSatz As String
            sqlStdSatz = "SELECT VSATZ"
            sqlStdSatz &= " FROM StammJahr"
            sqlStdSatz &= " WHERE ID='" & SqlText(pMitarbeiter) & "'"
            sqlStdSatz &= " AND TYP='M'"
            sqlStdSatz &= " AND JAHR='" & strJahr & "'"

            Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(sqlStdSatz, Nothing, connectString, pt)
            If Validation.IsSingle(str) = True Then
                resStdSatz = System.Convert.ToSingle(str)
            End If
        End If

        If resStdSatz = 0.0! Then
            Dim sqlStdSatz As String
            sqlStdSatz = "SELECT VSATZ"
            sqlStdSatz &= " FROM Stamm"
            sqlStdSatz &= " WHERE ID='" & SqlText(pMitarbeiter) & "'"
            sqlStdSatz &= " AND TYP='M'"

            Dim str As String = gecko.runtime.DataLayer.GetSingleStringValue(sqlStdSatz, Nothing, connectString, pt)
            If Validation.IsSingle(str) = True Then resStdSatz = System.Convert.ToSingle(str)
        End If

        Return resStdSatz
    End Function

    ''' <summary>
    ''' Returns True when a posting date falls in a closed period. A date before the client's
    ''' BuchDatumGesperrtBis is closed, but only when checkDatumProgramOptions is set. A date whose
    ''' year is marked 'J' in MyInternCode group BUCHJ is also closed. Text that IsDate rejects
    ''' counts as open.
    ''' </summary>
    Public Shared Function BuchPeriodeIsClosed(vDatum As String, checkDatumProgramOptions As Boolean, connectString As String) As Boolean
        Dim strJahr As String
        Dim strSql As String
        Dim isClosed As String

        'Achtung: Grundsätzlich nur mit Daten < heute arbeiten,
        'weil diese Funktion von OS.RAPPORT.MPL aufgerufen wird,
        'bevor auf ein Datum > heute geprüft wird.

        If Not Validation.IsDate(vDatum) Then Return False
        ' The implicit String-to-Date conversion runs only after IsDate has accepted the text.
        Dim myDatum As Date = vDatum

        If checkDatumProgramOptions = True Then
            Dim buchDatumGesperrtBis As String = Karteien.Mandant.BuchDatumGesperrtBis(connectString)
            If buchDatumGesperrtBis.Length <> 0 Then
                Dim gesperrtBis As Date = CDate(buchDatumGesperrtBis)
                ' The comparison is strict, so the lock date itself stays open. With a lock date
                ' on day 10, day 9 is closed and day 10 is not.
                If myDatum < gesperrtBis Then Return True
            End If
        End If

        'Jahresabschluss ausgeführt
        strJahr = gecko.runtime.Extract.DatePart(myDatum.ToString("dd.MM.yyyy"), "y")
        strSql = "SELECT OPTION1"
        strSql &= " FROM MyInternCode"
        strSql &= " WHERE GRUPPE='BUCHJ'"
        strSql &= " AND ID='" & strJahr & "'"
        isClosed = gecko.runtime.DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt)
        ' Only OPTION1 'J' (in either case) marks the year as closed. Any other value leaves it
        ' open.
        If isClosed.ToUpper = "J" Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Adds up target hours from day 1 to the day of pDatumPer in that month, one weekday at a
    ''' time. Each annual-target row gets a daily target from pensum and STDSOLL. That target is
    ''' then overridden, in rising priority, by the TAG1-TAG5 weekday values, the week data
    ''' WOTAG1-WOTAG5, and calendar SOLL entries. Saturdays and Sundays add nothing, and days
    ''' outside GULTIGVON and GULTIGBIS are skipped.
    ''' </summary>
    Public Shared Function MonatsSollPer(mitarbeiterId As String, pDatumPer As String,
                                         params As CurrentParameter,
                                         connectString As String) As Single
        Dim strSql As String
        Dim dtJahresPensum As DataTable
        Dim monthlySoll As Double = 0.0
        Dim datum As Date
        Dim jahr As String
        Dim monat As String
        Dim tag As String
        Dim defaultRappNormalArbeitszeit As Single

        ' Client default daily hours. Pensum scales this value when a row has no STDSOLL of its
        ' own.
        defaultRappNormalArbeitszeit = Karteien.Mandant.NormalArbeitszeit(connectString)
        Dim normalArbeitszeit As Single = defaultRappNormalArbeitszeit

        ' A date that IsDate rejects returns 0 before any lookup.
        If Not Validation.IsDate(pDatumPer) Then Return CSng(monthlySoll)

        datum = System.Convert.ToDateTime(pDatumPer)
        jahr = datum.Year.ToString
        monat = datum.Month.ToString.PadLeft(2, "0"c)
        tag = datum.Day.ToString.PadLeft(2, "0"c)

        'JahresPensum
        strSql = Zeitsaldo.SqlMitarbeiterJahresSoll(mitarbeiterId, jahr, True)
        ' The SQL from Zeitsaldo.SqlMitarbeiterJahresSoll runs with ID and JAHR parameters. Every
        ' returned row is processed, and each adds its own days within its validity range to the
        ' total.
        dtJahresPensum = gecko.runtime.DataLayer.GetData(strSql, {gecko.runtime.DataLayer.CreateDataColumn("ID", mitarbeiterId), gecko.runtime.DataLayer.CreateDataColumn("JAHR", jahr)}, connectString, pt)
        If dtJahresPensum Is Nothing Then Return 0

        Dim wDtJahresPensum As DataTable
        Dim z As Karteien.Mitarbeiter.Monatsdaten.monthData
        Dim monatsPensum As Single
        Dim monatsTagesSoll As Single

        ' The employee's calendar target hours. The day loop below searches them by DATUM.
        wDtJahresPensum = Karteien.Kalender.GetSollstunden(mitarbeiterId, connectString)

        ' Monthly overrides. A Pensum or Tagessoll of -1 is treated below as not set.
        z = Karteien.Mitarbeiter.Monatsdaten.GetData(mitarbeiterId, jahr, monat, connectString)
        monatsPensum = z.Pensum
        monatsTagesSoll = z.Tagessoll

        'Wochentage IBAN oder Monatsdaten
        Dim wo As DataRow = Nothing
        Dim dtWochen As DataTable
        ' The week data for the month is used if it has rows. Otherwise the rows stored under
        ' month '00' are tried. In both cases only the first row is used.
        dtWochen = Karteien.Mitarbeiter.Wochendaten.GetData(mitarbeiterId, jahr, monat, connectString)
        If dtWochen IsNot Nothing Then
            If dtWochen.Rows.Count = 0 Then
                dtWochen = Karteien.Mitarbeiter.Wochendaten.GetData(mitarbeiterId, jahr, "00", connectString)
                If dtWochen IsNot Nothing Then
                    If dtWochen.Rows.Count <> 0 Then
                        wo = dtWochen.Rows(0)
                    End If
                End If
            Else
                wo = dtWochen.Rows(0)
            End If
        End If

        Dim gueltigVon As String
        Dim gueltigBis As String
        Dim kalender As String
        Dim pensum As Single
        Dim stdSoll As Single
        Dim tSoll As String
        Dim isTagesSoll As Boolean

        For Each r As DataRow In dtJahresPensum.Rows
            Dim datMonat As Date

            gueltigVon = Format.ToString(r("GULTIGVON"))
            gueltigBis = Format.ToString(r("GULTIGBIS"))
            kalender = Format.ToString(r("KALENDER"))

            'Pensum
            pensum = 100.0!
            If Validation.IsSingle(r("PENSUM")) Then pensum = CSng(r("PENSUM"))
            If monatsPensum <> -1.0! Then pensum = monatsPensum

            'Normale Arbeitszeit
            normalArbeitszeit = defaultRappNormalArbeitszeit * (pensum / 100.0!)

            If Validation.IsSingle(r("STDSOLL")) Then
                stdSoll = System.Convert.ToSingle(r("STDSOLL"))
                If stdSoll <> 0.0! Then
                    ' A STDSOLL equal to the client default is scaled by pensum just like the
                    ' default. Any other nonzero STDSOLL is used as it is, without scaling.
                    If stdSoll = defaultRappNormalArbeitszeit Then
                        normalArbeitszeit = stdSoll * (pensum / 100.0!)
                    Else
                        normalArbeitszeit = stdSoll
                    End If
                End If
            End If

            'TagesSoll IBAN/Monat.Soll überschreibt Pensum
            isTagesSoll = False
            If monatsTagesSoll <> -1.0! Then
                ' A monthly daily target also switches off the TAG1-TAG5 lookup further down.
                normalArbeitszeit = monatsTagesSoll
                isTagesSoll = True
            End If

            'get PeriodeTage
            For iDay As Integer = 1 To CInt(tag)
                'Arbeitstag?
                datMonat = CDate(iDay.ToString & "." & monat & "." & jahr)
                ' Days before GULTIGVON are skipped. The first day after GULTIGBIS ends this row's
                ' loop, because every later day is past it as well.
                If Validation.IsDate(gueltigVon) = True Then
                    If datMonat < CDate(gueltigVon) Then Continue For
                End If
                If Validation.IsDate(gueltigBis) = True Then
                    If datMonat > CDate(gueltigBis) Then Exit For
                End If

                If Not datMonat.DayOfWeek = DayOfWeek.Saturday AndAlso
                    Not datMonat.DayOfWeek = DayOfWeek.Sunday Then
                    'Stunden
                    Dim tagesSoll As Double

                    ' Starts from the row's daily target. The blocks below may override it in
                    ' order, so a later source wins over an earlier one.
                    tagesSoll = normalArbeitszeit

                    'Wochen-Tagessoll?
                    If isTagesSoll = False Then
                        tSoll = String.Empty
                        If datMonat.DayOfWeek = DayOfWeek.Monday Then
                            tSoll = Format.ToString(r("TAG1"))
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Tuesday Then
                            tSoll = Format.ToString(r("TAG2"))
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Wednesday Then
                            tSoll = Format.ToString(r("TAG3"))
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Thursday Then
                            tSoll = Format.ToString(r("TAG4"))
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Friday Then
                            tSoll = Format.ToString(r("TAG5"))
                        End If
                        ' A nonzero weekday value replaces the default and is scaled by pensum.
                        ' TAG5 of 6 at 50 percent gives 3 h on Fridays.
                        If Validation.IsSingle(tSoll) = True Then
                            If CSng(tSoll) <> 0.0! Then
                                tagesSoll = CSng(tSoll) * (pensum / 100.0!)
                            End If
                        End If
                    End If

                    'TagesSoll Mitarbeiter.Wochen überschreibt Pensum
                    If wo IsNot Nothing Then
                        Dim tagName As String = ""
                        If datMonat.DayOfWeek = DayOfWeek.Monday Then
                            tagName = "WOTAG1"
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Tuesday Then
                            tagName = "WOTAG2"
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Wednesday Then
                            tagName = "WOTAG3"
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Thursday Then
                            tagName = "WOTAG4"
                        ElseIf datMonat.DayOfWeek = DayOfWeek.Friday Then
                            tagName = "WOTAG5"
                        End If
                        If tagName.Length <> 0 Then
                            Dim tagesSollM As String = Format.ToString(wo(tagName))
                            ' The week value is taken as given, without pensum scaling, and it
                            ' overrides both the TAG values and the monthly daily target.
                            If Validation.IsDouble(tagesSollM) Then
                                tagesSoll = CDbl(tagesSollM)
                            End If
                        End If
                    End If

                    'Kalender gibt Sollstunden --> Kalender überschreibt Pensum
                    If wDtJahresPensum IsNot Nothing Then
                        Dim filter As String
                        filter = "DATUM='" & datMonat.ToString("dd.MM.yyyy") & "'"
                        Dim xFilter As DataRow() = wDtJahresPensum.Select(filter)
                        ' Only an exact single calendar hit counts. A SOLL of zero or a
                        ' non-numeric SOLL skips the day entirely, so it adds nothing. A nonzero
                        ' SOLL is scaled by pensum, so 8 at 50 percent adds 4 h.
                        If xFilter.Length = 1 Then
                            Dim soll As String = Format.ToString(xFilter(0)("SOLL"))
                            If Not Validation.IsDouble(soll) Then Continue For
                            If CDbl(soll) = 0.0 Then Continue For
                            tagesSoll = CDbl(soll) * (pensum / 100.0!)
                        End If
                    End If

                    ' Accumulated as Double and converted to Single only at the return.
                    monthlySoll += tagesSoll
                End If
            Next
        Next

        Return CSng(monthlySoll)
    End Function

    ''' <summary>
    ''' Computes the month's target hours up to datumPer from the Stundenplan monthly target. The
    ''' target is prorated by the days counted and then scaled by pensum. Returns 0 for dates before
    ''' the hire date. When the employee was hired in the same month, counting starts on the hire
    ''' day.
    ''' </summary>
    Public Shared Function Monatssoll(mitarbeiterID As String, datumPer As Date, connectString As String) As Single
        Dim strAngestellt As String

        strAngestellt = Karteien.Mitarbeiter.AngestelltSeit(mitarbeiterID, connectString)
        If Validation.IsDate(strAngestellt) = True Then
            ' A date before the hire date has no target at all.
            If datumPer < CDate(strAngestellt) Then Return 0.0!
        End If

        'Angestellt ab: Als Start Datum für das Berechnen verwenden
        strAngestellt = Karteien.Mitarbeiter.AngestelltSeit(mitarbeiterID, connectString)
        ' A hire date in the month of datumPer is the first day counted; datumPer stays the last.
        ' A hire date in an earlier month counts the month from day 1.
        Dim startTag As Integer = 1
        If Validation.IsDate(strAngestellt) AndAlso System.Convert.ToDateTime(strAngestellt).ToString("yyyyMM") = datumPer.ToString("yyyyMM") Then startTag = System.Convert.ToDateTime(strAngestellt).Day

        Dim jahr As String = datumPer.Year.ToString
        Dim monat As String = datumPer.Month.ToString.PadLeft(2, "0"c)
        ' The yearly pensum, replaced by the monthly value whenever that value is not -1.
        Dim pensum As Single = Karteien.Mitarbeiter.Pensum(mitarbeiterID, jahr, "", connectString)
        Dim monthData As Karteien.Mitarbeiter.Monatsdaten.monthData = Karteien.Mitarbeiter.Monatsdaten.GetData(mitarbeiterID, jahr, monat, connectString)
        If monthData.Pensum <> -1.0! Then pensum = monthData.Pensum
        'Tage des Monats
        Dim totalTage As Integer = FormatValue.LastDayOfMonth(datumPer)
        ' Hired on day 10 with datumPer on day 20 gives 11 counted days. Hired in an earlier
        ' month, startTag stays 1, so the count equals the day of the month.
        Dim tag As Integer = datumPer.Day - startTag + 1
        Dim monthlySoll As Double = 0.0

        'Sollzeit IBAN
        Dim stdSoll As Double = Karteien.Stundenplan.Monatssoll(mitarbeiterID, jahr, datumPer.Month, connectString)

        If stdSoll > 0.0 Then
            ' The month target is prorated by day. Example: 160 h in a 30-day month from day 1 up
            ' to day 15 gives 80 h.
            monthlySoll = (stdSoll / totalTage) * tag
        End If

        'Pensum: Immer vom Sollbetrag "abziehen"?
        If monthlySoll > 0.0 And pensum > 0.0 Then
            ' Pensum is a percentage: 80 h at 75 percent gives 60 h. A zero pensum leaves the
            ' prorated value unscaled.
            monthlySoll = (monthlySoll / 100) * pensum
        End If
        Return CSng(monthlySoll)
    End Function

    ''' <summary>
    ''' Sums actual hours from the first of the month to datumPer, using the sortable DATSORT text.
    ''' The sum excludes rows with MEHRZEIT 1 and the GLZ compensation, GLZ minus-correction and
    ''' unpaid account ranges. It then subtracts the hours booked on the minus-correction accounts
    ''' in the same period.
    ''' </summary>
    Public Shared Function MonatsIstPer(mitarbeiterID As String, datumPer As Date, parameter As CurrentParameter, connectString As String) As Single
        Dim jahr As String
        Dim monat As String
        Dim tag As String
        Dim datumVon As String
        Dim datumBis As String
        Dim strSql As String
        Dim dtFrom As DataTable
        Dim retIstStd As Single = 0.0!
        Dim retReduzierung As Single = 0.0!

        jahr = datumPer.Year.ToString
        monat = datumPer.Month.ToString.PadLeft(2, "0"c)
        tag = datumPer.Day.ToString.PadLeft(2, "0"c)

        'DATSORT: yyyy.mm.dd
        datumVon = jahr & "." & monat & ".01"
        ' yyyy.MM.dd text sorts in date order, so the text range picks the right days. A datumPer
        ' on day 15 covers '.01' through '.15' of that year and month.
        datumBis = datumPer.ToString("yyyy.MM.dd")

        'Gesamt-IST
        strSql = "SELECT SUM(MENGE) AS IST"
        strSql &= " FROM Stunden"
        strSql &= " WHERE LC<>'J'"
        strSql &= " And RESSOURCE='" & SqlText(mitarbeiterID) & "'"
        strSql &= " And DATSORT>='" & datumVon & "'"
        strSql &= " And DATSORT<='" & datumBis & "'"
        strSql &= " And MEHRZEIT<>1"

        ' Each range is a ready SQL list and is appended only when nonempty, which keeps an empty
        ' IN () out of the statement.
        If parameter.RappRangeKtoKompensationGLZ.Length <> 0 Then strSql &= " And KONTO NOT IN " & parameter.RappRangeKtoKompensationGLZ
        If parameter.RappRangeKtoKorrGLZminus.Length <> 0 Then strSql &= " And KONTO NOT IN " & parameter.RappRangeKtoKorrGLZminus
        If parameter.RappRangeKtoNichtBezahlt.Length <> 0 Then strSql &= " And KONTO NOT IN " & parameter.RappRangeKtoNichtBezahlt

        dtFrom = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt)
        If dtFrom IsNot Nothing Then
            For Each row As DataRow In dtFrom.Rows
                ' The SUM query yields one row. The loop still adds every row through
                ' Validation.ToSingle.
                retIstStd = retIstStd + Validation.ToSingle(row("IST"))
            Next
        End If

        'Reduzierungen: MEHRZEIT
        If parameter.RappRangeKtoKorrGLZminus.Length <> 0 Then
            strSql = "SELECT SUM(MENGE) AS IST"
            strSql &= " FROM Stunden"
            strSql &= " Where LC<>'J'"
            strSql &= " And RESSOURCE='" & SqlText(mitarbeiterID) & "'"
            strSql &= " And DATSORT>='" & datumVon & "'"
            strSql &= " And DATSORT<='" & datumBis & "'"
            strSql &= " And KONTO IN " & parameter.RappRangeKtoKorrGLZminus
            dtFrom = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt)
            If dtFrom IsNot Nothing Then
                For Each row As DataRow In dtFrom.Rows
                    retReduzierung = retReduzierung + Validation.ToSingle(row("IST"))
                Next
            End If
        End If

        '=IST abzgl. Reduzierungen
        Return retIstStd - retReduzierung
    End Function

    'Buchen Verfall GLZ-Saldo
    Public Shared Function BucheVerfallGLZ(mitarbeiterID As String, bereichID As String, jahr As String, bisMonat As String,
                        bucheNurMonat As Boolean, params As CurrentParameter, connectString As String) As String
        ' Walks months 1 to bisMonat of jahr and adds each month's saldo to the carried GLZ
        ' balance. The saldo is actual hours plus ÜberzeitBezogen, minus target, minus GLZ
        ' deductions, plus GLZ credits. Whenever the balance exceeds MaxGLZ by at least 0.01 h,
        ' the excess is booked to the GLZ expiry account on the month's last day and removed from
        ' the balance. Returns the first save error, or an empty string.
        Dim maxGLZ As Single
        Dim vortragStdGLZ As Single
        Dim ressourceID As String = mitarbeiterID
        Dim bereich As String = bereichID
        Dim periode As String = jahr
        Dim periodeMonat As String = bisMonat

        Dim mitarbeiterSaldo As New Zeitsaldo.MitarbeiterSaldo
        ' The result replaces the instance created above. Its monthly arrays are indexed from 0,
        ' and index 0 is month 1.
        mitarbeiterSaldo = Zeitsaldo.Read(ressourceID, periode, params, connectString)
        maxGLZ = mitarbeiterSaldo.MaxGLZ 'Ist abhängig vom Arbeitspensum
        vortragStdGLZ = mitarbeiterSaldo.Vortrag_Std_Glz

        Dim stMaxMonat As Integer
        ' Index of the last month processed. It is used when bucheNurMonat limits booking to that
        ' month.
        stMaxMonat = CInt(periodeMonat) - 1

        For iMonth As Integer = 0 To CInt(periodeMonat) - 1
            Dim monatsSaldo As Single = 0.0!

            monatsSaldo = mitarbeiterSaldo.IST_LP_Monat_Std(iMonth)
            monatsSaldo += mitarbeiterSaldo.ÜberzeitBezogen_LP_Monat_Std(iMonth)
            monatsSaldo += (mitarbeiterSaldo.SOLL_LP_Monat_Std(iMonth) * (-1)) 'Minuszeit
            monatsSaldo += (mitarbeiterSaldo.GlzAbzug_LP_Monat(iMonth) * (-1)) 'Bezogen
            monatsSaldo += mitarbeiterSaldo.GlzGutschrift_LP_Monat(iMonth) 'Bezogen

            'GLZ Vormonats-Saldo
            vortragStdGLZ += monatsSaldo

            ' At or below the cap nothing is booked, and the carried balance takes its current
            ' value, negative or not, into the next month.
            If vortragStdGLZ > maxGLZ Then
                Dim vDiff As Single = vortragStdGLZ - maxGLZ
                Dim buchen As Boolean = True
                ' An excess under 0.01 h is not booked. A balance of 50.005 against a cap of 50
                ' stays unbooked and carries over.
                If vDiff < 0.01 Then
                    buchen = False
                ElseIf bucheNurMonat = True Then
                    If iMonth = stMaxMonat Then
                        buchen = True
                    Else
                        buchen = False
                    End If
                End If
                If buchen = True Then
                    Dim myStdItem As Stunden.Item
                    Dim xTag As Integer
                    Dim myDatum As String
                    Dim buchResult As String

                    myStdItem = New Stunden.Item
                    ' Bookings are dated on the month's last day. Month index 1 in a leap year
                    ' gives day 29, and Format.Datum normalises the text.
                    xTag = Date.DaysInMonth(CInt(periode), iMonth + 1)
                    myDatum = xTag.ToString & "." & (iMonth + 1).ToString & "." & periode
                    myDatum = gecko.runtime.Format.Datum(myDatum)
                    myStdItem.BelegID = ""
                    myStdItem.RessourceID = ressourceID
                    myStdItem.BereichID = bereich
                    myStdItem.KontoID = params.RappKtoVerfallGLZ
                    myStdItem.BuchDatum = myDatum
                    myStdItem.Menge = vDiff.ToString
                    myStdItem.Einheit = "Std"
                    ' The rate comes from the order-based StdAnsatz overload with empty order and
                    ' area, so only the StammJahr and Stamm rates can apply.
                    myStdItem.Ansatz = StdAnsatz(ressourceID, myDatum, "", "", connectString).ToString
                    myStdItem.BuchText = "Autom. Buchung Verfall GLZ-Saldo"
                    buchResult = myStdItem.Save("SYSTEM", connectString, "")
                    ' A save error ends the method at once. Bookings already saved for earlier
                    ' months stay in place.
                    If buchResult.Length <> 0 Then Return buchResult
                    ' Lowering the running balance by the booked excess keeps later months from
                    ' booking the same hours again.
                    vortragStdGLZ -= vDiff
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Groups hours in the DATSORT range by KTR, KOST, account, employee and area, for employees
    ''' with a Stamm TYP 'M' row. Only billing codes in RappRangeVerrechnung are kept, and
    ''' compensation, correction and unpaid accounts are excluded. For each kept row, STUNDEN is
    ''' multiplied by the account's VSATZ from dtStamm unless that factor is 0 or 1.
    ''' </summary>
    Public Shared Function GetStundenMitarbeiter(periodeSortVon As String, periodeSortBis As String,
                                                 dtStamm As DataTable, params As CurrentParameter,
                                                 connectString As String) As DataTable
        'Holt alle Leistungsarten in Stunden Mitarbeiter gemäss Jahresperiode
        'Ignoriert Kosten- und Trägernummern Fiktiv
        Dim strSql As String
        Dim dtStMit As DataTable

        strSql = "SELECT Stunden.KTR"
        strSql &= ", Stunden.KOST"
        strSql &= ", Stunden.KONTO"
        strSql &= ", Stunden.RESSOURCE"
        strSql &= ", Stunden.BEREICH"
        strSql &= ", SUM(Stunden.MENGE) AS STUNDEN"
        strSql &= ", Stamm.GRUPPE3"
        strSql &= " FROM Stunden"
        strSql &= " INNER JOIN Stamm ON (Stunden.RESSOURCE=Stamm.ID"
        strSql &= " AND Stamm.TYP='M')"
        strSql &= " WHERE Stunden.DATSORT>='" & SqlText(periodeSortVon) & "'"
        strSql &= " And Stunden.DATSORT<='" & SqlText(periodeSortBis) & "'"
        'Nur bezahlte Stunden
        If params.RappRangeKtoKompensation.Length <> 0 Then strSql &= " And Stunden.KONTO NOT IN " & params.RappRangeKtoKompensation
        If params.RappRangeKtoKorrekturen.Length <> 0 Then strSql &= " And Stunden.KONTO NOT IN " & params.RappRangeKtoKorrekturen
        If params.RappRangeKtoNichtBezahlt.Length <> 0 Then strSql &= " And Stunden.KONTO NOT IN " & params.RappRangeKtoNichtBezahlt
        ' RappRangeVerrechnung is appended unconditionally, so it must always hold a ready SQL
        ' list.
        strSql &= " And Stunden.VERRECH IN " & params.RappRangeVerrechnung
        strSql &= " GROUP BY Stunden.KTR"
        strSql &= ", Stunden.KOST"
        strSql &= ", Stunden.KONTO"
        strSql &= ", Stunden.RESSOURCE"
        strSql &= ", Stunden.BEREICH"
        strSql &= ", Stamm.GRUPPE3"
        strSql &= " ORDER BY Stunden.RESSOURCE"

        dtStMit = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt)
        If dtStMit Is Nothing Then Return Nothing

        For Each row As DataRow In dtStMit.Rows
            Dim kost As String
            Dim ktr As String
            kost = Format.ToString(row("KOST"))
            ktr = Format.ToString(row("KTR"))

            If kost.Length = 0 And ktr.Length = 0 Then
                ' Rows marked here are removed from the returned table by AcceptChanges after the
                ' loop.
                row.Delete()
            ElseIf Format.ToString(row("GRUPPE3")) = "FIKTIV" Then
                row.Delete()
            Else
                Dim konto As String
                Dim bereich As String
                Dim anzStunden As Double

                konto = Format.ToString(row("KONTO"))
                bereich = Format.ToString(row("BEREICH"))
                anzStunden = CDbl(row("STUNDEN"))

                If dtStamm IsNot Nothing Then
                    Dim filter As String
                    Dim xFilter As DataRow()
                    filter = "TYP='K'"
                    filter &= " And BEREICH='" & SqlText(bereich) & "'"
                    filter &= " And ID='" & SqlText(konto) & "'"
                    ' dtStamm must provide TYP, BEREICH, ID and VSATZ columns for this filter and
                    ' the lookup below.
                    xFilter = dtStamm.Select(filter)
                    If xFilter IsNot Nothing Then
                        If xFilter.Length = 1 Then
                            Dim strVsatz As String
                            strVsatz = Format.ToString(xFilter(0)("VSATZ"))
                            If Validation.IsSingle(strVsatz) = True Then
                                ' A factor of 0 or 1 leaves the hours unchanged. VSATZ 1.5 on 8 h
                                ' stores 12 h.
                                If CSng(strVsatz) = 0.0! Or CSng(strVsatz) = 1.0! Then
                                    Continue For
                                End If
                                anzStunden = CDbl(strVsatz) * anzStunden
                                row("STUNDEN") = anzStunden
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Commits the deletions and the rewritten STUNDEN values, so callers receive only the kept
        ' rows, all in an unchanged state.
        dtStMit.AcceptChanges()

        Return dtStMit
    End Function

    ''' <summary>
    ''' Returns one RESSOURCE/STDSATZ row per employee who has a StammJahr entry for vJahr. With
    ''' boolPlansatz, the rate is StammJahr.VSATZ, falling back to Stamm.VSATZ when that is zero.
    ''' Otherwise the rate is LOHN divided by the employee's summed STUNDEN in dtStunden, so 90000
    ''' over 1800 h gives 50. Missing values yield 0.
    ''' </summary>
    Public Shared Function SetStundenSatz(dtStunden As DataTable, vJahr As String, boolPlansatz As Boolean, connectString As String) As DataTable
        Dim retTb As New DataTable
        With retTb
            .Columns.Add("RESSOURCE", Type.GetType("System.String"))
            .Columns.Add("STDSATZ", Type.GetType("System.Double"))
        End With

        Dim tbStJahr As DataTable
        Dim strSql As String
        Dim dbLohn As Double
        Dim dbStdSatz As Double
        Dim totalStd As Double

        strSql = "SELECT StammJahr.ID"
        strSql &= ", Stamm.VSATZ As SATZ1"
        strSql &= ", StammJahr.VSATZ"
        strSql &= ", StammJahr.LOHN"
        strSql &= " FROM Stamm"
        strSql &= " INNER JOIN StammJahr ON (Stamm.ID=StammJahr.ID AND Stamm.TYP='M')"
        strSql &= " WHERE StammJahr.JAHR='" & SqlText(vJahr) & "'"

        tbStJahr = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt)
        ' A failed query returns the empty two-column table, not Nothing.
        If tbStJahr Is Nothing Then Return retTb

        For Each rowStjahr As DataRow In tbStJahr.Rows
            Dim ressource As String
            ressource = Format.ToString(rowStjahr("ID"))
            dbLohn = Validation.ToDouble(rowStjahr("LOHN"))

            totalStd = 0.0
            dbStdSatz = 0.0

            If boolPlansatz = True Then
                'Plan-Stundensatz
                If Validation.IsDouble(rowStjahr("VSATZ")) Then dbStdSatz = CDbl(rowStjahr("VSATZ"))
                If dbStdSatz = 0.0! Then
                    If Validation.IsDouble(rowStjahr("SATZ1")) Then dbStdSatz = CDbl(rowStjahr("SATZ1"))
                End If
            Else
                Dim xFilter As DataRow()
                If dtStunden IsNot Nothing Then
                    xFilter = dtStunden.Select("RESSOURCE='" & SqlText(ressource) & "'")
                    If xFilter IsNot Nothing Then
                        For Each row As DataRow In xFilter
                            totalStd += Validation.ToDouble(row("STUNDEN"))
                        Next
                        ' Both values must be nonzero, which also keeps the division away from a
                        ' zero divisor.
                        If dbLohn <> 0.0 And totalStd <> 0.0 Then
                            dbStdSatz = dbLohn / totalStd
                        End If
                    End If
                End If
            End If

            Dim newRow As DataRow
            newRow = retTb.NewRow
            newRow(0) = ressource
            newRow(1) = dbStdSatz
            retTb.Rows.Add(newRow)
        Next
        Return retTb
    End Function

    ''' <summary>
    ''' Sums a month's target hours from five daily targets, Monday through Friday. On any working
    ''' day that has an entry in the given calendar for that year, the calendar's daily target
    ''' replaces the weekday value. vPeriode is read as MM.yyyy: characters 0-1 give the month and
    ''' characters 3-6 the year.
    ''' </summary>
    Public Shared Function RechneMonatssoll(vStdPlanID As String, vKalenderID As String,
                vTagesSoll As Single(), vPeriode As String, connectString As String) As Single
        Dim fKalender As Boolean
        Dim aKalender(,) As String
        Dim aDate As Date
        Dim days As Integer
        Dim myMonth As Integer
        Dim year As Integer
        Dim curLowBoundKalEntry As Integer
        Dim tagesSoll As Single
        Dim stdSoll As Single
        Dim stdPlanId As String
        Dim kalenderId As String
        Dim year_str As String
        Dim aWeekDaySoll(4) As Single

        tagesSoll = 0.0!
        stdSoll = 0.0!
        ' The initial size keeps the array allocated even when no calendar is read.
        ReDim aKalender(1, 0)

        stdPlanId = vStdPlanID.Trim
        kalenderId = vKalenderID.Trim
        If kalenderId = "-" Then kalenderId = ""

        For iDayOfWeek As Integer = 0 To 4
            ' vTagesSoll needs at least five elements: index 0 is Monday and index 4 is Friday.
            aWeekDaySoll(iDayOfWeek) = vTagesSoll(iDayOfWeek)
        Next iDayOfWeek

        ' The fixed Substring positions expect exactly MM.yyyy. Other layouts throw or read the
        ' wrong digits.
        year = CInt(vPeriode.Substring(3, 4))
        myMonth = CInt(vPeriode.Substring(0, 2))
        days = DateTime.DaysInMonth(year, myMonth)
        year_str = year.ToString
        If kalenderId.Trim <> "" Then
            Dim filter As String
            Dim azGrf As Karteien.Kalender.Items
            Dim klEnd As Integer
            Dim sollEntry As Karteien.Kalender.Item

            filter = "ID='" & SqlText(kalenderId) & "'"
            filter &= " And JAHR='" & year_str & "'"
            azGrf = New Karteien.Kalender.Items
            azGrf.Read(filter, "", connectString)
            ' With no calendar rows for that year, the weekday targets alone decide the month's
            ' total.
            If azGrf.List.Count = 0 Then
                fKalender = False
            Else
                fKalender = True
                klEnd = azGrf.List.Count
                ' Row 0 of the array holds each entry's date text and row 1 its daily target. The
                ' column index follows the list order.
                ReDim aKalender(1, klEnd - 1)
                'ArbeitsZeitTage spulen
                curLowBoundKalEntry = 0
                For Each sollEntry In azGrf.List
                    aKalender(0, curLowBoundKalEntry) = sollEntry.Datum
                    aKalender(1, curLowBoundKalEntry) = sollEntry.Tagessoll
                    curLowBoundKalEntry += 1
                Next sollEntry
            End If
        End If
        'get DatumVon
        aDate = CDate("01." & vPeriode)
        For i As Integer = 0 To days - 1
            tagesSoll = 0.0!
            'Monatstag bestimmen
            Dim evalDate As Date

            ' Day i of the loop is the first of the month plus i days, so every day of the month
            ' is visited once.
            evalDate = aDate.AddDays(CDbl(i))
            'Wochentag ermitteln
            If evalDate.DayOfWeek = DayOfWeek.Monday Then
                tagesSoll = aWeekDaySoll(0)
            ElseIf evalDate.DayOfWeek = DayOfWeek.Tuesday Then
                tagesSoll = aWeekDaySoll(1)
            ElseIf evalDate.DayOfWeek = DayOfWeek.Wednesday Then
                tagesSoll = aWeekDaySoll(2)
            ElseIf evalDate.DayOfWeek = DayOfWeek.Thursday Then
                tagesSoll = aWeekDaySoll(3)
            ElseIf evalDate.DayOfWeek = DayOfWeek.Friday Then
                tagesSoll = aWeekDaySoll(4)
            End If
            'sollArbeitsZeit ermitteln
            If tagesSoll <> 0.0! Then
                ' Only weekdays with a nonzero target are checked against the calendar. A calendar
                ' entry on a weekend or on a zero-target weekday adds nothing.
                stdSoll = stdSoll + tagesSoll
                'halben Arbeitstag ber.(kalenderGlz)
                If fKalender = True Then
                    For iKalEntry As Integer = 0 To aKalender.GetLength(1) - 1
                        If CDate(aKalender(0, iKalEntry)) = evalDate Then
                            ' Swaps the weekday value for the calendar value: an 8 h weekday with
                            ' a 4 h calendar entry contributes 4 h. The first matching entry wins.
                            stdSoll = stdSoll - tagesSoll
                            stdSoll = stdSoll + System.Convert.ToSingle(aKalender(1, iKalEntry))
                            Exit For
                        End If
                    Next iKalEntry
                End If
            End If
        Next i

        Return stdSoll
    End Function

End Class
End Namespace
