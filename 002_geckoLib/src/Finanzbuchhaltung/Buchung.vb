#Region "Imports"

Imports gecko.lib.runtime
Imports gecko.lib.data

#End Region

Namespace Finanzbuchhaltung

    ''' <summary>
    ''' Holds the static data operations for the FibuBuchung table and nests Item (one row), Items
    ''' (a loader) and ItemsCollection (the typed list it fills). Every static query is limited by
    ''' AREAID, and most of the reads skip rows whose LC is 'J'. That LC flag is what Storniere
    ''' sets, so cancelled bookings vanish from those reads without being physically removed.
    ''' </summary>
    Public Class Buchung

#Region "Class-Members"

        ''' <summary>
        ''' Table name passed to the Db.RecDel helpers. The hand-built SQL strings below repeat the
        ''' literal FibuBuchung instead of using this constant.
        ''' </summary>
        Private Const cTableName As String = "FibuBuchung"

        ''' <summary>
        ''' Escapes a value for use inside a single-quoted SQL literal by doubling each apostrophe.
        ''' For example, O'Brien becomes O''Brien, so the quote no longer ends the literal. Nothing
        ''' is returned unchanged, and concatenating Nothing into a string in VB adds no characters.
        ''' </summary>
        Private Shared Function SqlValue(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Maps a two-letter booking type code to its German display label. The comparisons are
        ''' case-sensitive. Any code not in the list, including an empty string or a lowercase
        ''' variant, is returned unchanged and serves as its own label.
        ''' </summary>
        Public Shared ReadOnly Property BezeichnungBuchtyp(ByVal strBuchTyp As String) As String
            Get
                If strBuchTyp = "HB" Then Return "Buchung Hauptbuch"
                If strBuchTyp = "DE" Then Return "Debitorenbuchung"
                If strBuchTyp = "ZD" Then Return "Debitorenausgleich"
                If strBuchTyp = "KR" Then Return "Kreditorenbuchung"
                If strBuchTyp = "ZK" Then Return "Kreditorenausgleich"
                If strBuchTyp = "SB" Then Return "Sammelbuchung"
                If strBuchTyp = "AB" Then Return "Abschlussbuchung"
                If strBuchTyp = "EB" Then Return "Eröffnungsbuchung"
                If strBuchTyp = "SZ" Then Return "Zahlung SH"
                If strBuchTyp = "SR" Then Return "Rückerstattung SH"
                Return strBuchTyp
            End Get
        End Property

#End Region

#Region "Buchung entfernen"

        ''' <summary>
        ''' Physically deletes one booking identified by area and ID, with no check of the VERBUCHT
        ''' or LC flags. Returns the Db.RecDel result string, or a German message when either key is
        ''' empty.
        ''' </summary>
        Public Shared Function Delete_UNUSED(ByVal strBuchungsID As String, ByVal strAreaID As String,
                                             ByVal connectString As String) As String

            If strAreaID.Length = 0 Then Return "AREAID nicht definiert"
            If strBuchungsID.Length = 0 Then Return "ID nicht definiert"

            ' The key and value arrays are parallel: arrKey(n) names the column that must equal
            ' arrWhr(n).
            Dim arrKey(1) As String
            Dim arrWhr(1) As String
            arrKey(0) = "AREAID"
            arrKey(1) = "ID"
            arrWhr(0) = strAreaID
            arrWhr(1) = strBuchungsID

            Dim strH As String
            strH = gecko.lib.data.Db.RecDel(cTableName, arrKey, arrWhr, connectString)
            Return strH

        End Function

        ''' <summary>
        ''' Physically deletes every booking attached to one case, matching on Bereich, case number,
        ''' ZNR and area together. It does not check whether those bookings are already posted. All
        ''' four keys must be non-empty, otherwise a German message is returned and nothing runs.
        ''' </summary>
        Public Shared Function DeleteFallBuchungen(ByVal pFallBereichID As String,
                                                   ByVal pFallID As String, ByVal pFallZNR As String, ByVal strAreaID As String,
                                                   ByVal connectString As String) As String

            If strAreaID.Length = 0 Then Return "AREAID nicht definiert"
            If pFallBereichID.Length = 0 Then Return "BEREICH ID nicht definiert"
            If pFallID.Length = 0 Then Return "FALL ID nicht definiert"
            If pFallZNR.Length = 0 Then Return "FALL ZNR nicht definiert"

            Dim RETVAL As String
            ' The column order here must match the value order in arrWhr on the next line, because
            ' RecDel pairs the two arrays by index.
            Dim arrKey() As String = {Buchung.DefTbl.GEBEREICH, Buchung.DefTbl.GENR, Buchung.DefTbl.GEZNR,
                                      Buchung.DefTbl.AREAID}
            Dim arrWhr() As String = {pFallBereichID, pFallID, pFallZNR, strAreaID}
            RETVAL = gecko.lib.data.Db.RecDel(cTableName, arrKey, arrWhr, connectString)
            Return RETVAL

        End Function

        ''' <summary>
        ''' Deletes the bookings of type SR and SZ for one dossier, one type at a time.
        ''' </summary>
        Public Shared Function DeleteBuchungSH(ByVal pDossierID As String, ByVal strAreaID As String,
                                               ByVal connectString As String) As String

            If strAreaID.Length = 0 Then Return "AREAID nicht definiert"
            If pDossierID.Length = 0 Then Return "DOSSIER_ID nicht definiert"

            Dim strH As String

            ' SR rows are deleted before SZ rows. A non-empty result from the SR delete returns at
            ' once, so in that case the SZ rows are not attempted.
            Dim arrType() As String = {"SR", "SZ"}
            Dim arrKey() As String
            Dim arrWhr() As String

            Dim i As Integer
            For i = 0 To arrType.Length - 1
                arrKey = {Buchung.DefTbl.TYP, Buchung.DefTbl.DOSSIER_ID, Buchung.DefTbl.AREAID}
                arrWhr = {arrType(i), pDossierID, strAreaID}
                strH = gecko.lib.data.Db.RecDel(cTableName, arrKey, arrWhr, connectString)
                If strH.Length <> 0 Then Return strH
            Next

            ' An empty string means both deletes reported no error.
            Return ""

        End Function

#End Region

#Region "Buchung umbenennen"

        ''' <summary>
        ''' Moves all bookings of one case from its old case number to a new one within the same
        ''' Bereich and area. GEZNR is not part of the filter, so rows of every ZNR under the old
        ''' number are renumbered. Returns whatever Db.DbsExecuteX reports.
        ''' </summary>
        Public Shared Function RenameFallBuchungen(ByVal strFallBereichID As String, ByVal strFallID_Neu As String,
                                                   ByVal strFallID_Bisher As String, ByVal strAreaID As String,
                                                   ByVal connectString As String) As String

            If strAreaID.Length = 0 Then Return "AREAID nicht definiert"
            If strFallBereichID.Length = 0 Then Return "BEREICH ID nicht definiert"
            If strFallID_Neu.Length = 0 Then Return "FALL ID 'Neu' nicht definiert"
            If strFallID_Bisher.Length = 0 Then Return "FALL ID 'Bisher' nicht definiert"

            Dim strResult As String

            Dim strSQL As String = "UPDATE FibuBuchung"
            strSQL &= " SET GENR='" & SqlValue(strFallID_Neu) & "'"
            strSQL &= " WHERE GENR='" & SqlValue(strFallID_Bisher) & "'"
            strSQL &= " And GEBEREICH='" & SqlValue(strFallBereichID) & "'"
            strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
            strResult = gecko.lib.data.Db.DbsExecuteX(strSQL, connectString)
            Return strResult

        End Function

