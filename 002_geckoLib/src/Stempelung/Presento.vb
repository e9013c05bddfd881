' Imports Presento time-clock data for one employee into gecko. ImportiereStempelungen handles one
' day (with a three-day look-back) and GetStempelungen handles a whole month. Each stores its
' arguments in shared fields and hands over to DoImport. DoImport resolves the source connection
' and the code mapping from ObjektDef.xml, maps the gecko personnel number to the Presento PERSNR,
' clears ZeitKarte for the date range and then walks the STEMP rows date by date. Pairs of plain
' stamps are saved as come/go Stempelung items, and coded stamps go to VerarbeiteAbwesenheiten,
' which books hours as Stunden items. Every method returns an empty string on success and error
' text otherwise, and all instances share the same field state.
Namespace Stempelung

Public Class Presento
    '-------------------------------------------------------------------------
    ' Presento->Gecko
    ' Stempelungen => gecko
    ' Abwesenheiten/Fehlzeiten => gecko: Rapport
    '-------------------------------------------------------------------------
    Const mstrTablePersonalStamm As String = "PERSSTAM"
    ''' <summary>
    ''' Source table holding the raw stamps that DoImport reads.
    ''' </summary>
    Const mstrTableStempelung As String = "STEMP"
    Const mstrTableAbsenzen As String = "TGVALVAR"
    Const mstrTableTageswerte As String = "TGWERTE"

    ''' <summary>
    ''' Maps Presento codes (column CODE) to gecko accounts (column KONTO). SetObjektDef reloads it
    ''' on every DoImport, and until that succeeds it is Nothing, in which case absences are
    ''' skipped.
    ''' </summary>
    Private Shared m_dtKontierung As DataTable
    ''' <summary>
    ''' When this is empty, DoImport fills it from the INI setting. GetStempelungen does not set it,
    ''' so that path reuses whatever an earlier call or the INI lookup left here.
    ''' </summary>
    Private Shared m_strConnectSrcFile As String = ""
    ''' <summary>
    ''' User passed to every Save. ImportiereStempelungen resets it to SYSTEM, while GetStempelungen
    ''' takes the caller's value.
    ''' </summary>
    Private Shared m_strBenutzerID As String = "SYSTEM"
    Private Shared m_strConnectDest As String = String.Empty
    ''' <summary>
    ''' When this is empty, SetObjektDef falls back to ObjektDef.xml in the application path.
    ''' </summary>
    Private Shared m_strFileNameObjektDef As String = ""

    Private Shared m_strMitarbeiterID As String = String.Empty
    ''' <summary>
    ''' Organisational unit of the current employee, set in DoImport. If it is empty,
    ''' VerarbeiteAbwesenheiten books nothing.
    ''' </summary>
    Private Shared m_strBereichID As String = String.Empty

    ''' <summary>
    ''' gecko PZ personnel number. When it is empty, DoImport looks it up, and the result stays here
    ''' until the next public call overwrites it.
    ''' </summary>
    Private Shared m_strPersonalNrGecko As String = String.Empty

    ''' <summary>
    ''' Single-day import that sets every shared setting, including the source connection and the
    ''' ObjektDef path. The date is passed on as dd.MM.yyyy because DoImport parses it back with
    ''' Extrakt.Datum and CDate.
    ''' </summary>
    Public Function ImportiereStempelungen(mitarbeiterID As String, pPersonalNr As String, datum As Date,
                           fileNameObjektDef As String, connectStringSource As String, connectStringDest As String) As String

        m_strPersonalNrGecko = pPersonalNr
        m_strConnectSrcFile = connectStringSource
        m_strConnectDest = connectStringDest
        m_strFileNameObjektDef = fileNameObjektDef
        m_strBenutzerID = "SYSTEM"

        Dim strDatum As String = datum.ToString("dd.MM.yyyy")
        Return DoImport(mitarbeiterID, strDatum, False)

    End Function

    ''' <summary>
    ''' Reads pConnectExtPZ from INI section RAPP. Missing text returns a prepared message, a
    ''' connection string rejected by CheckConnectString returns that check's text, and only a valid
    ''' string is stored in the shared field.
    ''' </summary>
    Private Shared Function SetConnectString() As String
        '----------------------------------------------------------------------------------------------------
        ' Datei-Verbindung Presento
        '----------------------------------------------------------------------------------------------------

        Dim strText As String = "Konfigurationsabschnitt [RAPP] pConnectExtPZ:"
        strText &= " Verbindungsparameter nicht hinterlegt."
        Dim conStrSource As String = gecko.lib.Runtime.Umgebung.GetPrivateINIString("RAPP", "pConnectExtPZ", String.Empty, "")
        If conStrSource.Length = 0 Then
            Return strText
        Else
            Dim strErrorText As String = gecko.lib.Data.Db.CheckConnectString(conStrSource)
            If strErrorText.Length <> 0 Then Return strErrorText
            m_strConnectSrcFile = conStrSource
            SetConnectString = String.Empty
        End If

    End Function

    ''' <summary>
    ''' Loads the mapping table from the configured file or the default path. The first table named
    ''' 'stempelung' is taken, otherwise 'presento', and an error text is returned if neither
    ''' exists.
    ''' </summary>
    Private Shared Function SetObjektDef() As String
        '----------------------------------------------------------------------------------------------------
        ' Objekt-Definition Xml
        '----------------------------------------------------------------------------------------------------
        Dim strFileName As String = m_strFileNameObjektDef
        If strFileName.Length = 0 Then
            strFileName = gecko.lib.Runtime.Umgebung.MyAppPath & "ObjektDef.xml"
            If Not gecko.lib.Runtime.Umgebung.FileExists(strFileName) Then
                strFileName = gecko.lib.Runtime.Umgebung.MyAppPath & "ObjektDef.xml"
                If Not gecko.lib.Runtime.Umgebung.FileExists(strFileName) Then
                    Return "Datei " & strFileName & " nicht gefunden."
                End If
            End If
        End If

        Dim ds As New DataSet
        ds.ReadXml(strFileName)

        If Not ds Is Nothing Then
            m_dtKontierung = New DataTable
            ' DataSet.Tables(name) yields Nothing for an absent table, and that drives the
            ' fallback to the second name.
            m_dtKontierung = ds.Tables("stempelung")
            If m_dtKontierung Is Nothing Then
                m_dtKontierung = ds.Tables("presento")
                If m_dtKontierung Is Nothing Then
                    Return "ObjektDef.xml: Weder Tabelle 'stempelung' noch 'presento' vorhanden."
                End If
            End If
        Else
            Return "ObjektDef.xml konnte nicht geladen werden."
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Whole-month import for the month of datum. Only the personnel number, destination connection
    ''' and user are set here. The source connection and ObjektDef path keep their earlier shared
    ''' values or fall back to INI and the application path.
    ''' </summary>
    Public Function GetStempelungen(mitarbeiterID As String, pPersonalNr As String, datum As Date,
                                    benutzerID As String, connectStringDest As String) As String

        m_strPersonalNrGecko = pPersonalNr
        m_strConnectDest = connectStringDest
        m_strBenutzerID = benutzerID

        Dim strDatum As String = datum.ToString("dd.MM.yyyy")
        Return DoImport(mitarbeiterID, strDatum, True)
    End Function

    ''' <summary>
    ''' Shared workflow for both entry points: configuration, number mapping, date range, clearing,
    ''' then booking. Each failing step returns its text at once, except that errors inside a day's
    ''' stamp pairs are collected so that later dates still run.
    ''' </summary>
    Private Function DoImport(ByVal mitarbeiterID As String, ByVal strDatum As String, ByVal boolWholeMonth As Boolean) As String
        '-------------------------------------------------------------------------------------------------------------
        ' Zuordnung der Codes aus Presento
        ' aufgrund der Objektdef.xml - Datenbeschreibung
        '-------------------------------------------------------------------------------------------------------------
        m_strMitarbeiterID = mitarbeiterID
        m_strBereichID = gecko.lib.Karteien.Mitarbeiter.OrganisationsEinheit(m_strMitarbeiterID, m_strConnectDest)

        Dim strHelp As String = ""
        ' The INI lookup happens only while no source connection is known, so a value stored once
        ' stays in use for later calls.
        If m_strConnectSrcFile.Length = 0 Then
            strHelp = SetConnectString()
            If strHelp.Length <> 0 Then Return strHelp
        End If

        strHelp = SetObjektDef()

        If strHelp.Length <> 0 Then Return strHelp

        If m_strPersonalNrGecko.Length = 0 Then
            m_strPersonalNrGecko = gecko.lib.Karteien.Mitarbeiter.PersonalNrPZ(m_strMitarbeiterID, m_strConnectDest)
            If m_strPersonalNrGecko.Length = 0 Then
                Return "Gecko: Personal-Nr. PZ für Mitarbeiter " & m_strMitarbeiterID & " nicht hinterlegt."
            End If
        End If
        ' The number is placed unquoted into SQL text below, so only a plain integer is accepted
        ' here.
        If Not IstGanzzahl(m_strPersonalNrGecko) Then
            Return "Gecko: Personal-Nr. PZ " & m_strPersonalNrGecko & " ungültig."
        End If

        Dim strPersonalNr As String = String.Empty
        Dim strSQL As String = "SELECT PERSNR FROM PERSSTAM"
        strSQL &= " WHERE PERSONALNR=" & m_strPersonalNrGecko
        ' Exactly one PERSSTAM row must match. No row and several rows produce the same error
        ' text.
        Dim arrPersNr As ArrayList = gecko.lib.Data.Db.LoadDataArray(strSQL, m_strConnectSrcFile)

        If Not arrPersNr Is Nothing Then
            If arrPersNr.Count = 1 Then
                strPersonalNr = gecko.lib.Runtime.Check.IsVar(arrPersNr(0))
            End If
        End If
        If strPersonalNr.Length = 0 Then
            Return "Presento: Personal-Nr. " & m_strPersonalNrGecko & " nicht oder mehrfach hinterlegt."
        End If
        If Not IstGanzzahl(strPersonalNr) Then
            Return "Presento: Personal-Nr. " & strPersonalNr & " ungültig."
        End If

        Dim strJahr As String = gecko.lib.Runtime.Extrakt.Datum(strDatum, "y")
        Dim strMonat As String = gecko.lib.Runtime.Extrakt.Datum(strDatum, "m")

        Dim strTagVon As String
        Dim strTagBis As String
        Dim tagBis As Integer
        Dim strDatumVon As String
        Dim strDatumBis As String
        Dim strDatumVonAccess As String
        Dim strDatumBisAccess As String
        ' Day mode queries the given day and the three days before it. For 02.03.2024, datumVon is
        ' 29.02.2024 minus one day, giving strDatumVon "2024.02.28" and the Access pair 2024.2.28
        ' to 2024.3.2.
        If Not boolWholeMonth Then
            strTagVon = gecko.lib.Runtime.Extrakt.Datum(strDatum, "d")
            ' Abfrage von 4 Tagen -3 bis 0
            Dim datumVon As Date = CDate(strDatum).AddDays(-3)
            strDatumVon = datumVon.ToString("yyyy.MM.dd")
            strDatumBis = strJahr & "." & strMonat & "." & strTagVon
            strDatumVonAccess = datumVon.Year.ToString & "." & datumVon.Month.ToString & "." & datumVon.Day.ToString
            strDatumBisAccess = strJahr & "." & CDate(strDatum).Month.ToString & "." & CDate(strDatum).Day.ToString
        Else
            ' Month mode spans the first to the last day. For February 2024, DaysInMonth returns
            ' 29, so the range runs 2024.02.01 to 2024.02.29 and the Access form is 2024.2.1 to
            ' 2024.2.29.
            strDatumVon = strJahr & "." & strMonat & ".01"
            strDatumVonAccess = strJahr & "." & CInt(strMonat).ToString & ".1"
            tagBis = DateTime.DaysInMonth(CInt(strJahr), CInt(strMonat))
            strTagBis = tagBis.ToString.PadLeft(2, "0"c)
            strDatumBis = strJahr & "." & strMonat & "." & strTagBis
            strDatumBisAccess = strJahr & "." & CInt(strMonat).ToString & "." & CInt(strTagBis).ToString
        End If

        strSQL = "SELECT DATUM, ZEIT, STMTYP, STMCODE"
        strSQL &= " FROM " & mstrTableStempelung
        ' In Presento-Struktur steht PERSNR unterschiedlich zu GECKO auch für PERSONALNR
        strSQL &= " WHERE PERSNR=" & strPersonalNr
        ' SQL Server gets ODBC date escapes such as { d '2024-02-01' }, and any other source gets
        ' Access literals such as #2024/2/1#, built from the unpadded parts.
        If gecko.lib.Runtime.Check.IsSqlServer(m_strConnectSrcFile) Then
            strSQL &= " AND DATUM >= { d '" & strDatumVon.Replace(".", "-") & "' }"
            strSQL &= " AND DATUM <= { d '" & strDatumBis.Replace(".", "-") & "' }"
        Else
            strSQL &= " AND DATUM >= #" & strDatumVonAccess.Replace(".", "/") & "#"
            strSQL &= " AND DATUM <= #" & strDatumBisAccess.Replace(".", "/") & "#"
        End If
        strSQL &= " ORDER BY DATUM Asc, ZEIT Asc"

        ' Sorting by DATUM keeps all rows of a date together and orders them by ZEIT, which the
        ' pairing below depends on. Nothing signals a failed query.
        Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(strSQL, m_strConnectSrcFile, gecko.lib.Data.Db.ConnectionType.Missing)

        If dt Is Nothing Then Return "Abfragefehler in SQL Select Command."

        ' Existing ZeitKarte rows in the range are deleted first so that a rerun does not
        ' duplicate them. DATSORT is compared as text against the yyyy.MM.dd bounds, which sort
        ' correctly only when zero-padded. Because the delete comes before any save, a later error
        ' leaves the range only partly refilled.
        strSQL = "DELETE FROM ZeitKarte"
        strSQL &= " WHERE RESSOURCE='" & m_strMitarbeiterID.Replace("'", "''") & "'"
        strSQL &= " AND DATSORT>='" & strDatumVon & "'"
        strSQL &= " AND DATSORT<='" & strDatumBis & "'"
        strHelp = gecko.lib.Data.Db.DbsExecuteNoneQuery(strSQL, m_strConnectDest)
        If strHelp.Length <> 0 Then Return strHelp

        Dim strDatumCheck As String = String.Empty

        strHelp = String.Empty
        Dim strFehler As String = String.Empty
        ' Each date is handled once. Its first row triggers processing of all rows for that date
        ' through dt.Select, and strDatumCheck skips the remaining rows of the same date.
        For Each dr As DataRow In dt.Rows

            strDatum = gecko.lib.Runtime.Check.IsVar(dr("DATUM"))
            strDatum = gecko.lib.Runtime.gFormat.FormatDate(strDatum, "")

            If strDatum = strDatumCheck Then
                Continue For
            End If

            Dim strDatumFilter As String = strDatum.Replace(".", "/")
            strSQL = "DATUM='" & strDatumFilter & "'"

            Dim ds() As DataRow = dt.Select(strSQL, "ZEIT Asc")
            Dim strCode As String

            ' A lone row is booked only if it carries a code other than "0". A single plain stamp
            ' has no partner and is ignored. An error here leaves the outer loop and ends the
            ' import.
            If ds.Length = 1 Then
                strCode = gecko.lib.Runtime.Check.IsVar(ds(0)("STMCODE"))
                If strCode <> "0" Then
                    strHelp = VerarbeiteAbwesenheiten(strPersonalNr, strDatum, strCode)
                    If strHelp.Length <> 0 Then Exit For
                End If
            ElseIf ds.Length >= 2 Then
                '----------------------------------------------------------------------------------------
                ' Stempelungen
                '----------------------------------------------------------------------------------------
                Dim strTyp As String
                Dim strZeit As String
                Dim blockID As String

                Dim objStempel As gecko.lib.Rapport.Stempelung.Item = Nothing
                Dim boolKommt As Boolean = False
                ' Rows with an empty or "0" code are time stamps and everything else is an
                ' absence. Odd stamps open an item and even stamps close and save it, so a
                ' trailing unmatched come stamp is dropped.
                For Each dw As DataRow In ds

                    strCode = gecko.lib.Runtime.Check.IsVar(dw("STMCODE"))
                    'Kontrolle der Gültigkeit

                    If strCode.Length = 0 Or strCode = "0" Then

                        strTyp = gecko.lib.Runtime.Check.IsVar(dw("STMTYP"))
                        ' Stamps of type 8 are skipped and take no part in the pairing.
                        If strTyp = "8" Then
                            Continue For
                        End If

                        strZeit = gecko.lib.Runtime.Check.IsVar(dw("ZEIT"))
                        'Evtl. unvollständiger Datensatz
                        If CDbl(strZeit) = 0 Then Exit For

                        ' ZEIT counts minutes after midnight, so 450 becomes 07:30.
                        Dim datzeit As DateTime = CDate(strDatum).AddMinutes(CDbl(strZeit))
                        Dim zeitCheck As String = datzeit.ToString("HH:mm")

                        blockID = "N"
                        ' The hour is zero-padded, so text comparison works: "09" and "11" give
                        ' block V, while "12" gives N.
                        If zeitCheck.Substring(0, 2) <= "11" Then
                            blockID = "V"
                        End If

                        If Not boolKommt Then
                            objStempel = New gecko.lib.Rapport.Stempelung.Item
                            objStempel.StempelID = String.Empty
                            objStempel.Kommt = zeitCheck
                            objStempel.BlockID = blockID
                            boolKommt = True
                        Else
                            boolKommt = False
                            If Not objStempel Is Nothing Then
                                objStempel.Mitarbeiter = m_strMitarbeiterID
                                objStempel.BuchungsDatum = strDatum
                                objStempel.BuchungsCode = "I"
                                objStempel.Geht = zeitCheck
                                ' BuchungsCode "I" is set on every saved pair. StempelID stays
                                ' empty, so each Save creates a new item.
                                strHelp = objStempel.Save(m_strBenutzerID, m_strConnectDest, False)
                                If strHelp.Length <> 0 Then Exit For
                            End If

                        End If
                    Else
                        '-----------------------------------------------------------------------------------
                        ' Abwesenheiten
                        '-----------------------------------------------------------------------------------
                        strHelp = VerarbeiteAbwesenheiten(strPersonalNr, strDatum, strCode)
                        If strHelp.Length <> 0 Then Exit For
                    End If
                Next
                ' The inner Exit For stops only this date. Its error is kept in strFehler, later
                ' dates still run, and a later error replaces it.
                If strHelp.Length <> 0 Then strFehler = strHelp
            End If
            strDatumCheck = strDatum
        Next

        ' A non-empty strHelp at the end wins. Otherwise the last collected pair error is
        ' returned, or an empty string if there was none.
        If strHelp.Length = 0 Then Return strFehler
        Return strHelp

    End Function

    ''' <summary>
    ''' Books an absence code onto the account mapped in ObjektDef. A missing mapping or Bereich, a
    ''' non-integer number or code, a code not mapped exactly once, or an empty account all return
    ''' an empty string, so the absence is silently skipped. The only reported errors are more than
    ''' one existing record and a failed save.
    ''' </summary>
    Private Shared Function VerarbeiteAbwesenheiten(ByVal strPersonalNr As String, ByVal strDatum As String,
                                                    ByVal strSTM_Code As String) As String

        '-----------------------------------------------------------------------------------
        ' Abwesenheiten
        '-----------------------------------------------------------------------------------
        If m_dtKontierung Is Nothing Then Return String.Empty
        If m_strBereichID.Length = 0 Then Return String.Empty
        If Not IstGanzzahl(strPersonalNr) Then Return String.Empty
        If Not IstGanzzahl(strSTM_Code) Then Return String.Empty

        ' The code was checked to be an integer, so it can be quoted directly in the DataTable
        ' filter.
        Dim strHelp As String = "CODE='" & strSTM_Code & "'"
        Dim dr() As DataRow = m_dtKontierung.Select(strHelp)

        Dim r As gecko.lib.Rapport.Stunden.Item

        Dim strKontoID As String
        If dr.Length = 1 Then
            strKontoID = gecko.lib.Runtime.Check.IsVar(dr(0)("KONTO"))
            If strKontoID.Length = 0 Then Return String.Empty
        Else
            Return String.Empty
        End If

        strHelp = "RESSOURCE='" & m_strMitarbeiterID.Replace("'", "''") & "'"
        strHelp &= " And DATUM='" & strDatum & "'"
        strHelp &= " And KONTO='" & strKontoID.Replace("'", "''") & "'"

        ' Stunden records for this employee, date and account decide the action. With none, a new
        ' record is filled completely; with one, only its Menge is replaced; with more, an error
        ' is returned.
        Dim r_stds As New gecko.lib.Rapport.Stunden.Items
        r_stds.Read(strHelp, "", m_strConnectDest)
        Dim boolNew As Boolean = False

        r = New gecko.lib.Rapport.Stunden.Item

        If r_stds.List.Count = 0 Then
            boolNew = True
        ElseIf r_stds.List.Count = 1 Then
            r = r_stds.List(0)
        Else
            Return "Mehr als 1 Datensatz am " & strDatum & " auf Konto  " & strKontoID & " vorhanden."
        End If

        Dim str_Datum As String = gecko.lib.Runtime.gFormat.ConvDatum(strDatum, True)
        ' TGWERTE is joined on person and date to supply the planned minutes SOLLV and SOLLN next
        ' to the absence value WERT.
        Dim str_SQL As String = "SELECT TGVALVAR.WERT"
        str_SQL &= ", TGWERTE.SOLLV"
        str_SQL &= ", TGWERTE.SOLLN"
        str_SQL &= " FROM TGVALVAR"
        str_SQL &= " INNER JOIN TGWERTE ON TGVALVAR.PERSNR=TGWERTE.PERSNR"
        str_SQL &= " AND TGVALVAR.DATUM=TGWERTE.DATUM"
        str_SQL &= " WHERE TGVALVAR.PERSNR=" & strPersonalNr
        str_SQL &= " AND TGVALVAR.CODENR=" & strSTM_Code
        If gecko.lib.Runtime.Check.IsSqlServer(m_strConnectSrcFile) Then
            str_SQL &= " AND TGVALVAR.DATUM = { d '" & str_Datum.Replace(".", "-") & "' }"
        Else
            str_SQL &= " AND TGVALVAR.DATUM = #" & str_Datum.Replace(".", "/") & "#"
        End If

        Dim dt As DataTable = gecko.lib.Data.Db.GetDataTable(str_SQL, m_strConnectSrcFile, gecko.lib.Data.Db.ConnectionType.Missing)
        Dim strValue As String
        Dim singleValue As Single
        If Not dt Is Nothing Then
            For Each drDtl As DataRow In dt.Rows
                strHelp = gecko.lib.Runtime.Check.IsVar(drDtl("WERT"))
                If gecko.lib.Runtime.Check.IsNumeric(strHelp) Then
                    singleValue = 0
                    ' WERT 5 takes SOLLV alone, so SOLLV 240 gives 4 hours. WERT 10 adds SOLLV and
                    ' SOLLN, so 240 plus 270 gives 8.5. Any other WERT is itself a number of
                    ' minutes, so 90 gives 1.5.
                    Select Case CSng(strHelp)
                        Case 5
                            strValue = gecko.lib.Runtime.Check.IsVar(drDtl("SOLLV"))
                            If gecko.lib.Runtime.Check.IsNumeric(strValue) Then
                                singleValue = CSng(strValue) / 60
                            End If
                        Case 10
                            strValue = gecko.lib.Runtime.Check.IsVar(drDtl("SOLLV"))
                            If gecko.lib.Runtime.Check.IsNumeric(strValue) Then
                                singleValue = CSng(strValue) / 60
                            End If
                            strValue = gecko.lib.Runtime.Check.IsVar(drDtl("SOLLN"))
                            If gecko.lib.Runtime.Check.IsNumeric(strValue) Then
                                singleValue += CSng(strValue) / 60
                            End If
                        Case Else
                            singleValue = CSng(strHelp) / 60
                    End Select
                    ' When no hours could be derived, the employee's daily target from gecko is
                    ' used instead.
                    If singleValue = 0 Then
                        singleValue = gecko.lib.Karteien.Mitarbeiter.TagesSoll(m_strMitarbeiterID, strDatum, m_strConnectDest)
                    End If
                    If boolNew Then
                        r.BelegID = String.Empty
                        r.RessourceID = m_strMitarbeiterID
                        r.BereichID = m_strBereichID
                        r.BuchDatum = strDatum
                        r.KontoID = strKontoID
                        r.BuchText = "Import Abwesenheit Presento"
                        ' The "#.##" format keeps at most two decimals in the current culture's
                        ' notation and renders 0 as an empty string.
                        r.Menge = singleValue.ToString("#.##")
                    Else
                        r.Menge = singleValue.ToString("#.##")
                    End If
                    ' The record is saved once per matching source row, so with several rows the
                    ' last value of Menge is the one that remains.
                    Dim strResult As String = r.Save(m_strBenutzerID, m_strConnectDest, "")
                    If strResult.Length <> 0 Then Return strResult
                End If
            Next
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Integer check using the invariant culture and allowing only a leading sign. "-5" passes,
    ''' while empty text, " 5", "5.0" and values outside the Long range fail.
    ''' </summary>
    Private Shared Function IstGanzzahl(ByVal wert As String) As Boolean
        Dim zahl As Long
        Return Long.TryParse(wert, Global.System.Globalization.NumberStyles.AllowLeadingSign,
                             Global.System.Globalization.CultureInfo.InvariantCulture, zahl)
    End Function
End Class
End Namespace
