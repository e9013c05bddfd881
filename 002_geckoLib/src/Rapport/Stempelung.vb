Imports gecko.runtime

Namespace Rapport


    ''' <summary>
    ''' Groups shared helpers for stamp rows in the ZeitKarte table, keyed by resource (RESSOURCE)
    ''' and day (DATUM). They create a stamp, check it, sum its hours, spread those hours over the
    ''' Stunden rows and check a day against a timetable. The nested Item, Items and ItemsCollection
    ''' classes hold, load and save single rows.
    ''' </summary>
    Public Class Stempelung

        ''' <summary>
        ''' Used by the DataLayer helpers in IsExisting, Delete and Item.Save. The SELECT statements
        ''' in this class write the table name ZeitKarte as literal text, so renaming the table
        ''' means changing both places.
        ''' </summary>
        Private Const cTableName As String = "ZeitKarte"
        ''' <summary>
        ''' Provider type passed to every DataLayer call in this class and its nested classes. It is
        ''' a shared field and not a constant, so assigning it changes the provider for all later
        ''' calls.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer


        ''' <summary>
        ''' Doubles every single quote so the value can sit inside a quoted SQL literal in the
        ''' command texts built here. For example, O'Neil becomes O''Neil. Nothing is returned
        ''' unchanged.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then
                Return value
            End If
            Return value.Replace("'", "''")
        End Function


        ''' <summary>
        ''' Records a come stamp or a go stamp for today for one resource. It returns a two-element
        ''' array: element 0 is a user message and element 1 is the detail from Save. Both stay
        ''' empty on success. pZeit replaces the clock time and is used as given, without checks.
        ''' </summary>
        Public Shared Function AutoStempel(ByVal mitarbeiterID As String, _
                                         ByVal gehenStempelung As Boolean, _
                                         ByVal benutzerID As String, _
                                         ByVal connectString As String, _
                                         Optional ByVal pZeit As String = "") As String()


            ' Both elements start as empty strings, so callers can test Length without a Nothing
            ' check.
            Dim result(1) As String
            result(0) = ""
            result(1) = ""

            ' The day is formatted as dd.MM.yyyy because DATUM is compared as text in that format
            ' here, in TotalHrs and in Item.Save.
            Dim buchDatum As String = Date.Today.ToString("dd.MM.yyyy")
            Dim uhrZeit As String = Date.Now.ToString("HH:mm")


            If pZeit.Length <> 0 Then
                uhrZeit = pZeit
            End If

            ' Sorting by LFNR descending puts the day's latest stamp at index 0 of the arrays
            ' filled below. LC='J' rows are excluded everywhere in this class.
            Dim cmdText As String = "SELECT ID"
            cmdText &= ", FZ"
            cmdText &= ", LFNR"
            cmdText &= ", VON"
            cmdText &= ", BIS"
            cmdText &= " FROM ZeitKarte"
            cmdText &= " WHERE RESSOURCE='" & SqlText(mitarbeiterID) & "'"
            cmdText &= " AND DATUM='" & buchDatum & "'"
            cmdText &= " AND LC<>'J'"
            cmdText &= " ORDER BY LFNR DESC,FZ ASC"

            ' Upper bound -1 makes zero-length arrays. If GetData returns Nothing they stay empty,
            ' and the code below treats that as "no stamp today".
            Dim StmpelID_A(-1) As String
            Dim LfNr_A(-1) As String
            Dim Block_A(-1) As String
            Dim Kommt_A(-1) As String
            Dim Geht_A(-1) As String

            Dim dt As DataTable = DataLayer.GetData(cmdText, Nothing, connectString, pt, "", Nothing)
            If Not dt Is Nothing Then
                ' Sizes all five parallel arrays to the row count. An empty table gives i = -1 and
                ' so keeps zero-length arrays. Index i then counts up again from 0 while filling.
                Dim i As Integer = dt.Rows.Count - 1
                ReDim StmpelID_A(i)
                ReDim LfNr_A(i)
                ReDim Block_A(i)
                ReDim Kommt_A(i)
                ReDim Geht_A(i)

                Dim dr As DataRow
                i = 0
                For Each dr In dt.Rows
                    StmpelID_A(i) = Format.ToString(dr("ID"))
                    LfNr_A(i) = Format.ToString(dr("LFNR"))
                    Block_A(i) = Format.ToString(dr("FZ"))
                    Kommt_A(i) = Format.ToString(dr("VON"))
                    Geht_A(i) = Format.ToString(dr("BIS"))
                    i += 1
                Next
            End If

            Dim stId As String = String.Empty
            Dim lfnr As String = String.Empty
            Dim fz As String = String.Empty

            Dim strKommt As String = String.Empty
            ' "00:00" in Geht marks an entry that is still open. GetStunden counts such an entry
            ' as zero hours.
            Dim strGehen As String = "00:00"
            ' With no stamp today only coming is allowed, and it starts a new open row. A go stamp
            ' here is refused before anything is written.
            If StmpelID_A.Length = 0 Then
                If gehenStempelung Then
                    result(0) = "Gehen ohne Kommen-Stempelung nicht möglich."
                    Return result
                End If

                strKommt = uhrZeit
                strGehen = "00:00"

            Else
                If gehenStempelung Then
                    ' Going reuses the ID, LFNR, FZ and Kommt of the latest row, so Save updates
                    ' that row, because UpdateRow is keyed by ID and RESSOURCE. Only Geht changes.
                    ' If the latest row already had a Geht, that value is overwritten with the new
                    ' time.
                    stId = StmpelID_A(0)
                    lfnr = LfNr_A(0)
                    fz = Block_A(0)
                    strKommt = Kommt_A(0)
                    strGehen = uhrZeit

                Else

                    ' A new come stamp is refused while the latest row is still open, that is
                    ' while its Geht is "00:00". Otherwise a new open row is started.
                    If Geht_A(0) = "00:00" Then
                        result(0) = "Erneutes Kommen ohne vorhergendes Gehen nicht möglich."
                        Return result
                    End If

                    ' For a new row stId, lfnr and fz stay empty. Save then creates a GUID, takes
                    ' the next LFNR and picks the block from the hour in Kommt.
                    strKommt = uhrZeit
                    strGehen = "00:00"

                End If
            End If

            ' The BuchungsDatum setter checks the date and writes it back as dd.MM.yyyy. An
            ' invalid value would become "-".
            Dim stempelung As New Stempelung.Item
            stempelung.StempelID = stId
            stempelung.Mitarbeiter = mitarbeiterID
            stempelung.BuchungsDatum = buchDatum
            stempelung.StempelLfNr = lfnr
            stempelung.BlockID = fz
            ' The BuchungsCode setter uppercases the value, so "A" is stored as it stands.
            stempelung.BuchungsCode = "A"
            stempelung.Kommt = strKommt
            stempelung.Geht = strGehen

            ' Save returns an empty string on success. Any other text is passed on in element 1
            ' under a generic message in element 0.
            Dim errMsg As String = stempelung.Save(benutzerID, connectString)
            If errMsg.Length <> 0 Then
                result(0) = "Stempelung konnte nicht gespeichert werden."
                result(1) = errMsg
            End If

            Return result

        End Function


        ''' <summary>
        ''' Returns True when no row with LC other than 'J' exists for this resource, date and exact
        ''' VON text. The values are compared as text, so "8:00" and "08:00" count as different
        ''' times.
        ''' </summary>
        Public Shared Function IsValidEqual(ByVal mitarbeiterId As String, _
                                ByVal datum As String, _
                                ByVal kommt As String, _
                                ByVal connectionString As String) As Boolean

            Dim filter As String = "RESSOURCE='" & SqlText(mitarbeiterId) & "'"
            filter &= " AND DATUM='" & SqlText(datum) & "'"
            filter &= " AND VON='" & SqlText(kommt) & "'"

            Dim tbg As New Stempelung.Items
            tbg.Read(filter, "LFNR", connectionString)
            If tbg.List.Count = 0 Then
                Return True
            End If

            Return False
        End Function


        ''' <summary>
        ''' Returns True when the resource has no rows for the date, or when kommt is later than the
        ''' Geht of the last row in LFNR order. The comparison is between strings, which matches
        ''' time order only for zero-padded HH:mm. For example, "13:05" &gt; "12:00" is True.
        ''' </summary>
        Public Shared Function IsValidAfter(ByVal mitarbeiterId As String, _
                                            ByVal datum As String, _
                                            ByVal kommt As String, _
                                            ByVal connectionString As String) As Boolean

            Dim filter As String = "RESSOURCE='" & SqlText(mitarbeiterId) & "'"
            filter &= " AND DATUM='" & SqlText(datum) & "'"

            Dim k As New Stempelung.Items
            k.Read(filter, "LFNR", connectionString)

            'keine Stempelung --> nur Kommen gültig
            If k.List.Count = 0 Then
                Return True
            End If

            ' The list is sorted by LFNR ascending, so the last element holds the highest sequence
            ' number of the day.
            Dim stp As Stempelung.Item = k.List(k.List.Count - 1)

            If kommt > stp.Geht Then
                Return True
            End If

            Return False

        End Function


        Public Shared Function Validate(ByVal pKommen As String, _
                                        ByVal pGehen As String) As Boolean


            ' Both strings must be non-empty and parse as dates. Because And does not
            ' short-circuit, both IsDate calls always run once the length test has been evaluated.
            If pKommen.Length <> 0 And pGehen.Length <> 0 _
            AndAlso (Validation.IsDate(pKommen) And Validation.IsDate(pGehen)) Then

                Dim k As DateTime = CDate(pKommen)
                Dim g As DateTime = CDate(pGehen)
                ' At least one full minute is needed. For example, 08:00 to 08:00:30 gives False,
                ' 08:00 to 08:01 gives True, and a Gehen earlier than Kommen gives False.
                If g > k Then
                    If g.Subtract(k).TotalMinutes >= 1 Then
                        Return True
                    End If
                End If
            End If

            Return False

        End Function


        ''' <summary>
        ''' Returns the hours between Kommen and Gehen as a Single, for example 08:00 to 12:30 gives
        ''' 4.5. An empty or "00:00" value on either side gives 0. An unparseable value or a Gehen
        ''' not after Kommen also gives 0, so spans past midnight count as 0.
        ''' </summary>
        Public Shared Function GetStunden(ByVal pKommen As String, _
                                          ByVal pGehen As String) As Single

            Dim fz As Single = 0.0

            If pKommen.Length = 0 _
            Or pKommen = "00:00" _
            Or pGehen.Length = 0 _
            Or pGehen = "00:00" Then
                Return fz
            End If

            If Validation.IsDate(pKommen) And Validation.IsDate(pGehen) Then
                Dim k As DateTime = CDate(pKommen)
                Dim g As DateTime = CDate(pGehen)
                If g > k Then
                    fz = g.Subtract(k).TotalHours
                    If fz < 0.0 Then fz = 0.0
                End If
            End If

            Return fz

        End Function


        ''' <summary>
        ''' Daily total computed from the VON and BIS texts through GetStunden, not from the stored
        ''' ZIST. Open entries ("00:00") add nothing, so the result can be lower than the booked
        ''' hours while an entry is still open.
        ''' </summary>
        Public Shared Function TotalHrs(ByVal mitarbeiterID As String, _
                                        ByVal buchDatum As Date, _
                                        ByVal connectString As String) As Single

            Dim total As Single = 0.0

            Dim cmdText As String = "SELECT VON, BIS"
            cmdText &= " FROM ZeitKarte"
            cmdText &= " WHERE RESSOURCE='" & SqlText(mitarbeiterID) & "'"
            cmdText &= " AND DATUM='" & buchDatum.ToString("dd.MM.yyyy") & "'"
            cmdText &= " AND LC<>'J'"

            Dim dt As DataTable = DataLayer.GetData(cmdText, Nothing, connectString, pt, "", Nothing)
            If Not dt Is Nothing Then

                Dim dr As DataRow
                Dim sGehen, sKommt As String
                For Each dr In dt.Rows
                    sKommt = Format.ToString(dr("VON"))
                    sGehen = Format.ToString(dr("BIS"))

                    ' Each row adds its own hours. Rows that fail the checks in GetStunden
                    ' contribute 0 and raise no error.
                    total += GetStunden(sKommt, sGehen)

                Next

            End If

            Return total

        End Function


        ''' <summary>
        ''' Sums the stored ZIST column over a DATSORT range instead of recomputing it from VON and
        ''' BIS. Normally the range is the whole given month.
        ''' </summary>
        Public Shared Function TotalHrs(ByVal mitarbeiterID As String, _
                                        ByVal year As Integer, _
                                        ByVal month As Integer, _
                                        ByVal getKumuliert As Boolean, _
                                        ByVal connectString As String) As Single

            Dim total As Single = 0.0

            Dim fm As New DateTime(year, month, 1)
            Dim tm As New DateTime(year, month, DateTime.DaysInMonth(year, month))
            ' In cumulative mode the range is 1 January through the last day of the previous
            ' month, for example month 4 covers January to March. For month 1 there is no earlier
            ' month, so the range stays January itself.
            If getKumuliert = True And month > 1 Then
                fm = New DateTime(year, 1, 1)
                tm = New DateTime(year, month - 1, DateTime.DaysInMonth(year, month - 1))
            End If

            Dim cmdText As String = "SELECT SUM (ZIST) AS TOTAL"
            cmdText &= " FROM ZeitKarte"
            cmdText &= " WHERE RESSOURCE='" & SqlText(mitarbeiterID) & "'"
            ' DATSORT holds yyyy.MM.dd text, the same format Item.Save writes, so the >= and <=
            ' text comparisons follow date order.
            cmdText &= " AND DATSORT>='" & fm.ToString("yyyy.MM.dd") & "'"
            cmdText &= " AND DATSORT<='" & tm.ToString("yyyy.MM.dd") & "'"
            cmdText &= " AND LC<>'J'"


            Dim st As String = DataLayer.GetSingleStringValue(cmdText, Nothing, connectString, pt, "", Nothing)
            ' An empty or "0" result leaves the total at 0. Any other text is converted with
            ' Convert.ToSingle, which uses the current culture for the decimal separator.
            If st.Length <> 0 And st <> "0" Then
                total = Convert.ToSingle(st)
            End If

            Return total

        End Function


        ''' <summary>
        ''' Scales the day's Stunden quantities of this resource so their sum matches the stamped
        ''' hours. It returns an empty string when done or when there is nothing to do, and
        ''' otherwise the first database error message.
        ''' </summary>
        Public Shared Function Verteilen(ByVal mitarbeiterID As String, _
                                       ByVal buchDatum As Date, _
                               ByVal parameter As gecko.lib.Karteien.Mandant.CurrentParameter, _
                                       ByVal connectString As String) As String

            ' currentStd comes from the VON and BIS texts (the day overload of TotalHrs). If it is
            ' 0, because there are no rows or only open ones, nothing is changed.
            Dim currentStd As Single = TotalHrs(mitarbeiterID, buchDatum, connectString)

            If currentStd = 0 Then
                Return String.Empty
            End If

            Dim updateCmd As String

            ' The inner join keeps only Stunden rows whose KONTO has a Stamm row in the same
            ' BEREICH with TYP 'K'. VCODE from that Stamm row decides below whether a row is
            ' scaled.
            Dim cmdText As String = "SELECT Stunden.ID"
            cmdText &= ", Stunden.MENGE"
            cmdText &= ", Stamm.VCODE"
            cmdText &= " FROM Stunden"
            cmdText &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH"
            cmdText &= " AND Stunden.KONTO=Stamm.ID"
            cmdText &= " AND Stamm.TYP='K')"
            cmdText &= " WHERE Stunden.LC<>'J'"
            cmdText &= " AND Stunden.RESSOURCE='" & SqlText(mitarbeiterID) & "'"
            cmdText &= " AND Stunden.DATUM='" & buchDatum.ToString("dd.MM.yyyy") & "'"

            ' Each range parameter is appended verbatim after NOT IN, so it must already be a
            ' bracketed SQL list. An empty parameter adds no condition.
            If parameter.RappRangeKtoKompensation.Length <> 0 Then
                cmdText &= " AND Stunden.KONTO NOT IN " & parameter.RappRangeKtoKompensation
            End If
            If parameter.RappRangeKtoKorrekturen.Length <> 0 Then
                cmdText &= " AND Stunden.KONTO NOT IN " & parameter.RappRangeKtoKorrekturen
            End If
            If parameter.RappRangeKtoAbsenzen.Length <> 0 Then
                cmdText &= " AND Stunden.KONTO NOT IN " & parameter.RappRangeKtoAbsenzen
            End If

            ' Ordering by ID makes the last row adjusted in the loop below the one with the
            ' highest ID in text order. That row receives the rounding remainder.
            cmdText &= " ORDER BY Stunden.ID"

            Dim dt As DataTable = DataLayer.GetData(cmdText, Nothing, connectString, pt, "", Nothing)
            If Not dt Is Nothing Then

                Dim totalMenge As Double
                Dim totalMengeVerteilen As Double
                totalMenge = 0
                totalMengeVerteilen = 0

                Dim dr As DataRow
                ' totalMenge sums every numeric MENGE. totalMengeVerteilen sums only the rows
                ' whose VCODE is neither V nor Y, because only those rows are scaled later.
                For Each dr In dt.Rows
                    If Validation.IsDouble(dr("MENGE")) Then
                        totalMenge += Convert.ToDouble(dr("MENGE"))
                        Dim p As String = Format.ToString(dr("VCODE"))
                        If p <> "V" And p <> "Y" Then
                            totalMengeVerteilen += Convert.ToDouble(dr("MENGE"))
                        End If
                    End If
                Next

                ' If the rows have no quantity at all there is nothing to scale, and the method
                ' ends without writing.
                If totalMenge = 0 Then
                    Return String.Empty
                End If


                ' currentStd is a Single and is widened to Double for the comparison, so even tiny
                ' differences lead into the adjustment.
                If currentStd <> totalMenge Then

                    '(1) Wieviel muss verteilt werden?
                    Dim diff As Double
                    ' diff is the absolute gap between stamped and booked hours. isNegativ records
                    ' that more hours are booked than stamped.
                    diff = currentStd - totalMenge
                    Dim isNegativ As Boolean = False
                    If diff < 0 Then
                        isNegativ = True
                        diff = diff * (-1)
                    End If

                    '(2) nur bei Differenz bis 2 Stunden verteilen
                    If diff < 2.0 Then

                        ' The factor is 1 ± diff / totalMengeVerteilen. For example, 8.0 stamped
                        ' and 7.5 booked, all scalable, gives a factor of about 1.0667, and 7.5 ×
                        ' 1.0667 ≈ 8.0. With 7.0 stamped the factor is about 0.9333. If
                        ' totalMengeVerteilen is 0 the Double division gives Infinity, but then
                        ' every row is skipped below and nothing is written.
                        Dim percent As Double = 0.0
                        If isNegativ = True Then
                            percent = (100 / totalMengeVerteilen) * diff
                            percent = (100 - percent) / 100
                        Else
                            percent = (100 / totalMengeVerteilen) * diff
                            percent = (percent / 100) + 1
                        End If

                        ' summeModified collects the new quantities of the scaled rows.
                        ' lastAdjustID stays empty when no row was scaled, which skips the
                        ' remainder step.
                        Dim summeModified As Double = 0.0
                        Dim lastAdjustID As String = ""
                        For Each dr In dt.Rows
                            Dim p As String = Format.ToString(dr("VCODE"))
                            If p = "V" Or p = "Y" Then
                                Continue For
                            End If

                            If Validation.IsDouble(dr("MENGE")) Then
                                Dim newMenge As Double = Convert.ToDouble(dr("MENGE"))
                                ' Rows with VCODE V or Y were skipped above, so only scalable rows
                                ' are multiplied. Their ratios to each other stay the same.
                                newMenge = newMenge * percent

                                updateCmd = "UPDATE Stunden"
                                ' The new quantity is written as Double.ToString without rounding.
                                ' The two-decimal rounding happens only in the remainder step
                                ' below.
                                updateCmd &= " SET MENGE=" & newMenge.ToString
                                updateCmd &= " WHERE ID='" & Format.ToString(dr("ID")) & "'"
                                updateCmd &= " AND RESSOURCE='" & SqlText(mitarbeiterID) & "'"

                                Dim tSQL As DataLayer.DbOperationResult
                                tSQL = DataLayer.ExecuteSqlCommand(updateCmd, connectString, pt)
                                ' The method returns on the first failure. Updates already run for
                                ' earlier rows are not undone here.
                                If tSQL.ErrorMessage.Length <> 0 Then
                                    Return tSQL.ErrorMessage
                                End If

                                summeModified += newMenge
                                lastAdjustID = Format.ToString(dr("ID"))


                            End If
                        Next

                        ' The remainder is stamped hours minus the unscaled V/Y quantities minus
                        ' the new scaled sum. It is added to the last scaled row, rounded to two
                        ' decimals with the invariant culture, so the day's sum matches the stamps
                        ' to 0.01. For example, 8.0 − 1.0 − 6.996 adds 0.00 after rounding.
                        If lastAdjustID.Length <> 0 Then
                            'get last diff
                            diff = currentStd - (totalMenge - totalMengeVerteilen) - summeModified
                            updateCmd = "UPDATE Stunden"
                            updateCmd &= " SET MENGE=MENGE+(" & diff.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) & ")"
                            updateCmd &= " WHERE ID='" & lastAdjustID & "'"
                            updateCmd &= " AND RESSOURCE='" & SqlText(mitarbeiterID) & "'"
                            Dim tLast As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(updateCmd, connectString, pt)
                            If tLast.ErrorMessage.Length <> 0 Then Return tLast.ErrorMessage
                        End If

                    End If

                End If
            End If

            Return String.Empty

        End Function


        ''' <summary>
        ''' Asks DataLayer.RowIsAdded whether a ZeitKarte row exists with this resource, date and
        ''' VON. It differs from the ID overload below only in its columns and its final argument.
        ''' </summary>
        Public Shared Function IsExisting(ByVal mitarbeiterId As String, _
                                           ByVal datum As String, _
                                           ByVal kommt As String, _
                                           ByVal connectString As String) As Boolean

            Dim tCol(2) As String
            tCol(0) = DefTbl.RESSOURCE
            tCol(1) = DefTbl.DATUM
            tCol(2) = DefTbl.VON

            Dim tVal(2) As String
            tVal(0) = mitarbeiterId
            tVal(1) = datum
            tVal(2) = kommt

            ' The column and value arrays are parallel: tCol(i) is matched against tVal(i).
            Return DataLayer.RowIsAdded(Stempelung.cTableName, tCol, tVal, connectString, Stempelung.pt, False)

        End Function


        ''' <summary>
        ''' Looks up a single row by ID alone, passing True as the final RowIsAdded argument.
        ''' </summary>
        Public Shared Function IsExisting(ByVal id As String, _
                                         ByVal connectString As String) As Boolean

            Dim tCol(0) As String
            tCol(0) = DefTbl.ID

            Dim tVal(0) As String
            tVal(0) = id

            Return DataLayer.RowIsAdded(Stempelung.cTableName, tCol, tVal, connectString, Stempelung.pt, True)

        End Function


        ''' <summary>
        ''' Deletes the row that matches both ID and resource, so an ID belonging to another
        ''' resource deletes nothing. The result pair follows the same convention as AutoStempel.
        ''' </summary>
        Public Shared Function Delete(ByVal stempelID As String, _
                                      ByVal mitarbeiterID As String, _
                                      ByVal connectString As String) As String()

            Dim result(1) As String
            result(0) = ""
            result(1) = ""

            ' Both keys must be non-empty. Each missing key returns its own message before the
            ' database is touched.
            If stempelID.Length = 0 Then
                result(0) = "ID Stempelung nicht definiert."
                Return result
            End If
            If mitarbeiterID.Length = 0 Then
                result(0) = "RESSOURCE Stempelung nicht definiert."
                Return result
            End If


            Dim tCol(1) As String
            tCol(0) = DefTbl.ID
            tCol(1) = DefTbl.RESSOURCE

            Dim tVal(1) As String
            tVal(0) = stempelID
            tVal(1) = mitarbeiterID

            Dim tSQL As DataLayer.DbOperationResult = _
                   DataLayer.DeleteRow(Stempelung.cTableName, tCol, tVal, connectString, Stempelung.pt)

            If tSQL.ErrorMessage.Length <> 0 Then
                result(0) = "Stempelung konnte in der Tabelle ZeitKarte nicht gelöscht werden."
                result(1) = tSQL.ErrorMessage
            End If

            Return result

        End Function


        ''' <summary>
        ''' Creates the empty result table for Kontrolle. AddRow fills columns by position 0, 1 and
        ''' 2, so the column order Mitarbeiter, Datum, Hinweis must stay as it is.
        ''' </summary>
        Public Shared Function Kontrollliste() As DataTable

            Dim dt As New DataTable
            With dt
                .Columns.Add("Mitarbeiter", Type.GetType("System.String"))
                .Columns.Add("Datum", Type.GetType("System.String"))
                .Columns.Add("Hinweis", Type.GetType("System.String"))
            End With

            Return dt

        End Function


        ''' <summary>
        ''' dtInput carries the caller's table with the hint rows appended. ErrMessage is set only
        ''' when a timetable value fails its check.
        ''' </summary>
        Public Structure resultKontrolle
            Public dtInput As DataTable
            Public ErrMessage As String
        End Structure

        ''' <summary>
        ''' Checks one resource's day in ZeitKarte against the timetable limits and appends one hint
        ''' row per finding. Without a timetable all limits stay empty or zero, and whether empty
        ''' values pass depends on Validation.IsZeit.
        ''' </summary>
        Public Shared Function Kontrolle(ByVal dtInput As DataTable, _
                                         ByVal pMitarbeiterID As String, _
                                         ByVal buchDatum As String, _
                                         ByVal pStundenplan As gecko.lib.Karteien.Stundenplan.Item, _
                                         ByVal connectString As String) As resultKontrolle

            Dim pzMin_Mittag As Integer = 0
            Dim pzMax_Stunden As Integer = 0

            Dim betriebszeitStart As String = ""
            Dim betriebszeitEnde As String = ""

            Dim vormittagStart As String = ""
            Dim vormittagEnde As String = ""
            Dim nachmittagStart As String = ""
            Dim nachmittagEnde As String = ""

            If Not pStundenplan Is Nothing Then
                ' PzMinMittag is compared as minutes and PzMaxStunden as hours in the checks
                ' below.
                pzMin_Mittag = pStundenplan.PzMinMittag
                pzMax_Stunden = pStundenplan.PzMaxStunden

                betriebszeitStart = pStundenplan.BetriebszeitStart
                betriebszeitEnde = pStundenplan.BetriebszeitEnde

                vormittagStart = pStundenplan.BlockzeitVormittagStart
                vormittagEnde = pStundenplan.BlockzeitVormittagEnde
                nachmittagStart = pStundenplan.BlockzeitNachmittagStart
                nachmittagEnde = pStundenplan.BlockzeitNachmittagEnde
            End If

            Dim result As New resultKontrolle
            result.dtInput = dtInput
            result.ErrMessage = ""

            '(0) validate stundenplan
            Dim timevalues() As String = New String() _
                                {betriebszeitStart, _
                                 betriebszeitEnde, _
                                 vormittagStart, _
                                 vormittagEnde, _
                                 nachmittagStart, _
                                 nachmittagEnde}

            Dim i As Integer
            ' The first timetable value that fails IsZeit stops the method with a message. No
            ' stamp row is read and no hint is added in that case.
            For i = 0 To timevalues.Length - 1
                If Not Validation.IsZeit(timevalues(i), False) Then
                    result.ErrMessage = "Angabe " & timevalues(i) & " nicht korrekt hinterlegt."
                    Return result
                End If
            Next

            '(1) Eintragungen in ZeitKarte lesen und nach folgenden Fehler prüfen
            '    - Kommen/Gehen vor/nach Betriebszeit
            '    - Kommen/Gehen vor/nach Blockumzeit
            '    - Zeit zwischen Blockwechseln zu klein
            '    - Total Stundenerfassung (Zeitkarte) grösser maxStdAbschlag


            '(1) - Total Stundenerfassung (Zeitkarte) grösser maxStdAbschlag
            '      Summe im Tages ermitteln
            Dim totalErfasst As Single = 0
            Dim cmdTotalErfasst As String

            ' FZ is read so rows can be grouped by block. The total in totalErfasst is computed
            ' from VON and BIS, the same way as the day overload of TotalHrs.
            cmdTotalErfasst = "SELECT VON, BIS, FZ"
            cmdTotalErfasst &= " FROM ZeitKarte"
            cmdTotalErfasst &= " WHERE RESSOURCE='" & SqlText(pMitarbeiterID) & "'"
            cmdTotalErfasst &= " AND DATUM='" & SqlText(buchDatum) & "'"
            cmdTotalErfasst &= " AND LC<>'J'"
            ' Sorting FZ descending puts "V" (morning) before "N" (afternoon) and then orders each
            ' block by LFNR. This order is what the first-row and block-change checks rely on.
            cmdTotalErfasst &= " ORDER BY FZ Desc, LFNR"

            Dim dt As DataTable = DataLayer.GetData(cmdTotalErfasst, Nothing, connectString, pt, "", Nothing)
            If Not dt Is Nothing Then
                ' cBlock starts as the morning block, so the first row with another FZ counts as
                ' the block change. cGehen holds the Gehen of the previous valid row.
                Dim cBlock As String = Stempelung.Block.Vormittag
                Dim cGehen As String = ""
                Dim Blockwechsel As Boolean = False
                Dim iStempelung As Integer = 0

                Dim stempelKommen, stempelGehen, Block As String
                Dim dr As DataRow

                For Each dr In dt.Rows

                    stempelKommen = Format.ToString(dr("VON"))
                    ' A row with an invalid time gets one hint and skips every other check, but it
                    ' still increments iStempelung. If the first row is invalid, checks (8) and
                    ' (9) never run.
                    If Not Validation.IsZeit(stempelKommen, False) Then
                        result.dtInput = AddRow(result.dtInput, _
                                                pMitarbeiterID, buchDatum, _
                                                "KOMMEN Stempelung falsch: " & stempelKommen)
                    Else

                        stempelGehen = Format.ToString(dr("BIS"))
                        If Not Validation.IsZeit(stempelGehen, False) Then
                            result.dtInput = AddRow(result.dtInput, _
                                                    pMitarbeiterID, buchDatum, _
                                                    "GEHEN Stempelung falsch: " & stempelGehen)
                        Else


                            ' Only rows whose Kommen and Gehen are both valid add to the daily
                            ' total used for the maximum-hours check.
                            totalErfasst += GetStunden(stempelKommen, stempelGehen)

                            Block = Format.ToString(dr("FZ"))


                            ' Only the row at position 0 is compared with the start of operating
                            ' time and the start of the morning block.
                            If iStempelung = 0 Then
                                '(8) Kommen vor Betriebszeit
                                If betriebszeitStart.Length <> 0 And stempelKommen.Length <> 0 Then
                                    If CDate(stempelKommen) < CDate(betriebszeitStart) Then
                                        Dim s As String = "KOMMEN (" & stempelKommen & ") vor Beginn Betriebszeit (" & betriebszeitStart & ")"
                                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                                    End If
                                End If

                                '(9) Kommen nach Beginn Blockzeit (Vormittag)
                                If vormittagStart.Length <> 0 And stempelKommen.Length <> 0 Then
                                    If CDate(stempelKommen) > CDate(vormittagStart) Then
                                        Dim s As String = "KOMMEN (" & stempelKommen & ") nach Beginn Blockzeit (" & vormittagStart & ")"
                                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                                    End If
                                End If

                            End If


                            '(12) Blockwechsel 1. Mal
                            If Block <> cBlock And Not Blockwechsel Then
                                ' The flag limits the block-change checks to the first change of
                                ' FZ. Any later changes are ignored.
                                Blockwechsel = True

                                '(12) Gehen vor Ende Blockzeit (Vormittag)
                                If vormittagEnde.Length <> 0 And cGehen.Length <> 0 Then
                                    If CDate(cGehen) < CDate(vormittagEnde) Then
                                        Dim s As String = "GEHEN (" & cGehen & ") vor Ende Blockzeit (" & vormittagEnde & ")"
                                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                                    End If
                                End If

                                '(13) Ausstempelzeit Mittag
                                If pzMin_Mittag <> 0 And stempelKommen.Length <> 0 And cGehen.Length <> 0 Then
                                    'Zeitspanne muss mindestens pzMin_Mittag lang sein
                                    Dim k As DateTime = stempelKommen
                                    ' The break is the first afternoon Kommen minus the previous
                                    ' row's Gehen. CInt rounds the minutes to the nearest integer,
                                    ' with banker's rounding on .5. For example, 12:00 to 12:45
                                    ' with a 60-minute minimum adds "Ausstempelung Mittag nur
                                    ' 45.00 Minuten".
                                    Dim tspMin As TimeSpan = k.Subtract(CDate(cGehen))
                                    If CInt(tspMin.TotalMinutes) < pzMin_Mittag Then
                                        Dim s As String = "Ausstempelung Mittag nur "
                                        s &= tspMin.TotalMinutes.ToString("#,##0.00") & " Minuten"
                                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                                    End If
                                End If

                                '(14) Kommen nach Beginn Blockzeit (Nachmittag)
                                If nachmittagStart.Length <> 0 And stempelKommen.Length <> 0 Then
                                    If CDate(stempelKommen) > CDate(nachmittagStart) Then
                                        Dim s As String = "KOMMEN (" & stempelKommen & ") nach Start Blockzeit (" & nachmittagStart & ")"
                                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                                    End If
                                End If

                            End If

                            ' These values change only for rows with valid times, so after the
                            ' loop cGehen is the Gehen of the last valid row.
                            cBlock = Block
                            cGehen = stempelGehen

                        End If
                    End If

                    iStempelung += 1

                Next


                '(15) Gehen vor Ende Blockzeit (Nachmittag)
                If nachmittagEnde.Length <> 0 And cGehen.Length <> 0 Then

                    ' The end checks use the last valid Gehen. An open entry with "00:00" is
                    ' parsed as midnight and therefore lies before the afternoon end.
                    If CDate(cGehen) < CDate(nachmittagEnde) Then
                        Dim s As String = "GEHEN (" & cGehen & ") vor Ende Blockzeit (" & nachmittagEnde & ")"
                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                    End If
                End If


                '(20) Gehen nach Ende Betriebszeit
                If betriebszeitEnde.Length <> 0 And cGehen.Length <> 0 Then
                    If CDate(cGehen) > CDate(betriebszeitEnde) Then
                        Dim s As String = "GEHEN (" & cGehen & ") nach Ende Betriebszeit (" & betriebszeitEnde & ")"
                        result.dtInput = AddRow(result.dtInput, pMitarbeiterID, buchDatum, s)
                    End If
                End If

            End If

            ' CInt rounds the total before the comparison. For example, with a maximum of 9, a
            ' total of 9.4 rounds to 9 and adds no hint, while 9.6 rounds to 10 and reports "0.60
            ' Stunden überschritten". A maximum of 0 turns the check off.
            If pzMax_Stunden <> 0 Then
                If CInt(totalErfasst) > pzMax_Stunden Then
                    Dim s As String = "Max. Arbeitszeit um "
                    Dim differenz As Single = totalErfasst - pzMax_Stunden
                    s &= differenz.ToString("#,##0.00") & " Stunden überschritten"
                    result.dtInput = AddRow(result.dtInput, _
                                            pMitarbeiterID, buchDatum, s)
                End If
            End If

            Return result

        End Function

        ''' <summary>
        ''' Adds one row to the given table by column position and returns that same table instance,
        ''' so the table needs at least three columns.
        ''' </summary>
        Private Shared Function AddRow(ByVal dt As DataTable, _
                                       ByVal pMitarbeiter As String, _
                                       ByVal pDatum As String, _
                                       ByVal pHinweis As String) As DataTable

            Dim dr As DataRow
            dr = dt.NewRow
            dr(0) = pMitarbeiter
            dr(1) = pDatum
            dr(2) = pHinweis
            dt.Rows.Add(dr)

            Return dt

        End Function


        ''' <summary>
        ''' One ZeitKarte row. The public constructor creates an empty item to be filled and saved.
        ''' The Friend constructor loads a DataRow and is used by Items.Read.
        ''' </summary>
        Public Class Item

            Sub New()
            End Sub

            Friend Sub New(ByVal dr As DataRow, ByVal hasColumnZeitart As Boolean)
                CollectData(dr, hasColumnZeitart)
            End Sub

            ''' <summary>
            ''' Returns the row with the greatest BIS text for the resource and date, or Nothing
            ''' when there is none. It does not use the item's own fields. Because BIS is compared
            ''' as text, an open "00:00" row sorts after any closed one.
            ''' </summary>
            Public Function GetLastEntry(ByVal strMitarbeiterID As String, _
                                         ByVal strBuchDatum As String, _
                                         ByVal connectionString As String) As Stempelung.Item

                Dim filter As String = "RESSOURCE='" & Stempelung.SqlText(strMitarbeiterID) & "'"
                filter &= " AND DATUM='" & Stempelung.SqlText(strBuchDatum) & "'"

                Dim tbg As New Stempelung.Items
                tbg.Read(filter, "BIS DESC", connectionString)

                If tbg.List.Count <> 0 Then
                    Return tbg.List(0)
                End If

                Return Nothing

            End Function


            ''' <summary>
            ''' Fills defaults for empty fields and then writes the row with UpdateRow, keyed by ID
            ''' and RESSOURCE. It returns the error text, which is empty on success. The checks run
            ''' in order and stop at the first failure.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, _
                                 ByVal connectString As String, _
                                 Optional ByVal includeZeitart As Boolean = False) As String


                If _ressource.Length = 0 Then
                    Return "RESSOURCE nicht definiert"
                End If

                ' An empty ID, "-" or "--" counts as unset and gets a new GUID. Only newly created
                ' IDs are checked against the 40-character limit.
                If _id.Length = 0 Or _id = "-" Or _id = "--" Then
                    _id = FormatValue.NewGUID
                    If _id.Length = 0 Then
                        Return "ID konnte nicht vergeben werden."
                    End If
                    If _id.Length > 40 Then
                        Return "ID länger als 40 Zeichen."
                    End If
                End If


                If _lfnr.Length = 0 Then
                    ' NextLaufNr reads _ressource and _buchdatum, and runs before the date default
                    ' below, so it uses the date as set by the caller. A result of 0 means the day
                    ' already has 9 entries or the stored LFNR is not an integer.
                    Dim tmp As Integer = NextLaufNr(connectString)
                    If tmp = 0 Then
                        Return "Maximal 9 Stempelungen pro Tag möglich."
                    Else
                        _lfnr = tmp.ToString
                    End If
                End If

                If _buchdatum.Length = 0 Then
                    _buchdatum = Date.Today.ToString("dd.MM.yyyy")
                End If

                If _buchtext.Length = 0 Then
                    _buchtext = "-"
                End If
                If _verbucht.Length = 0 Then
                    _verbucht = "N"
                End If
                If _buchcode.Length = 0 Then
                    _buchcode = "-"
                End If
                If _zeitart.Length = 0 Then
                    _zeitart = "-"
                End If

                ' The block comes from the first two characters of Kommt, compared as text. For
                ' example, "08:15" gives "08" <= "11" and so the morning block, while "13:00"
                ' gives the afternoon block. Kommt must therefore be zero-padded HH:mm.
                If _fz.Length = 0 Then
                    If _kommt.Substring(0, 2) <= "11" Then
                        _fz = Stempelung.Block.Vormittag
                    Else
                        _fz = Stempelung.Block.Nachmittag
                    End If

                End If


                ' ZIST is recomputed only while it is 0. An open entry with Geht "00:00" also
                ' yields 0, so its BUCHTXT is replaced by the error text.
                If _zist = 0.0 Then
                    _zist = Stempelung.GetStunden(_kommt, _geht)
                    If _zist <= 0.0 Then
                        _buchtext = "KOMMEN/GEHEN: falsche Zeitangabe"
                    End If
                End If

                ' The dd.MM.yyyy text is converted implicitly to a DateTime. From it come DATSORT
                ' as yyyy.MM.dd, the year, and the month and day padded to two digits.
                Dim curDauer As DateTime = _buchdatum
                Dim curDauerSort As String = curDauer.ToString("yyyy.MM.dd")


                ' Key columns for UpdateRow. tColIN and tValIN are parallel arrays.
                Dim tColIN(1) As String
                tColIN(0) = DefTbl.ID
                tColIN(1) = DefTbl.RESSOURCE

                Dim tValIN(1) As String
                tValIN(0) = _id
                tValIN(1) = _ressource

                ' Must stay parallel to tValINS below: each column name pairs with the value at
                ' the same index.
                Dim tColINS() As String = New String() _
                          {DefTbl.DATUM, _
                           DefTbl.VON, _
                           DefTbl.BIS, _
                           DefTbl.LFNR, _
                           DefTbl.FZ, _
                           DefTbl.ZIST, _
                           DefTbl.BUCHTXT, _
                           DefTbl.VERBUCHT, _
                           DefTbl.BUCHCODE, _
                           DefTbl.DATSORT, _
                           DefTbl.JAHR, _
                           DefTbl.MONAT, _
                           DefTbl.TAG}

                Dim tValINS() As String = New String() _
                        {_buchdatum, _
                         _kommt, _
                         _geht, _
                         _lfnr, _
                         _fz, _
                         _zist.ToString, _
                         _buchtext, _
                         _verbucht, _
                         _buchcode, _
                         curDauerSort, _
                         curDauer.Year.ToString, _
                         curDauer.Month.ToString.PadLeft(2, "0"c), _
                         curDauer.Day.ToString.PadLeft(2, "0"c)}

                ' Grows both arrays to 14 elements so ZEITART is written only when the caller says
                ' the table has that column.
                If includeZeitart = True Then
                    ReDim Preserve tColINS(13)
                    ReDim Preserve tValINS(13)

                    tColINS(13) = "ZEITART"
                    tValINS(13) = _zeitart

                End If

                Dim tSQL As DataLayer.DbOperationResult = _
                        DataLayer.UpdateRow(Stempelung.cTableName, tColIN, tValIN, _
                          tColINS, tValINS, benutzerID, connectString, Stempelung.pt, False, False)


                Return tSQL.ErrorMessage

            End Function


            ''' <summary>
            ''' Returns the next sequence number for this resource and day: 1 when the day has no
            ''' entries, the highest LFNR + 1 while the result stays below 10, and otherwise 0. For
            ''' example, "9" gives 10 and therefore 0. The query sorts descending so the single
            ''' value read is the highest LFNR.
            ''' </summary>
            Public Function NextLaufNr(ByVal connectString As String) As Integer

                Dim cmdText As String = "SELECT LFNR"
                cmdText &= " FROM ZeitKarte"
                cmdText &= " WHERE RESSOURCE='" & Stempelung.SqlText(_ressource) & "'"
                cmdText &= " AND DATUM='" & Stempelung.SqlText(_buchdatum) & "'"
                cmdText &= " AND LC<>'J'"
                cmdText &= " ORDER BY LFNR DESC"

                Dim st As String = DataLayer.GetSingleStringValue(cmdText, Nothing, connectString, Stempelung.pt, "", Nothing)

                If st.Length = 0 Then
                    'keine Stempelung für den Tag
                    Return 1
                End If

                If Validation.IsGanzzahl(st) Then
                    Dim nextLfnr As Integer = CInt(st) + 1
                    If nextLfnr < 10 Then 'keine Ziffer
                        Return nextLfnr
                    End If
                End If

                Return 0

            End Function