#End Region

#Region "Storniere Buchungen"

        ''' <summary>
        ''' Cancels one booking by setting its LC flag to 'J' instead of deleting the row. The
        ''' result is a two-element array: element 0 holds a German message for the user and element
        ''' 1 holds the database detail. Both are empty on success.
        ''' </summary>
        Public Shared Function Storniere(ByVal strBuchungsID As String, ByVal strAreaID As String,
                                         ByVal connectString As String) As String()

            '...Storniere Fibu-Buchung
            Dim strResult As String
            Dim strRet() As String = New String() {"", ""}

            If strAreaID.Length = 0 Then
                strRet(0) = "AREAID Fibu-Buchung nicht definiert."
                Return strRet
            End If

            ' A single dash is treated as "no ID", the same as an empty string.
            If strBuchungsID = "-" Then strBuchungsID = String.Empty
            If strBuchungsID.Length = 0 Then
                strRet(0) = "ID Fibu-Buchung nicht definiert."
                Return strRet
            End If

            ' Posted bookings are refused. IstVerbucht ignores rows already marked LC='J', so
            ' cancelling an already cancelled booking is not blocked here.
            If Buchung.IstVerbucht(strBuchungsID, strAreaID, connectString) Then
                strRet(0) = "'Verbuchte' Vorgänge können nicht storniert oder gelöscht werden."
                Return strRet
            End If

            Dim strSQL As String = "Update FibuBuchung"
            strSQL &= " Set LC='J'"
            strSQL &= " Where ID='" & SqlValue(strBuchungsID) & "'"
            strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
            strResult = gecko.lib.data.Db.DbsExecuteNoneQuery(strSQL, connectString)
            ' Length is used as a Boolean, so any non-empty error text from DbsExecuteNoneQuery
            ' counts as failure.
            If strResult.Length Then
                strRet(0) = "Löschcode konnte in der Datenbank nicht gesetzt werden."
                strRet(1) = strResult
            End If

            Return strRet

        End Function

        ''' <summary>
        ''' Reports whether a receivable invoice already has follow-up bookings. Every row with the
        ''' same RECHNR whose type is not DE and which is not cancelled counts as a payment. An
        ''' empty return means the query ran and found none. Otherwise the return is a German
        ''' message: either payments exist, a required input was missing, or the query itself
        ''' failed.
        ''' </summary>
        Public Shared Function HasZahlungen(ByVal strRechnungsNr As String,
                                            ByVal strAreaID As String, ByVal connectString As String) As String

            Dim resultArray As ArrayList
            Dim strSQL As String
            Dim strServerMsg As String = ""

            If strAreaID.Length = 0 Then
                strServerMsg = "AREAID Fibu-Buchung nicht definiert."
                Return strServerMsg
            End If

            If strRechnungsNr = "-" Then strRechnungsNr = String.Empty
            If strRechnungsNr.Length = 0 Then
                strServerMsg = "Rechnungs-Nr. Fibu-Buchung nicht definiert."
                Return strServerMsg
            End If

            '...Konnten die Zahlungen zur Rechnungsnummer gefunden werden?
            strSQL = "Select LC From FibuBuchung"
            ' The invoice row itself has type DE. Excluding TYP='DE' leaves only other bookings
            ' that carry the same invoice number.
            strSQL &= " Where RECHNR='" & SqlValue(strRechnungsNr) & "'"
            strSQL &= " And TYP<>'DE'"
            strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
            strSQL &= " And LC<>'J'"
            resultArray = gecko.lib.data.Db.LoadDataArray(strSQL, connectString)
            ' A Nothing result is taken as a failed select. An empty list is a successful query
            ' that simply found no rows.
            If Not resultArray Is Nothing Then
                If resultArray.Count Then
                    strServerMsg = "Für Rechnung '" & strRechnungsNr & "' sind bereits Zahlungen vorhanden."
                End If
            Else
                strServerMsg = "Select Command misslungen."
            End If

            Return strServerMsg

        End Function

        ''' <summary>
        ''' Physically deletes the DE rows carrying the given invoice number. Rows of other types
        ''' with the same RECHNR are left in place, and HasZahlungen is the method that looks for
        ''' them. Returns the same two-element message/detail array as Storniere.
        ''' </summary>
        Public Shared Function DeleteDebitorenRechnung(ByVal strRechnungsNr As String,
                                                       ByVal strAreaID As String, ByVal connectString As String) As String()

            '...Storniere Debitorenrechnung
            Dim strResult As String
            Dim strRet() As String = New String() {"", ""}

            If strAreaID.Length = 0 Then
                strRet(0) = "AREAID Fibu-Buchung nicht definiert."
                Return strRet
            End If

            ' A dash is normalized to empty so it falls into the "not defined" branch, as in
            ' Storniere.
            If strRechnungsNr = "-" Then strRechnungsNr = String.Empty
            If strRechnungsNr.Length = 0 Then
                strRet(0) = "Rechnungs-Nr. Fibu-Buchung nicht definiert."
                Return strRet
            End If

            Dim strSQL As String = "Delete From FibuBuchung"
            strSQL &= " Where RECHNR='" & SqlValue(strRechnungsNr) & "'"
            strSQL &= " And TYP='DE'"
            strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
            strResult = gecko.lib.data.Db.DbsExecuteNoneQuery(strSQL, connectString)
            If strResult.Length Then
                strRet(0) = strRechnungsNr & " konnte in der Tabelle FibuBuchung nicht gelöscht werden."
                strRet(1) = strResult
            End If

            Return strRet

        End Function


#End Region

#Region "Kopiere Buchung"

        ''' <summary>
        ''' Duplicates one booking as a new, unposted row dated today, keeping its type, accounts,
        ''' amount, texts and case links. It reads the source through Items.Read, clears the
        ''' identifying fields, and calls Item.Save. Save then assigns a fresh ID and document
        ''' number because BuchungsID and BelegNr are now empty.
        ''' </summary>
        Public Shared Function Copy(ByVal strBuchungsID_OLD As String, ByVal strAreaID As String, ByVal benutzerLogin As String,
                                    ByVal connectString As String) As String()

            '...Kopiere Buchung

            Dim strRet() As String = New String() {"", ""}

            Dim strResult As String
            Dim FibuBuchung As Buchung.Items
            Dim myFibuBuchng As Buchung.Item
            Dim strWhr As String

            If strBuchungsID_OLD.Length = 0 Then
                strRet(0) = "ID Fibu-Buchung OLD nicht definiert."
                Return strRet
            End If
            If strAreaID.Length = 0 Then
                strRet(0) = "AREAD ID Fibu-Buchung nicht definiert."
                Return strRet
            End If

            '...Lese vorhandene Daten für die zu kopierende Buchung
            strWhr = "FibuBuchung.AREAID='" & SqlValue(strAreaID) & "'"
            ' Items.Read already filters out LC='J', so a cancelled booking cannot be copied and
            ' fails the single-row check below.
            strWhr &= " And FibuBuchung.ID='" & SqlValue(strBuchungsID_OLD) & "'"
            FibuBuchung = New Buchung.Items()
            FibuBuchung.Read(strWhr, "", connectString)
            ' Items.New always creates the collection, so the Nothing branch does not trigger for
            ' this freshly built object. An empty result instead fails the Count check that
            ' follows.
            If FibuBuchung.items Is Nothing Then
                strRet(0) = "iDataReader konnte nicht erstellt werden. Aktion abgebrochen."
                Return strRet
            Else
                ' Both zero rows and more than one row abort the copy. Exactly one match is
                ' required.
                If FibuBuchung.items.Count <> 1 Then
                    strRet(0) = "Objekt nicht eindeutig. Aktion abgebrochen."
                    Return strRet
                End If
            End If

            '...Setze die neuen Werte
            myFibuBuchng = New Buchung.Item
            myFibuBuchng = FibuBuchung.items.Item(0)

            ' An empty ID makes Save treat the item as new and draw an ID from Db.GetNewID.
            myFibuBuchng.BuchungsID = ""
            ' The dd.MM.yyyy format must pass the Check.IsDate validation in Save, and it also
            ' feeds the year and month columns that Save derives.
            myFibuBuchng.BuchungsDatum = System.DateTime.Today.ToString("dd.MM.yyyy")
            ' Clearing BelegNr lets Save compute the next document number of the copied type for
            ' today's year.
            myFibuBuchng.BelegNr = ""
            myFibuBuchng.BelegDatum = ""
            myFibuBuchng.ReferenzID = ""
            myFibuBuchng.RechnungsNr = ""
            ' The copy starts unposted, so it can still be cancelled through Storniere.
            myFibuBuchng.Verbucht = False

            '...Setze die neue Buchung
            strResult = myFibuBuchng.Save(benutzerLogin, connectString, False)
            If strResult.Length Then
                strRet(0) = "Buchung konnte nicht kopiert werden."
                strRet(1) = strResult
            End If

            Return strRet

        End Function

#End Region

#Region "Lese das BuchungsID"

        ''' <summary>
        ''' Looks up the booking ID for an invoice number. A value is returned only when exactly one
        ''' row has that RECHNR in the area; zero rows or several rows give an empty string. There
        ''' is no LC or TYP filter, so cancelled rows and rows of any type are counted too.
        ''' </summary>
        Public Shared ReadOnly Property BuchungsID(ByVal rechnungsNr As String, ByVal strAreaID As String,
                                                   ByVal connectString As String) As String
            Get
                Dim resultArray As ArrayList
                Dim strSQL As String
                Dim strH As String = ""

                strSQL = "Select ID From FibuBuchung"
                strSQL &= " Where RECHNR='" & SqlValue(rechnungsNr) & "'"
                strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
                resultArray = gecko.lib.data.Db.LoadDataArray(strSQL, connectString)
                If Not resultArray Is Nothing Then
                    If resultArray.Count = 1 Then
                        strH = gecko.lib.runtime.Check.IsVar(resultArray(0))
                    End If
                End If

                Return strH

            End Get
        End Property

