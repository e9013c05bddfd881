' Reads and writes the PendenzAdr table, which links addresses from the Adresse table to a case
' identified by BEREICH, FALLID and ZNR, with a one-letter group code in TYP. The shared functions
' build SQL text, escape each value with SqlText, and run it through gecko.lib.Data.Db. Results
' come back as DataTables, ArrayLists of myItems, scalar strings or Item objects.
' GruppenBezeichnung turns group letters into area-specific labels, which GetAdressGruppen and
' GetAdressList use. Items.Read1 loads joined rows into Item objects; Item.Save writes one row
' back, keyed on BEREICH, FALLID, ZNR, ID and TYP, and Delete removes rows by the same keys.
Namespace Registerkontrolle

    ''' <summary>
    ''' Every member of the outer class is Shared, so no instance is needed; only the nested Items
    ''' and Item classes carry state.
    ''' </summary>
    Public Class Adressen
        ''' <summary>
        ''' ReferenzFallIsExisting builds a query only for Bestattung and returns False for any
        ''' other value without touching the database.
        ''' </summary>
        Public Enum KindOfEntry
            Bestattung = 0
        End Enum

        ''' <summary>
        ''' Filled by SubjektInfo. When no row matches, only DataOK is set (False) and every string
        ''' field keeps its default of Nothing, so callers should check DataOK before reading the
        ''' text fields.
        ''' </summary>
        Public Structure SubjektItem
            Public DataOK As Boolean
            Public FullName As String
            Public Adresse As String
            Public Strasse As String
            Public Ortschaft As String
            Public Geburtsdatum As String
            Public VersichertenNr As String
            Public Heimatort1 As String
            Public Heimatort2 As String
            Public Heimatort3 As String
        End Structure

        ''' <summary>
        ''' Column names of PendenzAdr as constants. A Visual Basic Structure must declare at least
        ''' one instance field, which is why the private dummy field sits next to the Const members.
        ''' </summary>
        Public Structure DefTbl
            Public Const BEREICH As String = "BEREICH"
            Public Const FALLID As String = "FALLID"
            Public Const ZNR As String = "ZNR"
            Public Const TYP As String = "TYP"
            Public Const ID As String = "ID"
            Public Const OBJEKT_ID As String = "OBJEKT_ID"
            Public Const TOPID As String = "TOPID"
            Dim dummy As String
        End Structure

        ''' <summary>
        ''' Single-letter codes stored in PendenzAdr.TYP, and the same letters GruppenBezeichnung
        ''' and GetAdressGruppen switch on. Dummy meets the Structure rule of having at least one
        ''' instance field.
        ''' </summary>
        Public Structure Gruppe
            Public Const Subjekt As String = "S"
            Public Const Gegenpartei As String = "G"
            Public Const Verteter1 As String = "V"
            Public Const Verteter2 As String = "W"
            Public Const Einleger As String = "L"
            Public Const Grundeigentümer As String = "U"
            Public Const Planverfasser As String = "P"
            Public Const EingeladeneFirma As String = "A"
            Public Const AugeschlosseneFirma As String = "B"
            Public Const Externe As String = "D"
            Public Const Eltern As String = "E"
            Public Const Kind As String = "K"
            Public Const Mutter As String = "M"
            Public Const Verwandte As String = "T"
            Public Const Ehepartner As String = "H"
            Public Const Revisionsstelle As String = "C"
            Public Const Rechnungsadresse As String = "R"
            ''' <summary>
            ''' Instance field only; it carries no data and is never read.
            ''' </summary>
            Dim Dummy As String
        End Structure


        ''' <summary>
        ''' Returns every address linked with TYP 'G' in one area, regardless of case. areaID must
        ''' not be Nothing, because its Length is read. The result can be Nothing if GetDataTable
        ''' returns Nothing; the ArrayList overload checks for that.
        ''' </summary>
        Public Shared Function Leistungserbringer(bereichID As String, areaID As String, connectString As String) As DataTable
            'Datensatz zusammenstellen (keine erblasserbezogenen)
            'In: bereichID, areaID, connectString
            'Out: DataTable
            Dim someSql As String = "Select PendenzAdr.FALLID, PendenzAdr.ZNR, PendenzAdr.ID, Adresse.BEZ1,"
            someSql &= " Adresse.BEZ2, Adresse.STRASSE, Adresse.ORT"
            someSql &= " From PendenzAdr,Adresse"
            ' With an empty areaID the two tables are joined on ID alone and no AREAID filter is
            ' applied. Otherwise AREAID must match both between the tables and against the given
            ' value.
            If areaID.Length = 0 Then
                someSql &= " Where (PendenzAdr.ID=Adresse.ID)"
            Else
                someSql &= " Where (PendenzAdr.ID=Adresse.ID) And (PendenzAdr.AREAID=Adresse.AREAID)"
                someSql &= " And PendenzAdr.AREAID='" & SqlText(areaID) & "'"
            End If
            someSql &= " And PendenzAdr.BEREICH='" & SqlText(bereichID) & "'"
            someSql &= " And PendenzAdr.TYP='G'"
            ' Keeps only rows whose GULTIGBIS holds exactly one of these two literal values; rows
            ' with any other value, or NULL, are left out.
            someSql &= " And PendenzAdr.GULTIGBIS In ('--', '-')"
            ' Sorting by ID puts rows of the same address next to each other, which the ArrayList
            ' overload relies on to drop repeats.
            someSql &= " Order by PendenzAdr.ID"
            Return gecko.[lib].Data.Db.GetDataTable(someSql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)
        End Function

        ''' <summary>
        ''' Turns the DataTable overload into a list of myItems (ID, BEZ1, ""). When the query
        ''' returns Nothing, the list is empty and no placeholder is inserted, even with
        ''' InsertEmptySelection set.
        ''' </summary>
        Public Shared Function Leistungserbringer(bereichID As String, InsertEmptySelection As Boolean, areaID As String, connectString As String) As ArrayList
            'Datensatz zusammenstellen (keine erblasserbezogenen)
            'In: bereichID, connectString
            'Out: ArrayList mit myItems Objekten
            Dim aList As New ArrayList
            Dim dt As DataTable = Leistungserbringer(bereichID, areaID, connectString)
            If Not dt Is Nothing Then
                Dim someID As String
                Dim check As String = ""
                ' Repeats are dropped only when they are adjacent, which the Order by ID
                ' guarantees. Example: rows with IDs 7, 7, 9 give two items, labelled with the
                ' BEZ1 of the first row of each ID. Since check starts as "", a first row with an
                ' empty ID is skipped as well.
                For Each rec As DataRow In dt.Rows
                    someID = gecko.[lib].Runtime.Check.IsVar(rec("ID"))
                    If someID <> check Then aList.Add(New gecko.[lib].Runtime.myItems(someID, gecko.[lib].Runtime.Check.IsVar(rec("BEZ1")), ""))
                    check = someID
                Next
                ' The placeholder ("", "...", "") goes in at index 0 after the loop, so it always
                ' heads the list and is never compared against check.
                If InsertEmptySelection Then
                    aList.Insert(0, New gecko.[lib].Runtime.myItems("", "...", ""))
                End If
            End If
            'Ergebnis übergeben
            Return aList
        End Function


        ''' <summary>
        ''' Builds a display list for one case as a two-column table (ID, BEZ). onlyHauptpartei
        ''' limits it to TYP 'S'; otherwise every type except 'S' and 'R' is listed. The returned
        ''' table is never Nothing: it is created first and stays empty if the query returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetAdressList(ByVal bereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal onlyHauptpartei As Boolean, connectString As String) As DataTable
            'Datensatz zusammenstellen
            'Pass: bereich, fallID, fallZNR, onlyHauptpartei(Ja/Nein), connectString
            'Ret: DataTable
            Dim dt As New DataTable
            ' The columns are added before the query runs, so callers can bind to ID and BEZ even
            ' when no rows come back.
            With dt
                .Columns.Add("ID", Type.GetType("System.String"))
                .Columns.Add("BEZ", Type.GetType("System.String"))
            End With
            Dim sql As String = "Select PendenzAdr.TYP, "
            sql &= "Adresse.ID, "
            sql &= "Adresse.BEZ1, "
            sql &= "Adresse.NACHNAME, "
            sql &= "Adresse.VORNAME, "
            sql &= "Adresse.RUFNAME, "
            sql &= "Adresse.STRASSE, "
            sql &= "Adresse.PLZ, "
            sql &= "Adresse.ORT, "
            sql &= "Adresse.ADRNREXT"
            sql &= " From PendenzAdr, Adresse"
            sql &= " Where (PendenzAdr.ID=Adresse.ID)"
            sql &= " And PendenzAdr.BEREICH='" & SqlText(bereichID) & "'"
            sql &= " And PendenzAdr.FALLID='" & SqlText(fallID) & "'"
            sql &= " And PendenzAdr.ZNR='" & SqlText(fallZNR) & "'"
            If onlyHauptpartei Then
                sql &= " And PendenzAdr.TYP='S'"
            Else
                sql &= " And PendenzAdr.TYP Not In ('S','R')"
            End If
            ' Sorting by TYP first keeps each group's entries together, in the order their group
            ' labels will appear.
            sql &= " Order By PendenzAdr.TYP Asc, Adresse.NACHNAME, Adresse.BEZ1"

            Dim dtRes As DataTable = gecko.[lib].Data.Db.GetDataTable(sql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)
            If Not dtRes Is Nothing Then
                Dim drow As DataRow
                Dim adrGruppe As String
                Dim adressText As String
                Dim someValue As String
                For Each drow In dtRes.Rows
                    adrGruppe = gecko.[lib].Runtime.Check.IsVar(drow("TYP"))
                    adressText = ""
                    ' The group label prefix is added only in the mixed list, where several groups
                    ' can appear. With onlyHauptpartei every row is 'S', so a prefix would add
                    ' nothing.
                    If onlyHauptpartei = False Then
                        adressText &= GruppenBezeichnung(bereichID, adrGruppe) & ": "
                    End If
                    someValue = gecko.[lib].Runtime.Check.IsVar(drow("NACHNAME"))
                    ' A non-empty NACHNAME marks a person. Without one, BEZ1 alone is used.
                    If someValue.Length <> 0 Then
                        ' For FR/G and TO/S the second name part comes from VORNAME; everywhere
                        ' else RUFNAME is used. GetItems makes the same choice when it builds its
                        ' column list.
                        If (bereichID = "FR") And (adrGruppe = "G") Then
                            'HIB: für Bestattungen besteht der Vorname als Firmenname
                            adressText &= someValue & " " & gecko.[lib].Runtime.Check.IsVar(drow("VORNAME"))
                        ElseIf (bereichID = "TO") And (adrGruppe = "S") Then
                            'HIB: für Todesfälle besteht der Vorname als Firmenname
                            adressText &= someValue & " " & gecko.[lib].Runtime.Check.IsVar(drow("VORNAME"))
                        Else
                            adressText &= someValue & " " & gecko.[lib].Runtime.Check.IsVar(drow("RUFNAME"))
                        End If
                    Else
                        'Firmenname
                        adressText &= gecko.[lib].Runtime.Check.IsVar(drow("BEZ1"))
                    End If
                    ' Street, place and ADRNREXT are appended only when non-empty. Example: group
                    ' G in area GGS, NACHNAME "Muster", RUFNAME "Eva", STRASSE "Weg 1", ORT
                    ' "Bern", ADRNREXT "77" gives "KäuferIn: Muster Eva, Weg 1, Bern (ID EWK:
                    ' 77)".
                    someValue = gecko.[lib].Runtime.Check.IsVar(drow("STRASSE"))
                    If someValue.Length <> 0 Then
                        adressText &= ", " & someValue
                    End If
                    someValue = gecko.[lib].Runtime.Check.IsVar(drow("ORT"))
                    If someValue.Length <> 0 Then
                        adressText &= ", " & someValue
                    End If
                    someValue = gecko.[lib].Runtime.Check.IsVar(drow("ADRNREXT"))
                    If someValue.Length <> 0 Then
                        adressText &= " (ID EWK: " & someValue & ")"
                    End If
                    ' Each query row becomes exactly one output row, so an address linked in two
                    ' groups appears twice, once under each label.
                    Dim dr As DataRow = dt.NewRow
                    dr("ID") = gecko.[lib].Runtime.Check.IsVar(drow("ID"))
                    dr("BEZ") = adressText
                    dt.Rows.Add(dr)
                Next
            End If
            Return dt
        End Function

        ''' <summary>
        ''' Lists all rows of one group across cases, ordered by name. An empty bereichID drops the
        ''' area filter. The column set covers everything SubjektInfo reads (BEREICH, FALLID, ZNR,
        ''' DEFADR, names, PLZ, GEBDATUM, AHVNR, VERSICHERTENNR, HEIMATORT1 to 3), so its result can
        ''' be passed to SubjektInfo.
        ''' </summary>
        Public Shared Function GetItems(bereichID As String, adressGruppe As String, connectString As String) As DataTable
            'Daten zusammenstellen und übergeben
            'In:  bereichID, adresseGruppe, connectstring
            'Out: DataTable
            Dim someSql As String = "Select PendenzAdr.BEREICH, PendenzAdr.FALLID, PendenzAdr.ZNR, PendenzAdr.ID, PendenzAdr.DEFADR, "
            someSql &= "PendenzAdr.BEZ, PendenzAdr.OBJEKT_ID, "
            someSql &= "Adresse.BEZ1, "
            someSql &= "Adresse.NACHNAME, "
            ' The output column is always named VORNAME. For FR/G and TO/S it is the real VORNAME;
            ' otherwise RUFNAME is aliased to it, so readers of the table need not know which was
            ' chosen.
            If (bereichID = "FR") And (adressGruppe = "G") Then
                someSql &= "Adresse.VORNAME, "
            ElseIf (bereichID = "TO") And (adressGruppe = "S") Then
                someSql &= "Adresse.VORNAME, "
            Else
                someSql &= "Adresse.RUFNAME As VORNAME, "
            End If
            someSql &= "Adresse.STRASSE, "
            someSql &= "Adresse.PLZ, "
            someSql &= "Adresse.ORT, "
            someSql &= "Adresse.GEBDATUM, "
            someSql &= "Adresse.AHVNR, "
            someSql &= "Adresse.VERSICHERTENNR, "
            someSql &= "Adresse.HEIMATORT1, "
            someSql &= "Adresse.HEIMATORT2, "
            someSql &= "Adresse.HEIMATORT3"
            someSql &= " From PendenzAdr,Adresse"
            someSql &= " Where (PendenzAdr.ID=Adresse.ID)"
            ' adressGruppe is always applied, so an empty value matches only rows whose TYP is an
            ' empty string.
            someSql &= " And PendenzAdr.TYP='" & SqlText(adressGruppe) & "'"
            If bereichID.Length <> 0 Then
                someSql &= " And PendenzAdr.BEREICH='" & SqlText(bereichID) & "'"
            End If
            someSql &= " Order By Adresse.NACHNAME, Adresse.BEZ1"
            Return gecko.[lib].Data.Db.GetDataTable(someSql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)
        End Function

        ''' <summary>
        ''' Returns one Item for a case and group, or Nothing. An empty pAdressGruppe defaults to
        ''' Subjekt ('S'); note that GetObjektID and UpdateObjektID default to 'G' instead. The
        ''' values are escaped here because Read1 appends the filter to its SQL unchanged.
        ''' </summary>
        Public Shared Function GetItem(pBereichID As String, pFallID As String, pFallZNR As String, pAdressGruppe As String, pAdressID As String, connectString As String) As Item
            'Eine Adresse zusammenstellen und übergeben
            If pAdressGruppe.Length = 0 Then pAdressGruppe = Gruppe.Subjekt
            Dim pendingWhere As String = "PendenzAdr.BEREICH='" & SqlText(pBereichID) & "'"
            pendingWhere &= " And PendenzAdr.FALLID='" & SqlText(pFallID) & "'"
            pendingWhere &= " And PendenzAdr.ZNR='" & SqlText(pFallZNR) & "'"
            pendingWhere &= " And PendenzAdr.TYP='" & SqlText(pAdressGruppe) & "'"
            ' Without an address ID, only rows with DEFADR '1' qualify. If none is marked default,
            ' the result is Nothing even when the group has addresses.
            If pAdressID.Length = 0 Then
                'Default wählen
                pendingWhere &= " And PendenzAdr.DEFADR='1'"
            Else
                pendingWhere &= " And PendenzAdr.ID='" & SqlText(pAdressID) & "'"
            End If
            ' Read1 inner-joins Pendenz and Adresse, so a PendenzAdr row whose case or address row
            ' is missing is not found here.
            Dim adrItems As New Items
            adrItems.Read1(pendingWhere, "", "", connectString, False)
            If Not adrItems Is Nothing Then
                ' With several matches, for example two default rows, the first one in Read1's
                ' default order (TYP, then names) wins.
                If adrItems.List.Count <> 0 Then Return adrItems.List(0)
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Returns (code, label, "") items for a selection list. Subjekt is always first and
        ''' Rechnungsadresse always last, with area-specific groups in between. Example for "EF": S,
        ''' G, V, W, R, labelled ErblasserIn, Erben, ErbenvertreterIn, WillensvollstreckerIn, then
        ''' the label GruppeName returns for "R".
        ''' </summary>
        Public Shared Function GetAdressGruppen(bereichID As String) As ArrayList
            Dim aList As New ArrayList
            'Subjekt
            aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Subjekt, GruppenBezeichnung(bereichID, Gruppe.Subjekt), ""))
            ' Matching is exact and case-sensitive. An area not listed here that also fails
            ' IsGruppeSozialhilfe gets only Subjekt and Rechnungsadresse.
            Select Case bereichID
                Case "VM"
                    'Vormundschaft
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Eltern, GruppenBezeichnung(bereichID, Gruppe.Eltern), ""))
                Case "PP"
                    'Pflegekinder
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                Case "GGS", "HSV"
                    'Grundstückgewinnsteuer
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                Case "EF"
                    'Erbfall
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter2, GruppenBezeichnung(bereichID, Gruppe.Verteter2), ""))
                Case "DE"
                    'Erbfall/Teilungsvertrag
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Einleger, GruppenBezeichnung(bereichID, Gruppe.Einleger), ""))
                Case "BG"
                    'Baubewilligung
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Grundeigentümer, GruppenBezeichnung(bereichID, Gruppe.Grundeigentümer), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Planverfasser, GruppenBezeichnung(bereichID, Gruppe.Planverfasser), ""))
                Case "BE"
                    'Submission
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.EingeladeneFirma, GruppenBezeichnung(bereichID, Gruppe.EingeladeneFirma), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.AugeschlosseneFirma, GruppenBezeichnung(bereichID, Gruppe.AugeschlosseneFirma), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Externe, GruppenBezeichnung(bereichID, Gruppe.Externe), ""))
                Case "UV"
                    'Unterhaltsverträge
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Kind, GruppenBezeichnung(bereichID, Gruppe.Kind), ""))
                Case "ALI"
                    'Alimente (Eltern: Vater/Mutter)
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Mutter, GruppenBezeichnung(bereichID, Gruppe.Mutter), ""))
                Case "ALIK"
                    'Alimente (nicht verheiratete)
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Kind, GruppenBezeichnung(bereichID, Gruppe.Kind), ""))
                Case "PF", "PFS", "PFH"
                    'Pflegeheim/Spitex
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Ehepartner, GruppenBezeichnung(bereichID, Gruppe.Ehepartner), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verwandte, GruppenBezeichnung(bereichID, Gruppe.Verwandte), ""))
                Case "STI"
                    'Stiftungen
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Revisionsstelle, GruppenBezeichnung(bereichID, Gruppe.Revisionsstelle), ""))
                Case "AL", "EB", "EB2"
                    'Amt/Ämter
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                Case "TO"
                    'Todesfälle
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Eltern, GruppenBezeichnung(bereichID, Gruppe.Eltern), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter2, GruppenBezeichnung(bereichID, Gruppe.Verteter2), ""))
                Case "FR"
                    'Bestattung
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter2, GruppenBezeichnung(bereichID, Gruppe.Verteter2), ""))

                Case "IB", "IK", "VS"
                    'Inkasso/Betreibung
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Eltern, GruppenBezeichnung(bereichID, Gruppe.Eltern), ""))
                    aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verteter1, GruppenBezeichnung(bereichID, Gruppe.Verteter1), ""))
                Case Else
                    'z.B. Sozialhilfe
                    If Geschäft.IsGruppeSozialhilfe(bereichID) Then
                        ' The same four groups are added for every area that
                        ' Geschäft.IsGruppeSozialhilfe accepts. GruppenBezeichnung gives these
                        ' areas their own labels for G and K.
                        aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Gegenpartei, GruppenBezeichnung(bereichID, Gruppe.Gegenpartei), ""))
                        aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Kind, GruppenBezeichnung(bereichID, Gruppe.Kind), ""))
                        aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Eltern, GruppenBezeichnung(bereichID, Gruppe.Eltern), ""))
                        aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Verwandte, GruppenBezeichnung(bereichID, Gruppe.Verwandte), ""))
                    End If
            End Select
            'Rechnungsadresse
            aList.Add(New gecko.[lib].Runtime.myItems(Gruppe.Rechnungsadresse, GruppenBezeichnung(bereichID, Gruppe.Rechnungsadresse), ""))
            ' Labels are taken at build time from GruppenBezeichnung with the same bereichID, so
            ' list and display text stay consistent.
            Return aList
        End Function

        ''' <summary>
        ''' Copies the members of an address group into the case as new PendenzAdr rows. Each
        ''' member's Gruppe text is mapped to a group code, and an Item is saved with the related
        ''' address ID. It stops at the first save error and returns that text; members saved before
        ''' the error stay in the table. An empty return means all members were written.
        ''' </summary>
        Public Shared Function AddMitgliederUE(pFallBereichID As String, pFallID As String, pFallZNR As String, pAdressID As String,
                                        benutzerLogin As String, connectString As String) As String
            '###################################################################################################################
            '# Liest die Mitglieder einer UE heraus (und nur Mitglieder) und wird als Gruppenmitglied eingetragen
            '# Gilt nur für GGS
            '#################################################################################################################
            Dim col As New gecko.[lib].Karteien.AdressGruppen.Items(pAdressID)
            ' grpBez is passed empty to Read, together with the address ID given to the Items
            ' constructor.
            Dim grpBez As String = ""
            col.Read(grpBez, "", connectString, True)
            If Not col Is Nothing Then
                ' Rows are written in the order of col.List. Because Save chooses between RecEdit
                ' and RecAdd by the five key columns, running this again for the same case goes
                ' through RecEdit for rows that RecIsAdded reports.
                For Each grpItem As gecko.[lib].Karteien.AdressGruppen.Item In col.List
                    Dim newGruppe As String = ""
                    'Gruppenmitglieder anders gewichten
                    '   aus:
                    '   Lebenspartner
                    '   Ehemann
                    '   Ehefrau
                    '   Mutter
                    '   Vater
                    '   Tochter
                    '   Sohn
                    '   Verwandte Person
                    'In Adressen:
                    '   Gruppen-Gegepartei   (erfassen)
                    '   Eltern               (erfassen) -> Mutter, Vater
                    '   Kind                 (erfassen) -> Tochter, Sohn
                    '   Verwandte            (erfassen) -> verwandte Personen
                    Select Case grpItem.Gruppe
                        ' Partner relations map to 'G', the group that GruppenBezeichnung labels
                        ' "Ehe-/LebenspartnerIn" in social-assistance areas.
                        Case "Lebenspartner", "Ehemann", "Ehefrau"
                            newGruppe = "G"
                        ' Parents map to 'E' (Eltern) and children to 'K' (Kind). Example: a
                        ' member with Gruppe "Sohn" is saved with TYP 'K'.
                        Case "Mutter", "Vater"
                            newGruppe = "E"
                        Case "Tochter", "Sohn"
                            newGruppe = "K"
                        ' Every other relation text, including unexpected values, falls into 'T'
                        ' (Verwandte). newGruppe is therefore never empty after the Select.
                        Case Else
                            newGruppe = "T"
                    End Select
                    If newGruppe.Length <> 0 Then
                        ' The new row is never marked as default, so GetItem without an address ID
                        ' will not pick these members.
                        Dim pendenzAdr As New Item
                        pendenzAdr.FallBereich = pFallBereichID
                        pendenzAdr.FallID = pFallID
                        pendenzAdr.FallZNR = pFallZNR
                        pendenzAdr.AdressID = grpItem.AdressIdRelated
                        pendenzAdr.AdressGruppe = newGruppe
                        pendenzAdr.DefaultAdresse = False
                        ' The stored display text is built from the related address in
                        ' Aktenbezeichnung format at the time of the copy; later edits to that
                        ' address do not change it.
                        pendenzAdr.NameAndAdresse = gecko.[lib].Karteien.Adresse.GetAdresse(grpItem.AdressIdRelated, gecko.[lib].Karteien.Adresse.FormatAdresse.Aktenbezeichnung, connectString, False, False)
                        ' False for updateStammblatt keeps Save from writing to Pendenz.INFO4. The
                        ' AL/S country step in Save still runs for those values.
                        Dim err As String = pendenzAdr.Save(False, benutzerLogin, connectString)
                        If err.Length <> 0 Then
                            Return err
                        End If
                    End If
                Next
            End If
            Return ""
        End Function


        ''' <summary>
        ''' Returns the TYP of an address within a case, or "" when any key is empty, no row exists,
        ''' or the query returns Nothing.
        ''' </summary>
        Public Shared ReadOnly Property IsGruppe(bereichID As String, fallID As String, fallZNR As String, adressID As String, connectString As String) As String
            Get
                'Liefert Info aus dem Register über die Art der Adresse
                'In: bereichID, fallID, fallZNR, adressID, connectString
                'Ret: Adressegruppe oder ""
                Dim result As String = ""
                If bereichID.Length = 0 Or fallID.Length = 0 Or fallZNR.Length = 0 Or adressID.Length = 0 Then
                    Return String.Empty
                End If
                ' No TYP filter and no ORDER BY: if the address sits in several groups of the
                ' case, the type returned is whichever row the database delivers first.
                Dim someSql As String = "Select TYP From PendenzAdr"
                someSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
                someSql &= " And FALLID='" & SqlText(fallID) & "'"
                someSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                someSql &= " And ID='" & SqlText(adressID) & "'"

                Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
                If Not aList Is Nothing Then
                    If aList.Count = 0 Then
                        result = ""
                    Else
                        result = gecko.[lib].Runtime.Check.IsVar(aList.Item(0))
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' True only when exactly one row matches and its DEFADR is "1". If the same address is
        ''' linked in two groups of the case, the count is 2 and the result is False.
        ''' </summary>
        Public Shared ReadOnly Property IsDefaultAdresse(bereichID As String, fallID As String, fallZNR As String, adressID As String, connectString As String) As Boolean
            Get
                'Liefert Info aus dem Register, ob die Adresse die Default-Adresse ist
                'In: bereichID, fallID, fallZNR, adressID, connectString
                'Ret: True = Default-Adresse
                Dim result As Boolean
                If bereichID.Length = 0 Or fallID.Length = 0 Or fallZNR.Length = 0 Or adressID.Length = 0 Then
                    Return False
                End If
                Dim someSql As String = "Select DEFADR From PendenzAdr"
                someSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
                someSql &= " And FALLID='" & SqlText(fallID) & "'"
                someSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                someSql &= " And ID='" & SqlText(adressID) & "'"

                Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
                If Not aList Is Nothing Then
                    ' When LoadDataArray returns Nothing, result keeps its Boolean default, False.
                    If aList.Count <> 1 Then
                        result = False
                    Else
                        Dim ok As String = gecko.[lib].Runtime.Check.IsVar(aList.Item(0))
                        result = (ok = "1")
                    End If
                End If
                Return result
            End Get
        End Property


        ''' <summary>
        ''' Returns OBJEKT_ID for an address of a case, or "". The group defaults to Gegenpartei
        ''' ('G'), and rows marked LC='J' are ignored.
        ''' </summary>
        Public Shared Function GetObjektID(bereichID As String, fallID As String, fallZNR As String, pAdressGruppe As String,
                                    pAdressID As String, connectString As String) As String
            'Liefert die Objekt_ID aus dem Register
            'Int:: bereichID, fallID, fallZNR, adressGruppe, pAdressID, connectString
            'Ret: Objekt_ID
            'Instanziieren und aufbereiten
            Dim result As String = ""
            If pAdressGruppe.Length = 0 Then pAdressGruppe = Gruppe.Gegenpartei
            Dim someSql As String = "Select OBJEKT_ID From PendenzAdr"
            someSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
            someSql &= " And FALLID='" & SqlText(fallID) & "'"
            someSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            someSql &= " And TYP='" & SqlText(pAdressGruppe) & "'"
            ' In standard SQL a NULL LC also fails the <> comparison, so such rows are excluded as
            ' well.
            someSql &= " And LC<>'J'"
            ' Without an address ID, DEFADR Desc sorts '1' ahead of '0'. Example: two G rows,
            ' DEFADR '0' with OBJEKT_ID 4 and '1' with OBJEKT_ID 9, return "9".
            If pAdressID.Length <> 0 Then
                someSql &= " And ID='" & SqlText(pAdressID) & "'"
            Else
                'Mehrere mögliche Personen - Default wählen
                someSql &= " Order By DEFADR Desc"
            End If
            Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
            If Not aList Is Nothing Then
                If aList.Count <> 0 Then
                    result = gecko.[lib].Runtime.Check.IsVar(aList.Item(0))
                End If
            End If
            Return result

        End Function


        ''' <summary>
        ''' Label for a group code, depending on the area. The outer Select picks the group; within
        ''' it the ElseIf chain checks fixed area codes before calling Geschäft.IsGruppeSozialhilfe,
        ''' so an area listed earlier never reaches that call. Example: ("UV","G") gives "Vater" and
        ''' ("UV","S") gives "Mutter".
        ''' </summary>
        Public Shared ReadOnly Property GruppenBezeichnung(bereichID As String, gruppeID As String) As String
            Get
                'Liefert die modulgebundene Gruppe Adressen
                'Pass: bereichID, gruppeID
                'Ret:  Gruppenname als String
                Select Case gruppeID
                    ' One case per Gruppe constant. Codes not listed here, Subjekt 'S' among them,
                    ' fall to Case Else.
                    Case Gruppe.Gegenpartei
                        If bereichID = "GGS" Then
                            Return "KäuferIn"
                        ElseIf bereichID = "HSV" Then
                            Return "VerkäuferIn"
                        ElseIf bereichID = "BE" Then
                            Return "AuftragnehmerIn"
                        ElseIf bereichID = "UV" Or bereichID = "ALI" Then
                            Return "Vater"
                        ElseIf bereichID = "ALIK" Then
                            Return "Mutter"
                        ElseIf bereichID = "PP" Then
                            Return "Pflegekinder"
                        ElseIf bereichID = "PF" Then
                            Return "Pflegeheim"
                        ElseIf bereichID = "PFS" Or bereichID = "PFH" Then
                            Return "Spitex"
                        ElseIf bereichID = "FR" Then
                            Return "Bestattungen"
                        ElseIf bereichID = "EF" Then
                            Return "Erben"
                        ElseIf bereichID = "AL" Then
                            Return "Amtsstelle"
                        ElseIf bereichID = "EB" Or bereichID = "EB2" Then
                            Return "Referenz"
                        ElseIf bereichID = "STI" Then
                            Return "Aufsichtsbehörde"
                        ElseIf Geschäft.IsGruppeSozialhilfe(bereichID) Then
                            Return "Ehe-/LebenspartnerIn"
                        Else
                            Return "Gegenpartei"
                        End If
                    ' Both Verteter branches finish in a generic label, so any area gets a usable
                    ' text for 'V' and 'W'.
                    Case Gruppe.Verteter1
                        If bereichID = "EF" Then
                            Return "ErbenvertreterIn"
                        ElseIf bereichID = "VM" Then
                            Return "Betreuungsperson"
                        ElseIf bereichID = "STI" Then
                            Return "Präsidium"
                        ElseIf bereichID = "HSV" Or bereichID = "GGS" Then
                            Return "SteuervertreterIn"
                        ElseIf bereichID = "FR" Then
                            Return "Grabunterhalt"
                        ElseIf bereichID = "TO" Then
                            Return "Kontaktperson"
                        ElseIf bereichID = "BG" Then
                            Return "Planverfasser"
                        Else
                            Return "VerteterIn"
                        End If
                    Case Gruppe.Verteter2
                        If bereichID = "EF" Or bereichID = "TO" Then
                            Return "WillensvollstreckerIn"
                        ElseIf bereichID = "FR" Then
                            Return "Vertretung KonzessionsinhaberIn"
                        Else
                            Return "VerteterIn 2"
                        End If
                    Case Gruppe.Einleger
                        Return "EinlegerIn"
                    ' TO is the only area that relabels Eltern ('E'); it reads "Angehörige" there.
                    Case Gruppe.Eltern
                        If bereichID = "TO" Then
                            Return "Angehörige"
                        Else
                            Return "Eltern"
                        End If
                    Case Gruppe.Mutter
                        Return "Mutter"
                    ' Gruppe.Kind gives the plural "Kinder" for social-assistance areas and "Kind"
                    ' elsewhere.
                    Case Gruppe.Kind
                        If Geschäft.IsGruppeSozialhilfe(bereichID) Then
                            Return "Kinder"
                        Else
                            Return "Kind"
                        End If
                    Case Gruppe.Verwandte
                        Return "Verwandte"
                    Case Gruppe.Revisionsstelle
                        Return "Revisionsstelle"
                    ' These labels come from Adresse.GruppeName with the letter shown and True, so
                    ' they follow that class and not this Select.
                    Case Gruppe.Grundeigentümer
                        Return gecko.[lib].Karteien.Adresse.GruppeName("U", True)
                    Case Gruppe.Planverfasser
                        Return gecko.[lib].Karteien.Adresse.GruppeName("V", True)
                    Case Gruppe.EingeladeneFirma
                        Return "Eingeladene Firma"
                    Case Gruppe.AugeschlosseneFirma
                        Return "Ausgeschlossene Firma"
                    Case Gruppe.Externe
                        Return "Externe Beteiligte"
                    Case Gruppe.Rechnungsadresse
                        Return gecko.[lib].Karteien.Adresse.GruppeName("R", True)
                    ' Ehepartner ('H') reads "Bauherrschaft" only for BG. In the Case Else branch,
                    ' BG's Subjekt label is also taken from GruppeName("H").
                    Case Gruppe.Ehepartner
                        If bereichID = "BG" Then
                            Return "Bauherrschaft"
                        Else
                            Return "Ehe-/LebenspartnerIn"
                        End If
                    ' Reached for Subjekt 'S' and for any unknown code. Each area's main party
                    ' gets its own label, and "Person" is the final fallback.
                    Case Else
                        ' GGS and HSV give opposite buyer and seller labels here, mirroring their
                        ' Gegenpartei labels above.
                        If bereichID = "GGS" Or bereichID = "NVS" Then 'Verkaufsfall
                            Return "VerkäuferIn"
                        ElseIf bereichID = "HSV" Then 'Kaufdossier
                            Return "KäuferIn"
                        ElseIf bereichID = "AL" Then
                            Return "Stellensuchende/r"
                        ElseIf bereichID = "EB" Or bereichID = "EB2" Then
                            Return "GesuchstellerIn"
                        ElseIf bereichID = "EF" Then
                            Return "ErblasserIn"
                        ElseIf bereichID = "PP" Then
                            Return "Pflegefamilie"
                        ElseIf bereichID = "BG" Then
                            Return gecko.[lib].Karteien.Adresse.GruppeName("H", True)
                        ElseIf bereichID = "KR" Or bereichID = "GV" Then
                            Return gecko.[lib].Karteien.Adresse.GruppeName("U", True)
                        ElseIf bereichID = "IB" Or bereichID = "IK" Or bereichID = "VS" Then
                            Return "SchuldnerIn"
                        ElseIf bereichID = "PV" Then
                            Return "GesuchstellerIn"
                        ElseIf bereichID = "DE" Then
                            Return "DeponentIn"
                        ElseIf bereichID = "BE" Then
                            Return "AuftraggeberIn"
                        ElseIf bereichID = "UV" Then
                            Return "Mutter"
                        ElseIf bereichID = "ALI" Then
                            Return "Kind"
                        ElseIf bereichID = "ALIK" Then
                            Return "Vater"
                        ElseIf (bereichID = "PF") Or (bereichID = "PFS") Or (bereichID = "PFH") Then
                            Return "Pflegebedürftige/r"
                        ElseIf bereichID = "FR" Then
                            Return "KonzessionärIn"
                        ElseIf bereichID = "TO" Then
                            Return "Verstorbene/r"
                        ElseIf bereichID = "STI" Then
                            Return "Stiftung"
                        ElseIf Geschäft.IsGruppeSozialhilfe(bereichID) Then
                            Return "Antragstellende Person"
                        Else
                            Return "Person"
                        End If
                End Select
            End Get
        End Property


        ''' <summary>
        ''' True when at least one row matches all five keys. Unlike IsGruppe, empty keys are not
        ''' rejected; they simply take part in the comparison.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(bereichID As String, fallID As String, fallZNR As String, adressID As String, adressGruppe As String, connectString As String) As Boolean
            Get
                'Prüft, ob es die Adresse in der Gruppe gibt
                'Pass: bereichID, fallID, fallZNR, adressID, adressGruppe, connectString
                'Ret:  true = Adresse vorhanden, false = es gibt noch keine Adresse
                Dim result As Boolean = False
                ' Only the presence of a row matters; the LC value itself is not read.
                Dim someSql As String = "Select LC From PendenzAdr"
                someSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
                someSql &= " And FALLID='" & SqlText(fallID) & "'"
                someSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                someSql &= " And ID='" & SqlText(adressID) & "'"
                someSql &= " And TYP='" & SqlText(adressGruppe) & "'"
                Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
                If Not aList Is Nothing Then
                    If aList.Count <> 0 Then
                        result = True
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Answers True only when the query returns an empty list. If LoadDataArray returns
        ''' Nothing, the answer is False.
        ''' </summary>
        Private Shared ReadOnly Property HasItems(bereichID As String, fallID As String, fallZNR As String, adressGruppe As String, connectString As String) As Boolean
            Get
                'Prüft, ob es in der Gruppe noch keine Adressen gibt
                'Pass: bereichID, fallID, fallZNR, adressGruppe, connectString
                'Ret:  true = es gibt noch keine Adressen in der Gruppe
                Dim result As Boolean = False
                Dim someSql As String = "Select LC From PendenzAdr"
                someSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
                someSql &= " And FALLID='" & SqlText(fallID) & "'"
                someSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                someSql &= " And TYP='" & SqlText(adressGruppe) & "'"
                Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
                If Not aList Is Nothing Then
                    If aList.Count = 0 Then
                        result = True
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Returns the ID of the address that bills a case. ORDER BY TYP Asc puts 'R' before 'S',
        ''' and DEFADR Desc then puts default rows first. A Rechnungsadresse therefore wins over the
        ''' Subjekt, and the Subjekt is used only when the case has no 'R' row.
        ''' </summary>
        Public Shared ReadOnly Property RechnungsAdresse(bereichID As String, fallID As String, fallZNR As String, connectString As String) As String
            Get
                '# Es wird immer nur ein Eintrag erwartet, falls aber über 2 Einträge vorhanden sind, wird die
                '# erste erkannt Rechnungsadresse gesetzt, die Default ist.
                '# Rückgabe:  Adress-ID
                Dim result As String = ""

                Dim ssql As String = "Select ID"
                ssql &= " From PendenzAdr"
                ssql &= " Where BEREICH='" & SqlText(bereichID) & "'"
                ssql &= " And FALLID='" & SqlText(fallID) & "'"
                ssql &= " And ZNR='" & SqlText(fallZNR) & "'"
                ssql &= " And TYP In ('R','S')"
                ssql &= " Order By TYP Asc, DEFADR Desc"
                ' Example: rows S/ID 10/DEFADR '1' and R/ID 22/DEFADR '0' return "22". With only
                ' the S row, "10" is returned; with no rows, "".
                Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(ssql, connectString)
                If Not aList Is Nothing Then
                    If aList.Count <> 0 Then
                        result = gecko.[lib].Runtime.Check.IsVar(aList.Item(0))
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Builds an SQL IN list of every address ID of a case, such as "('12','15')", ready to
        ''' splice into another statement. It returns "" when there are no rows or the query returns
        ''' Nothing. Duplicate IDs are kept if an address appears in several groups.
        ''' </summary>
        Public Shared Function IdOfAdressen(bereichID As String, fallID As String, fallZNR As String, connectString As String) As String
            'IDs aller Adressen eines Falls als Liste
            Dim result As String = ""
            Dim someSql As String = "Select ID"
            someSql &= " From PendenzAdr"
            someSql &= " Where BEREICH='" & SqlText(bereichID) & "'"
            someSql &= " And FALLID='" & SqlText(fallID) & "'"
            someSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
            If Not aList Is Nothing Then
                Dim IDs As String = ""
                ' Each ID is re-escaped with SqlText because the list will be embedded in further
                ' SQL text.
                For n As Integer = 0 To aList.Count - 1
                    IDs &= "'" & SqlText(gecko.[lib].Runtime.Check.IsVar(aList.Item(n))) & "',"
                Next
                ' Removes the trailing comma: "'12','15'," becomes "'12','15'" before the
                ' parentheses are added.
                If IDs.Length <> 0 Then
                    IDs = IDs.Substring(0, IDs.Length - 1)
                    result = "(" & IDs & ")"
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' Picks the default subject row for a case from an already loaded table, without querying
        ''' the database. It filters only on BEREICH, FALLID and ZNR, never TYP, so the caller must
        ''' pass a table limited to one group, such as the result of GetItems.
        ''' </summary>
        Public Shared ReadOnly Property SubjektInfo(bereichID As String, fallID As String, fallZNR As String, dt As DataTable) As SubjektItem
            Get
                '## Infos zum Subjekt zusammenstellen
                'In:  BereichID, fallID, fallZNR, DataTable
                'Out: SubjektItem
                Dim sDatensatz As System.Data.DataRow()
                Dim pro As SubjektItem
                pro.DataOK = False
                Dim IDProzess As String = "S"
                sDatensatz = Nothing 'löschen
                ' A Nothing table skips everything and returns DataOK False.
                If Not dt Is Nothing Then
                    ' Despite the variable name this is the filter argument of DataTable.Select.
                    ' Its expression syntax also escapes a quote by doubling it, so SqlText serves
                    ' here too.
                    Dim sort As String = "BEREICH='" & SqlText(bereichID) & "'"
                    sort &= " And FALLID='" & SqlText(fallID) & "'"
                    sort &= " And ZNR='" & SqlText(fallZNR) & "'"
                    ' DEFADR Desc puts a default row first, so sDatensatz(0) is the default
                    ' address when the case has one.
                    sDatensatz = dt.Select(sort, "DEFADR Desc")
                    If sDatensatz.Length <> 0 Then
                        Dim rec As System.Data.DataRow = sDatensatz(0)
                        pro.DataOK = True
                        ' A person gives "NACHNAME VORNAME". Otherwise the empty someValue is
                        ' extended to "- BEZ1"; for example BEZ1 "Muster AG" gives "- Muster AG".
                        Dim someValue As String = gecko.[lib].Runtime.Check.IsVar(rec("NACHNAME"))
                        If someValue.Length <> 0 Then
                            someValue &= " " & gecko.[lib].Runtime.Check.IsVar(rec("VORNAME"))
                        Else
                            someValue &= "- " & gecko.[lib].Runtime.Check.IsVar(rec("BEZ1"))
                        End If
                        pro.FullName = someValue
                        pro.Ortschaft = gecko.[lib].Runtime.Check.IsVar(rec("ORT"))
                        pro.Strasse = gecko.[lib].Runtime.Check.IsVar(rec("STRASSE"))
                        pro.Geburtsdatum = gecko.[lib].Runtime.Check.IsVar(rec("GEBDATUM"))
                        ' VERSICHERTENNR is preferred; AHVNR is used only when it is empty.
                        Dim somevalue2 As String = gecko.[lib].Runtime.Check.IsVar(rec("VERSICHERTENNR"))
                        If somevalue2.Length = 0 Then pro.VersichertenNr = gecko.[lib].Runtime.Check.IsVar(rec("AHVNR")) Else pro.VersichertenNr = somevalue2
                        pro.Heimatort1 = gecko.[lib].Runtime.Check.IsVar(rec("HEIMATORT1"))
                        pro.Heimatort2 = gecko.[lib].Runtime.Check.IsVar(rec("HEIMATORT2"))
                        pro.Heimatort3 = gecko.[lib].Runtime.Check.IsVar(rec("HEIMATORT3"))
                        ' Adresse starts as Nothing; VB's & treats Nothing as empty text. Example:
                        ' STRASSE "Weg 1", PLZ "3000", ORT "Bern" gives "Weg 1, 3000 Bern";
                        ' without a street, "3000 Bern".
                        If pro.Strasse.Length <> 0 Then pro.Adresse = pro.Strasse & ", "
                        pro.Adresse &= gecko.[lib].Runtime.Check.IsVar(rec("PLZ")) & " " & pro.Ortschaft
                    End If
                End If
                Return pro

            End Get
        End Property


        ''' <summary>
        ''' Pure lookup with no database access. Group 'U' always qualifies; G in HSV and S in GGS,
        ''' NVS, KR and GV qualify too. For KR and GV this matches GruppenBezeichnung, whose Subjekt
        ''' label comes from GruppeName("U").
        ''' </summary>
        Public Shared Function IsGrundeigentümer(bereichID As String, adressGruppe As String) As Boolean
            'Für einige Fälle wird die Grundeigentümergruppe als zu bearbeitnde Adresse vorgeschrieben
            'In:  BereichID, adressegruppe
            'Ret: True, wenn überschreiben
            If adressGruppe = "U" Then
                ' The checks are exact and case-sensitive; any combination not listed returns
                ' False.
                Return True
            ElseIf (bereichID = "HSV") And (adressGruppe = "G") Then
                Return True
            ElseIf (bereichID = "GGS") And (adressGruppe = "S") Then
                Return True
            ElseIf (bereichID = "NVS") And (adressGruppe = "S") Then
                Return True
            ElseIf (bereichID = "KR") And (adressGruppe = "S") Then
                Return True
            ElseIf (bereichID = "GV") And (adressGruppe = "S") Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Sets TOPID on the Gegenpartei row of one address in a case. It returns the text from
        ''' DbsExecuteNoneQuery; elsewhere in this class an empty text is treated as success.
        ''' </summary>
        Public Shared Function ChangeTopID(bereichID As String, fallID As String, fallZNR As String, adressID As String, newTopID As String, connectString As String) As String
            Dim ssql As String = "Update PendenzAdr"
            ssql &= " SET TOPID='" & SqlText(newTopID) & "'"
            ssql &= " Where BEREICH='" & SqlText(bereichID) & "'"
            ssql &= " And FALLID='" & SqlText(fallID) & "'"
            ssql &= " And ZNR='" & SqlText(fallZNR) & "'"
            ssql &= " And ID='" & SqlText(adressID) & "'"
            ' Gruppe.Gegenpartei is the constant "G", so it goes into the SQL without SqlText.
            ssql &= " And TYP='" & Gruppe.Gegenpartei & "'"
            Return gecko.[lib].Data.Db.DbsExecuteNoneQuery(ssql, connectString)
        End Function

        ''' <summary>
        ''' Looks for rows that reference a case through REFFALLID and REFFALLZNR, whatever case
        ''' they belong to. For Bestattung the search is limited to FR rows of group 'G'.
        ''' </summary>
        Public Shared ReadOnly Property ReferenzFallIsExisting(pKindOf As KindOfEntry, fallID As String, fallZNR As String, connectString As String) As Boolean
            Get
                'Prüft, ob es für einen Referenzfall noch einen festgewiesenen Eintrag in der PendenzAdr gibt 
                'Pass: pKindOf, fallID, fallZNR
                'Ret:  true = es gibt einen Eintrag, false = es gibt noch keinen Eintrag
                Dim result As Boolean = False
                Dim someSql As String = "Select LC From PendenzAdr"
                someSql &= " Where REFFALLID='" & SqlText(fallID) & "'"
                someSql &= " And REFFALLZNR='" & SqlText(fallZNR) & "'"
                ' Any other KindOfEntry returns False before the query is built or run.
                If pKindOf = Adressen.KindOfEntry.Bestattung Then
                    someSql &= " And BEREICH='FR'"
                    someSql &= " And TYP='" & Gruppe.Gegenpartei & "'"
                Else
                    Return result
                End If
                Dim aList As ArrayList = gecko.[lib].Data.Db.LoadDataArray(someSql, connectString)
                If Not aList Is Nothing Then
                    If aList.Count <> 0 Then
                        result = True
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Returns the four-digit year when value parses as a date, otherwise value unchanged.
        ''' CDate uses the current culture; for example "15.03.1980" gives "1980" under a culture
        ''' that reads day.month.year. value must not be Nothing, because its Length is read.
        ''' </summary>
        Public Shared Function FormatDatumToYear(value As String) As String
            'Datum im Format YYYY ausgeben
            If (value.Length <> 0) AndAlso gecko.[lib].Runtime.Check.IsDate(value) Then value = CDate(value).ToString("yyyy")
            Return value
        End Function


        ''' <summary>
        ''' Fills in Gegenpartei ('G') for an empty group, as GetObjektID does, then writes
        ''' OBJEKT_ID through UpdateValue.
        ''' </summary>
        Public Shared Function UpdateObjektID(bereichID As String, fallID As String, fallZNR As String, adressID As String, pAdressGruppe As String, pObjektID As String, connectString As String) As String
            'Update Objekt_ID (hängig / beendet)
            'Pass: bereichID, fallID, fallZNR, Adresse Gruppe, neue ObjektID, connectString
            'Ret:  "" = Ok oder Fehlermeldung
            If pAdressGruppe.Length = 0 Then pAdressGruppe = Gruppe.Gegenpartei
            Dim result As String = UpdateValue(bereichID, fallID, fallZNR, adressID, pAdressGruppe, "OBJEKT_ID", pObjektID, connectString)
            Return result
        End Function
        ''' <summary>
        ''' Writes the GRUPPE column (the value Item exposes as GruppeID). No group default is
        ''' applied, so an empty pAdressGruppe matches only rows with an empty TYP.
        ''' </summary>
        Public Shared Function UpdateGruppe(bereichID As String, fallID As String, fallZNR As String, adressID As String, pAdressGruppe As String, pValue As String, connectString As String) As String
            Dim result As String = UpdateValue(bereichID, fallID, fallZNR, adressID, pAdressGruppe, "GRUPPE", pValue, connectString)
            Return result
        End Function
        ''' <summary>
        ''' Updates one column on every row that matches all five keys, and returns
        ''' DbsExecuteNoneQuery's text. pColumn goes into the statement unquoted and unescaped; the
        ''' callers in this class pass only OBJEKT_ID or GRUPPE.
        ''' </summary>
        Private Shared Function UpdateValue(bereichID As String, fallID As String, fallZNR As String, adressID As String, pAdressGruppe As String, pColumn As String, pValue As String, connectString As String) As String
            Dim ssql As String = "UPDATE PendenzAdr"
            ssql &= " SET " & pColumn & "='" & SqlText(pValue) & "'"
            ssql &= " WHERE BEREICH='" & SqlText(bereichID) & "'"
            ssql &= " And FALLID='" & SqlText(fallID) & "'"
            ssql &= " And ZNR='" & SqlText(fallZNR) & "'"
            ssql &= " And ID='" & SqlText(adressID) & "'"
            ssql &= " And TYP='" & SqlText(pAdressGruppe) & "'"

            Return gecko.[lib].Data.Db.DbsExecuteNoneQuery(ssql, connectString)
        End Function

        ''' <summary>
        ''' Doubles each single quote so the value can sit inside a '...' literal; for example
        ''' O'Neill becomes O''Neill. Nothing is returned as Nothing, which the surrounding &amp;
        ''' concatenation turns into an empty literal.
        ''' </summary>
        Private Shared Function SqlText(value As String) As String
            'Text für ein Literal in Hochkommas aufbereiten
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Removes one address from a case and returns "" or an error text. The keys are checked in
        ''' the order FALLID, ZNR, BEREICH, ID, and the first empty one is reported. adressGruppe is
        ''' not checked and takes part in the match as given.
        ''' </summary>
        Public Shared Function Delete(bereichID As String, fallID As String, fallZNR As String, adressID As String, adressGruppe As String, connectString As String) As String
            'Eine Adresse löschen
            'In: bereichID, fallID, fallZNR, adressID, adressGruppe, connectString
            'Out: Fehlermeldung, sonst aber ""

            'Init
            Dim result As String
            ' These checks read Length, so the four key arguments must not be Nothing.
            If fallID.Length = 0 Then
                Return "FALLID nicht definiert"
            ElseIf fallZNR.Length = 0 Then
                Return "ZNR nicht definiert"
            ElseIf bereichID.Length = 0 Then
                Return "BEREICH nicht definiert"
            ElseIf adressID.Length = 0 Then
                Return "ADRESS ID nicht definiert"
            End If

            'Table initialisieren - incl. ZNR formatieren
            fallZNR = fallZNR.PadLeft(2, "0"c)
            ' Parallel arrays: each allNames entry is matched with the allValues entry at the same
            ' index when RecDel builds its criteria. ZNR has already been padded, "5" becoming
            ' "05", to match rows written by Save, which pads the same way.
            Dim allNames(4) As String
            Dim allValues(4) As String
            allNames(0) = "BEREICH"
            allNames(1) = "FALLID"
            allNames(2) = "ZNR"
            allNames(3) = "ID"
            allNames(4) = "TYP"
            allValues(0) = bereichID
            allValues(1) = fallID
            allValues(2) = fallZNR
            allValues(3) = adressID
            allValues(4) = adressGruppe

            'Löschen bei TopID oder ID
            If Geschäft.AdressenHasSubItems(bereichID, adressGruppe) Then
                ' When Geschäft.AdressenHasSubItems says so, rows whose TOPID equals this address
                ' ID are deleted first. If that fails, the method returns before the address's own
                ' row is touched.
                allNames(3) = "TOPID"
                result = gecko.[lib].Data.Db.RecDel("PendenzAdr", allNames, allValues, connectString)
                If result.Length <> 0 Then Return result
                ' Index 3 must go back to "ID" before the next RecDel, otherwise the second call
                ' would repeat the TOPID delete instead of removing the address itself.
                allNames(3) = "ID"
            End If
            result = gecko.[lib].Data.Db.RecDel("PendenzAdr", allNames, allValues, connectString)
            If result.Length <> 0 Then
                Return result
            End If

            ' FR group 'G' also needs Gräber.DeleteGrabReferenz. It runs only after the PendenzAdr
            ' row is gone, so an error here is returned with the row already deleted.
            If bereichID = "FR" And adressGruppe = "G" Then
                result = Gräber.DeleteGrabReferenz(fallID, fallZNR, "", adressID, connectString, False)
                If result.Length <> 0 Then
                    Return result
                End If
            End If

            'Schluss
            Return ""
        End Function

        ''' <summary>
        ''' Holder for a query result: _dt keeps the last loaded table for SelectItems, and List
        ''' keeps Item objects. Read1 only appends to List and never clears it, so a second Read1 on
        ''' the same instance adds its rows after the first ones.
        ''' </summary>
        Public Class Items
            ''' <summary>
            ''' Replaced on each Read1 whose query returns a table. It also carries the dcSort
            ''' column when a date sort was requested.
            ''' </summary>
            Private _dt As DataTable
            Private _items As New ItemsCollection

            ''' <summary>
            ''' The setter swaps in another collection. Read1 then adds to that collection.
            ''' </summary>
            Public Property List As ItemsCollection
                Get
                    Return _items
                End Get
                Set(value As ItemsCollection)
                    _items = value
                End Set
            End Property

            ''' <summary>
            ''' filterExpression uses DataTable.Select syntax, not SQL, and runs on the table of the
            ''' last Read1. Returns Nothing before any successful Read1. Rows come in table order,
            ''' not in the dcSort order of List.
            ''' </summary>
            Public Function SelectItems(filterExpression As String) As Item()
                ' Stays Nothing only when no table has been loaded. A filter with no hits gives a
                ' zero-length array, because New Item(-1) {} creates an empty array.
                Dim result As Item() = Nothing
                If Not _dt Is Nothing Then
                    Dim recs As DataRow() = _dt.Select(filterExpression)
                    If Not recs Is Nothing Then
                        ' The upper bound is Length - 1; three matching rows give indices 0 to 2.
                        result = New Item(recs.Length - 1) {}
                        Dim m As Integer = 0
                        For Each rec As DataRow In recs
                            Dim c As New Item(rec)
                            result(m) = c
                            m += 1
                        Next
                    End If
                End If
                Return result
            End Function

            Public Sub Read1(filterExpression As String, sortExpression As String, sortByDateColumnName As String, connectString As String, Optional pIncludeZustellAdresse As Boolean = False)
                'Liest eine Liste laut gegebenen Einschränkungen
                'In: filterExpression, sort
                Dim sSort As String = sortExpression
                ' This default order applies when sortExpression is empty. It stays in effect for
                ' List unless a date column is given.
                If sSort.Length = 0 Then sSort = "PendenzAdr.TYP, Adresse.NACHNAME, Adresse.VORNAME, Adresse.BEZ"
                ' PendenzAdr.* supplies the key columns together with MDATUM, BENUTZER and the REF
                ' columns, which CollectData reads. Removing it would make New Item(rec) fail on
                ' the missing column names.
                Dim ssql As String = "Select PendenzAdr.*,"
                ssql &= " Pendenz.DATUM1, Pendenz.DATUM2, Pendenz.STATUS,"
                ssql &= " Adresse.BEZ1, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, Adresse.REFID,"
                ssql &= " Adresse.BEZ0, Adresse.GEBDATUM, Adresse.HEIMATORT1, Adresse.HEIMATORT2,"
                ssql &= " Adresse.VERSICHERTENNR, Adresse.NATION, Adresse.AUFENTHALTSSTATUS,"
                ssql &= " Adresse.KONFESSION, Adresse.ZIVILSTAND, Adresse.GESCHLECHT,"
                ssql &= " Adresse.NACHNAME, Adresse.VORNAME, Adresse.TODESDATUM, Adresse.BEZ2, Adresse.ADRNREXT"
                ssql &= " From PendenzAdr, Pendenz, Adresse"
                ' Inner joins: a PendenzAdr row appears only if its case exists in Pendenz
                ' (BEREICH, FALLID=ID, ZNR) and its address exists in Adresse.
                ssql &= " Where (PendenzAdr.BEREICH=Pendenz.BEREICH) And (PendenzAdr.FALLID=Pendenz.ID) And (PendenzAdr.ZNR=Pendenz.ZNR)"
                ssql &= " And (PendenzAdr.ID=Adresse.ID)"
                ' filterExpression is appended as raw SQL after "And". Callers must escape their
                ' own values, as GetItem does with SqlText.
                If filterExpression.Length <> 0 Then
                    ssql &= " And " & filterExpression
                End If
                ' sSort is also inserted as raw SQL.
                ssql &= " Order By " & sSort

                'Daten laden
                Dim dtX As DataTable = gecko.[lib].Data.Db.GetDataTable(ssql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)

                'DataView erstellen
                If Not dtX Is Nothing Then
                    ' _dt keeps the last loaded table for SelectItems. When the query returns
                    ' Nothing, the previous table and List stay as they were.
                    _dt = dtX
                    ' Without a date column this view keeps the SQL order, and List is filled in
                    ' that order.
                    Dim dv As DataView = _dt.DefaultView
                    ' The given date column is converted with ConvDatum into the text column
                    ' dcSort and sorted descending as text. This order replaces the SQL order for
                    ' List.
                    If sortByDateColumnName.Length <> 0 Then
                        'Neue Sortierung
                        Dim newColumn As New System.Data.DataColumn("dcSort", Type.GetType("System.String"))
                        ' A fresh table comes from each query, so adding dcSort cannot collide
                        ' with a column left by an earlier Read1.
                        _dt.Columns.Add(newColumn)
                        'Füllen
                        For Each rec As DataRow In _dt.Rows
                            ' sortByDateColumnName must name a column in the result set; the
                            ' DataRow indexer throws for an unknown name.
                            Dim someDatum As String = gecko.[lib].Runtime.Check.IsVar(rec(sortByDateColumnName))
                            rec.Item("dcSort") = gecko.[lib].Runtime.gFormat.ConvDatum(someDatum, True)
                        Next
                        'Sortierung anfügen
                        dv = _dt.DefaultView
                        dv.Sort = "dcSort desc"
                    End If
                    'Füllen
                    For j As Integer = 0 To dv.Count - 1
                        Dim drv As DataRowView = dv.Item(j)
                        Dim rec As DataRow = drv.Row
                        ' Each Item copies the row's values into its own fields, so later changes
                        ' to _dt do not alter Items already in List.
                        Dim c As New Item(rec)
                        List.Add(c)
                    Next
                End If
            End Sub

        End Class


        ''' <summary>
        ''' Typed wrapper over CollectionBase. The indexer casts each stored object to
        ''' Adressen.Item; an index out of range throws from the underlying list.
        ''' </summary>
        Public Class ItemsCollection : Inherits System.Collections.CollectionBase
            'Item-Collection
            Default Public Property Item(ByVal index As Integer) As Adressen.Item
                Get
                    Return CType(MyBase.List.Item(index), Adressen.Item)
                End Get
                Set(ByVal value As Adressen.Item)
                    MyBase.List.Item(index) = value
                End Set
            End Property
            ''' <summary>
            ''' Friend, so only code in this assembly can add through this method; it returns the
            ''' index of the new entry.
            ''' </summary>
            Friend Function Add(ByVal value As Adressen.Item) As Integer
                Return MyBase.List.Add(value)
            End Function

        End Class

        ''' <summary>
        ''' One PendenzAdr row plus read-only copies of the joined Pendenz and Adresse fields.
        ''' Fields with an underscore prefix are written back by Save; r_ fields are filled only by
        ''' CollectData and are never saved. New() gives an empty item for building a new row, as
        ''' AddMitgliederUE does.
        ''' </summary>
        Public Class Item
            ''' <summary>
            ''' AdressID, FallBereich, FallID, FallZNR and AdressGruppe together form the key Save
            ''' uses to find an existing row. Changing one of them on a loaded item makes Save
            ''' target a different row.
            ''' </summary>
            Private _adressID As String = String.Empty
            Private _bereich As String = String.Empty
            Private _fallID As String = String.Empty
            Private _fallZNR As String = String.Empty
            Private _adressGruppe As String = String.Empty
            Private _nameAndAdresse As String = String.Empty
            ''' <summary>
            ''' Stored as "1" or "0" in DEFADR; GetItem, GetObjektID and RechnungsAdresse rely on
            ''' that text.
            ''' </summary>
            Private _defAdresse As Boolean = False
            Private _gültigVon As String = String.Empty
            Private _gültigBis As String = String.Empty
            ''' <summary>
            ''' Save refuses to write when the Zähler is larger than the Nenner. Both defaults of 0
            ''' pass that check.
            ''' </summary>
            Private _anteilNenner As Integer = 0
            Private _anteilZähler As Integer = 0
            ''' <summary>
            ''' Save writes this with Double.ToString, which uses the current culture's decimal
            ''' separator.
            ''' </summary>
            Private _betrag As Double = 0
            Private _datum As String = String.Empty
            Private _notiz As String = String.Empty
            ''' <summary>
            ''' Exposed as Ebene and stored in the FOLGE column.
            ''' </summary>
            Private _folge As String = String.Empty
            ''' <summary>
            ''' References the ID of a parent address. Delete removes rows by TOPID, and ChangeTopID
            ''' sets it on 'G' rows.
            ''' </summary>
            Private _topID As String = String.Empty
            Private _objektID As String = ""
            Private _gruppeID As String = ""
            Private _referenzFallBereich As String = ""
            Private _referenzFallID As String = ""
            Private _referenzFallZNR As String = ""

            'Ergänzen von Pendenz
            Private r_fallDatum1 As String = String.Empty
            ''' <summary>
            ''' Pendenz DATUM1, DATUM2 and STATUS are copied when Item is built from a Read1 row.
            ''' </summary>
            Private r_fallDatum2 As String = String.Empty
            Private r_fallStatus As String = String.Empty
            'Ergänzen von Adresse
            Private r_adrRefID As String = String.Empty
            ''' <summary>
            ''' Filled from Adresse.ADRNREXT, the value GetAdressList shows as "ID EWK".
            ''' </summary>
            Private r_subjektID As String = String.Empty
            Private r_name As String = String.Empty
            Private r_anrede As String = String.Empty
            Private r_nachName As String = String.Empty
            Private r_vorName As String = String.Empty
            Private r_adressZusatz1 As String = String.Empty
            Private r_strasse As String = String.Empty
            Private r_plz As String = String.Empty
            Private r_ort As String = String.Empty
            Private r_heimatort As String = String.Empty
            Private r_gebdatum As String = String.Empty
            Private r_todesdatum As String = String.Empty
            Private r_versichertenNr As String = ""
            Private r_nationalität As String = ""
            Private r_aufenthaltsStatus As String = ""
            Private r_zivilstand As String = ""
            Private r_konfession As String = ""
            Private r_geschlecht As String = ""
            'Mutation
            Private r_mutiertAm As String
            ''' <summary>
            ''' Neither mutation field has an initializer, so both are Nothing on an Item created
            ''' with New(). The other r_ fields start as empty strings.
            ''' </summary>
            Private r_mutiertDurch As String


            Public Property AdressID() As String
                Get
                    Return _adressID
                End Get
                Set(ByVal Value As String)
                    _adressID = Value
                End Set
            End Property

            Public Property FallBereich() As String
                Get
                    Return _bereich
                End Get
                Set(ByVal Value As String)
                    _bereich = Value
                End Set
            End Property

            Public Property FallID() As String
                Get
                    Return _fallID
                End Get
                Set(ByVal Value As String)
                    _fallID = Value
                End Set
            End Property

            Public Property FallZNR() As String
                Get
                    Return _fallZNR
                End Get
                Set(ByVal Value As String)
                    _fallZNR = Value
                End Set
            End Property

            Public Property AdressGruppe() As String
                Get
                    Return _adressGruppe
                End Get
                Set(ByVal Value As String)
                    _adressGruppe = Value
                End Set
            End Property

            Public Property NameAndAdresse() As String
                Get
                    Return _nameAndAdresse
                End Get
                Set(ByVal Value As String)
                    _nameAndAdresse = Value
                End Set
            End Property

            Public Property GültigVon() As String
                Get
                    Return _gültigVon
                End Get
                Set(ByVal value As String)
                    _gültigVon = value
                End Set
            End Property

            Public Property GültigBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal value As String)
                    _gültigBis = value
                End Set
            End Property

            ''' <summary>
            ''' Save turns True into "1" and False into "0"; CollectData reads back True only for
            ''' exactly "1".
            ''' </summary>
            Public Property DefaultAdresse() As Boolean
                Get
                    Return _defAdresse
                End Get
                Set(ByVal Value As Boolean)
                    _defAdresse = Value
                End Set
            End Property

            ''' <summary>
            ''' Still read by CollectData, checked by Save's fraction test, and written to
            ''' ANTEILZAEHLER; AnteilNenner_OLD maps to ANTEILNENNER in the same way.
            ''' </summary>
            Public Property AnteilZähler_OLD() As Integer
                Get
                    Return _anteilZähler
                End Get
                Set(ByVal Value As Integer)
                    _anteilZähler = Value
                End Set
            End Property

            Public Property AnteilNenner_OLD() As Integer
                Get
                    Return _anteilNenner
                End Get
                Set(ByVal Value As Integer)
                    _anteilNenner = Value
                End Set
            End Property

            Public Property Betrag() As Double
                Get
                    Return _betrag
                End Get
                Set(ByVal Value As Double)
                    _betrag = Value
                End Set
            End Property

            Public Property Datum() As String
                Get
                    Return _datum
                End Get
                Set(ByVal Value As String)
                    _datum = Value
                End Set
            End Property

            Public Property Notizen() As String
                Get
                    Return _notiz
                End Get
                Set(ByVal Value As String)
                    _notiz = Value
                End Set
            End Property

            ''' <summary>
            ''' Maps to the FOLGE column through _folge.
            ''' </summary>
            Public Property Ebene() As String
                Get
                    Return _folge
                End Get
                Set(ByVal Value As String)
                    _folge = Value
                End Set
            End Property

            Public Property TopID() As String
                Get
                    Return _topID
                End Get
                Set(ByVal Value As String)
                    _topID = Value
                End Set
            End Property

            ''' <summary>
            ''' Maps to OBJEKT_ID. UpdateObjektID can change the stored value without going through
            ''' this Item.
            ''' </summary>
            Public Property ObjektID() As String
                'Objekt_ID (Eigentumsanteil)
                Get
                    Return _objektID
                End Get
                Set(ByVal value As String)
                    _objektID = value
                End Set
            End Property


            ''' <summary>
            ''' Maps to the GRUPPE column, which UpdateGruppe also writes.
            ''' </summary>
            Public Property GruppeID() As String
                'GruppenInfo (zB. Eigentumsart)
                Get
                    Return _gruppeID
                End Get
                Set(ByVal value As String)
                    _gruppeID = value
                End Set
            End Property


            Public Property ReferenzFallBereich() As String
                'Referenzfall_Bereich
                Get
                    Return _referenzFallBereich
                End Get
                Set(ByVal value As String)
                    _referenzFallBereich = value
                End Set
            End Property

            Public Property ReferenzFallID() As String
                'Referenzfall_ID
                Get
                    Return _referenzFallID
                End Get
                Set(ByVal value As String)
                    _referenzFallID = value
                End Set
            End Property

            Public Property ReferenzFallZNR() As String
                'Referenzfall_ZNR
                Get
                    Return _referenzFallZNR
                End Get
                Set(ByVal value As String)
                    _referenzFallZNR = value
                End Set
            End Property

            ''' <summary>
            ''' The three Fall properties are read-only copies of the joined Pendenz row; setting
            ''' them is not possible and Save does not write them.
            ''' </summary>
            Public ReadOnly Property FallDatum1() As String
                Get
                    Return r_fallDatum1
                End Get
            End Property
            Public ReadOnly Property FallDatum2() As String
                Get
                    Return r_fallDatum2
                End Get
            End Property
            Public ReadOnly Property FallStatus() As String
                Get
                    Return r_fallStatus
                End Get
            End Property

            ''' <summary>
            ''' Example: NACHNAME "Muster", VORNAME "Eva" gives "Muster Eva". With NACHNAME empty,
            ''' the BEZ1 text is returned.
            ''' </summary>
            Public ReadOnly Property Name() As String
                Get
                    If r_nachName.Length = 0 Then Return r_name Else Return r_nachName & " " & r_vorName
                End Get
            End Property

            ''' <summary>
            ''' Both name parts are needed; if either is empty, BEZ1 is returned instead.
            ''' </summary>
            Public ReadOnly Property VorUndNachname() As String
                Get
                    If r_nachName.Length = 0 Or r_vorName.Length = 0 Then
                        Return r_name
                    Else
                        ' Example: BEZ0 "Frau", VORNAME "Eva", NACHNAME "Muster" gives "Frau Eva
                        ' Muster"; without BEZ0, "Eva Muster".
                        If r_anrede.Length <> 0 Then
                            'Anrede vorhanden
                            Return r_anrede & " " & r_vorName & " " & r_nachName
                        Else
                            Return r_vorName & " " & r_nachName
                        End If
                    End If
                End Get
            End Property

            Public ReadOnly Property Nachname() As String
                Get
                    Return r_nachName
                End Get
            End Property

            Public ReadOnly Property Vorname() As String
                Get
                    Return r_vorName
                End Get
            End Property

            Public ReadOnly Property AdresseZusatz1() As String
                Get
                    Return r_adressZusatz1
                End Get
            End Property

            Public ReadOnly Property Strasse() As String
                Get
                    Return r_strasse
                End Get
            End Property

            Public ReadOnly Property PLZ() As String
                Get
                    Return r_plz
                End Get
            End Property

            Public ReadOnly Property Ort() As String
                Get
                    Return r_ort
                End Get
            End Property

            ''' <summary>
            ''' Multi-line block starting with BEZ1, then BEZ2, street and "PLZ Ort", each on its
            ''' own line when present.
            ''' </summary>
            Public ReadOnly Property Adresse() As String
                Get
                    Dim myResult As String = r_name
                    If r_adressZusatz1.Length <> 0 Then myResult &= Environment.NewLine & r_adressZusatz1
                    If r_strasse.Length <> 0 Then myResult &= Environment.NewLine & r_strasse
                    ' The postcode line depends on ORT only: an empty ORT drops PLZ as well, while
                    ' an empty PLZ leaves a leading space before the place.
                    If r_ort.Length <> 0 Then myResult &= Environment.NewLine & r_plz & " " & r_ort
                    Return myResult
                End Get
            End Property

            Public ReadOnly Property AdressRefID() As String
                Get
                    Return r_adrRefID
                End Get
            End Property

            ''' <summary>
            ''' Same ADRNREXT value that GetAdressList appends in parentheses.
            ''' </summary>
            Public ReadOnly Property SubjektID() As String
                Get
                    Return r_subjektID
                End Get
            End Property
            ''' <summary>
            ''' Example: HEIMATORT1 "A" and HEIMATORT2 "B" give "A und B". Read1 does not select
            ''' HEIMATORT3, so it is not included.
            ''' </summary>
            Public ReadOnly Property Heimatort() As String
                Get
                    Return r_heimatort
                End Get
            End Property

            Public ReadOnly Property Gebdatum() As String
                Get
                    Return r_gebdatum
                End Get
            End Property
            Public ReadOnly Property Todesdatum() As String
                Get
                    Return r_todesdatum
                End Get
            End Property

            Public ReadOnly Property VersichertenNr() As String
                Get
                    Return r_versichertenNr
                End Get
            End Property

            Public ReadOnly Property Nationalität() As String
                Get
                    Return r_nationalität
                End Get
            End Property

            Public ReadOnly Property Aufenthaltsstatus() As String
                Get
                    Return r_aufenthaltsStatus
                End Get
            End Property

            Public ReadOnly Property Zivilstand() As String
                Get
                    Return r_zivilstand
                End Get
            End Property

            Public ReadOnly Property Konfession() As String
                Get
                    Return r_konfession
                End Get
            End Property

            Public ReadOnly Property GeschlechtID() As String
                Get
                    Return r_geschlecht
                End Get
            End Property

            ''' <summary>
            ''' Text of MDATUM and BENUTZER from the PendenzAdr row, as loaded. Save does not write
            ''' them; it passes benutzerID to RecEdit and RecAdd instead.
            ''' </summary>
            Public ReadOnly Property MutiertAm() As String
                Get
                    Return r_mutiertAm
                End Get
            End Property

            Public ReadOnly Property MutiertDurch() As String
                Get
                    Return r_mutiertDurch
                End Get
            End Property


            ''' <summary>
            ''' Leaves every field at its initializer, ready for the properties to be set before
            ''' Save.
            ''' </summary>
            Public Sub New()

            End Sub

            ''' <summary>
            ''' dr must contain every column CollectData reads, as rows from Items.Read1 do. Tables
            ''' from GetItems or GetAdressList lack several of them and cannot be passed here.
            ''' </summary>
            Public Sub New(dr As DataRow)
                CollectData(dr)
            End Sub

            Private Sub CollectData(dr As DataRow)
                '## Pendenzdaten selektieren und übergeben
                'In: DatenRow
                'Collect
                _adressID = gecko.[lib].Runtime.Check.IsVar(dr("ID"))
                ' Every text column goes through Check.IsVar before it is stored.
                _bereich = gecko.[lib].Runtime.Check.IsVar(dr("BEREICH"))
                _fallID = gecko.[lib].Runtime.Check.IsVar(dr("FALLID"))
                _fallZNR = gecko.[lib].Runtime.Check.IsVar(dr("ZNR"))
                _adressGruppe = gecko.[lib].Runtime.Check.IsVar(dr("TYP"))
                _nameAndAdresse = gecko.[lib].Runtime.Check.IsVar(dr("BEZ"))
                _gültigVon = gecko.[lib].Runtime.Check.IsVar(dr("GULTIGVON"))
                _gültigBis = gecko.[lib].Runtime.Check.IsVar(dr("GULTIGBIS"))
                _datum = gecko.[lib].Runtime.Check.IsVar(dr("DATUM"))
                _notiz = gecko.[lib].Runtime.Check.IsVar(dr("NOTIZ"))
                _folge = gecko.[lib].Runtime.Check.IsVar(dr("FOLGE"))
                _topID = gecko.[lib].Runtime.Check.IsVar(dr("TOPID"))
                _gruppeID = gecko.[lib].Runtime.Check.IsVar(dr("GRUPPE"))
                _objektID = gecko.[lib].Runtime.Check.IsVar(dr("OBJEKT_ID"))
                _referenzFallBereich = gecko.[lib].Runtime.Check.IsVar(dr("REFBEREICH"))
                _referenzFallID = gecko.[lib].Runtime.Check.IsVar(dr("REFFALLID"))
                _referenzFallZNR = gecko.[lib].Runtime.Check.IsVar(dr("REFFALLZNR"))
                ' The numeric fields are reset first, so a non-numeric or empty column leaves 0
                ' rather than a value from an earlier call.
                _anteilNenner = 0
                ' CInt rounds to the nearest integer, halves to even, so a stored 2.5 becomes 2.
                If gecko.[lib].Runtime.Check.IsNumeric(dr("ANTEILNENNER")) Then _anteilNenner = CInt(dr("ANTEILNENNER"))
                _anteilZähler = 0
                If gecko.[lib].Runtime.Check.IsNumeric(dr("ANTEILZAEHLER")) Then _anteilZähler = CInt(dr("ANTEILZAEHLER"))
                _betrag = 0
                ' Betrag keeps fractions because CDbl is used instead of CInt.
                If gecko.[lib].Runtime.Check.IsNumeric(dr("BETRAG")) Then _betrag = CDbl(dr("BETRAG"))
                _defAdresse = False
                ' Only the exact text "1" counts as default; "0", an empty value or anything else
                ' gives False.
                If gecko.[lib].Runtime.Check.IsVar(dr("DEFADR")) = "1" Then _defAdresse = True
                'Erweiterungen
                r_fallDatum1 = gecko.[lib].Runtime.Check.IsVar(dr("DATUM1"))
                r_fallDatum2 = gecko.[lib].Runtime.Check.IsVar(dr("DATUM2"))
                r_fallStatus = gecko.[lib].Runtime.Check.IsVar(dr("STATUS"))
                r_adrRefID = gecko.[lib].Runtime.Check.IsVar(dr("REFID"))
                ' Adresse.ADRNREXT is stored as the SubjektID.
                r_subjektID = gecko.[lib].Runtime.Check.IsVar(dr("ADRNREXT"))
                r_name = gecko.[lib].Runtime.Check.IsVar(dr("BEZ1"))
                r_anrede = gecko.[lib].Runtime.Check.IsVar(dr("BEZ0"))
                r_nachName = gecko.[lib].Runtime.Check.IsVar(dr("NACHNAME"))
                r_vorName = gecko.[lib].Runtime.Check.IsVar(dr("VORNAME"))
                r_adressZusatz1 = gecko.[lib].Runtime.Check.IsVar(dr("BEZ2"))
                r_strasse = gecko.[lib].Runtime.Check.IsVar(dr("STRASSE"))
                r_plz = gecko.[lib].Runtime.Check.IsVar(dr("PLZ"))
                r_ort = gecko.[lib].Runtime.Check.IsVar(dr("ORT"))
                r_gebdatum = gecko.[lib].Runtime.Check.IsVar(dr("GEBDATUM"))
                r_todesdatum = gecko.[lib].Runtime.Check.IsVar(dr("TODESDATUM"))
                r_versichertenNr = gecko.[lib].Runtime.Check.IsVar(dr("VERSICHERTENNR"))
                r_nationalität = gecko.[lib].Runtime.Check.IsVar(dr("NATION"))
                r_aufenthaltsStatus = gecko.[lib].Runtime.Check.IsVar(dr("AUFENTHALTSSTATUS"))
                r_zivilstand = gecko.[lib].Runtime.Check.IsVar(dr("ZIVILSTAND"))
                r_konfession = gecko.[lib].Runtime.Check.IsVar(dr("KONFESSION"))
                r_geschlecht = gecko.[lib].Runtime.Check.IsVar(dr("GESCHLECHT"))
                Dim somevalue As String = gecko.[lib].Runtime.Check.IsVar(dr("HEIMATORT1"))
                ' The second place of origin is added with " und " only when present. HEIMATORT3
                ' is not read by CollectData.
                If gecko.[lib].Runtime.Check.IsVar(dr("HEIMATORT2")).Length <> 0 Then somevalue &= " und " & gecko.[lib].Runtime.Check.IsVar(dr("HEIMATORT2"))
                r_heimatort = somevalue
                ' MDATUM and BENUTZER are taken from the row as is; an Item built with New()
                ' leaves them Nothing.
                r_mutiertAm = gecko.[lib].Runtime.Check.IsVar(dr("MDATUM"))
                r_mutiertDurch = gecko.[lib].Runtime.Check.IsVar(dr("BENUTZER"))
            End Sub

            ''' <summary>
            ''' Writes this Item to PendenzAdr and returns "" or an error text. Keys are checked
            ''' first, then the fraction, then ZNR is padded. RecIsAdded on the five key columns
            ''' decides between RecEdit and RecAdd. Pendenz.INFO4 is updated only on insert with
            ''' updateStammblatt set; the AL/S country step runs after both paths.
            ''' </summary>
            Public Function Save(updateStammblatt As Boolean, benutzerID As String, connectString As String) As String
                '# Daten sichern
                Dim nameValue() As String
                Dim nameField() As String
                Dim allNames(4) As String
                Dim allValues(4) As String
                Dim ssql As String
                Dim dbError As String

                ' The keys are checked in the order BEREICH, FALLID, ZNR, ID, and the first empty
                ' one is reported. AdressGruppe is not checked.
                If _bereich.Length = 0 Then
                    Return "BEREICH nicht definiert"
                ElseIf _fallID.Length = 0 Then
                    Return "FALLID nicht definiert"
                ElseIf _fallZNR.Length = 0 Then
                    Return "ZNR nicht definiert"
                ElseIf _adressID.Length = 0 Then
                    Return "ID nicht definiert"
                End If

                ' Example: Zähler 3 and Nenner 2 return the message with the case keys appended; 2
                ' of 3, or 0 of 0, pass.
                If _anteilZähler > _anteilNenner Then
                    Return "Eigentumsanteil: Zähler grösser als Nenner [Fall: " & _bereich & " " & _fallID & " " & _fallZNR & "]"
                End If

                '# ZNR formatieren und Kriterium zusammensetzen
                _fallZNR = _fallZNR.PadLeft(2, "0"c)

                '# GWG mutieren
                allNames(0) = "BEREICH"
                ' Lookup key for RecIsAdded and RecEdit. The padded ZNR goes in here, and the
                ' field itself stays padded after Save: "5" becomes "05", while "123" is left as
                ' it is.
                allNames(1) = "FALLID"
                allNames(2) = "ZNR"
                allNames(3) = "ID"
                allNames(4) = "TYP"
                allValues(0) = _bereich
                allValues(1) = _fallID
                allValues(2) = _fallZNR
                allValues(3) = _adressID
                allValues(4) = _adressGruppe

                ' ReDim (20) creates 21 slots, 0 to 20. nameField(i) and nameValue(i) must
                ' describe the same column, so a new column needs an entry in both arrays at the
                ' same index.
                ReDim nameValue(20)
                ReDim nameField(20)
                nameField(0) = "BEREICH"
                nameField(1) = "FALLID"
                nameField(2) = "ZNR"
                nameField(3) = "ID"
                nameField(4) = "TYP"
                nameField(5) = "BEZ"
                nameField(6) = "DEFADR"
                nameField(7) = "GULTIGVON"
                nameField(8) = "GULTIGBIS"
                nameField(9) = "ANTEILNENNER"
                nameField(10) = "ANTEILZAEHLER"
                nameField(11) = "BETRAG"
                nameField(12) = "DATUM"
                nameField(13) = "NOTIZ"
                nameField(14) = "FOLGE"
                nameField(15) = "TOPID"
                nameField(16) = "OBJEKT_ID"
                nameField(17) = "GRUPPE"
                nameField(18) = "REFBEREICH"
                nameField(19) = "REFFALLID"
                nameField(20) = "REFFALLZNR"
                nameValue(0) = _bereich
                nameValue(1) = _fallID
                nameValue(2) = _fallZNR
                nameValue(3) = _adressID
                nameValue(4) = _adressGruppe
                nameValue(5) = _nameAndAdresse
                ' The default flag is stored as "1" or "0", the form every DEFADR query in this
                ' class compares against.
                nameValue(6) = "0" : If _defAdresse Then nameValue(6) = "1"
                nameValue(7) = _gültigVon
                nameValue(8) = _gültigBis
                nameValue(9) = _anteilNenner.ToString
                nameValue(10) = _anteilZähler.ToString
                ' Written with Double.ToString, so the decimal separator depends on the current
                ' culture; for example 1.5 may become "1,5".
                nameValue(11) = _betrag.ToString
                nameValue(12) = _datum
                nameValue(13) = _notiz
                nameValue(14) = _folge
                nameValue(15) = _topID
                nameValue(16) = _objektID
                nameValue(17) = _gruppeID
                nameValue(18) = _referenzFallBereich
                nameValue(19) = _referenzFallID
                nameValue(20) = _referenzFallZNR

                ' TYP is part of the key, so the same address in another group of the case is a
                ' separate row and leads to RecAdd.
                If gecko.[lib].Data.Db.RecIsAdded("PendenzAdr", allNames, allValues, connectString, Nothing) Then
                    '## Daten mutieren
                    dbError = gecko.[lib].Data.Db.RecEdit("PendenzAdr", nameField, nameValue, allNames, allValues, benutzerID, connectString, False)
                    ' On an edit, INFO4 is not touched, so Pendenz keeps the name written when the
                    ' row was first added.
                    If dbError.Length <> 0 Then
                        Return dbError
                    End If
                Else
                    '## Daten einfügen
                    dbError = gecko.[lib].Data.Db.RecAdd("PendenzAdr", nameField, nameValue, benutzerID, connectString, False)
                    ' INFO4 is written only when the row was newly added and updateStammblatt is
                    ' True, and only for group G in GGS or HSV.
                    If dbError.Length <> 0 Then
                        Return dbError
                    ElseIf updateStammblatt = True Then
                        '## Update Stammblatt
                        'a) Name
                        If ((_bereich = "GGS") Or (_bereich = "HSV")) AndAlso (AdressGruppe = "G") Then
                            'Käufer / Verkäufer Grundstückgewinnsteuer eintragen
                            ssql = "Update Pendenz"
                            ' _nameAndAdresse is escaped inline with the same quote doubling that
                            ' SqlText uses.
                            ssql &= " Set INFO4='" & _nameAndAdresse.Replace("'", "''") & "'"
                            ssql &= " Where ID='" & Adressen.SqlText(_fallID) & "'"
                            ssql &= " And ZNR='" & Adressen.SqlText(_fallZNR) & "'"
                            ssql &= " And BEREICH='" & Adressen.SqlText(_bereich) & "'"
                            ' An INFO4 failure is returned, but the PendenzAdr row has already
                            ' been added at this point.
                            dbError = gecko.[lib].Data.Db.DbsExecuteNoneQuery(ssql, connectString)
                            If dbError.Length <> 0 Then
                                Return dbError
                            End If
                        End If
                    End If
                End If

                ' Runs for every Save of an AL Subjekt, insert or edit, whether or not
                ' updateStammblatt is set.
                If (_bereich = "AL") And (_adressGruppe = "S") Then
                    'Land der Stellensuchenden im Stammblatt eintragen
                    ssql = "SELECT v_land.BEZ"
                    ssql &= " FROM v_land"
                    ' v_land.ALPHA_CODE is matched to NATION, and the result is restricted to this
                    ' address by Adresse.ID.
                    ssql &= " INNER JOIN Adresse ON v_land.ALPHA_CODE=NATION"
                    ssql &= " WHERE Adresse.ID='" & Adressen.SqlText(_adressID) & "'"
                    Dim aListD As ArrayList = gecko.[lib].Data.Db.LoadDataArray(ssql, connectString)
                    If Not aListD Is Nothing Then
                        ' INFO5 is written only when exactly one non-empty country text is found;
                        ' zero or several matches leave it unchanged.
                        If aListD.Count = 1 Then
                            Dim LandText As String = gecko.[lib].Runtime.Check.IsVar(aListD(0))
                            If LandText.Length <> 0 Then
                                'Update
                                ssql = "UPDATE Pendenz"
                                ssql &= " SET INFO5='" & LandText.Replace("'", "''") & "'"
                                ssql &= " WHERE ID='" & Adressen.SqlText(_fallID) & "'"
                                ssql &= " AND ZNR='" & Adressen.SqlText(_fallZNR) & "'"
                                ssql &= " AND BEREICH='" & Adressen.SqlText(_bereich) & "'"
                                dbError = gecko.[lib].Data.Db.DbsExecuteNoneQuery(ssql, connectString)
                                ' A failed INFO5 update is discarded, so Save still returns
                                ' success for the PendenzAdr write.
                                If dbError.Length <> 0 Then
                                    dbError = String.Empty
                                End If
                            End If
                        End If
                    End If
                End If

                ' Reached after a successful insert or edit; only errors from the key checks, the
                ' fraction check, RecEdit, RecAdd and the INFO4 update are returned before this
                ' point.
                Return String.Empty
            End Function

        End Class

    End Class

End Namespace
