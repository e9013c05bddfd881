' These helpers push a case's end-of-construction date and project status down onto its buildings,
' building entrances and dwellings. They read each level with the matching Items reader, filtered
' by case or building ID, and issue one UPDATE per row. Every writer stops at the first non-empty
' error message from ExecuteSqlCommand and returns it; an empty string means success, so rows
' written before a failure stay changed. SetStatusDependingProject chooses a target building
' status per building and hands it to UpdateStatus, which sets entrances and dwellings before the
' building itself. The remaining methods read or write the WORKDONE column of BauPRO or format a
' cost value, and the nested Item holds one project record built from a DataRow.
Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Bau
    Partial Public Class Statistik8
        Partial Public Class Projekt

            ''' <summary>
            ''' Sets the construction year and month on a case's buildings and the year on their
            ''' dwellings, taking both from the end-of-construction date. It returns "" on success
            ''' and for an invalid date, and the error message of the first failed update.
            ''' </summary>
            Public Shared Function SetBauperiode(pFallID As String, pFallZNR As String, pDatumBauende As String, params As gecko.lib.Karteien.Mandant.CurrentParameter, connectString As String) As String
                ' When the date doesn't validate, the method returns before any read or update, so
                ' nothing is changed and the caller gets the same empty string as on success.
                If Validation.IsDate(pDatumBauende) = False Then
                    Return ""
                End If
                ' The year is taken as plain digits, and the month is left-padded to two
                ' characters, so month 3 becomes "03" and month 11 stays "11". Both are later
                ' written into the SQL as quoted literals.
                Dim bauEndeJahr As String = CDate(pDatumBauende).Year.ToString
                Dim bauEndeMonat As String = CDate(pDatumBauende).Month.ToString.PadLeft(2, "0"c)
                Dim filter As String, sqlUpdate As String
                Dim result As DbOperationResult
                ' Apostrophes in the case ID and ZNR are doubled so that a value containing a
                ' quote stays inside its SQL literal. The filter selects every building row of
                ' this case for the Read below.
                filter = "BauBuilding.FALLID='" & Replace(pFallID, "'", "''") & "'"
                filter &= " AND BauBuilding.ZNR='" & Replace(pFallZNR, "'", "''") & "'"
                Dim geb As New Statistik8.Gebäude.Items
                geb.Read(filter, "", params, connectString)
                ' With no reader object or an empty list, no update runs and the method falls
                ' through to the final empty-string return.
                If geb Is Nothing = False Then
                    If geb.List.Count <> 0 Then
                        ' The kind of work is decided from the first building alone and then
                        ' applies to the whole case. The building-level value wins when it is
                        ' non-empty; otherwise the project-level value is used.
                        Dim artDerArbeit As String = geb.List(0).ArtDerArbeitProjekt
                        If (geb.List(0).ArtDerArbeitGebäude.Length <> 0) Then
                            artDerArbeit = geb.List(0).ArtDerArbeitGebäude
                        End If
                        ' Both the code form and the text label of the two excluded kinds are
                        ' compared. A match ends the method before any building or dwelling is
                        ' touched.
                        If artDerArbeit = "6007" Or artDerArbeit = "6002" Or artDerArbeit = "7 - Abbruch oder Abgang" Or artDerArbeit = "5 - Umbau, Erweiterung usw." Then
                            ' everything already has a start and end periode
                            Return String.Empty
                        End If

                    End If
                    ' Only buildings whose status equals "1004" get the year and month; every
                    ' other building is skipped together with its dwellings.
                    For Each gb As Statistik8.Gebäude.Item In geb.List
                        If gb.Gebäude.Status = "1004" Then
                            'GBAUJ IN ('0','-')
                            sqlUpdate = "UPDATE Gebaeude"
                            sqlUpdate &= " SET GBAUJ='" & bauEndeJahr & "'"
                            sqlUpdate &= ", GBAUM='" & bauEndeMonat & "'"
                            sqlUpdate &= " WHERE ID='" & gb.GebäudeID & "'"
                            ' The guard lets the update overwrite only a GBAUJ that holds "0" or
                            ' "-". A year already entered stays as it is, and a NULL GBAUJ doesn't
                            ' match IN either, so it is left unchanged too.
                            sqlUpdate &= " And GBAUJ IN ('0','-')"

                            ' Only ErrorMessage is checked afterwards. A building whose GBAUJ
                            ' guard matched no row still goes on to have its dwellings processed.
                            result = ExecuteSqlCommand(sqlUpdate, connectString, pt)
                            If result.ErrorMessage.Length <> 0 Then
                                ' Stops at the first failed building and returns its error.
                                Return result.ErrorMessage
                            End If
                            ' Wohnungen aktualisieren
                            filter = "BauDwelling.GEBID='" & gb.GebäudeID & "'"
                            ' The dwellings are read per building by its GEBID, so only dwellings
                            ' of buildings that passed the status check are considered.
                            Dim wohnungen As New Statistik8.Wohnung.Items
                            wohnungen.Read(filter, "", connectString)
                            If wohnungen Is Nothing = False Then
                                For Each w As Statistik8.Wohnung.Item In wohnungen.List
                                    sqlUpdate = "UPDATE Wohnung"
                                    sqlUpdate &= " SET WBAUJ='" & bauEndeJahr & "'"
                                    sqlUpdate &= " WHERE ID='" & w.WohnungID & "'"
                                    ' Dwellings receive only the year, with no month, under the
                                    ' same "0"/"-" guard, so a dwelling year that is already set
                                    ' is kept.
                                    sqlUpdate &= " And WBAUJ IN ('0','-')"
                                    result = ExecuteSqlCommand(sqlUpdate, connectString, pt)
                                    If result.ErrorMessage.Length <> 0 Then
                                        ' Stops at the first failed dwelling and returns its error.
                                        Return result.ErrorMessage
                                    End If
                                Next
                            End If
                        End If

                    Next
                End If

                ' This point is reached when every update succeeded, or when no building list was
                ' returned.
                Return ""
            End Function

            ''' <summary>
            ''' Writes the end-date year into GRENJ, or into GABBJ when isAbbruch is set. For
            ''' demolition it also writes WABBJ on every dwelling. It returns "" on success and for
            ''' an invalid date, and the error message of the first failed update.
            ''' </summary>
            Public Shared Function SetUmbauOrAbbruch(pFallID As String, pFallZNR As String, isAbbruch As Boolean, pDatumBauende As String, params As gecko.lib.Karteien.Mandant.CurrentParameter, connectString As String) As String
                If Validation.IsDate(pDatumBauende) = False Then
                    Return ""
                End If
                Dim filter As String
                Dim result As DbOperationResult
                Dim sqlUpdate As String
                ' The year is the only part of the date that is written by this method.
                Dim year As String = CDate(pDatumBauende).Year.ToString
                Dim month As String = CDate(pDatumBauende).Month.ToString.PadLeft(2, "0"c)
                filter = "BauBuilding.FALLID='" & Replace(pFallID, "'", "''") & "'"
                filter &= " AND BauBuilding.ZNR='" & Replace(pFallZNR, "'", "''") & "'"
                Dim geb As New Statistik8.Gebäude.Items
                geb.Read(filter, "", params, connectString)
                ' A missing reader object returns an empty string before any update. An empty list
                ' simply skips the loop and ends the same way.
                If geb Is Nothing = True Then
                    Return ""
                End If
                ' The column name is concatenated straight into the SQL, so only the two constant
                ' names chosen here ever reach the statement.
                Dim workfield As String = "GRENJ"
                If isAbbruch = True Then
                    workfield = "GABBJ"
                End If
                ' Unlike SetBauperiode, there is no kind-of-work or building-status check here, so
                ' every building of the case is processed.
                For Each gb As Statistik8.Gebäude.Item In geb.List
                    'GRENJ IN ('0','-')
                    sqlUpdate = "UPDATE Gebaeude"
                    sqlUpdate &= " SET " & workfield & "='" & year & "'"
                    sqlUpdate &= " WHERE ID='" & gb.GebäudeID & "'"
                    ' The guard fills the column only when it holds "0", "-" or NULL. For example,
                    ' a GABBJ of NULL becomes the end-date year, while a GABBJ that already holds
                    ' a year is left alone.
                    sqlUpdate &= " AND (" & workfield & " IN ('0','-')"
                    sqlUpdate &= " OR " & workfield & " IS NULL)"
                    result = ExecuteSqlCommand(sqlUpdate, connectString, pt)
                    If result.ErrorMessage.Length <> 0 Then
                        ' Stops all remaining buildings, including this building's dwellings,
                        ' and returns the error.
                        Return result.ErrorMessage
                    End If
                    ' Dwellings are touched only for demolition; a conversion-type call changes
                    ' nothing but the building's GRENJ.
                    If isAbbruch = True Then
                        filter = "BauDwelling.GEBID='" & gb.GebäudeID & "'"
                        Dim wohnungen As New Statistik8.Wohnung.Items
                        wohnungen.Read(filter, "", connectString)
                        If wohnungen Is Nothing = False Then
                            For Each w As Statistik8.Wohnung.Item In wohnungen.List
                                sqlUpdate = "UPDATE Wohnung"
                                sqlUpdate &= " SET WABBJ='" & year & "'"
                                sqlUpdate &= " WHERE ID='" & w.WohnungID & "'"
                                ' Same guard as the building update, so an existing WABBJ is never
                                ' overwritten.
                                sqlUpdate &= " AND (WABBJ IN ('0','-')"
                                sqlUpdate &= " OR WABBJ IS NULL)"
                                result = ExecuteSqlCommand(sqlUpdate, connectString, pt)
                                If result.ErrorMessage.Length <> 0 Then
                                    ' Stops at the first failed dwelling and returns its error.
                                    Return result.ErrorMessage
                                End If
                            Next
                        End If
                    End If
                Next

                Return ""
            End Function
            ''' <summary>
            ''' Derives a target status for each building of a case from the project status and the
            ''' kind of work, and applies it through UpdateStatus. Both parameters are reassigned
            ''' inside the loop, so the values carry over to later buildings. Once projektStatus has
            ''' been filled from the first building's Baustatus, it stays that value for the rest. A
            ''' building-level kind of work replaces artDerArbeitCd and remains in force for
            ''' following buildings whose own value is empty. The result is an empty string when all
            ''' updates succeed, or the first UpdateStatus error otherwise.
            ''' </summary>
            Public Shared Function SetStatusDependingProject(pFallID As String, pFallZNR As String, projektStatus As String, artDerArbeitCd As String, params As gecko.lib.Karteien.Mandant.CurrentParameter, connectString As String) As String
                Dim result As String = ""
                Dim filter As String = "BauBuilding.FALLID='" & Replace(pFallID, "'", "''") & "'"
                filter &= " AND BauBuilding.ZNR='" & Replace(pFallZNR, "'", "''") & "'"
                Dim geb As New Statistik8.Gebäude.Items
                geb.Read(filter, "", params, connectString)
                ' With no building reader, result keeps its initial empty string and that is
                ' returned.
                If geb Is Nothing = False Then
                    For Each gb As Statistik8.Gebäude.Item In geb.List
                        If projektStatus.Length = 0 Then
                            projektStatus = gb.Baustatus
                        End If
                        If gb.ArtDerArbeitGebäude.Length <> 0 Then
                            artDerArbeitCd = gb.ArtDerArbeitGebäude
                        End If
                        Select Case artDerArbeitCd
                            ' Codes and text labels are matched side by side, so either form of
                            ' the same kind of work selects the same branch.
                            Case "6001", "4 - Neubau ohne Abbruch", "3 - Neubau mit Abbruch"
                                '1.Neubau => Gebäude
                                'In Arbeit => Geplant
                                'Bewilligt => Geplant falls Status Gebäude leer
                                ' Abgeschlossen => Geplant falls Status Gebäude leer oder Geplant
                                If (artDerArbeitCd = "6001" Or artDerArbeitCd = "3 - Neubau mit Abbruch") And gb.Gebäude.Status = "1007" Then
                                Else
                                    ' This branch is skipped for a building with status "1007"
                                    ' when the kind is "6001" or "3 - Neubau mit Abbruch".
                                    ' Otherwise project "6700" leaves the building as it is.
                                    ' "6703" sets "1003" unless the building is "1004". "6704"
                                    ' always sets "1004". Any other project status, including
                                    ' empty, sets "1001" unless the building is already "1003" or
                                    ' "1004". Example: project "6703" with a building at "1001"
                                    ' calls UpdateStatus with "1003".
                                    If projektStatus = "6700" Then
                                        If gb.Gebäude.Status = "1004" Then
                                        End If
                                    ElseIf projektStatus = "6703" Then
                                        If gb.Gebäude.Status = "1004" Then
                                        Else
                                            result = UpdateStatus(gb.GebäudeID, "1003", connectString)
                                        End If
                                    ElseIf projektStatus = "6704" Then
                                        result = UpdateStatus(gb.GebäudeID, "1004", connectString)
                                    Else
                                        If gb.Gebäude.Status = "1003" Or gb.Gebäude.Status = "1004" Then
                                        Else
                                            result = UpdateStatus(gb.GebäudeID, "1001", connectString)
                                        End If

                                    End If
                                End If
                            ' Buildings with this kind of work keep their status, and result stays
                            ' unchanged for this iteration.
                            Case "6002", "5 - Umbau, Erweiterung usw."
                                '2. Umbau, Erweiterung etc => keine Änderungen beim Gebäude
                            Case "6007", "7 - Abbruch oder Abgang"
                                '7. Abbruch oder Abgang => Abgebrochen
                                'Bewilligt, In Arbeit => Keine Änderungen
                                ' Abgeschlossen => Abgebrochen falls Status Abgeschlossen
                                If projektStatus = "6704" Then
                                    ' For demolition, project "6704" moves only buildings at
                                    ' "1004" to "1007", and project "6700" moves a "1007" building
                                    ' back to "1004". Any other project status, or any other
                                    ' building status, causes no update.
                                    If gb.Gebäude.Status = "1004" Then
                                        result = UpdateStatus(gb.GebäudeID, "1007", connectString)
                                    End If
                                ElseIf projektStatus = "6700" Then
                                    If gb.Gebäude.Status = "1007" Then
                                        result = UpdateStatus(gb.GebäudeID, "1004", connectString)
                                    End If
                                End If
                        End Select
                        ' result is only ever assigned by an UpdateStatus call. It is still empty
                        ' here unless the latest call failed, which ends the loop and leaves the
                        ' remaining buildings untouched.
                        If result.Length <> 0 Then
                            Exit For
                        End If

                    Next
                End If

                ' The loop stops at the first failed UpdateStatus, and its message is returned.
                Return result
            End Function
            ''' <summary>
            ''' Sets one building's status and cascades matching codes to its entrances and
            ''' dwellings. Each listed building code maps by its last digits, so "1004" gives "2004"
            ''' for entrances and "3004" for dwellings. A code outside the eight listed ones, such
            ''' as "1006", leaves both derived codes empty: entrances and dwellings are then
            ''' skipped, but GSTAT is still written. Entrances are updated first, then dwellings,
            ''' then the building. A failure returns at once, so the building keeps its old GSTAT
            ''' while earlier child rows already carry the new code.
            ''' </summary>
            Public Shared Function UpdateStatus(pGebäudeID As String, statusGebäude As String, connectString As String) As String
                Dim result As DbOperationResult
                Dim dstat As String = ""
                Dim wstat As String = ""
                If statusGebäude = "1001" Then
                    dstat = "2001"
                    wstat = "3001"
                ElseIf statusGebäude = "1002" Then
                    dstat = "2002"
                    wstat = "3002"
                ElseIf statusGebäude = "1003" Then
                    dstat = "2003"
                    wstat = "3003"
                ElseIf statusGebäude = "1004" Then
                    dstat = "2004"
                    wstat = "3004"
                ElseIf statusGebäude = "1005" Then
                    dstat = "2005"
                    wstat = "3005"
                ElseIf statusGebäude = "1007" Then
                    dstat = "2007"
                    wstat = "3007"
                ElseIf statusGebäude = "1008" Then
                    dstat = "2008"
                    wstat = "3008"
                ElseIf statusGebäude = "1009" Then
                    dstat = "2009"
                    wstat = "3009"
                End If

                ' An empty code means the given building status had no mapping, and the entrance
                ' rows stay untouched.
                If dstat.Length <> 0 Then
                    ' Eingang aktualisieren
                    Dim filter As String = "BauBuildEnt.GEBID='" & Replace(pGebäudeID, "'", "''") & "'"
                    Dim eingang As New Statistik8.Eingang.Items
                    eingang.Read(filter, "", connectString)
                    If eingang Is Nothing = False Then
                        ' Every entrance of the building gets the same DSTAT, and the first failed
                        ' update stops the rest.
                        For Each e As Statistik8.Eingang.Item In eingang.List
                            Dim sql As String
                            sql = "UPDATE GebEingang"
                            sql &= " SET DSTAT='" & dstat & "'"
                            sql &= " WHERE ID='" & e.ID & "'"
                            result = ExecuteSqlCommand(sql, connectString, pt)
                            If result.ErrorMessage.Length <> 0 Then
                                Return result.ErrorMessage
                            End If
                        Next
                    End If
                End If
                ' Every dwelling of the building gets the same WSTAT. This runs even when the
                ' building's current status already equals the target, because nothing here
                ' compares against the old value.
                If wstat.Length <> 0 Then
                    ' Wohnungen aktualisieren
                    Dim filter As String = "BauDwelling.GEBID='" & Replace(pGebäudeID, "'", "''") & "'"
                    Dim wohnungen As New Statistik8.Wohnung.Items
                    wohnungen.Read(filter, "", connectString)
                    If wohnungen Is Nothing = False Then
                        For Each w As Statistik8.Wohnung.Item In wohnungen.List
                            Dim sql As String
                            sql = "UPDATE Wohnung"
                            sql &= " SET WSTAT='" & wstat & "'"
                            sql &= " WHERE ID='" & w.WohnungID & "'"
                            result = ExecuteSqlCommand(sql, connectString, pt)
                            If result.ErrorMessage.Length <> 0 Then
                                Return result.ErrorMessage
                            End If
                        Next
                    End If
                End If

                ' Gebäude aktuallisieren
                Dim sqlUpdate As String
                ' The building row is written last, after all child rows have succeeded.
                sqlUpdate = "UPDATE Gebaeude"
                sqlUpdate &= " SET GSTAT='" & Replace(statusGebäude, "'", "''") & "'"
                sqlUpdate &= " WHERE ID='" & Replace(pGebäudeID, "'", "''") & "'"
                result = ExecuteSqlCommand(sqlUpdate, connectString, pt)
                ' An empty string is returned when the building update succeeded.
                Return result.ErrorMessage
            End Function

            ''' <summary>
            ''' Scales the cost by 1000, rounds it with RundeBetrag1000 and formats it with "#",
            ''' which prints no decimals or group separators. For example, 2.5 becomes 2500 before
            ''' rounding. A final value of zero yields an empty string, because the "#" custom
            ''' format prints nothing for zero.
            ''' </summary>
            Public Shared Function FormatProjektkosten(kosten As Single) As String
                Dim retVal As Single
                retVal = kosten * 1000.0F
                retVal = gecko.runtime.Format.RundeBetrag1000(retVal)
                Return retVal.ToString("#")
            End Function

            ''' <summary>
            ''' Writes the WORKDONE text for the case's BauPRO rows. The value is quote-escaped, and
            ''' the error message is returned, empty on success.
            ''' </summary>
            Public Shared Function UpdateWorkDone(fallID As String, fallZNR As String, workDone As String, connectString As String) As String
                Dim sql As String
                sql = "UPDATE BauPRO"
                sql &= " SET WORKDONE='" & Replace(workDone, "'", "''") & "'"
                sql &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
                sql &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
                ' Rows whose LC is 'J' are excluded. Under SQL comparison rules, a row whose LC is
                ' NULL also fails this condition and is not updated.
                sql &= " AND LC<>'J'"
                Dim result As DbOperationResult
                result = ExecuteSqlCommand(sql, connectString, pt)
                Return result.ErrorMessage
            End Function


            ''' <summary>
            ''' Reads WORKDONE for a case through GetSingleStringValue, with the same LC filter as
            ''' UpdateWorkDone, so it sees exactly the rows that method writes.
            ''' </summary>
            Public Shared Function GetWorkDone(fallId As String, fallZNR As String, connectString As String) As String
                Dim sql As String
                sql = "SELECT WORKDONE"
                sql &= " FROM BauPRO"
                sql &= " WHERE FALLID='" & Replace(fallId, "'", "''") & "'"
                sql &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
                sql &= " AND LC<>'J'"
                Return DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
            End Function
            ''' <summary>
            ''' Same read keyed by EPROID instead of case ID and ZNR, with the identical LC
            ''' exclusion.
            ''' </summary>
            Public Shared Function GetWorkDone(eproid As String, connectString As String) As String
                Dim sql As String
                sql = "SELECT WORKDONE"
                sql &= " FROM BauPRO"
                sql &= " WHERE EPROID='" & Replace(eproid, "'", "''") & "'"
                sql &= " AND LC<>'J'"
                Return DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
            End Function
            Partial Public Class Item
                ''' <summary>
                ''' Every string field starts as "" and every number at zero, so a new Item never
                ''' exposes Nothing through its string properties.
                ''' </summary>
                Private _eproid As String = ""
                Private _fallID As String = ""
                Private _fallZNR As String = ""
                Private _status As String = ""
                Private _artDerArbeit As String = ""
                Private _typOfAuftraggeber As String = ""
                Private _artOfAuftraggeber As String = ""
                Private _typOfBauwerk As String = ""
                Private _artOfBauwerk As String = ""
                Private _bezeichnung As String = ""
                Private _ausserhalbBauzone As Boolean = False
                Private _bewilligungAusserhalbBZ As String = ""
                Private _verbucht As String = ""
                Private _projektKosten As Single = 0.0
                Private _erhebungsstelle As String = ""
                Private _bauort As String = ""
                Private _abschlussJahr As String = ""
                Private _plausiStatus As String = ""
                Private _datumLetztePublikation As String = ""
                ''' <summary>
                ''' DauerBauphase starts at 12 rather than zero, so an Item that never had this
                ''' field filled reports 12.
                ''' </summary>
                Private _dauerBauphase As Integer = 12
                Private _neueWohnungenTotal As Integer = 0
                Private _neueWohnungenFertig As Integer = 0
                Private _neueGebäudeMitWohnnutzungTotal As Integer = 0
                Private _neueGebäudeMitWohnnutzungFertig As Integer = 0
                Private _neueGebäudeOhneWohnnutzungTotal As Integer = 0
                Private _neueGebäudeOhneWohnnutzungFertig As Integer = 0
                Private _externalConstructionProjectID As String = ""
                Private _fallBauzone As String = ""
                Private _fallEingang As String = ""
                Private _fallEntscheid As String = ""
                Private _fallBaubeginn As String = ""
                Private _fallBauende As String = ""
                Private _fallStatus As String = ""
                Private _fallGruppe As String = ""
                Private _parzelleID As String = ""
                ''' <summary>
                ''' The cadastral and land-register numbers are stored as numbers but exposed as
                ''' strings, so an unset value reads "0" rather than empty.
                ''' </summary>
                Private _katasterNr As Long = 0
                Private _grundbuchNr As Integer = 0

                Public Property FallID As String
                    Get
                        Return _fallID
                    End Get
                    Set(value As String)
                        _fallID = value
                    End Set
                End Property
                Public Property FallZNR As String
                    Get
                        Return _fallZNR
                    End Get
                    Set(value As String)
                        _fallZNR = value
                    End Set
                End Property
                Public Property Bezeichnung As String
                    Get
                        Return _bezeichnung
                    End Get
                    Set(value As String)
                        _bezeichnung = value
                    End Set
                End Property
                Public Property EPROID As String
                    Get
                        Return _eproid
                    End Get
                    Set(value As String)
                        _eproid = value
                    End Set
                End Property
                Public Property Status As String
                    Get
                        Return _status
                    End Get
                    Set(value As String)
                        _status = value
                    End Set
                End Property
                Public Property ArtDerArbeit As String
                    Get
                        Return _artDerArbeit
                    End Get
                    Set(value As String)
                        _artDerArbeit = value
                    End Set
                End Property
                Public Property TypOfAuftraggeber As String
                    Get
                        Return _typOfAuftraggeber
                    End Get
                    Set(value As String)
                        _typOfAuftraggeber = value
                    End Set
                End Property
                Public Property ArtOfAuftraggeber As String
                    Get
                        Return _artOfAuftraggeber
                    End Get
                    Set(value As String)
                        _artOfAuftraggeber = value
                    End Set
                End Property
                Public Property TypOfBauwerk As String
                    Get
                        Return _typOfBauwerk
                    End Get
                    Set(value As String)
                        _typOfBauwerk = value
                    End Set
                End Property
                Public Property ArtOfBauwerk As String
                    Get
                        Return _artOfBauwerk
                    End Get
                    Set(value As String)
                        _artOfBauwerk = value
                    End Set
                End Property
                Public Property AusserhalbBauzone As Boolean
                    Get
                        Return _ausserhalbBauzone
                    End Get
                    Set(value As Boolean)
                        _ausserhalbBauzone = value
                    End Set
                End Property
                Public Property BewilligungAusserhalbBZ As String
                    Get
                        Return _bewilligungAusserhalbBZ
                    End Get
                    Set(value As String)
                        _bewilligungAusserhalbBZ = value
                    End Set
                End Property
                Public Property Verbucht As String
                    Get
                        Return _verbucht
                    End Get
                    Set(value As String)
                        _verbucht = value
                    End Set
                End Property
                ''' <summary>
                ''' This property and the other read-only ones have no setter, so only code inside
                ''' the class can change their backing fields.
                ''' </summary>
                Public ReadOnly Property AbschlussJahr As String
                    Get
                        Return _abschlussJahr
                    End Get
                End Property
                Public Property Projektkosten As Single
                    Get
                        Return _projektKosten
                    End Get
                    Set(value As Single)
                        _projektKosten = value
                    End Set
                End Property
                Public Property Erhebungsstelle As String
                    Get
                        Return _erhebungsstelle
                    End Get
                    Set(value As String)
                        _erhebungsstelle = value
                    End Set
                End Property
                Public Property Bauort As String
                    Get
                        Return _bauort
                    End Get
                    Set(value As String)
                        _bauort = value
                    End Set
                End Property
                Public Property PlausiStatus As String
                    Get
                        Return _plausiStatus
                    End Get
                    Set(value As String)
                        _plausiStatus = value
                    End Set
                End Property
                ''' <summary>
                ''' No code shown here assigns _externalConstructionProjectID, so it stays "" unless
                ''' other code in the class sets it.
                ''' </summary>
                Public ReadOnly Property ExternalConstructionProjectID As String
                    Get
                        Return _externalConstructionProjectID
                    End Get
                End Property
                Public Property DauerBauphase As Integer
                    Get
                        Return _dauerBauphase
                    End Get
                    Set(value As Integer)
                        _dauerBauphase = value
                    End Set
                End Property
                Public ReadOnly Property DatumLetztePublikation As String
                    Get
                        Return _datumLetztePublikation
                    End Get
                End Property
                Public ReadOnly Property ParzelleID As String
                    Get
                        Return _parzelleID
                    End Get
                End Property
                ''' <summary>
                ''' Converted with ToString on each read, so callers get digits without any padding.
                ''' </summary>
                Public ReadOnly Property GrundbuchNr As String
                    Get
                        Return _grundbuchNr.ToString
                    End Get
                End Property
                Public ReadOnly Property KatasterNr As String
                    Get
                        Return _katasterNr.ToString
                    End Get
                End Property
                Public Property NeueGebäudeOhneWohnnutzungTotal As Integer
                    Get
                        Return _neueGebäudeOhneWohnnutzungTotal
                    End Get
                    Set(value As Integer)
                        _neueGebäudeOhneWohnnutzungTotal = value
                    End Set
                End Property
                Public Property NeueGebäudeOhneWohnnutzungFertig As Integer
                    Get
                        Return _neueGebäudeOhneWohnnutzungFertig
                    End Get
                    Set(value As Integer)
                        _neueGebäudeOhneWohnnutzungFertig = value
                    End Set
                End Property
                Public Property NeueGebäudeMitWohnnutzungTotal As Integer
                    Get
                        Return _neueGebäudeMitWohnnutzungTotal
                    End Get
                    Set(value As Integer)
                        _neueGebäudeMitWohnnutzungTotal = value
                    End Set
                End Property
                Public Property NeueGebäudeMitWohnnutzungFertig As Integer
                    Get
                        Return _neueGebäudeMitWohnnutzungFertig
                    End Get
                    Set(value As Integer)
                        _neueGebäudeMitWohnnutzungFertig = value
                    End Set
                End Property
                Public Property NeueWohnungenTotal As Integer
                    Get
                        Return _neueWohnungenTotal
                    End Get
                    Set(value As Integer)
                        _neueWohnungenTotal = value
                    End Set
                End Property
                Public Property NeueWohnungenFertig As Integer
                    Get
                        Return _neueWohnungenFertig
                    End Get
                    Set(value As Integer)
                        _neueWohnungenFertig = value
                    End Set
                End Property
                ''' <summary>
                ''' The three Proj properties expose the case fields _fallBauzone, _fallStatus and
                ''' _fallGruppe read-only.
                ''' </summary>
                Public ReadOnly Property ProjBauzone As String
                    Get
                        Return _fallBauzone
                    End Get
                End Property
                Public ReadOnly Property ProjStatus As String
                    Get
                        Return _fallStatus
                    End Get
                End Property
                Public ReadOnly Property ProjGruppe As String
                    Get
                        Return _fallGruppe
                    End Get
                End Property
                ''' <summary>
                ''' The four date properties are backed by the case fields and stored as strings, so
                ''' no date check happens here. SetBauperiode and SetUmbauOrAbbruch validate a date
                ''' string before using it.
                ''' </summary>
                Public Property DatumEingang As String
                    Get
                        Return _fallEingang
                    End Get
                    Set(value As String)
                        _fallEingang = value
                    End Set
                End Property
                ''' <summary>
                ''' DatumBewilligung reads and writes _fallEntscheid.
                ''' </summary>
                Public Property DatumBewilligung As String
                    Get
                        Return _fallEntscheid
                    End Get
                    Set(value As String)
                        _fallEntscheid = value
                    End Set
                End Property
                Public Property DatumBaubeginn As String
                    Get
                        Return _fallBaubeginn
                    End Get
                    Set(value As String)
                        _fallBaubeginn = value
                    End Set
                End Property
                Public Property DatumBauende As String
                    Get
                        Return _fallBauende
                    End Get
                    Set(value As String)
                        _fallBauende = value
                    End Set
                End Property
                ''' <summary>
                ''' Leaves all fields at their declared defaults, such as DauerBauphase at 12.
                ''' </summary>
                Public Sub New()
                End Sub
                ''' <summary>
                ''' Friend, so only code in the same assembly can build an Item from a row. All
                ''' filling is delegated to CollectData together with the mandate parameters.
                ''' </summary>
                Friend Sub New(dr As DataRow, params As gecko.lib.Karteien.Mandant.CurrentParameter)
                    CollectData(dr, params)
                End Sub
            End Class
        End Class
    End Class
End Namespace