#End Region

#Region "Lese neue BelegNr (max.Beleg)"

        ''' <summary>
        ''' Computes the next document number for a booking type and year in the form year, dash,
        ''' sequence. The sequence starts above a fixed base per type and otherwise continues from
        ''' the highest matching existing number. columnName selects the column that is read, but
        ''' the sort always uses BELEG.
        ''' </summary>
        Public Shared ReadOnly Property NewBelegNr(ByVal buchKreis As String, ByVal strJahr As String, ByVal strAreaID As String,
                                                   ByVal connectString As String, Optional ByVal columnName As String = "BELEG") As String
            Get

                ' Liest neue Belegnummer
                ' -----------------------
                ' Hier werden alle vorhandenen Belegnr 'Desc' sortiert,
                ' die höchste Belegnummer des Jahres wird vom ersten passenden Zeileninhalt abgeleitet (LEFT(BELEG,4))
                ' und um eins erhöht.

                Dim exitFor As Boolean

                Dim arrResult As ArrayList
                Dim strSQL As String
                Dim maxBelegNr As Integer
                Dim strNewBelegNr As String
                Dim strJHR As String

                strSQL = "SELECT " & columnName & " FROM FibuBuchung"

                ' ZD and ZK share one number range, and so do EB and AB. Their queries therefore
                ' read both types together, while any other type reads only its own rows.
                If buchKreis = "ZD" Or buchKreis = "ZK" Then
                    strSQL &= " WHERE TYP In ('ZD','ZK')"
                ElseIf buchKreis = "EB" Or buchKreis = "AB" Then
                    strSQL &= " WHERE TYP In ('EB','AB')"
                Else
                    strSQL &= " WHERE TYP='" & SqlValue(buchKreis) & "'"
                End If

                ' When no year is given, the query is not restricted by year. The loop below then
                ' keeps only rows whose prefix equals the current year.
                If strJahr.Length Then strSQL &= " AND JAHR='" & SqlValue(strJahr) & "'"
                strSQL &= " AND AREAID='" & SqlValue(strAreaID) & "'"
                strSQL &= " AND LC<>'J'"
                strSQL &= " Order By BELEG DESC"
                ' strJHR is both the prefix the loop compares against and the prefix of the
                ' returned number.
                strJHR = strJahr
                If strJHR.Length = 0 Then
                    strJHR = gecko.lib.runtime.extrakt.Datum(gecko.lib.runtime.gFormat.FormatDate(CStr(System.DateTime.Today.Date), ""), "y")
                End If

                ' Base values per range: DE 3000, KR 4000, ZD/ZK 9000, EB/AB 8000, and 1000 for
                ' any other type. With no matching row, the result is base plus one, for example
                ' strJHR & "-3001" for DE.
                maxBelegNr = 1000
                If buchKreis = "DE" Then maxBelegNr = 3000
                If buchKreis = "KR" Then maxBelegNr = 4000
                If buchKreis = "ZD" Or buchKreis = "ZK" Then maxBelegNr = 9000
                If buchKreis = "EB" Or buchKreis = "AB" Then maxBelegNr = 8000
                arrResult = gecko.lib.data.Db.LoadDataArray(strSQL, connectString)

                exitFor = False
                If Not arrResult Is Nothing Then
                    If arrResult.Count Then
                        ' Rows arrive sorted descending, so the first row that passes all the
                        ' checks is taken as the current maximum and the loop stops there.
                        For i As Integer = 0 To arrResult.Count - 1
                            Dim strH1 As String
                            Dim strH2 As String
                            Dim strH3 As String
                            strH1 = gecko.lib.runtime.Check.IsVar(arrResult(i))
                            ' At least nine characters are needed for a four-character year, a
                            ' separator and a sequence. Shorter values are skipped.
                            If strH1.Length < 9 Then Continue For
                            strH2 = strH1.Substring(0, 4)
                            If Not gecko.lib.runtime.Check.IsNumeric(strH2) Then Continue For
                            If strH2 <> strJHR Then Continue For
                            ' Substring(5) skips the separator at index 4. A value of strJHR
                            ' followed by "-1005" yields 1005, so the returned number is strJHR &
                            ' "-1006".
                            strH3 = strH1.Substring(5).Trim
                            If gecko.lib.runtime.Check.IsNumeric(strH3) Then
                                maxBelegNr = CType(strH3, Integer)
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Adding one to the maximum or to the base gives the new number. Nothing is
                ' reserved in the database, so two callers that run before either saves can
                ' compute the same value.
                maxBelegNr += 1
                strNewBelegNr = strJHR & "-" & maxBelegNr

                Return strNewBelegNr

            End Get
        End Property

        ''' <summary>
        ''' Computes the next receivable invoice number in the form sequence, dash, year. It looks
        ''' only at non-cancelled DE rows whose RECHNR ends in the four-digit year, and the
        ''' placeholder values '-' and '--' are excluded. It starts from 1000 when no usable number
        ''' is found.
        ''' </summary>
        Public Shared ReadOnly Property NextRechnungsNr(ByVal jahr As Integer, ByVal strAreaID As String,
                                                        ByVal connectString As String) As String
            Get
                Dim strSQL As String
                Dim maxRechnNr As Integer
                Dim strRet As String

                strSQL = "SELECT RECHNR FROM FibuBuchung"
                strSQL &= " WHERE TYP='DE'"
                strSQL &= " AND AREAID='" & SqlValue(strAreaID) & "'"
                strSQL &= " AND RECHNR NOT IN ('-', '--')"
                strSQL &= " AND RIGHT(RECHNR, 4) = '" & jahr.ToString & "'"
                strSQL &= " AND LC<>'J'"
                strSQL &= " ORDER BY RECHNR DESC"

                ' Default
                maxRechnNr = 1000

                ' GetSingleStringValue supplies one value from the query. Because of the
                ' descending ORDER BY, that is the first RECHNR in sort order.
                Dim strH As String = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString,
                                                                                  gecko.runtime.DataLayer.ProviderType.SqlServer, "", Nothing)
                If strH.Length <> 0 Then
                    ' Only a value with exactly one dash, such as 1023 followed by "-" and the
                    ' year, is used. The part before the dash must be an integer: 1023 leads to
                    ' 1024 plus dash plus year. Any other shape keeps the default, which produces
                    ' 1001.
                    Dim arrHelp() As String = strH.Split(CChar("-"))
                    If arrHelp.Length = 2 Then
                        Dim strH1 As String = arrHelp(0)
                        If gecko.runtime.Validation.IsGanzzahl(strH1) Then
                            maxRechnNr = Convert.ToInt32(strH1)
                        End If
                    End If
                End If

                maxRechnNr += 1
                strRet = maxRechnNr.ToString & "-" & jahr.ToString
                Return strRet

            End Get
        End Property