#Region "public properties"
            Public Property StempelID() As String
                Get
                    Return _id
                End Get
                Set(value As String)
                    _id = value
                End Set
            End Property


            Public Property Mitarbeiter() As String
                Get
                    Return _ressource
                End Get
                Set(value As String)
                    _ressource = value
                End Set
            End Property


            Public Property StempelLfNr() As String
                Get
                    Return _lfnr
                End Get
                Set(value As String)
                    _lfnr = value
                End Set
            End Property


            ''' <summary>
            ''' The setter normalizes any parseable date to dd.MM.yyyy and stores "-" otherwise.
            ''' Save fills in today only when the value is empty, so a "-" is kept.
            ''' </summary>
            Public Property BuchungsDatum() As String
                Get
                    Return _buchdatum
                End Get
                Set(value As String)
                    If Validation.IsDate(value) Then
                        _buchdatum = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                    Else
                        _buchdatum = "-"
                    End If
                End Set
            End Property


            Public Property Kommt() As String
                Get
                    Return _kommt
                End Get
                Set(value As String)
                    _kommt = value
                End Set
            End Property


            Public Property Geht() As String
                Get
                    Return _geht
                End Get
                Set(value As String)
                    _geht = value
                End Set
            End Property


            Public Property BuchungsText() As String
                Get
                    Return _buchtext
                End Get
                Set(value As String)
                    _buchtext = value
                End Set
            End Property


            Public Property BlockID() As String
                Get
                    Return _fz
                End Get
                Set(value As String)
                    _fz = value
                End Set
            End Property


            ''' <summary>
            ''' Uppercased both on set and on get, so reads never return lowercase.
            ''' </summary>
            Public Property Verbucht() As String
                Get
                    Return _verbucht.ToUpper
                End Get
                Set(value As String)
                    _verbucht = value.ToUpper
                End Set
            End Property


            ''' <summary>
            ''' Same uppercasing as Verbucht. AutoStempel's "A" is stored unchanged.
            ''' </summary>
            Public Property BuchungsCode() As String
                Get
                    Return _buchcode.ToUpper
                End Get
                Set(value As String)
                    _buchcode = value.ToUpper
                End Set
            End Property


            Public Property Zeitart() As String
                Get
                    Return _zeitart
                End Get
                Set(value As String)
                    _zeitart = value
                End Set
            End Property


            ''' <summary>
            ''' Maps to ZIST. A non-zero value set here stops Save from recomputing the hours from
            ''' Kommt and Geht.
            ''' </summary>
            Public Property Stunden() As Double
                Get
                    Return _zist
                End Get
                Set(value As Double)
                    _zist = value
                End Set
            End Property


            ''' <summary>
            ''' Formats the span as, for example, "4 Std. 30 Min.". The hours part is left out under
            ''' one hour and the minutes part when it is zero. It is empty when either time is
            ''' invalid or Geht is not later than Kommt.
            ''' </summary>
            Public ReadOnly Property StundenFriendly() As String
                Get
                    Dim s As String = ""

                    If Validation.IsDate(_kommt) And Validation.IsDate(_geht) Then
                        Dim k As DateTime = CDate(_kommt)
                        Dim g As DateTime = CDate(_geht)
                        If g > k Then
                            Dim diff As TimeSpan = g.Subtract(k)
                            If diff.Hours >= 1 Then
                                s = diff.Hours.ToString & " Std. "
                            End If
                            If diff.Minutes >= 1 Then
                                s &= diff.Minutes.ToString & " Min."
                            End If
                        End If
                    End If

                    Return s

                End Get
            End Property


            ''' <summary>
            ''' Datsort, MutiertAm and MutiertDurch are filled only from database rows. Save
            ''' computes DATSORT itself and does not write these three fields.
            ''' </summary>
            Public Property Datsort() As String
                Get
                    Return _datsort
                End Get
                Set(value As String)
                    _datsort = value
                End Set
            End Property


            Public Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
                Set(value As String)
                    _mutiertAm = value
                End Set
            End Property

            Public Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
                Set(value As String)
                    _mutiertDurch = value
                End Set
            End Property

#End Region

            ''' <summary>
            ''' Reads the row by column name, so the query must return these columns. ZEITART is
            ''' read only when present. ZIST stays 0 when it is not numeric.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow, ByVal hasColumnZeitart As Boolean)
                _id = Format.ToString(dr("ID"))
                _ressource = Format.ToString(dr("RESSOURCE"))
                _lfnr = Format.ToString(dr("LFNR"))
                _fz = Format.ToString(dr("FZ"))
                _buchdatum = Format.ToString(dr("DATUM"))

                _kommt = Format.ToString(dr("VON"))
                _geht = Format.ToString(dr("BIS"))

                _buchtext = Format.ToString(dr("BUCHTXT"))

                _verbucht = Format.ToString(dr("VERBUCHT"))

                _buchcode = Format.ToString(dr("BUCHCODE"))

                If hasColumnZeitart Then
                    _zeitart = Format.ToString(dr("ZEITART"))
                End If

                If Validation.IsDouble(dr("ZIST")) Then
                    _zist = Convert.ToDouble(dr("ZIST"))
                End If

                _datsort = Format.ToString(dr("DATSORT"))

                _mutiertAm = Format.ToString(dr("MDATUM"))
                _mutiertDurch = Format.ToString(dr("BENUTZER"))
            End Sub


            ''' <summary>
            ''' String fields start empty so Save's Length checks work on new items. _datsort,
            ''' _mutiertAm and _mutiertDurch have no initializer and stay Nothing on new items.
            ''' </summary>
            Private _id As String = String.Empty
            Private _ressource As String = String.Empty
            Private _lfnr As String = ""
            Private _buchdatum As String = String.Empty
            Private _kommt As String = String.Empty
            Private _geht As String = String.Empty
            Private _buchtext As String = String.Empty
            Private _fz As String = String.Empty
            Private _verbucht As String = String.Empty
            Private _buchcode As String = String.Empty
            Private _zeitart As String = ""
            Private _zist As Double = 0.0
            Private _datsort As String
            Private _mutiertAm As String
            Private _mutiertDurch As String

        End Class

        ''' <summary>
        ''' Loads ZeitKarte rows into a typed collection through Read.
        ''' </summary>
        Public Class Items

            Public Sub New()
                _Items = New Stempelung.ItemsCollection
            End Sub

            Public Property List() As Stempelung.ItemsCollection
                Get
                    Return _Items
                End Get
                Set(ByVal Value As Stempelung.ItemsCollection)
                    _Items = Value
                End Set
            End Property

            ''' <summary>
            ''' The filter is appended as raw SQL after "AND", so callers must quote their own
            ''' values; callers in this class use SqlText. Rows are appended to the existing list
            ''' without clearing it, so repeated calls add up.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, _
                            ByVal sortExpression As String, _
                            ByVal connectString As String)

                Dim filter As String = filterExpression
                Dim sort As String = sortExpression

                Dim cmdText As String = "SELECT * FROM ZeitKarte"
                cmdText += " WHERE LC<>'J'"
                If filter.Length <> 0 Then
                    cmdText &= " AND " & filter
                End If
                If sort.Length <> 0 Then
                    cmdText &= " ORDER BY " & sort
                End If

                Dim dt As DataTable = DataLayer.GetData(cmdText, Nothing, connectString, pt, "", Nothing)
                If Not dt Is Nothing Then

                    Dim itm As Stempelung.Item
                    Dim dr As DataRow
                    Dim hasZeitart As Boolean = False
                    ' Tells each Item whether the table has a ZEITART column, so CollectData does
                    ' not read a column that is missing.
                    If dt.Columns.Contains("ZEITART") Then
                        hasZeitart = True
                    End If

                    For Each dr In dt.Rows
                        itm = New Stempelung.Item(dr, hasZeitart)
                        _Items.Add(itm)
                    Next

                End If

            End Sub

            Private _Items As ItemsCollection

        End Class

        ''' <summary>
        ''' A typed list of Item on top of CollectionBase. Add is Friend, so only this assembly can
        ''' add items, while the indexer allows replacing entries.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase

            Default Public Property Item(ByVal index As Integer) As Stempelung.Item
                Get
                    Return CType(MyBase.List.Item(index), Stempelung.Item)
                End Get
                Set(ByVal Value As Stempelung.Item)
                    MyBase.List.Item(index) = Value
                End Set
            End Property

            Friend Function Add(ByVal value As Stempelung.Item) As Integer
                Return MyBase.List.Add(value)
            End Function

        End Class

        ''' <summary>
        ''' Values of the FZ column. The dummy field exists because a Visual Basic structure must
        ''' declare at least one instance member.
        ''' </summary>
        Public Structure Block
            Public dummy As String
            Public Const Vormittag As String = "V"
            Public Const Nachmittag As String = "N"
        End Structure


        ''' <summary>
        ''' Column names of ZeitKarte used by the DataLayer helpers in Save, IsExisting and Delete.
        ''' They must match the database columns exactly.
        ''' </summary>
        Public Structure DefTbl
            Private Dummy As String         ' to have structure starting w/ CONST

            Public Const ID = "ID"
            Public Const RESSOURCE = "RESSOURCE"
            Public Const ZEITART = "ZEITART"
            Public Const LFNR = "LFNR"
            Public Const FZ = "FZ"
            Public Const DATUM = "DATUM"
            Public Const VON = "VON"
            Public Const BIS = "BIS"
            Public Const BUCHTXT = "BUCHTXT"
            Public Const VERBUCHT = "VERBUCHT"
            Public Const BUCHCODE = "BUCHCODE"
            Public Const ZIST = "ZIST"
            Public Const DATSORT = "DATSORT"
            Public Const JAHR = "JAHR"
            Public Const MONAT = "MONAT"
            Public Const TAG = "TAG"
            Public Const MDATUM = "MDATUM"
            Public Const BENUTZER = "BENUTZER"
        End Structure

    End Class


End Namespace
