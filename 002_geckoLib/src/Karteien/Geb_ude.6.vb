' Reads tab-separated building, entrance and dwelling export files into DataTables and writes one
' building at a time, with its entrances and dwellings, into the gecko database. GetFile opens
' each file and passes its reader to one of three private readers, each of which fills a table
' shaped by the matching Statistik8 CreateTableBfs layout. SaveData takes one building row plus
' entrance and dwelling tables of that shape. It resolves the parcel ID, finds or creates the
' building master record, saves the building, then its entrances (creating a missing parcel from
' the first one), then its dwellings. Rejected buildings are logged as tab-separated protocol
' lines and added to a shared EGID list, with an empty string returned. A failed database save
' instead returns its message and ends the method at that point.
Imports System.Data.SqlClient
Imports gecko.runtime
Imports gecko.[lib].Bau.Statistik8
Imports System.IO

Namespace Karteien
Partial Public Class Gebäude

    Partial Public Class Import
        ''' <summary>
        ''' Optional mandant settings. When Nothing, or when BakoParzelleIdExtend is off, the parcel
        ''' ID is simply the GPARZ value of the building row.
        ''' </summary>
        Private _params As Mandant.CurrentParameter
        ''' <summary>
        ''' Optional preloaded postcode table, handed on to AddParzelle_TOCHECK. When it is Nothing,
        ''' the town name is looked up through the connection string instead.
        ''' </summary>
        Private _queryTablePLZ As DataTable
        ''' <summary>
        ''' SaveData calls Add on this list directly, so it must hold a list before any rejection
        ''' occurs. An EGID can also land here for a building that is still saved: the
        ''' pending-building-project case logs it without returning.
        ''' </summary>
        Dim _gebäudeListeWithError As ArrayList    'contains all gebäude which are not saved cause of an error

        ''' <summary>
        ''' Result of GetFile. ErrorMessage is empty on success, and each table stays Nothing when
        ''' its file was not given.
        ''' </summary>
        Public Structure ImportResult
            Public ErrorMessage As String
            Public DataTableBuilding As DataTable
            Public DataTableEntrance As DataTable
            Public DataTableDwelling As DataTable
        End Structure

        ''' <summary>
        ''' All three files are read as UTF-8. The entrance and dwelling files are only opened when
        ''' their path is non-empty, and the building file stays open while they are read.
        ''' Exceptions from opening or parsing are not caught here.
        ''' </summary>
        Public Function GetFile(ByVal filePathAndNameGebäude As String, ByVal filePathAndNameEingänge As String, ByVal filePathAndNameWohnungen As String) As ImportResult
            Dim lresult As New ImportResult
            lresult.ErrorMessage = ""
            lresult.DataTableBuilding = Nothing
            lresult.DataTableEntrance = Nothing
            lresult.DataTableDwelling = Nothing

            Dim encode As System.Text.Encoding
            encode = System.Text.Encoding.UTF8

            Using sr As StreamReader = New StreamReader(File.OpenRead(filePathAndNameGebäude), encode)
                sr.BaseStream.Seek(0, SeekOrigin.Begin)   'Geht zurück an den Anfang
                lresult.DataTableBuilding = GetGebäudedaten(sr)

                ' The Integer Length is used as a Boolean, so any non-zero length counts as a path
                ' given.
                If filePathAndNameEingänge.Length Then    'with entrance data
                    Using srEingänge As StreamReader = New StreamReader(File.OpenRead(filePathAndNameEingänge), encode)
                        srEingänge.BaseStream.Seek(0, SeekOrigin.Begin)   'Geht zurück an den Anfang
                        lresult.DataTableEntrance = GetGebäudeeingänge(srEingänge)
                    End Using
                End If

                If filePathAndNameWohnungen.Length Then    'with dwelling data
                    Using srWohnungen As StreamReader = New StreamReader(File.OpenRead(filePathAndNameWohnungen), encode)
                        srWohnungen.BaseStream.Seek(0, SeekOrigin.Begin)   'Geht zurück an den Anfang
                        lresult.DataTableDwelling = GetWohnungsdaten(srWohnungen)
                    End Using
                End If
            End Using

            ' Buildings and entrances are both required but dwellings are optional. A missing
            ' entrance table gives the first message, and a table that is present but has zero
            ' rows gives the second.
            If lresult.DataTableBuilding Is Nothing Or lresult.DataTableEntrance Is Nothing Then
                lresult.ErrorMessage = "Mind. eine Quelldatei konnte nicht korrekt gelesen werden."
            ElseIf lresult.DataTableBuilding.Rows.Count = 0 Or lresult.DataTableEntrance.Rows.Count = 0 Then
                lresult.ErrorMessage = "Mind. eine Tabelle enthält keine Zeilen."
            End If

            Return lresult

        End Function

        ''' <summary>
        ''' Every line becomes a row, including any first line, because no header is skipped. Fields
        ''' are split on tab characters, trimmed, and stored by position into the columns of the BFS
        ''' building table layout.
        ''' </summary>
        Private Function GetGebäudedaten(sr As StreamReader) As DataTable
            Dim dataset As New DataSet
            Dim tableMeta As DataTable = Bau.Statistik8.Gebäude.CreateTableBfs()
            dataset.Tables.Add(tableMeta)

            ' Peek returns -1 at end of stream, so the loop reads until the file is exhausted. An
            ' empty line still yields one empty field, which goes into column 0.
            Do While sr.Peek > -1
                Dim tmp As String = sr.ReadLine
                Dim aZeile() As String = tmp.Split(Chr(9))

                Dim newRow As DataRow = dataset.Tables(0).NewRow
                ' Field i goes to column i, so the column order in the file must match the table
                ' layout. A line with fewer fields leaves the remaining columns at their default,
                ' and a line with more fields than columns makes DataRow.Item throw.
                For i As Integer = 0 To aZeile.Length - 1
                    newRow.Item(i) = aZeile(i).Trim
                Next

                dataset.Tables(0).Rows.Add(newRow)
            Loop

            sr.Close()

            GetGebäudedaten = dataset.Tables(0)
            dataset.Dispose()

        End Function

        ''' <summary>
        ''' Reads entrance lines with the same positional tab-splitting into the Eingang layout.
        ''' SaveData later selects these rows by EGID and sorts them by EDID.
        ''' </summary>
        Private Function GetGebäudeeingänge(sr As StreamReader) As DataTable
            Dim dataset As New DataSet
            Dim table As DataTable = Bau.Statistik8.Eingang.CreateTableBfs()
            dataset.Tables.Add(table)

            Do While sr.Peek > -1
                Dim tmp As String = sr.ReadLine
                Dim aZeile() As String = tmp.Split(Chr(9))

                Dim newRow As DataRow = dataset.Tables(0).NewRow
                For i As Integer = 0 To aZeile.Length - 1
                    newRow.Item(i) = aZeile(i).Trim
                Next
                dataset.Tables(0).Rows.Add(newRow)
            Loop

            sr.Close()

            GetGebäudeeingänge = dataset.Tables(0)
            dataset.Dispose()
        End Function

        ''' <summary>
        ''' Reads dwelling lines positionally into the Wohnung layout. SaveData selects these rows
        ''' by EGID and sorts them by EWID, reading WEDID to link each dwelling to its entrance.
        ''' </summary>
        Private Function GetWohnungsdaten(sr As StreamReader) As DataTable
            Dim dataset As New DataSet
            Dim table As DataTable = Bau.Statistik8.Wohnung.CreateTableBfs()
            dataset.Tables.Add(table)

            Do While sr.Peek > -1
                Dim tmp As String = sr.ReadLine
                Dim aZeile() As String = tmp.Split(Chr(9))

                Dim newRow As DataRow = dataset.Tables(0).NewRow
                For i As Integer = 0 To aZeile.Length - 1
                    newRow.Item(i) = aZeile(i).Trim
                Next
                dataset.Tables(0).Rows.Add(newRow)
            Loop

            sr.Close()

            GetWohnungsdaten = dataset.Tables(0)
            dataset.Dispose()
        End Function

        ''' <summary>
        ''' saves the building and all its entrances by EGID
        ''' </summary>
        ''' <param name="srcGebäude"></param>
        ''' <param name="sourceEingänge"></param>
        ''' <returns></returns>
        Public Function SaveData(srcGebäude As DataRow _
                            , sourceEingänge As DataTable _
                            , sourceWohnungen As DataTable _
                            , swProtokoll As StreamWriter _
                            , checkPendingGwrProject As Boolean _
                            , changeParzelleMutiert As Boolean) As String

            ' Returns an empty string both on success and when the building is rejected and
            ' logged. A non-empty result is a save or parcel-change error message, and by then
            ' earlier entrances or dwellings of this building may already be stored.
            Dim tab As String = vbTab
            Dim egid As String = Format.ToString(srcGebäude("EGID"))
            Dim grundbuchNr As String = Format.ToString(srcGebäude("GPARZ"))
            Dim eidgParzelleID As String = Format.ToString(srcGebäude("GEGRID"))
            Dim gebäudeID As String = ""
            Dim gebäudeNr As String = Format.ToString(srcGebäude("GGBKR"))
            Dim gebNr As String = Format.ToString(srcGebäude("GEBNR"))
            ' Keeps the raw GEBNR for protocol lines. gebNr itself is normalised below and later
            ' replaced by the stored version number.
            Dim gebH0 As String = gebNr
            Dim boGebVersNr As Boolean = True
            Dim cParzellenID As String
            Dim msg As String
            Dim stamm As Gebäude.Item

            '----<define parzelleID>

            'change values
            If gebäudeNr = "0" Then
                ' A GGBKR of "0" means no land-register district, so an empty value is passed to
                ' the parcel-ID builder and to a newly created parcel.
                gebäudeNr = String.Empty
            End If

            'plausi checks
            If gebNr = "0" Or gebNr.ToLower = "n.n" Or gebNr.ToLower = "k.a" Then
                ' The placeholders "0", "n.n" and "k.a" (any case) count as no building version
                ' number. The GEBNR lookup for unknown EGIDs is then skipped, and a new number is
                ' allocated.
                gebNr = ""
            End If
            If gebNr.Length = 0 Then
                boGebVersNr = False 'gebVersNr wird erst beim Save ermittelt (NextGebäudeVersNr()!!)
            End If

            cParzellenID = grundbuchNr

            If _params IsNot Nothing AndAlso _params.BakoParzelleIdExtend Then    'bei Mandanten mit Parzellenerweiterung Gemeindekreis
                Dim cID As New Parzelle.ConfigID
                Dim id As Parzelle.ConfigID.Parts
                ' Concat builds the extended parcel ID from GPARZ and GGBKR using the mandant
                ' settings. Any error it reports rejects the building before any database access.
                id = cID.Concat(grundbuchNr, gebäudeNr, _params)
                If id.HasError Then
                    _gebäudeListeWithError.Add(egid)
                    msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab & id.ErrMessage.ToString & " Gebäude nicht gespeichert."
                    If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                    Return String.Empty
                End If
                cParzellenID = id.ParzelleID
            End If

            Dim parzelleIsCreated As Boolean = False
            Dim boParzelleExistsInGecko As Boolean = False
            ' Existence is checked before validation, so parzelleIsCreated can be True for an ID
            ' that is rejected just below. It only takes effect once the first entrance has been
            ' saved.
            If cParzellenID.Length Then
                boParzelleExistsInGecko = Parzelle.IsExisting(cParzellenID, _connectString)
                If Not boParzelleExistsInGecko Then parzelleIsCreated = True
            End If

            ' Both an empty parcel ID and a non-numeric GPARZ reject the building. For example,
            ' GPARZ "12a" is rejected even when the extended ID could be built.
            If cParzellenID.Length = 0 Or Not Validation.IsLong(grundbuchNr) Then
                _gebäudeListeWithError.Add(egid)
                msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                msg &= "Parzelle nicht definiert oder Kataster-Nr. nicht nummerisch. Gebäude kann nicht gespeichert werden."
                If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                Return String.Empty
            End If
            ''----</define parzelleID>

            '----<get stammsatz gebäude>
            stamm = Nothing
            ' Single quotes are doubled so the EGID stays a single SQL string literal.
            Dim where As String = "Gebaeude.EGID='" & egid.Replace("'", "''") & "'"
            Dim stammList As New Gebäude.Items
            stammList.Read(where, "", _connectString)
            ' An EGID match wins over everything else: one match updates that record, several
            ' matches reject the building, and no match falls back to the GEBNR lookup or a new
            ' record.
            Select Case stammList.List.Count
                Case 1    'gebäude found at gecko
                    stamm = stammList.List(0)
                    gebäudeID = stamm.GebäudeID
                    gebNr = stamm.GebVersNr
                    boGebVersNr = True
                    ' The parcel from the file differs from the stored one. Without
                    ' changeParzelleMutiert the building is rejected, and with it the stored
                    ' building is moved to the new parcel before saving.
                    If stamm.ParzelleID <> cParzellenID Then
                        If changeParzelleMutiert Then
                            'parzelle mutiert
                            'check the existence of the parzelle is not required -> in function SetNewParzelle is checked!
                            Dim errMsg As String = Gebäude.SetNewParzelle(gebäudeID, stamm.ParzelleID, cParzellenID, _connectString)
                            ' A failure from SetNewParzelle is returned as an error, not logged.
                            ' This ends the import of this building before any field is written.
                            If errMsg.Length Then
                                Return errMsg
                            Else
                                msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                                msg &= "Gebäude war in gecko DB mit Parzellen-Nr. " & stamm.ParzelleID & " hinterlegt. Parzelle geändert."
                                If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                            End If
                        Else
                            _gebäudeListeWithError.Add(egid)
                            msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                            msg &= "Gebäude ist in gecko DB mit Parzellen-Nr. " & stamm.ParzelleID & " hinterlegt. Gebäude kann nicht gespeichert werden."
                            If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                            Return String.Empty
                        End If
                    End If
                    ' Only checked when requested. The EGID is recorded and logged, but execution
                    ' continues, so the building is still updated.
                    If gebäudeID.Length AndAlso checkPendingGwrProject AndAlso Bau.Statistik8.Gebäude.IsCurrentlyInBauProject(gebäudeID, _connectString) Then
                        _gebäudeListeWithError.Add(egid)
                        msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                        msg &= "Baugesuch/e für dieses Gebäude hängig. Bitte Gebäude via Bauprojekt neu zuweisen."
                        If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                    End If
                ' Several stored buildings carry this EGID, so none of them is touched.
                Case Is > 1   'multiple entries of egid
                    _gebäudeListeWithError.Add(egid)
                    msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                    msg &= "EGID ist in der gecko Datenbank mehrfach vorhanden. Gebäude kann nicht gespeichert werden."
                    If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                    Return String.Empty
                Case Else 'not found
                    stamm = Nothing
                    ' Only a usable version number is searched. The match is accepted only when
                    ' exactly one stored building has that GEBNR, and it is then updated and given
                    ' the EGID from the file.
                    If boGebVersNr Then
                        where = "Gebaeude.GEBNR='" & gebNr.Replace("'", "''") & "'"
                        stammList = New Gebäude.Items
                        stammList.Read(where, "", _connectString)
                        If stammList.List.Count = 1 Then
                            stamm = stammList.List(0)
                        End If
                    End If
                    If gebNr.Length = 0 Then
                        ' Reached only when the placeholders above cleared gebNr. A fresh number
                        ' is allocated from the database, and the record will be new because the
                        ' GEBNR search was skipped.
                        Dim newVersNr As Integer = Gebäude.NextGebäudeVersNr(_connectString)
                        gebNr = newVersNr.ToString
                    End If
                    ' With no match, a new record gets a fresh GUID and the chosen version number.
                    ' With a match, its stored ID and version number are reused.
                    If stamm Is Nothing Then
                        stamm = New Gebäude.Item
                        gebäudeID = FormatValue.NewGUID
                        stamm.GebäudeID = gebäudeID
                        stamm.GebVersNr = gebNr
                    Else
                        stamm = stammList.List(0)
                        gebäudeID = stamm.GebäudeID
                        gebNr = stamm.GebVersNr
                    End If
            End Select

            ' Last guard before writing. A missing record is logged and skipped like the other
            ' rejections.
            If stamm Is Nothing Then
                _gebäudeListeWithError.Add(egid)
                msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                msg &= "FEHLER: Stammsatz Gebäude ist Null. Gebäude nicht gespeichert"
                If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                Return String.Empty
            End If
            ''----</get stammsatz gebäude>

            '----------------------------------------------------------------------------------------------------------------------
            '--------------------------------------      Gebaeude         -------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------------------

            'set values
            Dim gem As Gebäude.Item = stamm
            ' The same record object is updated in place, so fields not set here keep their stored
            ' values.
            With gem
                .EidgGebIdentifikator = egid
                .GebVersNr = gebNr
                .ParzelleID = cParzellenID
                .EidgParzelleID = eidgParzelleID
                .Datenquelle = "BFS"
                '---
                .Status = Format.ToString(srcGebäude("GSTAT"))

                ' Description, municipality number, project ID, category, class and the
                ' construction, renovation and demolition years are only overwritten when the file
                ' supplies a value, so empty fields do not erase stored data.
                If srcGebäude("GBEZ").ToString.Length Then
                    .Bezeichnung = Format.ToString(srcGebäude("GBEZ"))
                End If
                If srcGebäude("GDENR").ToString.Length Then
                    .GemeindeNr = Format.ToString(srcGebäude("GDENR"))
                End If
                If srcGebäude("EPROID").ToString.Length Then
                    .EPROID = Format.ToString(srcGebäude("EPROID"))
                End If
                Dim s As String = Format.ToString(srcGebäude("GKAT"))
                If s.Length Then .Kategorie = s
                s = Format.ToString(srcGebäude("GKLAS"))
                If s.Length Then .Klasse = s
                s = Format.ToString(srcGebäude("GBAUJ"))
                If s.Length Then .JahrBau = s
                s = Format.ToString(srcGebäude("GRENJ"))
                If s.Length Then .JahrRenovation = s
                s = Format.ToString(srcGebäude("GABBJ"))
                If s.Length Then .JahrAbbruch = s
                ' The numeric, coordinate and heating fields are always overwritten with whatever
                ' the Validation or Format conversion yields for the source value.
                .Geschosse = Validation.ToInteger(srcGebäude("GASTW"))
                .Fläche = Validation.ToSingle(srcGebäude("GAREA"))
                .SeparateWohnräume = Validation.ToInteger(srcGebäude("GAZZI"))
                .AnzahlGebäudeeingänge = Validation.ToInteger(srcGebäude("GANZDOM"))
                .AnzahlWohnungen = Validation.ToInteger(srcGebäude("GANZWHG"))
                .KoordinateX = Format.ToString(srcGebäude("GKODX"))
                .KoordinateY = Format.ToString(srcGebäude("GKODY"))
                .KoordinateE = Validation.ToDouble(srcGebäude("GKODE"))
                .KoordinateN = Validation.ToDouble(srcGebäude("GKODN"))
                .HeizungsartVersion2 = Format.ToString(srcGebäude("GHEIZ"))
                .HeizungEnergieträgerVersion2 = Format.ToString(srcGebäude("GENHZ"))
                .WarmwasserEnergieträgerVersion21 = Format.ToString(srcGebäude("GENWW"))

                s = Format.ToString(srcGebäude("GWWV"))
                ' Only the value "1" sets hot water to True. Any other value leaves the stored
                ' flag unchanged, so an import never clears it.
                If s = "1" Then
                    .Warmwasser = True
                End If

            End With

            'save values
            msg = stamm.SaveVersion2(Gebäude.Item.SaveRequestVersion2.ImportBfsExportFile, _userLogin, _connectString _
                                   , False, False, False)
            ' A failed building save returns at once, so none of its entrances or dwellings are
            ' written.
            If msg.Length Then
                Return msg
            End If

            ' Falls back to looking the ID up by EGID when the record carried no ID. Entrances and
            ' dwellings are keyed by this ID.
            If gebäudeID.Length = 0 Then gebäudeID = Gebäude.GetIdByEGID(egid, _connectString)

            Dim s_mImportFilter As String
            s_mImportFilter = "EGID='" & egid & "'"
            ' Entrance rows for this building, ordered by EDID, so the first one processed is the
            ' one used for a parcel that has to be created.
            Dim rowsEingang() As DataRow = sourceEingänge.Select(s_mImportFilter, "EDID")
            For Each Postrow As DataRow In rowsEingang
                '----------------------------------------------------------------------------------------------------------------------
                '--------------------------------------      GebEingang          -----------------------------------------------------
                '----------------------------------------------------------------------------------------------------------------------

                Dim edid As String = Format.ToString(Postrow("EDID"))
                ' EDID becomes the physical entrance number padded to two digits. For example, "3"
                ' gives "03", while "12" and "123" are unchanged.
                Dim eingangNrPhysisch As String = edid.PadLeft(2, "0"c)

                Dim eingangItem As New GebEingang.Item
                Dim eingangsID As String
                Dim strasseID As String
                Dim pc As PLZ.PostcodeType

                eingangsID = ""
                where = "GebEingang.GEBID='" & gebäudeID & "'"
                where &= " AND GebEingang.EINGNR='" & eingangNrPhysisch.Replace("'", "''") & "'"

                Dim gebEingangList As New GebEingang.Items
                gebEingangList.Read_TOCHECK(where, String.Empty, _connectString, False, False)
                ' Only a single match on building ID and entrance number is updated. With zero or
                ' several matches, a fresh item with a new GUID is saved instead.
                If gebEingangList.List.Count = 1 Then
                    eingangItem = gebEingangList.List(0)
                    eingangsID = eingangItem.EingangsID
                Else
                    eingangsID = FormatValue.NewGUID()
                End If

                Dim strasseRequest As New Strasse.ResolveStrassenIdRequest
                With strasseRequest
                    .ESTRID = Format.ToString(Postrow("DSTRID"))
                    .ESTRSX = 0
                    .StrassennameLang = Format.ToString(Postrow("DSTR"))
                    .StrassennameKurz = ""
                    .Postleitzahl = Format.ToString(Postrow("DPLZ4"))
                    .PostleitzahlZusatz = Format.ToString(Postrow("DPLZZ"))
                    ' The street ID is resolved from the street ID, long name and postcode in the
                    ' row, with the short name and the extra street part left blank.
                    Dim resp As Strasse.ResolveStrassenIdResponse = Strasse.ResolveStrassenID(strasseRequest, _connectString)
                    strasseID = resp.StrassenID
                    eingangItem.GebäudeID = gebäudeID
                    eingangItem.EGID = egid
                    eingangItem.EingangsID = eingangsID
                    eingangItem.EDID = edid
                    eingangItem.EingangsNr = eingangNrPhysisch

                    eingangItem.ESTRID = .ESTRID
                    eingangItem.StrassenID = strasseID
                    eingangItem.StrassenameLang = .StrassennameLang
                    eingangItem.StrassenameKurz = .StrassennameKurz
                    eingangItem.HausNr = Format.ToString(Postrow("DEINR"))
                    eingangItem.GADRC = Format.ToString(Postrow("DADRC"))
                    eingangItem.DSTRANR = Format.ToString(Postrow("DSTRANR"))
                    eingangItem.GDENR = Format.ToString(Postrow("GGDENR"))
                    eingangItem.KoordinateE = Validation.ToDouble(Postrow("DKODE"))
                    eingangItem.KoordinateN = Validation.ToDouble(Postrow("DKODN"))

                    pc = New PLZ.PostcodeType
                    pc.postcodeForAddress = .Postleitzahl
                    pc.extensionOfPostcode = .PostleitzahlZusatz
                    eingangItem.PostCode = pc
                End With
                'save values
                msg = eingangItem.Save(True, _userLogin, _connectString)
                ' A failed entrance save returns the message. Entrances saved earlier in this loop
                ' stay stored.
                If msg.Length Then
                    Return msg
                End If

                ' The parcel is created only once, from the first saved entrance, and the flag is
                ' reset after success. A building without entrance rows therefore never gets its
                ' missing parcel created here.
                If parzelleIsCreated Then
                    'wenn keine Parzelle vorhanden ist, wird bei der Verarbeitung der ersten Eingangszeile die Parzelle mit dem ersten gefundenen Eingang hinzugefügt
                    msg = AddParzelle_TOCHECK(cParzellenID, grundbuchNr, gebäudeNr, eidgParzelleID _
                                              , eingangItem.StrassenameLang, eingangItem.HausNr, pc, _queryTablePLZ)
                    If msg.Length Then
                        Return msg
                    Else
                        parzelleIsCreated = False
                        msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab & "Parzelle " & cParzellenID & " war nicht vorhanden und wurde hinzugefügt."
                        If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                    End If
                End If
            Next

            ' Dwellings run after all entrances are saved, so GebEingang.GetIdByEGID can find
            ' entrances created in the loop above.
            If sourceWohnungen IsNot Nothing Then
                s_mImportFilter = "EGID='" & egid & "'"
                Dim wohnungenRows As DataRow() = sourceWohnungen.Select(s_mImportFilter, "EWID")
                For Each Postrow As DataRow In wohnungenRows
                    '----------------------------------------------------------------------------------------------------------------------
                    '--------------------------------------      Wohnung          -------------------------------------------------
                    '----------------------------------------------------------------------------------------------------------------------
                    Dim edid As String = Format.ToString(Postrow("WEDID"))
                    Dim ewid As String = Format.ToString(Postrow("EWID"))
                    Dim nummerAmtlich As String = Format.ToString(Postrow("WBAWID"))

                    Dim wohnungItem As New Wohnung.Item
                    Dim eingangsID As String = ""
                    Dim wohnungsID As String = ""
                    Dim nummerGecko As String = ewid

                    '----<Suchen nach mehreren Eingängen>--'
                    where = "Gebaeude.EGID='" & egid.Replace("'", "''") & "'"
                    where &= " And Wohnung.EDID='" & edid.Replace("'", "''") & "'"
                    where &= " And Wohnung.EWID='" & ewid.Replace("'", "''") & "'"

                    Dim wohnungList As New Wohnung.Items
                    wohnungList.Read(where, String.Empty, _connectString, False)
                    ' With no match a new GUID is used. A single match keeps its IDs, entrance
                    ' link and gecko number. Several matches skip only this dwelling, and its EGID
                    ' is not added to the error list.
                    If wohnungList.List.Count = 0 Then
                        wohnungsID = FormatValue.NewGUID
                    ElseIf wohnungList.List.Count = 1 Then
                        wohnungItem = wohnungList.List(0)
                        eingangsID = wohnungItem.EingangID
                        wohnungsID = wohnungItem.WohnungsID
                        nummerGecko = wohnungItem.WohnungsNrGecko
                    Else
                        msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                        msg &= "Wohnung zu EDID " & edid & " und EWID " & ewid & " in gecko DB mehrfach gefunden. Wohnung nicht gespeichert."
                        If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                        Continue For
                    End If
                    '----</Suchen nach mehreren Eingängen>--'
                    If eingangsID.Length = 0 Then
                        If edid.Length = 0 Then
                            msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                            msg &= "EDID zu EWID " & ewid & " nicht definiert. Wohnung nicht gespeichert."
                            If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                            Continue For
                        End If
                        eingangsID = GebEingang.GetIdByEGID(egid, edid, _connectString)
                        If eingangsID.Length = 0 Then
                            msg = egid & vbTab & grundbuchNr & vbTab & gebH0 & vbTab
                            msg &= "Geb.EingangsID zu EDID + " & edid & " und EWID "
                            msg &= ewid & " in gecko DB nicht gefunden. Wohnung nicht gespeichert."
                            If swProtokoll IsNot Nothing Then swProtokoll.WriteLine(msg)
                            Continue For
                        End If
                    End If

                    ' New dwellings take EWID as their gecko number, while existing ones keep the
                    ' number already stored.
                    wohnungItem.GebäudeID = gebäudeID
                    wohnungItem.GebäudeEGID = egid
                    wohnungItem.GebäudeVersNr = gebNr
                    wohnungItem.EingangID = eingangsID
                    wohnungItem.EingangEDID = edid
                    wohnungItem.WohnungsID = wohnungsID
                    wohnungItem.EWID = ewid
                    wohnungItem.WohnungsNrGecko = nummerGecko
                    wohnungItem.WohnungsNrAmtlich = nummerAmtlich
                    wohnungItem.Datenquelle = "BFS"
                    wohnungItem.Status = Format.ToString(Postrow("WSTAT")) 'Wnnstatus

                    wohnungItem.JahrAbbruch = Format.ToString(Postrow("WABBJ")) 'Wabbj
                    wohnungItem.JahrBau = Format.ToString(Postrow("WBAUJ")) 'Wbauj
                    wohnungItem.GemeindeNr = Format.ToString(Postrow("GGDENR"))
                    Dim s As String = Format.ToString(Postrow("WBEZ")) 'Wnbez
                    If s.Length Then wohnungItem.Bezeichnung = s


                    s = Format.ToString(Postrow("WEINR")) 'WEINR
                    If s.Length Then wohnungItem.EingangsNrPhysisch = s

                    s = Format.ToString(Postrow("WSTWK"))
                    If s.Length Then wohnungItem.Stockwerk = s

                    s = Format.ToString(Postrow("WKCHE"))
                    If s.Length Then wohnungItem.Küche = s

                    ' Room count and area are only set when the source value passes the integer or
                    ' single check. Otherwise the existing value is kept.
                    If Validation.IsGanzzahl(Postrow("WAZIM")) Then wohnungItem.AnzahlZimmer = CInt(Postrow("WAZIM"))
                    If Validation.IsSingle(Postrow("WAREA")) Then wohnungItem.Fläche = CSng(Postrow("WAREA"))

                    'save values
                    msg = wohnungItem.Save(Wohnung.Item.SaveRequest.SaveFromBfsImportFileOrWebservice2, _userLogin, _connectString)
                    ' A failed dwelling save returns the message, leaving the building, its
                    ' entrances and earlier dwellings stored.
                    If msg.Length Then
                        Return msg
                    End If

                Next
            End If

            ' Empty result: the building was saved, even if some dwellings were skipped and
            ' logged.
            Return String.Empty

        End Function

        ''' <summary>
        ''' Clears the same placeholders as SaveData, then looks up the EGID by building number. It
        ''' returns an empty string when there is no number or no match.
        ''' </summary>
        Private Function FindEGID(ByVal gebäudeNr As String) As String
            'NOTE: gewisse Gemeinden haben in der Backofficedatenbank nur die Gebäudenummer
            If gebäudeNr = "0" Or gebäudeNr.ToLower = "n.n" Or gebäudeNr.ToLower = "k.a" Then
                gebäudeNr = ""
            End If
            If gebäudeNr.Length Then
                Dim strEGID As String = Gebäude.GetEgidByGebäudeNr(gebäudeNr, _connectString)
                If strEGID.Length Then
                    Return strEGID
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Builds and saves a parcel for the GWR external system. pLotNr receives the GPARZ value
        ''' and pGrundbuchNr the normalised GGBKR value, and the address comes from the first
        ''' entrance.
        ''' </summary>
        Private Function AddParzelle_TOCHECK(pParzelleID As String, pLotNr As String, pGrundbuchNr As String _
                                                , pEGRID As String, pStrassenName As String, pHausNr As String _
                                                , pPostCode As PLZ.PostcodeType, queryTablePLZ As DataTable) As String
            Dim pParzelle As New Parzelle.Item
            pParzelle.ID = pParzelleID
            pParzelle.KatasterNr = pLotNr
            pParzelle.GrundbuchNr = pGrundbuchNr
            pParzelle.EGRID = pEGRID
            pParzelle.Strasse = pStrassenName
            pParzelle.HausNr = pHausNr
            pParzelle.Objektart = "10"

            ' The town is only filled in when a postcode exists. It is read from the preloaded
            ' table when one is given, and from the database otherwise.
            If pPostCode.postcodeForAddress.Length Then
                If queryTablePLZ Is Nothing Then
                    pParzelle.Ort = PLZ.Ortsname(pPostCode.postcodeForAddress, pPostCode.extensionOfPostcode, _connectString)
                Else
                    pParzelle.Ort = PLZ.Ortsname_TOCHECK(pPostCode.postcodeForAddress, pPostCode.extensionOfPostcode, queryTablePLZ)
                End If
            End If

            'save values
            AddParzelle_TOCHECK = pParzelle.Save(Parzelle.Item.FremdsystemID.GWR, _userLogin, _connectString)
        End Function

    End Class

#Region "Migration"

    Partial Public Class Migration
    End Class

#End Region

End Class
End Namespace