#End Region

#Region "Lese den aktuellen Stand des Offenen Postens."

        ''' <summary>
        ''' Returns the remaining open amount of an invoice. This is rechnungsBetrag minus the sum
        ''' of BETRAG over all non-cancelled rows whose REFID points to the given booking.
        ''' Referencing rows are thus treated as amounts that reduce the open item.
        ''' </summary>
        Public Shared ReadOnly Property CurrentOP(ByVal buchungsID As String,
                                                  ByVal rechnungsBetrag As Double, ByVal strAreaID As String,
                                                  ByVal connectString As String) As Double
            Get
                Dim resultArray As ArrayList
                Dim strSQL As String
                Dim newBetrag As Double

                ' Starting with the full invoice amount means a failed query, or a non-numeric
                ' sum, leaves the whole amount open.
                newBetrag = rechnungsBetrag

                strSQL = "Select Sum(FibuBuchung.BETRAG) As Betrag"
                strSQL &= " From FibuBuchung"
                strSQL &= " Where FibuBuchung.REFID='" & SqlValue(buchungsID) & "'"
                strSQL &= " And FibuBuchung.AREAID='" & SqlValue(strAreaID) & "'"
                strSQL &= " And FibuBuchung.LC<>'J'"
                resultArray = gecko.lib.data.Db.LoadDataArray(strSQL, connectString)
                If Not resultArray Is Nothing Then
                    If resultArray.Count Then
                        Dim strH As String
                        strH = gecko.lib.runtime.Check.IsVar(resultArray(0))
                        ' SUM over no rows typically comes back as a database NULL. That fails the
                        ' numeric check, and the full amount remains open.
                        If gecko.lib.runtime.Check.IsNumeric(strH) Then
                            newBetrag = rechnungsBetrag - CType(strH, Double)
                            ' Residues up to 0.0001 are set to 0, and so are overpayments. For
                            ' example, 500 minus 499.99995 gives 0.00005, which becomes 0, and 500
                            ' minus 600 also gives 0.
                            If newBetrag <= 0.0001 Then newBetrag = 0
                        End If
                    End If
                End If

                Return newBetrag

            End Get
        End Property

#End Region

#Region "Buchung für die Summierung markieren"

        ''' <summary>
        ''' Marks one booking as posted by setting VERBUCHT to 'J'. Once this flag is set, Storniere
        ''' refuses to cancel the booking. Returns the message/detail array used elsewhere in this
        ''' class.
        ''' </summary>
        Public Shared Function SetVerbucht(ByVal buchungsID As String, ByVal strAreaID As String, ByVal connectString As String) As String()

            '...Setze 'VERBUCHT'

            Dim strResult As String
            Dim strRet() As String = New String() {"", ""}
            Dim strSQL As String

            ' A dash counts as a missing ID, as in the other methods that take booking IDs.
            If buchungsID = "-" Then buchungsID = String.Empty

            If buchungsID.Length = 0 Then
                strRet(0) = "REFID FibuBeleg nicht definiert."
                Return strRet
            End If

            '... Buchung auf 'VERBUCHT=J' setzen
            strSQL = "Update FibuBuchung"
            strSQL &= " Set VERBUCHT='J'"
            strSQL &= " Where ID='" & SqlValue(buchungsID) & "'"
            strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
            ' Cancelled rows are excluded, so they are never posted. The update then changes no
            ' row and does not report an error here.
            strSQL &= " And LC<>'J'"
            strResult = gecko.lib.data.Db.DbsExecuteNoneQuery(strSQL, connectString)
            If strResult.Length Then
                strRet(0) = "Code VERBUCHT konnte in der Tabelle FibuBuchung nicht gesetzt werden."
                strRet(1) = strResult
            End If

            Return strRet

        End Function

#End Region

#Region "Lese Buchung, ob bereits verbucht"

        ''' <summary>
        ''' True only when a non-cancelled booking with this ID exists in the area and its VERBUCHT
        ''' value is J, compared case-insensitively. A missing row or a failed query gives False.
        ''' </summary>
        Public Shared ReadOnly Property IstVerbucht(ByVal buchungsID As String, ByVal strAreaID As String,
                                                    ByVal connectString As String) As Boolean
            Get
                Dim bRetVal As Boolean = False
                Dim strSQL As String
                Dim resultArray As ArrayList
                Dim strH As String

                strSQL = "SELECT VERBUCHT"
                strSQL &= " FROM FibuBuchung"
                strSQL &= " WHERE ID='" & SqlValue(buchungsID) & "'"
                strSQL &= " AND AREAID='" & SqlValue(strAreaID) & "'"
                strSQL &= " And LC<>'J'"
                resultArray = gecko.lib.data.Db.LoadDataArray(strSQL, connectString)
                If Not resultArray Is Nothing Then
                    If resultArray.Count Then
                        strH = gecko.lib.runtime.Check.IsVar(resultArray(0))
                        If strH.ToUpper = "J" Then
                            bRetVal = True
                        End If
                    End If
                End If

                Return bRetVal

            End Get
        End Property

