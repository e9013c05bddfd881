' Reads master-data rows of several types from the Stamm table and prunes them by validity, area
' and status, then uses that in-memory table to look up descriptions, billing codes and default
' cost assignments, and to validate one time-booking item. LoadKontierungsTabelle must run first,
' because its DataTable is the dtStamm that CheckEingabe, GetBezeichnung, GetVerrechnung and
' GetDefaultKontierung query with DataTable.Select. FilterWert escapes every value put into those
' filters. CheckEingabe checks the item field by field and stops at the first error. Along the way
' it fills in defaults and normalizes dates, times and the amount, and on success it returns the
' item in the result.
Imports gecko.runtime
Imports gecko.runtime.DataLayer
Imports gecko.runtime.Validation
Imports gecko.runtime.Format
Imports gecko.runtime.Extract

Namespace Rapport

    Public Class Prüfung

        ''' <summary>
        ''' Shared by every load, so changing it switches the database provider for all callers of
        ''' LoadKontierungsTabelle.
        ''' </summary>
        Private Shared pt As gecko.runtime.DataLayer.ProviderType = ProviderType.SqlServer

        ''' <summary>
        ''' Returns all rows of the listed types, minus those that fail the checks in the loop, or
        ''' Nothing when GetData returns Nothing. An empty bereichID keeps rows of every area.
        ''' </summary>
        Public Shared Function LoadKontierungsTabelle(bereichID As String, connectString As String) As DataTable

            ' The M rows are loaded as well, because GetDefaultKontierung reads GRUPPE3 from them
            ' by employee ID.
            Dim TypFilter As String = "('K','Z','S" & "','T','F','M')"

            Dim sql As String = "SELECT TYP, BEREICH, ID, BEZ, ME, AUFTRAG, KORE, KONTO, GRUPPE3, VCODE, STATUS, GULTIGVON, GULTIGBIS"

            sql &= " FROM Stamm"
            sql &= " WHERE TYP IN " & TypFilter
            sql &= " ORDER BY TYP, BEREICH, ID"

            Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
            Dim row As DataRow
            Dim typ, gToBis, gVon, status, bereich As String

            If Not dt Is Nothing Then
                For Each row In dt.Rows
                    typ = gecko.runtime.Format.ToString(row("TYP"))
                    gVon = gecko.runtime.Format.ToString(row("GULTIGVON"))
                    gToBis = gecko.runtime.Format.ToString(row("GULTIGBIS"))
                    ' Every type is first checked for validity with an empty reference date. Only
                    ' K, Z and F rows get further checks, so valid S, T and M rows are always
                    ' kept.
                    If StammSatzIsValid(gVon, gToBis, String.Empty) = False Then
                        row.Delete()

                    ElseIf typ = "K" And (bereichID.Length <> 0) Then
                        bereich = gecko.runtime.Format.ToString(row("BEREICH"))
                        If Not bereich = bereichID Then
                            row.Delete()
                        End If
                    ElseIf typ = "Z" _
                        Then
                        bereich = gecko.runtime.Format.ToString(row("BEREICH"))
                        ' Z rows are filtered both by area and by status. Example: with bereichID
                        ' "10", a Z row with BEREICH "20" is deleted. With bereichID empty, the
                        ' area test is skipped and only STATUS "2" or "3" removes the row.
                        If (bereichID.Length <> 0) And (Not bereich = bereichID) Then
                            row.Delete()
                        Else
                            status = gecko.runtime.Format.ToString(row("STATUS"))
                            If status = "3" Or status = "2" Then
                                row.Delete()
                            End If
                        End If
                    ElseIf typ = "F" Then
                        ' F rows are never filtered by area, only by status, matching the lookups
                        ' that leave out BEREICH for type F.
                        status = gecko.runtime.Format.ToString(row("STATUS"))
                        If status = "3" Or status = "2" Then
                            row.Delete()
                        End If
                    End If
                Next
                ' Delete only marks rows. AcceptChanges commits those deletions, so the returned
                ' table holds just the kept rows.
                dt.AcceptChanges()
            End If
            Return dt
        End Function
        ''' <summary>
        ''' Finds the master row for pTableTyp and strID and turns its KORE, KONTO and AUFTRAG
        ''' columns into a GetKontierungResult. When dtStamm is Nothing or no single match exists,
        ''' the result keeps its defaults, with every flag False and every string empty.
        ''' </summary>
        Public Shared Function GetDefaultKontierung(pTableTyp As String, strID As String, pBereichID As String, pMitarbeiterID As String, dtStamm As DataTable) As GetKontierungResult
            Dim filter As String
            Dim arr As DataRow()
            Dim result As GetKontierungResult

            result = New GetKontierungResult

            If dtStamm Is Nothing Then
                Return result
            End If


            ' FilterWert doubles single quotes, so an ID such as O'Neil becomes 'O''Neil' and
            ' stays one string literal in the Select expression.
            filter = "ID='" + FilterWert(strID) + "'"
            filter &= " AND TYP='" + FilterWert(pTableTyp) + "'"
            ' Area applies to every type except F here, which differs from GetBezeichnung, where
            ' only K and Z use it.
            If Not pTableTyp = "F" Then
                filter &= " And BEREICH='" + FilterWert(pBereichID) + "'"
            End If

            Dim foundRow As DataRow = Nothing
            arr = dtStamm.Select(filter)
            If Not arr Is Nothing Then
                ' A duplicate match is treated the same as no match, so ambiguous master data
                ' yields no defaults.
                If arr.Length = 1 Then
                    foundRow = arr(0)
                End If
            End If

            If foundRow Is Nothing Then
                Return result
            End If


            result.KontierungFound = True
            If pTableTyp = "K" Then
                Dim kore As String = gecko.runtime.Format.ToString(foundRow.Item("KORE"))
                ' KORE is compared in upper case, so "s" and "S" behave the same. S means a cost
                ' centre is taken from KONTO.
                If kore.ToUpper = "S" Then

                    result.KorePflichtig = True
                    result.KoreKontierungKST = True
                    result.Kostenstelle = gecko.runtime.Format.ToString(foundRow.Item("KONTO"))

                    ' When KONTO is empty, the cost centre falls back to GRUPPE3 of the single M
                    ' row whose ID is the employee. It stays empty if there is no such row, more
                    ' than one, or an empty GRUPPE3.
                    If result.Kostenstelle.Length = 0 Then
                        'Default aus GRUPPE3 Stamm Mitarbeiter
                        filter = "ID='" + FilterWert(pMitarbeiterID) + "'"
                        filter &= " AND TYP='M'"

                        arr = dtStamm.Select(filter)
                        If Not arr Is Nothing Then
                            If arr.Length = 1 Then
                                Dim consKOST As String
                                consKOST = Format.ToString(arr(0).Item("GRUPPE3"))
                                If consKOST.Length <> 0 Then
                                    result.Kostenstelle = consKOST
                                End If
                            End If
                        End If
                    End If

                ElseIf kore.ToUpper = "T" Then

                    result.KorePflichtig = True
                    result.KoreKontierungKTR = True
                    result.Kostenträger = Format.ToString(foundRow.Item("KONTO"))

                ElseIf kore.ToUpper = "J" Then
                    ' J makes cost accounting mandatory without fixing whether it is a cost centre
                    ' or a cost unit. CheckEingabe then only demands that at least one of them is
                    ' filled.
                    result.KorePflichtig = True
                Else
                    result.KorePflichtig = False
                End If

                ' Only K rows supply a default order, and it is read whatever KORE holds.
                result.Auftrag = gecko.runtime.Format.ToString(foundRow.Item("AUFTRAG"))

            ElseIf pTableTyp = "Z" Or pTableTyp = "F" Then
                ' For Z and F rows only S and T have an effect. Any other KORE value leaves
                ' KorePflichtig False.
                Dim kore As String = gecko.runtime.Format.ToString(foundRow.Item("KORE"))
                If kore.ToUpper = "S" Then
                    result.KorePflichtig = True
                    result.KoreKontierungKST = True
                    result.Kostenstelle = gecko.runtime.Format.ToString(foundRow.Item("KONTO"))
                ElseIf kore.ToUpper = "T" Then
                    result.KorePflichtig = True
                    result.KoreKontierungKTR = True
                    result.Kostenträger = gecko.runtime.Format.ToString(foundRow.Item("KONTO"))
                End If
            End If

            Return result
        End Function
        ''' <summary>
        ''' Validates one booking against dtStamm in a fixed order: dates, activity type,
        ''' order/project, cost accounting, times, hours and rate. On the first failure it returns
        ''' with ErrorMessage set and BelegItem unset. On success ErrorMessage is empty and
        ''' BelegItem holds the normalized item.
        ''' </summary>
        Public Shared Function CheckEingabe(pItem As Stunden.Item,
                                       dtStamm As DataTable,
                                       pDatumBis As String,
                                       pCheckKoreKontierung As Boolean) As pResultRappBeleg

            Dim pResult As New pResultRappBeleg

            Dim isNewRapp As Boolean = False
            ' An empty BelegID marks a new booking. Only new bookings get the validity-date check
            ' in GetBezeichnung and the default filling further down.
            If pItem.BelegID.Length = 0 Then
                isNewRapp = True
            End If


            pResult.ErrorMessage = ""

            'Validation
            If dtStamm Is Nothing Then
                pResult.ErrorMessage = "Abfragefehler bei 'LoadKontierungsTabelle()'. Aktion abgebrochen."
                Return pResult
            End If

            ' A single dash in any of these fields is taken as "no value".
            If pItem.AuftragID = "-" Then pItem.AuftragID = ""
            If pItem.ProjektID = "-" Then pItem.ProjektID = ""
            If pItem.KostenstelleID = "-" Then pItem.KostenstelleID = ""
            If pItem.KostenträgerID = "-" Then pItem.KostenträgerID = ""

            'Datumgültigkeit bzw. Datum        
            If IsDate(pItem.BuchDatum) = False Then
                pResult.ErrorMessage = "Datum nicht korrekt."
                Return pResult
            End If
            Dim buchDatum As Date = CDate(pItem.BuchDatum)
            ' The date is rewritten as dd.MM.yyyy before the lookups, so GetBezeichnung receives
            ' the normalized form. IsDate and CDate parse using the current culture.
            pItem.BuchDatum = buchDatum.ToString("dd.MM.yyyy")

            'DatumBis
            Dim bIsSerien As Boolean = False

            ' Any non-empty end date makes the booking a series, which adds the end-date checks
            ' and the 24-hour cap.
            If pDatumBis.Length <> 0 Then
                bIsSerien = True
            End If

            If bIsSerien Then
                Dim datumBis As Date
                If IsDate(pDatumBis) Then
                    datumBis = CDate(pDatumBis)
                    pDatumBis = datumBis.ToString("dd.MM.yyyy")
                Else
                    pResult.ErrorMessage = "Datum BIS nicht korrekt."
                    Return pResult
                End If

                ' Example: BuchDatum 28.12 with DatumBis 05.01 of the next year passes the order
                ' check but fails the same-year check.
                If datumBis < buchDatum Then
                    pResult.ErrorMessage = "Datum BIS muss nach " & buchDatum.ToString("dd.MM.yyyy") & " liegen."
                    Return pResult
                ElseIf datumBis.Year <> buchDatum.Year Then
                    pResult.ErrorMessage = "Serien nur innerhalb des gleichen Jahres möglich."
                    Return pResult
                End If
            End If

            'Kontierungen
            If pItem.KontoID.Length = 0 Then
                pResult.ErrorMessage = "Eingabe Leistungsart erforderlich."
                Return pResult
            End If

            Dim bez As String
            ' An empty description means the K row for this area is missing, duplicated, or, for a
            ' new booking, not valid on the booking date.
            bez = GetBezeichnung("K", pItem.KontoID, pItem.BereichID, isNewRapp, pItem.BuchDatum, dtStamm)

            If bez.Length = 0 Then
                pResult.ErrorMessage = "Eingabe Leistungsart nicht korrekt."
                Return pResult
            End If

            ' Order and project exclude each other, and so do cost centre and cost unit (next
            ' check).
            If pItem.AuftragID.Length <> 0 And pItem.ProjektID.Length <> 0 Then
                pResult.ErrorMessage = "Doppelkontierung auf Auftrag und Projekt nicht gestattet."
                Return pResult
            End If

            If pItem.KostenstelleID.Length <> 0 And pItem.KostenträgerID.Length <> 0 Then
                pResult.ErrorMessage = "Doppelkontierung Kostenrechnung nicht möglich."
                Return pResult
            End If

            If Not pItem.AuftragID.Length = 0 Then
                bez = GetBezeichnung("Z", pItem.AuftragID, pItem.BereichID, isNewRapp, pItem.BuchDatum, dtStamm)
                If bez.Length = 0 Then
                    pResult.ErrorMessage = "Eingabe Auftrag nicht korrekt Oder der Auftrag ist abgeschlossen/abgerechnet"
                    Return pResult
                End If
            End If

            If Not pItem.ProjektID.Length = 0 Then
                bez = GetBezeichnung("F", pItem.ProjektID, pItem.BereichID, isNewRapp, pItem.BuchDatum, dtStamm)
                If bez.Length = 0 Then
                    pResult.ErrorMessage = "Eingabe Projekt nicht korrekt Oder das Projekt ist abgeschlossen/abgerechnet."
                    Return pResult
                End If
            End If

            ' The cost centre and cost unit codes are only checked when the caller requests
            ' cost-accounting checks.
            If pCheckKoreKontierung Then

                If Not pItem.KostenstelleID.Length = 0 Then
                    bez = GetBezeichnung("S", pItem.KostenstelleID, pItem.BereichID, isNewRapp, pItem.BuchDatum, dtStamm)
                    If bez.Length = 0 Then
                        pResult.ErrorMessage = "Eingabe Kostenstelle nicht korrekt."
                        Return pResult
                    End If
                End If

                If Not pItem.KostenträgerID.Length = 0 Then
                    bez = GetBezeichnung("T", pItem.KostenträgerID, pItem.BereichID, isNewRapp, pItem.BuchDatum, dtStamm)
                    If bez.Length = 0 Then
                        pResult.ErrorMessage = "Eingabe Kostentraeger nicht korrekt."
                        Return pResult
                    End If
                End If
            End If


            'LEISTUNGSART
            Dim defaultKontierung As GetKontierungResult = GetDefaultKontierung("K", pItem.KontoID, pItem.BereichID, pItem.RessourceID, dtStamm)
          
            ' The defaults come from the K row of the activity type. RessourceID serves as the
            ' employee for the GRUPPE3 fallback, and they are applied only to new bookings.
            If isNewRapp Then

                ' A non-empty default order from the activity type replaces whatever order the
                ' user entered.
                If Not defaultKontierung.Auftrag.Length = 0 Then
                    pItem.AuftragID = defaultKontierung.Auftrag
                End If

                If pCheckKoreKontierung Then
                    '===============
                    'Kore-Field: KostenstelleID
                    '          : KostenträgerID 

                    If defaultKontierung.KorePflichtig = True Then
                        ' Checked in order of precedence: a cost centre with a value, a cost unit
                        ' with a value, then a bare KST or KTR flag. A bare flag only clears the
                        ' opposite field and keeps the user's entry.
                        If defaultKontierung.KoreKontierungKST = True And Not defaultKontierung.Kostenstelle.Length = 0 Then
                            pItem.KostenstelleID = defaultKontierung.Kostenstelle
                            pItem.KostenträgerID = ""
                        ElseIf defaultKontierung.KoreKontierungKTR = True And Not defaultKontierung.Kostenträger.Length = 0 Then
                            pItem.KostenstelleID = ""
                            pItem.KostenträgerID = defaultKontierung.Kostenträger
                        ElseIf defaultKontierung.KoreKontierungKST = True Then
                            pItem.KostenträgerID = ""
                        ElseIf defaultKontierung.KoreKontierungKTR = True Then
                            pItem.KostenstelleID = ""
                        End If
                    End If

                    '===============
                    'Überschreiben falls im SubApp. Projekt/Auftrag erfasst wurde!!!

                    If pItem.AuftragID.Length = 0 Then
                        ' An order takes priority over a project. The Z or F row's KORE can
                        ' override the activity-type assignment, but only when it supplies a
                        ' non-empty account.
                        If pItem.ProjektID.Length <> 0 Then
                            ' The area is passed empty because GetDefaultKontierung ignores it for
                            ' type F.
                            Dim defaultKontierung2 As GetKontierungResult = GetDefaultKontierung("F", pItem.ProjektID, "", pItem.RessourceID, dtStamm)
                            If defaultKontierung2.KoreKontierungKST = True And Not defaultKontierung2.Kostenstelle.Length = 0 Then
                                pItem.KostenstelleID = defaultKontierung2.Kostenstelle
                                pItem.KostenträgerID = ""
                            ElseIf defaultKontierung2.KoreKontierungKTR = True And Not defaultKontierung2.Kostenträger.Length = 0 Then
                                pItem.KostenträgerID = defaultKontierung2.Kostenträger
                                pItem.KostenstelleID = ""
                            End If
                        End If
                    Else
                        Dim defaultKontierung3 As GetKontierungResult = GetDefaultKontierung("Z", pItem.AuftragID, pItem.BereichID, pItem.RessourceID, dtStamm)
                        If defaultKontierung3.KoreKontierungKST = True And Not defaultKontierung3.Kostenstelle.Length = 0 Then
                            pItem.KostenstelleID = defaultKontierung3.Kostenstelle
                            pItem.KostenträgerID = ""
                        ElseIf defaultKontierung3.KoreKontierungKTR = True And Not defaultKontierung3.Kostenträger.Length = 0 Then
                            pItem.KostenträgerID = defaultKontierung3.Kostenträger
                            pItem.KostenstelleID = ""
                        End If
                    End If
                End If

            End If

            ' The final requirement follows the activity type's KORE. Example: KORE "S" with empty
            ' KONTO and no GRUPPE3 leaves Kostenstelle empty, so a booking without a user cost
            ' centre fails here. When the activity type needs no cost accounting, any cost centre
            ' or cost unit is rejected.
            If pCheckKoreKontierung Then
                If defaultKontierung.KoreKontierungKST = True Or defaultKontierung.KoreKontierungKTR = True Then
                    If defaultKontierung.KoreKontierungKST = True And pItem.KostenstelleID.Length = 0 Then
                        pResult.ErrorMessage = "Kontierung Kostenstelle erforderlich."
                        Return pResult
                    ElseIf defaultKontierung.KoreKontierungKTR = True And pItem.KostenträgerID.Length = 0 Then
                        pResult.ErrorMessage = "Kontierung Kostenträger erforderlich."
                        Return pResult
                    End If
                ElseIf defaultKontierung.KorePflichtig = True Then
                    If pItem.KostenstelleID.Length = 0 And pItem.KostenträgerID.Length = 0 Then
                        pResult.ErrorMessage = "Kontierung Kostenstelle oder -träger erforderlich."
                        Return pResult
                    End If
                Else
                    If Not pItem.KostenstelleID.Length = 0 Or Not pItem.KostenträgerID.Length = 0 Then
                        pResult.ErrorMessage = "Kontierung KORE (Kostenstelle oder -träger) nicht erlaubt."
                        Return pResult
                    End If
                End If
            End If

            'VONBIS
            If Not IsZeit(pItem.ZeitVon, True) Then
                ' Both times are checked before Zeit normalizes them, and ValidateZeitVonBis1
                ' signals a problem by returning a non-empty message.
                pResult.ErrorMessage = "Eingabe Zeit Von falsch"
                Return pResult
            End If

            If Not IsZeit(pItem.ZeitBis, True) Then
                pResult.ErrorMessage = "Eingabe Zeit Bis falsch"
                Return pResult
            End If

            pItem.ZeitVon = Zeit(pItem.ZeitVon)
            pItem.ZeitBis = Zeit(pItem.ZeitBis)
            Dim info As String = ValidateZeitVonBis1(pItem.ZeitVon, pItem.ZeitBis, False, True)
            If info.Length <> 0 Then
                pResult.ErrorMessage = info
                Return pResult
            End If


            'Menge
            Dim stundenAnzahl As Double = gecko.runtime.Extract.AnzahlStunden(pItem.ZeitVon, pItem.ZeitBis)

            ' Hours computed from the times replace the entered Menge. When the result is not
            ' positive, the user's Menge is kept and validated instead.
            If stundenAnzahl > 0 Then
                pItem.Menge = stundenAnzahl.ToString("#,##0.00")
            End If

            If IsDouble(pItem.Menge) Then
                If Convert.ToDouble(pItem.Menge) <= 0 Then
                    pResult.ErrorMessage = "Stunden 0 nicht erlaubt."
                    Return pResult
                ElseIf bIsSerien Then
                    ' The 24-hour cap applies only to series bookings. A single booking may exceed
                    ' it.
                    If Convert.ToDouble(pItem.Menge) > 24 Then
                        pResult.ErrorMessage = "Nur Stunden von max. 24 möglich."
                        Return pResult
                    End If
                End If
                ' Commas become dots, so in a culture with a comma decimal separator, "2,50" is
                ' stored as "2.50".
                pItem.Menge = pItem.Menge.Replace(",", ".")
            Else
                pResult.ErrorMessage = "Eingabe Stunden nicht korrekt."
                Return pResult
            End If

            ' Ansatz is only checked for being numeric and is not rewritten.
            If IsDouble(pItem.Ansatz) = False Then
                pResult.ErrorMessage = "Ansatz: Eingabe nicht numerisch."
                Return pResult
            End If

            pResult.BelegItem = pItem

            Return pResult
        End Function

        ''' <summary>
        ''' Returns BEZ of the single matching row, or empty when there is no match, more than one,
        ''' or a new booking falls outside the row's validity. dtStamm must not be Nothing, which
        ''' CheckEingabe makes sure of before calling.
        ''' </summary>
        Public Shared Function GetBezeichnung(pTableTYP As String, pID As String, pBereichID As String, isNewBeleg As Boolean, pBuchungsdatum As String, dtStamm As DataTable) As String
            Dim arr As DataRow()
            Dim filter As String

            filter = "ID='" + FilterWert(pID) + "'"
            filter &= " And TYP='" + FilterWert(pTableTYP) + "'"
            ' Area narrows the match only for K and Z. S, T and F codes are looked up across all
            ' areas.
            If pTableTYP = "K" Or pTableTYP = "Z" Then
                filter &= " And BEREICH='" + FilterWert(pBereichID) + "'"
            End If
            arr = dtStamm.Select(filter)

            If Not arr Is Nothing Then
                If arr.Length = 1 Then
                    Dim row As DataRow = arr(0)
                    Dim isValid As Boolean = True

                    ' The validity check runs only for new bookings with a parseable date, so
                    ' existing bookings still resolve codes that have since expired.
                    If isNewBeleg And IsDate(pBuchungsdatum) Then
                        Dim gVon As String = gecko.runtime.Format.ToString(row("GULTIGVON"))
                        Dim gToBis As String = gecko.runtime.Format.ToString(row("GULTIGBIS"))
                        If StammSatzIsValid(gVon, gToBis, pBuchungsdatum) = False Then
                            'kein gültiges Datum!
                            isValid = False
                        End If
                    End If

                    If isValid Then
                        Return gecko.runtime.Format.ToString(row("BEZ"))
                    End If
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Makes a value safe inside a single-quoted DataTable.Select literal: Nothing becomes an
        ''' empty string and each quote is doubled.
        ''' </summary>
        Private Shared Function FilterWert(value As String) As String
            If value Is Nothing Then
                Return ""
            End If
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Uses the same match rules as GetBezeichnung, but without the date check, and returns
        ''' VCODE or an empty string.
        ''' </summary>
        Public Shared Function GetVerrechnung(pTableTYP As String, pID As String, pBereichID As String, dtStamm As DataTable) As String
            Dim arr As DataRow()
            Dim filter As String

            filter = "ID='" + FilterWert(pID) + "'"
            filter &= " And TYP='" + FilterWert(pTableTYP) + "'"
            If pTableTYP = "K" Or pTableTYP = "Z" Then
                filter &= " And BEREICH='" + FilterWert(pBereichID) + "'"
            End If
            arr = dtStamm.Select(filter)

            If Not arr Is Nothing Then
                If arr.Length = 1 Then
                    Dim row As DataRow = arr(0)
                    Return gecko.runtime.Format.ToString(row("VCODE"))
                End If
            End If
            Return ""
        End Function


        ''' <summary>
        ''' Result of CheckEingabe. An empty ErrorMessage means success, and BelegItem is set only
        ''' in that case.
        ''' </summary>
        Public Structure pResultRappBeleg
            Dim ErrorMessage As String
            Dim BelegItem As Stunden.Item
        End Structure

        ''' <summary>
        ''' The defaults describe "nothing found, no cost accounting required", and
        ''' GetDefaultKontierung returns them unchanged when no single row matches.
        ''' </summary>
        Public Class GetKontierungResult
            Public KontierungFound As Boolean = False
            Public KorePflichtig As Boolean = False
            Public KoreKontierungKST As Boolean = False
            Public KoreKontierungKTR As Boolean = False
            Public Kostenstelle As String = ""
            Public Kostenträger As String = ""
            Public Auftrag As String = ""
        End Class


    End Class
End Namespace
