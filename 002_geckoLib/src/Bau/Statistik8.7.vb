' Links register buildings to a construction case identified by FALLID and ZNR by writing
' BauBuilding rows, and on a building's first link copies its entrances and its dwellings into the
' case. Add picks the buildings on the case's parcels and calls DoUpdate for each without
' overwriting rows that already exist, while Update3 calls DoUpdate for one building and does
' overwrite. DoUpdate derives the building-level work code, saves it through Item.Save and, when
' the row is new, clears the building's BauUnbinded entry and then calls AddGebäudeEingänge and
' AddGebäudeWohnungen. Delete, ResetPublikationsdatum, UpdateARBID and ChangeArtDerArbeit run SQL
' directly on the case's rows. Every function reports failure as a returned message, where an
' empty string means success, and stops at the first error without undoing earlier writes.
Imports gecko.lib.Karteien
Imports gecko.runtime.Validation
Imports gecko.runtime.Validation.List
Imports gecko.runtime.Format
Imports gecko.runtime
Imports System.Globalization
Namespace Bau
Partial Public Class Statistik8
    Partial Public Class Gebäude
        ''' <summary>
        ''' Table name shared by the SQL statements in this class and by Item.Save, so every
        ''' building-level read and write here targets the same table.
        ''' </summary>
        Private Const cConstructionProjectBuilding As String = "BauBuilding"

        ''' <summary>
        ''' Links every matching register building on the case's parcels to the case. It passes
        ''' updateRecords = False to DoUpdate, so buildings already linked to the case keep their
        ''' stored values.
        ''' </summary>
        Public Shared Function Add(fallID As String, fallZNR As String, parzelleID As String, artOfArbeitProjekt As String, ByVal params As Mandant.CurrentParameter, benutzerLogin As String, connectString As String) As String
            Dim strParzellen As String = ""
            ' When no parcel is given, the case's own parcels are fetched. Both branches produce a
            ' parenthesised list that is placed directly after "In" below, for example ('P1').
            If parzelleID.Length = 0 Then
                strParzellen = Dossier.GetBauParzellen1(fallID, fallZNR, True, connectString, False, Nothing, Nothing)
            Else
                strParzellen = "('" & SqlText(parzelleID) & "')"
            End If
            ' No parcels means no buildings to link, and the result is an empty string, the same
            ' as success.
            If strParzellen.Length = 0 Then Return ""

            Dim strW As String = ""

            strW = "Gebaeude.PARZNR In " & strParzellen
            ' Buildings whose status is in this code list are never linked.
            strW &= " AND Gebaeude.GSTAT Not In ('1007', '1008', '1009')"

            ' The work type chooses the EGID filter. New-build values keep only buildings whose
            ' EGID is one of the placeholders '0', '-' or '--'. Conversion and demolition values
            ' keep only buildings with any other EGID. For example, "6002" adds NOT IN. Any other
            ' value adds no EGID filter.
            If artOfArbeitProjekt = "6001" Or artOfArbeitProjekt = "4 - Neubau ohne Abbruch" Then
                strW &= " AND Gebaeude.EGID IN ('0', '-', '--')"
            ElseIf artOfArbeitProjekt = "6002" Or artOfArbeitProjekt = "6007" Or artOfArbeitProjekt = "5 - Umbau, Erweiterung usw." Or artOfArbeitProjekt = "7 - Abbruch oder Abgang" Then
                strW &= " AND Gebaeude.EGID NOT IN ('0', '-', '--')"
            End If

            Dim objs As New Karteien.Gebäude.Items
            objs.Read(strW, "", connectString)


            For Each obj As Karteien.Gebäude.Item In objs.List
                Dim gebäudeID As String = obj.GebäudeID
                Dim msg As String = DoUpdate(fallID, fallZNR, gebäudeID, artOfArbeitProjekt, False, params, benutzerLogin, connectString)
                ' The first failing building ends the loop, and buildings saved before it stay
                ' linked.
                If msg.Length <> 0 Then Return msg
            Next

            Return String.Empty

        End Function
        ''' <summary>
        ''' Sets the export-date field to '-' for the building's dwelling, entrance and building
        ''' rows in the case. Rows whose VERBUCHT is 'J' are left untouched.
        ''' </summary>
        Public Shared Function ResetPublikationsdatum(fallID As String, fallZNR As String, gebäudeID As String, connectString As String) As String
            Dim strStrukturierungsDaten As String = "BauDwelling"
            Dim strGebäudeEingang As String = "BauBuildEnt"

            ' strTables and strFields are parallel arrays, so index t pairs BauDwelling with
            ' WDATEXP, BauBuildEnt with DDATEXP and BauBuilding with GDATEXP.
            Dim strTables() As String = {strStrukturierungsDaten, strGebäudeEingang, cConstructionProjectBuilding}

            Dim strFields() As String = {"WDATEXP", "DDATEXP", "GDATEXP"}
            Dim msg As String = ""

            Dim t As Integer
            Dim sql As String
            Dim a As DataLayer.DbOperationResult
            For t = 0 To strTables.Length - 1
                sql = "UPDATE " & strTables(t)
                sql &= " SET " & strFields(t) & " ='-'"
                sql &= " WHERE FALLID='" & SqlText(fallID) & "'"
                sql &= " And ZNR='" & SqlText(fallZNR) & "'"
                sql &= " And GEBID='" & SqlText(gebäudeID) & "'"
                sql &= " And VERBUCHT<>'J'"

                a = DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                ' A failure stops the loop, and tables already updated keep the '-' value.
                If a.ErrorMessage.Length <> 0 Then Return a.ErrorMessage
            Next

            Return msg

        End Function
        ''' <summary>
        ''' Writes ARBID on the case's building row, skipping rows whose LC is 'J'. An empty arbid
        ''' changes nothing and returns success.
        ''' </summary>
        Public Shared Function UpdateARBID(fallID As String, fallZNR As String, gebäudeId As String, arbid As String, connectString As String) As String
            If arbid.Length = 0 Then Return ""

            Dim arbidValue As Long
            ' Parsing uses the invariant culture with integer style, so " 42" or "-7" is accepted,
            ' while "4.2" or "abc" returns the message without touching the database.
            If Not Long.TryParse(arbid, NumberStyles.Integer, CultureInfo.InvariantCulture, arbidValue) Then Return "ARBID ungültig"

            Dim sql As String = "UPDATE " & cConstructionProjectBuilding
            ' The value goes in unquoted, which is why it must parse as a Long first. The
            ' invariant formatting keeps culture-specific characters out of the SQL.
            sql &= " SET ARBID=" & arbidValue.ToString(CultureInfo.InvariantCulture)
            sql &= " WHERE FALLID='" & SqlText(fallID) & "'"
            sql &= " AND ZNR='" & SqlText(fallZNR) & "'"
            sql &= " AND GEBID='" & SqlText(gebäudeId) & "'"
            sql &= " AND LC<>'J'"

            Dim a As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sql, connectString, pt)
            Return a.ErrorMessage
        End Function
        ''' <summary>
        ''' Overwrites the building-level work code for the case's row, except where LC is 'J'. The
        ''' value is not checked, so an empty string is stored as ''.
        ''' </summary>
        Public Shared Function ChangeArtDerArbeit(fallID As String, fallZNR As String, gebäudeId As String, artDerArbeit As String, connectString As String) As String
            Dim sql As String = "UPDATE " & cConstructionProjectBuilding
            sql &= " SET ArtDerArbeiten='" & SqlText(artDerArbeit) & "'"
            sql &= " WHERE FALLID='" & SqlText(fallID) & "'"
            sql &= " AND ZNR='" & SqlText(fallZNR) & "'"
            sql &= " AND GEBID='" & SqlText(gebäudeId) & "'"
            sql &= " AND LC<>'J'"

            Dim a As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sql, connectString, pt)
            Return a.ErrorMessage
        End Function
        ''' <summary>
        ''' Links one building like Add does, but with updateRecords = True, so an existing
        ''' BauBuilding row is saved again with freshly read register data.
        ''' </summary>
        Public Shared Function Update3(fallID As String, fallZNR As String, gebäudeID As String, artDerArbeitProjekt As String, ByVal params As Mandant.CurrentParameter, benutzerLogin As String, connectString As String) As String
            Dim msg As String = DoUpdate(fallID, fallZNR, gebäudeID, artDerArbeitProjekt, True, params, benutzerLogin, connectString)
            Return msg
        End Function
        ''' <summary>
        ''' Shared worker for Add and Update3. It reads the case row, then the register building,
        ''' derives the work code, saves, and on a first link copies dependent data.
        ''' </summary>
        Private Shared Function DoUpdate(fallID As String, fallZNR As String, gebäudeID As String, artDerArbeitProjekt As String, updateRecords As Boolean, ByVal params As Mandant.CurrentParameter, benutzerLogin As String, connectString As String) As String
            Dim obj As New Gebäude.Item
            Dim recordWasAddedBefore As Boolean = False

            Dim strWhere As String
            Dim objs As Gebäude.Items
            Dim gebäudeObjs As Karteien.Gebäude.Items
            Dim strEag As String
            Dim strTmp As String

            strWhere = "BauBuilding.FALLID='" & SqlText(fallID) & "'"
            strWhere &= " AND BauBuilding.ZNR='" & SqlText(fallZNR) & "'"
            strWhere &= " AND BauBuilding.GEBID='" & SqlText(gebäudeID) & "'"

            objs = New Gebäude.Items
            objs.Read(strWhere, String.Empty, params, connectString)
            ' Only exactly one match counts as existing. With zero or several matches a fresh Item
            ' is used, and Save later decides by key whether to insert or update.
            If Not objs Is Nothing AndAlso objs.List.Count = 1 Then
                obj = objs.List(0)
                recordWasAddedBefore = True
                ' The Add path stops here for buildings already linked, so nothing is re-read or
                ' re-saved.
                If Not updateRecords Then Return String.Empty
            End If


            ''*** Lies die IstZustand-Daten als Grundlage für die Berechnungen aus!

            strWhere = "Gebaeude.ID='" & SqlText(gebäudeID) & "'"

            gebäudeObjs = New Karteien.Gebäude.Items
            gebäudeObjs.Read(strWhere, "", connectString)

            ' If the register building is missing or ambiguous, nothing is saved and an empty
            ' string is returned as if it had succeeded.
            If Not gebäudeObjs Is Nothing AndAlso gebäudeObjs.List.Count = 1 Then
                Dim gebäudeItem As Karteien.Gebäude.Item = gebäudeObjs.List(0)

                obj.FallID = fallID
                obj.FallZNR = fallZNR
                obj.GebäudeID = gebäudeID
                obj.GebäudeEGID = gebäudeItem.EidgGebIdentifikator

                ' Descriptive work types map to codes. For "6001" or "3 - Neubau mit Abbruch" the
                ' building itself decides: an EGID of "" or "0" gives "6001", otherwise a status
                ' of 1001, 1002 or 1003 gives "6001", and anything else gives "6007". Values not
                ' listed pass through unchanged, so "6002" stays "6002".
                strEag = ""
                If artDerArbeitProjekt = "5 - Umbau, Erweiterung usw." Then
                    strEag = "6002"
                ElseIf artDerArbeitProjekt = "7 - Abbruch oder Abgang" Then
                    strEag = "6007"
                ElseIf artDerArbeitProjekt = "4 - Neubau ohne Abbruch" Then
                    strEag = "6001"
                ElseIf artDerArbeitProjekt = "6001" Or artDerArbeitProjekt = "3 - Neubau mit Abbruch" Then
                    If gebäudeItem.EidgGebIdentifikator.Length = 0 Or gebäudeItem.EidgGebIdentifikator = "0" Then
                        strEag = "6001"
                    ElseIf gebäudeItem.Status = "1001" Or gebäudeItem.Status = "1002" Or gebäudeItem.Status = "1003" Then
                        strEag = "6001"
                    Else
                        strEag = "6007"
                    End If
                Else
                    strEag = artDerArbeitProjekt
                End If

                ' Save writes ArtDerArbeiten only when it inserts a row. For a building already in
                ' the case only EGID is updated, and ChangeArtDerArbeit is the path that changes
                ' this field later.
                obj.ArtDerArbeitGebäude = strEag

                strTmp = obj.Save(benutzerLogin, connectString)
                If strTmp.Length <> 0 Then Return strTmp

                ' Runs only when no case row existed before. The BauUnbinded entry for the
                ' building is deleted first, then entrances and dwellings are copied. When Update3
                ' links a new building, updateRecords is True here, so the status filters in both
                ' helpers are skipped.
                If Not recordWasAddedBefore Then
                    strTmp = DeletedUnbindedFromProject(gebäudeID, connectString)
                    If strTmp.Length <> 0 Then Return strTmp

                    strTmp = AddGebäudeEingänge(fallID, fallZNR, gebäudeID, updateRecords, benutzerLogin, connectString)
                    If strTmp.Length <> 0 Then Return strTmp

                    strTmp = AddGebäudeWohnungen(fallID, fallZNR, gebäudeID, updateRecords, benutzerLogin, connectString)
                    If strTmp.Length <> 0 Then Return strTmp
                End If

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Copies each register entrance of the building into the case unless Eingang.IsExisting
        ''' already finds it. Entrances that already exist are never overwritten, even with
        ''' updateRecords.
        ''' </summary>
        Private Shared Function AddGebäudeEingänge(fallID As String, fallZNR As String, gebäudeID As String, updateRecords As Boolean, benutzerLogin As String, connectString As String) As String
            'Das Ergebnis ist leer, wenn es keine Eingänge gibt! (keine Fehlermeldung !!!!)

            Dim strWhere As String = "GebEingang.GEBID='" & SqlText(gebäudeID) & "'"
            ' Without updateRecords, entrances with status 2007 or 2009 are not copied.
            If Not updateRecords Then strWhere &= " And GebEingang.DSTAT Not IN ('2007','2009')"

            Dim objs As New Karteien.GebEingang.Items
            objs.Read_TOCHECK(strWhere, String.Empty, connectString, False, False)
            ' A missing result counts as "no entrances" and returns success.
            If objs Is Nothing Then Return ""

            For Each obj As Karteien.GebEingang.Item In objs.List
                Dim eingangsID As String = obj.EingangsID
                If Not Eingang.IsExisting(fallID, fallZNR, eingangsID, connectString) Then
                    Dim newObj As New Eingang.Item
                    newObj.FallID = fallID
                    newObj.FallZNR = fallZNR
                    newObj.GebäudeID = gebäudeID
                    newObj.GebäudeEGID = obj.EGID
                    newObj.ID = obj.EingangsID
                    newObj.EDID = obj.EDID
                    newObj.EingangsNr = obj.EingangsNr
                    Dim msg As String = newObj.Save(benutzerLogin, connectString)
                    If msg.Length <> 0 Then Return msg
                End If
            Next

            Return ""

        End Function
        ''' <summary>
        ''' Copies the building's register dwellings into the case as Wohnung.Item rows, and for
        ''' each newly saved dwelling also makes sure its entrance exists in the case.
        ''' </summary>
        Public Shared Function AddGebäudeWohnungen(fallID As String, fallZNR As String, gebäudeID As String, updateRecords As Boolean, benutzerLogin As String, connectString As String) As String
            'Das Ergebnis ist leer, wenn es keine Wohnungen gibt! (keine Fehlermeldung !!!!)

            Dim strWhere As String = "Wohnung.GEBID='" & SqlText(gebäudeID) & "'"
            ' Without updateRecords, dwellings with status 3007, 3008 or 3009 are skipped.
            If Not updateRecords Then strWhere &= " And Wohnung.WSTAT Not IN ('3007', '3008', '3009')"

            Dim objs As New Karteien.Wohnung.Items
            objs.Read(strWhere, String.Empty, connectString, False)
            If objs Is Nothing Then Return ""

            Dim newObj As Wohnung.Item
            Dim wohnungsId As String
            For Each wohnungKartei As Karteien.Wohnung.Item In objs.List
                wohnungsId = wohnungKartei.WohnungsID
                newObj = New Wohnung.Item
                Dim recordWasAddedBefore As Boolean = False
                strWhere = "BauDwelling.FALLID='" & SqlText(fallID) & "'"
                strWhere &= " And BauDwelling.ZNR='" & SqlText(fallZNR) & "'"
                strWhere &= " And BauDwelling.WHGID='" & SqlText(wohnungsId) & "'"
                Dim vwsn As New Wohnung.Items
                vwsn.Read(strWhere, String.Empty, connectString)
                ' A dwelling counts as already in the case only when exactly one BauDwelling row
                ' matches the case and dwelling ID.
                If vwsn.List.Count = 1 Then
                    newObj = vwsn.List(0)
                    recordWasAddedBefore = True
                    ' In the Add path an existing dwelling is skipped before any field is set.
                    If Not updateRecords Then Continue For

                End If

                newObj.FallID = fallID
                newObj.FallZNR = fallZNR
                newObj.GebäudeID = gebäudeID
                newObj.GebäudeEGID = wohnungKartei.GebäudeEGID
                newObj.EingangID = wohnungKartei.EingangID
                newObj.EingangEDID = wohnungKartei.EingangEDID
                newObj.WohnungID = wohnungsId
                newObj.WohnungNrGecko = wohnungKartei.WohnungsNrGecko
                newObj.WohnungEWID = wohnungKartei.EWID

                ' Dwellings already in the case are not saved again, and their entrance is not
                ' checked.
                If recordWasAddedBefore Then Continue For

                Dim msg As String = newObj.Save(benutzerLogin, connectString)
                If msg.Length <> 0 Then Return msg

                ' The dwelling's entrance is added when missing. This covers entrances that
                ' AddGebäudeEingänge left out because of their status, since the entrance data
                ' comes from the dwelling record.
                If Not Eingang.IsExisting(fallID, fallZNR, wohnungKartei.EingangID, connectString) Then
                    Dim newEingang As New Eingang.Item
                    newEingang.FallID = fallID
                    newEingang.FallZNR = fallZNR
                    newEingang.GebäudeID = gebäudeID
                    newEingang.GebäudeEGID = wohnungKartei.GebäudeEGID
                    newEingang.ID = wohnungKartei.EingangID
                    newEingang.EDID = wohnungKartei.EingangEDID
                    newEingang.EingangsNr = wohnungKartei.EingangEINGNR

                    msg = newEingang.Save(benutzerLogin, connectString)
                    If msg.Length <> 0 Then Return msg
                End If

            Next

            Return ""

        End Function
        ''' <summary>
        ''' Removes the building's dwelling, entrance and building rows from the case, in that table
        ''' order. It reads the key values first, then deletes one key at a time.
        ''' </summary>
        Public Shared Function Delete(fallID As String, fallZNR As String, gebäudeID As String, connectString As String) As String

            Dim strStrukturierungsDaten As String = "BauDwelling"
            Dim strGebäudeEingang As String = "BauBuildEnt"

            Dim strTables() As String = {strStrukturierungsDaten, strGebäudeEingang, cConstructionProjectBuilding}
            ' Parallel to strTables: the key column read and deleted for each table.
            Dim strFields() As String = {"WHGID", "EINGID", "GEBID"}
            Dim msg As String = ""

            Dim t As Integer
            Dim sql As String
            Dim dt As DataTable
            Dim row As DataRow
            Dim s1 As String
            Dim a As DataLayer.DbOperationResult
            For t = 0 To strTables.Length - 1
                sql = "SELECT " & strFields(t)
                sql &= " FROM " & strTables(t)
                sql &= " WHERE FALLID='" & SqlText(fallID) & "'"
                sql &= " And ZNR='" & SqlText(fallZNR) & "'"
                sql &= " And GEBID='" & SqlText(gebäudeID) & "'"

                ' A missing result table is treated as nothing to delete for that table.
                dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
                If Not dt Is Nothing Then
                    For Each row In dt.Rows
                        s1 = Format.ToString(row(strFields(t)))
                        ' Rows with an empty key are skipped rather than deleted by an empty
                        ' value.
                        If s1.Length <> 0 Then
                            sql = "DELETE FROM " & strTables(t)
                            sql &= " WHERE FALLID='" & SqlText(fallID) & "'"
                            sql &= " And ZNR='" & SqlText(fallZNR) & "'"
                            sql &= " And " & strFields(t) & "='" & SqlText(s1) & "'"
                            ' For BauBuilding the key column is GEBID itself, so the extra GEBID
                            ' condition is added only for the dwelling and entrance tables.
                            If strTables(t) <> cConstructionProjectBuilding Then
                                sql &= " And GEBID='" & SqlText(gebäudeID) & "'"
                            End If

                            a = DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                            ' The first failed delete ends the method, and rows already deleted
                            ' stay gone.
                            If a.ErrorMessage.Length <> 0 Then
                                msg = a.ErrorMessage
                                Return msg
                            End If
                        End If


                    Next

                End If
            Next

            Return msg

        End Function

        ''' <summary>
        ''' Updates the BauUnbinded row identified by case and EGID, setting its EPROID and GEBID to
        ''' the given values.
        ''' </summary>
        Public Shared Function UnbindFromProject(fallID As String, fallZNR As String, eproid As String, gebäudeID As String, egid As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
            Dim newFields() As String = {"EPROID", "GEBID"}
            Dim newValues() As String = {eproid, gebäudeID}
            Dim keyFields() As String = {"FALLID", "ZNR", "EGID"}
            Dim keyValues() As String = {fallID, fallZNR, egid}

            Dim eppx As DataLayer.DbOperationResult = DataLayer.UpdateRow("BauUnbinded", keyFields, keyValues, newFields, newValues, benutzerLogin, connectString, pt, False, False)
            Return eppx.ErrorMessage
        End Function
        ''' <summary>
        ''' Deletes BauUnbinded rows by GEBID alone, so the building's entries for any case are
        ''' removed. DoUpdate calls it when a building is first linked.
        ''' </summary>
        Private Shared Function DeletedUnbindedFromProject(gebäudeID As String, connectString As String) As String
            Dim keyFields() As String = {"GEBID"}
            Dim keyValues() As String = {gebäudeID}


            Dim eppx As DataLayer.DbOperationResult = DataLayer.DeleteRow("BauUnbinded", keyFields, keyValues, connectString, pt)
            Return eppx.ErrorMessage

        End Function

        ''' <summary>
        ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example a'b
        ''' becomes a''b. Every literal built in this class passes through it.
        ''' </summary>
        Private Shared Function SqlText(value As String) As String
            Return Replace(value, "'", "''")
        End Function

        ''' <summary>
        ''' One building of a construction case. The settable properties feed Save, while the
        ''' read-only ones and the nested register objects are filled only by the DataRow
        ''' constructor.
        ''' </summary>
        Public Class Item
            Private _fallID As String
            Private _fallZNR As String
            Private _fallBezeichnung As String
            Private _eproid As String
            Private _letztePublikation As String
            Private _istNeubau As Boolean
            Private _artDerArbeitProjekt As String
            Private _bauStatus As String

            Private _gebäudeID As String
            Private _gebäudeEGID As String
            Private _artDerArbeitenGebäude As String

            ''' <summary>
            ''' Register building rebuilt from the row in CollectData. It stays Nothing after the
            ''' parameterless constructor.
            ''' </summary>
            Private _item As Karteien.Gebäude.Item
            ''' <summary>
            ''' Starts as an empty entrance and is replaced in CollectData by the first entrance
            ''' ordered by EDID, if there is one.
            ''' </summary>
            Private _eingang As Karteien.GebEingang.Item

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
            Public ReadOnly Property FallBezeichnung As String
                Get
                    Return _fallBezeichnung
                End Get
            End Property
            Public ReadOnly Property EPROID As String
                Get
                    Return _eproid
                End Get
            End Property
            Public ReadOnly Property ArtDerArbeitProjekt As String
                Get
                    Return _artDerArbeitProjekt
                End Get
            End Property
            Public ReadOnly Property Baustatus As String
                Get
                    Return _bauStatus
                End Get
            End Property


            Public Property GebäudeID As String
                Get
                    Return _gebäudeID
                End Get
                Set(value As String)
                    _gebäudeID = value
                End Set
            End Property
            Public Property GebäudeEGID As String
                Get
                    Return _gebäudeEGID
                End Get
                Set(value As String)
                    _gebäudeEGID = value
                End Set
            End Property
            Public Property ArtDerArbeitGebäude As String
                Get
                    Return _artDerArbeitenGebäude
                End Get
                Set(value As String)
                    _artDerArbeitenGebäude = value
                End Set
            End Property

            Public ReadOnly Property LetztePublikation() As String
                Get
                    Return _letztePublikation
                End Get
            End Property
            Public ReadOnly Property Neubau() As Boolean
                Get
                    Return _istNeubau
                End Get
            End Property
            Public ReadOnly Property Gebäude() As Karteien.Gebäude.Item
                Get
                    Return _item
                End Get
            End Property
            Public ReadOnly Property Haupteingang() As Karteien.GebEingang.Item
                Get
                    Return _eingang
                End Get

            End Property

            Public Sub New()
                _fallID = ""
                _fallZNR = ""
                _fallBezeichnung = ""
                _eproid = ""
                _letztePublikation = ""
                _istNeubau = False
                _artDerArbeitProjekt = ""
                _bauStatus = ""

                _gebäudeID = ""
                _gebäudeEGID = ""
                _artDerArbeitenGebäude = ""
                _eingang = New Karteien.GebEingang.Item
            End Sub
            ''' <summary>
            ''' Calls Me.New first so every field has its default before CollectData reads the row,
            ''' which must contain every column CollectData names.
            ''' </summary>
            Public Sub New(dr As DataRow, ByVal params As Mandant.CurrentParameter, connectString As String)
                Me.New
                CollectData(dr, params, connectString)
            End Sub

            Private Sub CollectData(dr As DataRow, ByVal params As Mandant.CurrentParameter, connectString As String)
                _fallID = Format.ToString(dr("FALLID"))
                _fallZNR = Format.ToString(dr("ZNR"))
                _fallBezeichnung = Format.ToString(dr("PROJBEZ"))

                _eproid = Format.ToString(dr("EPROID"))
                _artDerArbeitProjekt = Format.ToString(dr("ARBEIT"))
                _bauStatus = Format.ToString(dr("KONTROLLE"))
                _artDerArbeitenGebäude = Format.ToString(dr("ArtDerArbeiten"))
                _letztePublikation = Format.ToString(dr("GDATEXP"))

                ' Only the exact text "1" marks a new build, and any other value leaves it False.
                If Format.ToString(dr("NEU")) = "1" Then
                    _istNeubau = True
                End If

                _gebäudeID = Format.ToString(dr("ID"))
                _gebäudeEGID = Format.ToString(dr("EGID"))

                _item = New Karteien.Gebäude.Item
                _item.GebäudeID = _gebäudeID
                ' The version number is stored in lower case.
                _item.GebVersNr = Format.ToString(dr("GEBNR")).ToLower
                _item.Status = Format.ToString(dr("GSTAT"))
                _item.EidgGebIdentifikator = _gebäudeEGID
                _item.ExternalBuildingID = Format.ToString(dr("GBAGID"))

                Dim s1 As String = Format.ToString(dr("PARZNR"))
                _item.ParzelleID = s1
                _item.ParzelleKatasterNr = ""
                _item.ParzelleGrundbuchNr = ""

                Dim myP As New Karteien.Parzelle.ConfigID
                ' The parcel ID is split into cadastral and land-register numbers. When the split
                ' reports an error, both stay empty strings.
                Dim fileparts As Karteien.Parzelle.ConfigID.Parts = myP.Split(s1, params)
                If Not fileparts.HasError Then
                    _item.ParzelleKatasterNr = fileparts.ParzelleNr.ToString
                    _item.ParzelleGrundbuchNr = fileparts.ParzelleKreisNr.ToString
                End If


                _item.Bezeichnung = Format.ToString(dr("GBEZ"))
                _item.Kategorie = Format.ToString(dr("GKAT"))
                _item.Klasse = Format.ToString(dr("GKLASSE"))
                _item.JahrBau = Format.ToString(dr("GBAUJ"))
                _item.Baumonat = Format.ToString(dr("GBAUM"))
                _item.JahrRenovation = Format.ToString(dr("GRENJ"))
                _item.JahrAbbruch = Format.ToString(dr("GABBJ"))
                _item.HeizungsartVersion2 = Format.ToString(dr("GHEIZ"))
                _item.HeizungEnergieträgerVersion2 = Format.ToString(dr("GENHZ"))
                _item.WarmwasserEnergieträgerVersion21 = Format.ToString(dr("GENWW"))

                Dim s As String = Format.ToString(dr("GWWV"))
                ' Only "1" sets Warmwasser, so every other value leaves the item's default.
                If s = "1" Then
                    _item.Warmwasser = True
                End If
                _item.Geschosse = ToInteger(dr("GASTW"))
                _item.Fläche = ToSingle(dr("GAREA"))
                _item.SeparateWohnräume = ToInteger(dr("GAZZI"))


                _item.EidgParzelleID = Format.ToString(dr("GEGRID"))
                _item.GemeindeNr = Format.ToString(dr("GDENR"))

                _item.AnzahlGebäudeeingänge = ToInteger(dr("GANZDOM"))

                _item.KoordinateX = Format.ToString(dr("GKODX"))
                _item.KoordinateY = Format.ToString(dr("GKODY"))
                _item.KoordinateE = ToDouble(dr("GKODE"))
                _item.KoordinateN = ToDouble(dr("GKODN"))

                Dim eingänge As New Karteien.GebEingang.Items
                Dim strW As String = "GebEingang.GEBID='" & SqlText(_gebäudeID) & "'"
                Dim orderFields As String = "GebEingang.EDID"
                ' Entrances are ordered by EDID so that the main entrance chosen below is the one
                ' with the lowest EDID.
                eingänge.Read_TOCHECK(strW, orderFields, connectString, False, False)

                If Not eingänge Is Nothing Then
                    If eingänge.List.Count <> 0 Then
                        _eingang = eingänge.List(0)
                    End If
                End If

            End Sub

            ''' <summary>
            ''' Inserts or updates this building's case row and returns an error text or an empty
            ''' string. FALLID, ZNR and GEBID are required.
            ''' </summary>
            Public Function Save(benutzerID As String, connectString As String) As String

                If _fallID.Length = 0 Then Return "FALLID nicht definiert"
                If _fallZNR.Length = 0 Then Return "FALLZNR nicht definiert"
                If _gebäudeID.Length = 0 Then Return "GEBID nicht definiert"
                ' An empty EGID is stored as "0", and the field keeps that value afterwards.
                If _gebäudeEGID.Length = 0 Then _gebäudeEGID = "0"


                Dim fields() As String = {"EGID"}
                Dim values() As String = {_gebäudeEGID}
                Dim keyFields() As String = {"FALLID", "ZNR", "GEBID"}
                Dim keyValues() As String = {Me._fallID, Me._fallZNR, Me._gebäudeID}
                Dim exist As Boolean = False
                ' An existing row gets only EGID updated. Otherwise the arrays grow to seven slots
                ' for a full insert.
                If DataLayer.RowIsAdded(cConstructionProjectBuilding, keyFields, keyValues, connectString, pt, False) Then
                    exist = True
                Else
                    ReDim fields(6)
                    ReDim values(6)
                End If

                fields(0) = "EGID"
                If Not exist Then
                    fields(1) = "JAHR"
                    fields(2) = "VERBUCHT"
                    fields(3) = "FALLID"
                    fields(4) = "ZNR"
                    fields(5) = "GEBID"
                    fields(6) = "ArtDerArbeiten"
                End If

                values(0) = _gebäudeEGID
                If Not exist Then
                    ' New rows start with JAHR "0000" and VERBUCHT "N", and the key fields and
                    ' work code are written alongside.
                    values(1) = "0000"
                    values(2) = "N"
                    values(3) = _fallID
                    values(4) = _fallZNR
                    values(5) = _gebäudeID
                    values(6) = _artDerArbeitenGebäude
                End If
                Dim aVeri As DataLayer.DbOperationResult
                If exist Then
                    aVeri = DataLayer.UpdateRow(cConstructionProjectBuilding, keyFields, keyValues, fields, values, benutzerID, connectString, pt, False, False)
                Else
                    aVeri = DataLayer.AddRow(cConstructionProjectBuilding, fields, values, benutzerID, connectString, pt, False)
                End If

                Return aVeri.ErrorMessage

            End Function
        End Class
        Partial Public Class Items
            ''' <summary>
            ''' Collection filled by this class's Read method, which DoUpdate calls with a
            ''' BauBuilding filter.
            ''' </summary>
            Private _items As ItemsCollection
            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal value As ItemsCollection)
                    _items = value
                End Set
            End Property

            ''' <summary>
            ''' The list starts empty rather than Nothing, so callers can check List.Count directly.
            ''' </summary>
            Public Sub New()
                _items = New ItemsCollection
            End Sub
        End Class

    End Class


End Class
End Namespace