#End Region

#Region "Prüfe Vorhandensein einer Buchung"

        ''' <summary>
        ''' Checks whether a non-cancelled booking of one type already exists for a case. AdressID,
        ''' date and account narrow the search only when they are non-empty. pIstSollKonto picks
        ''' whether pKonto is compared with the debit column KONTO or the credit column HKTO.
        ''' </summary>
        Public Shared Function IsExisting(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String,
                                          ByVal pBuchTyp As String, ByVal pAdressID As String,
                                          ByVal pKonto As String, ByVal pIstSollKonto As Boolean, ByVal pDatum As String,
                                          ByVal strAreaID As String, ByVal connectString As String) As Boolean

            Dim bRetVal As Boolean = False

            Dim resultArray As ArrayList
            Dim strSQL As String

            strSQL = "Select LC From FibuBuchung"
            strSQL &= " WHERE GEBEREICH='" & SqlValue(pFallBereichID) & "'"
            strSQL &= " And GENR='" & SqlValue(pFallID) & "'"
            strSQL &= " And GEZNR='" & SqlValue(pFallZNR) & "'"
            strSQL &= " And AREAID='" & SqlValue(strAreaID) & "'"
            strSQL &= " And TYP='" & SqlValue(pBuchTyp) & "'"
            ' An empty AdressID leaves the address out of the filter, so a match on any address
            ' satisfies the check.
            If pAdressID.Length Then strSQL &= " And ADRESSID='" & SqlValue(pAdressID) & "'"
            ' BUCHDT is compared as text, so pDatum must have the same format as the stored value
            ' to match.
            If pDatum.Length Then strSQL &= " And BUCHDT='" & SqlValue(pDatum) & "'"
            If pKonto.Length Then
                If pIstSollKonto Then
                    strSQL &= " And KONTO='" & SqlValue(pKonto) & "'"
                Else
                    strSQL &= " And HKTO='" & SqlValue(pKonto) & "'"
                End If
            End If
            strSQL &= " And LC<>'J'"
            resultArray = gecko.lib.data.Db.LoadDataArray(strSQL, connectString)
            If Not resultArray Is Nothing Then
                If resultArray.Count Then
                    bRetVal = True
                End If
            End If

            Return bRetVal

        End Function

#End Region

#Region "Buchung-Item"

        ''' <summary>
        ''' One FibuBuchung row in memory, with string fields for most columns and typed fields for
        ''' amount, quantity, VAT and the posted flag. It is filled from a DataRow by the Friend
        ''' constructor and written back by Save. KontoBezeichnung, AdressName, MutiertDurch and
        ''' MutiertAm are filled only by CollectData; Save does not write them.
        ''' </summary>
        Public Class Item

#Region "Class-Members"

            ''' <summary>
            ''' Same table name as the outer class constant. It is used here by the RecIsAdded,
            ''' RecEdit and RecAdd calls in Save.
            ''' </summary>
            Private Const cTableName As String = "FibuBuchung"

            ''' <summary>
            ''' The string fields start as empty strings rather than Nothing, so the Length checks
            ''' in Save work on a new, unfilled item.
            ''' </summary>
            Private _areaID As String = String.Empty
            Private _buchungsID As String = String.Empty
            Private _buchungsTYP As String = String.Empty
            Private _buchungsDatum As String = String.Empty
            Private _belegDatum As String = String.Empty
            Private _kontoSoll As String = String.Empty
            Private _kontoHaben As String = String.Empty
            ''' <summary>
            ''' The numeric fields are stored as numbers and converted back to text with ToString
            ''' only when saving.
            ''' </summary>
            Private _betrag As Double = 0.0
            Private _menge As Single = 0.0
            Private _buchungsText As String = String.Empty
            Private _kostenstelle As String = String.Empty
            Private _kostenträger As String = String.Empty
            Private _belegNr As String = String.Empty
            Private _adressID As String = String.Empty
            Private _rechnungsNr As String = String.Empty
            Private _taxID As String = String.Empty
            Private _referenzID As String = String.Empty
            ''' <summary>
            ''' Kept as a Boolean in memory; the table stores it as J or N.
            ''' </summary>
            Private _verbucht As Boolean = False
            Private _MWST As Double = 0.0
            Private _dossierID As String = ""
            Private _fallID As String = ""
            Private _fallZNR As String = ""
            Private _fallBereichID As String = ""
            Private _gebäudeID As String = ""
            Private _budgetID As String = ""
            ''' <summary>
            ''' Comes from the account master join alias KtoBezeichnung, not from FibuBuchung
            ''' itself.
            ''' </summary>
            Private _kontoBezeichnung As String = ""
            ''' <summary>
            ''' Filled only for rows read through ReadHilfsbuch, from the address join alias Name.
            ''' </summary>
            Private _adressName As String = ""
            Private _mutiertDurch As String = ""
            Private _mutiertAm As String = ""

            Public Property AreaID As String
                Get
                    Return Me._areaID
                End Get
                Set(ByVal value As String)
                    Me._areaID = value
                End Set
            End Property

            Public Property BuchungsID As String
                Get
                    Return Me._buchungsID
                End Get
                Set(ByVal value As String)
                    Me._buchungsID = value
                End Set
            End Property

            Public Property BuchungsTYP As String
                Get
                    Return Me._buchungsTYP
                End Get
                Set(ByVal value As String)
                    Me._buchungsTYP = value
                End Set
            End Property

            Public Property BuchungsDatum As String
                Get
                    Return Me._buchungsDatum
                End Get
                Set(ByVal value As String)
                    Me._buchungsDatum = value
                End Set
            End Property

            Public Property BelegDatum As String
                Get
                    Return Me._belegDatum
                End Get
                Set(ByVal value As String)
                    Me._belegDatum = value
                End Set
            End Property

            Public Property KontoSoll As String
                Get
                    Return Me._kontoSoll
                End Get
                Set(ByVal value As String)
                    Me._kontoSoll = value
                End Set
            End Property

            Public Property KontoHaben As String
                Get
                    Return Me._kontoHaben
                End Get
                Set(ByVal value As String)
                    Me._kontoHaben = value
                End Set
            End Property

            Public Property Betrag As Double
                Get
                    Return Me._betrag
                End Get
                Set(ByVal value As Double)
                    Me._betrag = value
                End Set
            End Property

            Public Property Menge As Single
                Get
                    Return Me._menge
                End Get
                Set(ByVal value As Single)
                    Me._menge = value
                End Set
            End Property

            Public Property BuchungsText As String
                Get
                    Return Me._buchungsText
                End Get
                Set(ByVal value As String)
                    Me._buchungsText = value
                End Set
            End Property

            Public Property Kostenstelle As String
                Get
                    Return Me._kostenstelle
                End Get
                Set(ByVal value As String)
                    Me._kostenstelle = value
                End Set
            End Property

            Public Property Kostenträger As String
                Get
                    Return Me._kostenträger
                End Get
                Set(ByVal value As String)
                    Me._kostenträger = value
                End Set
            End Property

            Public Property BelegNr As String
                Get
                    Return Me._belegNr
                End Get
                Set(ByVal value As String)
                    Me._belegNr = value
                End Set
            End Property

            Public Property RechnungsNr As String
                Get
                    Return Me._rechnungsNr
                End Get
                Set(ByVal value As String)
                    Me._rechnungsNr = value
                End Set
            End Property

            Public Property AdressID As String
                Get
                    Return Me._adressID
                End Get
                Set(ByVal value As String)
                    Me._adressID = value
                End Set
            End Property

            Public Property ReferenzID As String
                Get
                    Return Me._referenzID
                End Get
                Set(ByVal value As String)
                    Me._referenzID = value
                End Set
            End Property

            Public Property TaxID As String
                Get
                    Return Me._taxID
                End Get
                Set(ByVal value As String)
                    Me._taxID = value
                End Set
            End Property

            Public Property DossierID As String
                Get
                    Return _dossierID
                End Get
                Set(ByVal value As String)
                    _dossierID = value
                End Set
            End Property

            Public Property FallID As String
                Get
                    Return _fallID
                End Get
                Set(ByVal value As String)
                    _fallID = value
                End Set
            End Property

            Public Property FallZNR As String
                Get
                    Return _fallZNR
                End Get
                Set(ByVal value As String)
                    _fallZNR = value
                End Set
            End Property

            Public Property FallBereichID As String
                Get
                    Return _fallBereichID
                End Get
                Set(ByVal value As String)
                    _fallBereichID = value
                End Set
            End Property

            Public Property GebäudeID As String
                Get
                    Return _gebäudeID
                End Get
                Set(ByVal value As String)
                    _gebäudeID = value
                End Set
            End Property

            Public Property BudgetID As String
                Get
                    Return _budgetID
                End Get
                Set(ByVal value As String)
                    _budgetID = value
                End Set
            End Property

            Public Property Verbucht As Boolean
                Get
                    Return Me._verbucht
                End Get
                Set(ByVal value As Boolean)
                    Me._verbucht = value
                End Set
            End Property

            Public Property MWST As Double
                Get
                    Return Me._MWST
                End Get
                Set(ByVal value As Double)
                    Me._MWST = value
                End Set
            End Property

            Public ReadOnly Property KontoBezeichnung As String
                Get
                    ' Read-only, because the value belongs to the joined account master rather
                    ' than to the booking.
                    Return _kontoBezeichnung
                End Get
            End Property

            Public ReadOnly Property AdressName As String
                Get
                    Return _adressName
                End Get
            End Property

            ''' <summary>
            ''' Read-only, reflecting the BENUTZER column as last read; Save does not send this
            ''' value.
            ''' </summary>
            Public ReadOnly Property MutiertDurch As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

            Public ReadOnly Property MutiertAm As String
                Get
                    Return _mutiertAm
                End Get
            End Property

#End Region

#Region "Konstruktoren"

            ''' <summary>
            ''' Creates an empty item for a new booking. Save requires AREAID, TYP, both accounts
            ''' and a valid booking date to be set first.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' Friend constructor used by Items.Read and Items.ReadHilfsbuch. hilfsBuch must be
            ''' True only when the row contains the Name column.
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow, ByVal hilfsBuch As Boolean)

                CollectData(dr, hilfsBuch)

            End Sub

#End Region

#Region "Collect Data"

            ''' <summary>
            ''' Copies one joined row into the fields, turning each value into a string with
            ''' Check.IsVar. Numeric columns that are not numeric become 0, and VERBUCHT is True
            ''' only for an exact uppercase J. The row must contain every column read here,
            ''' including the KtoBezeichnung alias, which both loaders select.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow, ByVal hilfsBuch As Boolean)

                Dim strH As String

                Me._areaID = gecko.lib.runtime.Check.IsVar(dr("AREAID"))
                Me._buchungsID = gecko.lib.runtime.Check.IsVar(dr("ID"))
                Me._buchungsTYP = gecko.lib.runtime.Check.IsVar(dr("TYP"))
                Me._buchungsDatum = gecko.lib.runtime.Check.IsVar(dr("BUCHDT"))
                Me._kontoSoll = gecko.lib.runtime.Check.IsVar(dr("KONTO"))
                Me._kontoHaben = gecko.lib.runtime.Check.IsVar(dr("HKTO"))
                Me._buchungsText = gecko.lib.runtime.Check.IsVar(dr("BUCHTXT"))
                Me._kostenstelle = gecko.lib.runtime.Check.IsVar(dr("KOST"))
                Me._kostenträger = gecko.lib.runtime.Check.IsVar(dr("KTR"))
                Me._belegNr = gecko.lib.runtime.Check.IsVar(dr("BELEG"))
                Me._rechnungsNr = gecko.lib.runtime.Check.IsVar(dr("RECHNR"))
                Me._adressID = gecko.lib.runtime.Check.IsVar(dr("ADRESSID"))
                Me._belegDatum = gecko.lib.runtime.Check.IsVar(dr("BELEGDT"))
                Me._taxID = gecko.lib.runtime.Check.IsVar(dr("TAXID"))
                Me._referenzID = gecko.lib.runtime.Check.IsVar(dr("REFID"))
                Me._dossierID = gecko.lib.runtime.Check.IsVar(dr("DOSSIER_ID"))
                Me._fallID = gecko.lib.runtime.Check.IsVar(dr("GENR"))
                Me._fallZNR = gecko.lib.runtime.Check.IsVar(dr("GEZNR"))
                Me._fallBereichID = gecko.lib.runtime.Check.IsVar(dr("GEBEREICH"))
                Me._gebäudeID = gecko.lib.runtime.Check.IsVar(dr("GEBID"))
                Me._budgetID = gecko.lib.runtime.Check.IsVar(dr("BUDGET_ID"))

                ' Resetting to 0 first keeps a non-numeric or empty column from leaving an earlier
                ' value in place.
                Me._betrag = 0.0
                strH = gecko.lib.runtime.Check.IsVar(dr("BETRAG"))
                If gecko.lib.runtime.Check.IsNumeric(strH) Then Me._betrag = CType(strH, Double)

                Me._menge = 0.0
                strH = gecko.lib.runtime.Check.IsVar(dr("MENGE"))
                If gecko.lib.runtime.Check.IsNumeric(strH) Then Me._menge = CType(strH, Single)

                Me._MWST = 0.0
                strH = gecko.lib.runtime.Check.IsVar(dr("MWST"))
                If gecko.lib.runtime.Check.IsNumeric(strH) Then Me._MWST = CType(strH, Double)

                Me._verbucht = False
                strH = gecko.lib.runtime.Check.IsVar(dr("VERBUCHT"))
                ' Unlike IstVerbucht, this comparison is case-sensitive, so a lowercase j reads as
                ' not posted.
                If strH = "J" Then Me._verbucht = True

                Me._kontoBezeichnung = gecko.lib.runtime.Check.IsVar(dr("KtoBezeichnung"))

                ' Hilfsbuch (OP-Liste etc.)
                If hilfsBuch Then
                    Me._adressName = gecko.lib.runtime.Check.IsVar(dr("Name"))
                End If

                Me._mutiertAm = gecko.lib.runtime.Check.IsVar(dr("MDATUM"))
                Me._mutiertDurch = gecko.lib.runtime.Check.IsVar(dr("BENUTZER"))

            End Sub
#End Region

#Region "Save Data"

            ''' <summary>
            ''' Validates the item, assigns an ID and document number when the item is new, and then
            ''' updates or inserts the row depending on whether AREAID plus ID already exists.
            ''' Returns an empty string on success; otherwise it returns a German validation message
            ''' or the text reported by the Db helper.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String,
                                 Optional ByVal pIsNewRecord As Boolean = False) As String

                '...Speichert die Daten in die Datenbank

                If Me._areaID.Length = 0 Or Me._areaID = "-" Then
                    Return "AREAID FiBuBeleg nicht definiert."
                End If
                If Me._buchungsTYP.Length = 0 Or Me._buchungsTYP = "-" Then
                    Return "TYP FibuBeleg nicht definiert."
                End If
                If Me._kontoSoll.Length = 0 Or Me._kontoSoll = "-" Then
                    Return "KONTO FibuBeleg nicht definiert."
                End If
                If Me._kontoHaben.Length = 0 Or Me._kontoHaben = "-" Then
                    Return "GEGENKONTO FibuBeleg nicht definiert."
                End If
                ' The booking date must be valid here because the year, the month and DATSORT are
                ' all derived from it below.
                If Not gecko.lib.runtime.Check.IsDate(Me._buchungsDatum) Then
                    Return "BUCHDT FibuBeleg nicht korrekt."
                End If

                Dim strNewRec As Boolean = False
                Dim strSQL As String
                Dim arrWhrKey() As String
                Dim arrWhrVal() As String
                Dim arrKey() As String
                Dim arrValue() As String

                ' pIsNewRecord forces the new-record path even when an ID is set. In that case the
                ' existing ID is kept and only a missing document number is generated.
                If Me._buchungsID.Length = 0 Or pIsNewRecord Then
                    If Me._buchungsID.Length = 0 Then Me._buchungsID = gecko.lib.data.Db.GetNewID()
                    strNewRec = True
                    If Me._belegNr.Length = 0 Or Me._belegNr = "-" Then
                        ' The document number uses the year of the booking date, not today's year.
                        ' A booking dated in a prior year therefore continues that year's range.
                        Dim strYear As String = gecko.lib.runtime.extrakt.Datum(Me._buchungsDatum, "y")
                        Me._belegNr = NewBelegNr(Me._buchungsTYP, strYear, Me._areaID, connectString, "BELEG")
                    End If
                End If
                ' Texts longer than 255 characters are cut to their first 255 characters before
                ' saving.
                If Me._buchungsText.Length > 255 Then
                    Me._buchungsText = Me._buchungsText.Substring(0, 255)
                End If


                ' ReDim Preserve on these still-empty arrays just allocates them. The two-column
                ' key AREAID plus ID identifies the row both for the existence check and for the
                ' update.
                ReDim Preserve arrWhrKey(1)
                arrWhrKey(0) = "AREAID"
                arrWhrKey(1) = "ID"
                ReDim Preserve arrWhrVal(1)
                arrWhrVal(0) = Me._areaID
                arrWhrVal(1) = Me._buchungsID

                ' 28 columns, indexes 0 to 27. Each arrKey(n) must line up with arrValue(n), so
                ' adding a column means extending both arrays at the same index.
                ReDim Preserve arrKey(27)
                ReDim Preserve arrValue(27)
                arrKey(0) = "ID"
                arrKey(1) = "TYP"
                arrKey(2) = "BUCHDT"
                arrKey(3) = "BELEGDT"
                arrKey(4) = "KONTO"
                arrKey(5) = "HKTO"
                arrKey(6) = "BETRAG"
                arrKey(7) = "BUCHTXT"
                arrKey(8) = "KOST"
                arrKey(9) = "KTR"
                arrKey(10) = "BELEG"
                arrKey(11) = "RECHNR"
                arrKey(12) = "ADRESSID"
                arrKey(13) = "MWST"
                arrKey(14) = "TAXID"
                arrKey(15) = "VERBUCHT"
                arrKey(16) = "DATSORT"
                arrKey(17) = "JAHR"
                arrKey(18) = "MONAT"
                arrKey(19) = "AREAID"
                arrKey(20) = "REFID"
                arrKey(21) = "GENR"
                arrKey(22) = "GEZNR"
                arrKey(23) = "GEBEREICH"
                arrKey(24) = "DOSSIER_ID"
                arrKey(25) = "GEBID"
                arrKey(26) = "BUDGET_ID"
                arrKey(27) = "MENGE"

                arrValue(0) = Me._buchungsID
                arrValue(1) = Me._buchungsTYP
                arrValue(2) = Me._buchungsDatum
                arrValue(3) = Me._belegDatum
                arrValue(4) = Me._kontoSoll
                arrValue(5) = Me._kontoHaben
                ' Double.ToString uses the current culture, so the decimal separator written here
                ' follows the thread's culture settings.
                arrValue(6) = Me._betrag.ToString
                arrValue(7) = Me._buchungsText
                arrValue(8) = Me._kostenstelle
                arrValue(9) = Me._kostenträger
                arrValue(10) = Me._belegNr
                arrValue(11) = Me._rechnungsNr
                arrValue(12) = Me._adressID
                arrValue(13) = Me._MWST.ToString
                arrValue(14) = Me._taxID
                arrValue(15) = "N"
                If Me._verbucht Then arrValue(15) = "J"
                ' DATSORT holds a converted form of the booking date; Items.Read sorts on it by
                ' default.
                arrValue(16) = gecko.lib.runtime.gFormat.ConvDatum(Me._buchungsDatum, True)
                ' JAHR and MONAT are stored separately. NewBelegNr filters on JAHR when a year is
                ' given.
                arrValue(17) = gecko.lib.runtime.extrakt.Datum(Me._buchungsDatum, "y")
                arrValue(18) = gecko.lib.runtime.extrakt.Datum(Me._buchungsDatum, "m")
                arrValue(19) = Me._areaID
                arrValue(20) = Me._referenzID
                arrValue(21) = Me._fallID
                arrValue(22) = Me._fallZNR
                arrValue(23) = Me._fallBereichID
                arrValue(24) = Me._dossierID
                arrValue(25) = Me._gebäudeID
                arrValue(26) = Me._budgetID
                arrValue(27) = Me._menge.ToString

                ' Insert / Update des Items
                strSQL = ""
                ' RecIsAdded decides between update and insert, so Save also works for an item
                ' that was given a new ID but already exists.
                If gecko.lib.data.Db.RecIsAdded(cTableName, arrWhrKey, arrWhrVal, connectString, Nothing) Then
                    strSQL = gecko.lib.data.Db.RecEdit(cTableName, arrKey, arrValue, arrWhrKey, arrWhrVal, benutzerID, connectString, False)
                Else
                    strSQL = gecko.lib.data.Db.RecAdd(cTableName, arrKey, arrValue, benutzerID, connectString, False)
                End If

                Return strSQL

            End Function

#End Region

        End Class

#End Region

#Region "Buchungen-Items"

        ''' <summary>
        ''' Loads bookings into an ItemsCollection through one of two joined queries. Read keeps
        ''' bookings that have no account master row; ReadHilfsbuch returns only bookings that match
        ''' both an account and an address. Each call appends to the existing collection without
        ''' clearing it first.
        ''' </summary>
        Public Class Items

#Region "Class-Members"

            ''' <summary>
            ''' Created in the constructor, so it is not Nothing unless a caller assigns Nothing
            ''' through the items property.
            ''' </summary>
            Private _items As Buchung.ItemsCollection

#End Region

#Region "Class-Properties"

            Public Property items() As Buchung.ItemsCollection
                Get
                    Return Me._items
                End Get
                Set(ByVal value As Buchung.ItemsCollection)
                    Me._items = value
                End Set
            End Property

#End Region

#Region "Konstruktor"

            ''' <summary>
            ''' The collection is created up front so Read and ReadHilfsbuch can add to it directly.
            ''' </summary>
            Public Sub New()
                Me._items = New Buchung.ItemsCollection
            End Sub

#End Region

#Region "Collection aufbereiten"

            ''' <summary>
            ''' Runs a select on FibuBuchung, left-joined to Stamm rows of type Y for the account
            ''' label, and builds one Item per returned row. filterExpression is appended verbatim
            ''' after And. Its column names should be qualified with the table name, because
            ''' FibuBuchung and Stamm both have ID and TYP columns.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

                Dim dataTable As DataTable
                Dim dr As DataRow
                Dim myBuchung As Buchung.Item

                Dim strSort As String = sortExpression
                ' The default order is by the sortable date, then by document number.
                If strSort.Length = 0 Then strSort = "FibuBuchung.DATSORT, FibuBuchung.BELEG"

                Dim strSQL As String
                strSQL = "SELECT FibuBuchung.*"
                strSQL &= ", Stamm.BEZ As KtoBezeichnung"
                strSQL &= " FROM FibuBuchung"
                ' The LEFT JOIN keeps bookings whose debit account has no Stamm row; their
                ' KtoBezeichnung then arrives as a database null.
                strSQL &= " LEFT JOIN Stamm ON (FibuBuchung.KONTO=Stamm.ID"
                strSQL &= " AND Stamm.TYP='Y')"
                strSQL &= " WHERE FibuBuchung.LC<>'J'"
                ' Non-empty filters are added with And after the LC condition, so cancelled rows
                ' stay excluded whatever the filter.
                If filterExpression.Length Then strSQL &= " And " & filterExpression
                strSQL &= " ORDER BY " & strSort

                dataTable = gecko.lib.data.Db.GetDataTable(strSQL, connectString, gecko.lib.data.Db.ConnectionType.Missing)
                ' A Nothing table adds no rows, so callers see an unchanged collection rather than
                ' an error.
                If Not dataTable Is Nothing Then
                    For Each dr In dataTable.Rows
                        myBuchung = New Buchung.Item(dr, False)
                        items.Add(myBuchung)
                    Next
                End If
            End Sub

#End Region

#Region "Hilfsbuch"

            ''' <summary>
            ''' Same as Read, but inner-joined to both Stamm and Adresse so each item also carries
            ''' the address name. Bookings without a matching type-Y account or without a matching
            ''' address are left out. The default sort is DATSORT alone.
            ''' </summary>
            Public Sub ReadHilfsbuch(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

                Dim dataTable As DataTable
                Dim dr As DataRow
                Dim myBuchung As Buchung.Item
                Dim strSQL As String

                Dim strSort As String = sortExpression
                If strSort.Length = 0 Then strSort = "FibuBuchung.DATSORT"

                ' The Name alias is the column that CollectData reads when hilfsBuch is True.
                strSQL = "Select FibuBuchung.*, Stamm.BEZ As KtoBezeichnung, Adresse.BEZ As Name"
                strSQL &= " From FibuBuchung,Stamm,Adresse"
                strSQL &= " Where (FibuBuchung.KONTO=Stamm.ID)"
                strSQL &= " And (FibuBuchung.ADRESSID=Adresse.ID)"
                strSQL &= " And Stamm.TYP='Y'"
                strSQL &= " And FibuBuchung.LC<>'J'"
                If filterExpression.Length Then strSQL &= " And " & filterExpression
                strSQL &= " Order By " & strSort

                dataTable = gecko.lib.data.Db.GetDataTable(strSQL, connectString, gecko.lib.data.Db.ConnectionType.Missing)
                If Not dataTable Is Nothing Then
                    For Each dr In dataTable.Rows
                        ' True tells CollectData to read the Name column that only this query
                        ' provides.
                        myBuchung = New Buchung.Item(dr, True)
                        items.Add(myBuchung)
                    Next
                End If
            End Sub

#End Region

        End Class

        ''' <summary>
        ''' Typed list of Item built on CollectionBase. The indexer casts each stored object back to
        ''' Item, and only code in the same assembly can add entries, through Add.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            ''' <summary>
            ''' Reading an index outside the list throws, as CollectionBase does; setting an index
            ''' replaces the entry in place.
            ''' </summary>
            Default Public Property Item(ByVal index As Integer) As Buchung.Item
                Get
                    Return CType(List.Item(index), Buchung.Item)
                End Get
                Set(ByVal value As Buchung.Item)
                    List.Item(index) = value
                End Set
            End Property

            ''' <summary>
            ''' Returns the index at which the item was stored.
            ''' </summary>
            Friend Function Add(ByVal value As Buchung.Item) As Integer
                Return List.Add(value)
            End Function
        End Class

        ''' <summary>
        ''' Column-name constants for FibuBuchung, used by the delete helpers to build key arrays.
        ''' </summary>
        Public Structure DefTbl
            ''' <summary>
            ''' Every constant below is shared, and a VB structure must declare at least one
            ''' instance field, so this otherwise unused field satisfies that requirement.
            ''' </summary>
            Private Dummy As String
            Public Const ID As String = "ID"
            Public Const AREAID As String = "AREAID"
            Public Const TYP As String = "TYP"
            Public Const BUCHDT As String = "BUCHDT"
            Public Const BELEGDT As String = "BELEGDT"
            Public Const KONTO As String = "KONTO"
            Public Const HKTO As String = "HKTO"
            Public Const BETRAG As String = "BETRAG"
            Public Const MENGE As String = "MENGE"
            Public Const BUCHTXT As String = "BUCHTXT"
            Public Const KOST As String = "KOST"
            Public Const KTR As String = "KTR"
            Public Const BELEG As String = "BELEG"
            Public Const RECHNR As String = "RECHNR"
            Public Const ADRESSID As String = "ADRESSID"
            Public Const MWST As String = "MWST"
            Public Const TAXID As String = "TAXID"
            Public Const VERBUCHT As String = "VERBUCHT"
            Public Const REFID As String = "REFID"
            Public Const GENR As String = "GENR"
            Public Const GEZNR As String = "GEZNR"
            Public Const GEBEREICH As String = "GEBEREICH"
            Public Const DOSSIER_ID As String = "DOSSIER_ID"
            Public Const GEBID As String = "GEBID"
            Public Const BUDGET_ID As String = "BUDGET_ID"
            Public Const DATSORT As String = "DATSORT"
            Public Const JAHR As String = "JAHR"
            Public Const MONAT As String = "MONAT"
            ''' <summary>
            ''' BENUTZER and MDATUM are read into MutiertDurch and MutiertAm by CollectData.
            ''' </summary>
            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"
        End Structure

#End Region

    End Class


End Namespace
