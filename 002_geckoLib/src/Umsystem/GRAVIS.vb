' Imports land-ownership records from an XML file and rebuilds the parcels, owners, addresses and
' parcel-to-parcel rights in the database through the Karteien classes. UpdateEigentümer loads the
' BAKO parameters and calls DoImportEigentümer. DoImportEigentümer first parses the file's
' DATASECTION into five DataTables held in fields, then walks each parcel row: it saves the
' parcel, deletes the parcel's existing owners and rights, and writes them again. Parcels with
' direct owners go through CollectBerechtigte and SaveEigentümer_PersonToDb. Parcels held only
' through other parcels go through AddBerechtigteRekursive and AddGrundstückRecht. Persons are
' matched to existing addresses by GetKontakt or created by SaveRecordAdresse, and errors travel
' back as strings, where an empty string means success.
Imports gecko.lib.Runtime

Namespace Umsystem
Public Class GRAVIS
    ''' <summary>
    ''' Flattened person data from one Personen row, used both for matching an existing address and
    ''' for creating a new one; Geburtsdatum stays Nothing unless the year, month and day are all
    ''' present.
    ''' </summary>
    Private Structure GravisPerson
        Dim Name As String
        Dim Vorname As String
        Dim Strasse As String
        Dim Hausnummer As String
        Dim PLZ As String
        Dim Ortschaft As String
        Dim Sitz As String
        Dim Geburtsdatum As String
    End Structure

    Private m_ConnectGecko As String = ""
    Private m_ConnectFileExtern As String = ""
    ''' <summary>
    ''' User ID passed to every Save of owners, rights, parcels and new addresses; only the
    ''' placeholder contact is saved under "SYSTEM".
    ''' </summary>
    Private m_BenutzerID As String = "IMPORT"
    ''' <summary>
    ''' Set by UpdateEigentümer before the import runs; its BakoParzelleIdExtend flag decides
    ''' whether database parcel IDs combine Nummer and SubKreis, both in the main loop and in the
    ''' recursion.
    ''' </summary>
    Private m_geckoParamsBako As Karteien.Mandant.CurrentParameter
    ''' <summary>
    ''' Optional whitelist of database parcel IDs; Nothing means every parcel in the file is
    ''' processed.
    ''' </summary>
    Private m_ArrayParzelleID As List(Of String)
    Private m_InRangeParzelleID As String = ""
    ''' <summary>
    ''' Error channel for the Subs CollectBerechtigte and AddBerechtigteRekursive, which cannot
    ''' return a value; the main loop clears it before each parcel and checks it afterwards.
    ''' </summary>
    Private m_ErrorBerechtigte As String = ""

    ''' <summary>
    ''' One row per Grundstueck element, keyed by the element's TID attribute, which the other
    ''' record types point to through their REF attributes.
    ''' </summary>
    Private mTableGrundstücke As DataTable = Nothing
    ''' <summary>
    ''' Rows link a parcel TID (betroffenesGrundstueck) to a Person or community TID (Berechtigter),
    ''' with ownership type and share.
    ''' </summary>
    Private mTableEigentümer As DataTable = Nothing    'Eigentumsverhaeltnis.RechtPerson
    ''' <summary>
    ''' Rows state that the parcel with TID berechtigtesGrundstueck holds a share in the parcel with
    ''' TID betroffenesGrundstueck.
    ''' </summary>
    Private mTableMiteigentum As DataTable = Nothing   'Eigentumsverhaeltnis.RechtGrundstueck
    Private mTablePersonen As DataTable = Nothing
    ''' <summary>
    ''' Pairs a community TID with one member TID, so a community with n members yields n rows.
    ''' </summary>
    Private mTableGemeinschaften As DataTable = Nothing

    ''' <summary>
    ''' Only stores the arguments; the file is not read and the database is not touched until
    ''' UpdateEigentümer runs.
    ''' </summary>
    Public Sub New(
                  pImportFileGravis As String,
                  connectStringGecko As String,
                  Optional listOfParzellenIDs As List(Of String) = Nothing)
        m_ArrayParzelleID = listOfParzellenIDs
        m_ConnectFileExtern = pImportFileGravis
        m_ConnectGecko = connectStringGecko
    End Sub

    ''' <summary>
    ''' Entry point; returns an empty string on success or the first error message. Parcels
    ''' processed before an error stay written.
    ''' </summary>
    Public Function UpdateEigentümer() As String
        m_geckoParamsBako = New Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.BAKO, m_ConnectGecko, False)

        Dim sError As String = DoImportEigentümer(m_ConnectFileExtern, m_ArrayParzelleID)

        Return sError
    End Function

    '---     DoImportEigentümer     ------------------------------------------------------------------
    '
    '--------------------------------------------------------------------------------------------------
    Private Function DoImportEigentümer(ByVal sFileNameSource As String, listOfParzellenIDs As List(Of String)) As String
        ' With XmlResolver set to Nothing, external DTDs and entities are not fetched, so the load
        ' reads only the given file.
        Dim doc As New Xml.XmlDocument()
        doc.XmlResolver = Nothing

        doc.Load(sFileNameSource)

        Dim rootNode As Xml.XmlNode = doc.DocumentElement

        ' Item returns the first child element with this name, or Nothing if the root has none,
        ' which is the check for an unsuitable file.
        Dim nodeDatasection As Xml.XmlNode = rootNode.Item("DATASECTION")
        If IsNothing(nodeDatasection) Then
            Return "Bitte wähle eine gültige Datei."
        End If

        ' All record types are expected as siblings under the first child of DATASECTION; every
        ' Create method scans this same list and picks its elements by name.
        Dim nodeList As Xml.XmlNodeList = nodeDatasection.FirstChild.ChildNodes

        'read the DATASECTION => fill the DataTables
        CreateTabelleParzellen(nodeList)
        If IsNothing(mTableGrundstücke) Then
            Return "DataTable 'Eigentumsverhaeltnis.Grundstueck' konnte nicht erstellt werden."
        End If

        ' All five tables must be filled before the parcel loop, because the recursion and the
        ' owner lookups query them by TID through DataTable.Select.
        CreateTableEigentümer(nodeList)
        If IsNothing(mTableEigentümer) Then
            Return "DataTable 'Eigentumsverhaeltnis.RechtPerson' konnte nicht erstellt werden."
        End If
        CreateTableMiteigentum(nodeList)
        If IsNothing(mTableMiteigentum) Then
            Return "DataTable 'Eigentumsverhaeltnis.RechtGrundstueck' konnte nicht erstellt werden."
        End If
        CreateTablePersonen(nodeList)
        If IsNothing(mTablePersonen) Then
            Return "DataTable 'Eigentumsverhaeltnis.Person' konnte nicht erstellt werden."
        End If
        CreateTableGemeinschaften(nodeList)
        If IsNothing(mTableGemeinschaften) Then
            Return "DataTable 'Eigentumsverhaeltnis.GemeinschaftTeilhaber' konnte nicht erstellt werden."
        End If

        '------  work on the DataTables
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        'Adressgruppe RechtGrundstueck erzwingen
        If Karteien.Adresse.IsExisting("Eigentumsverhaeltnis.RechtGrundstueck", False, m_ConnectGecko, False) = False Then
            ' Creates once the placeholder contact that AddGrundstückRecht uses as the address of
            ' rights and owner rows when a parcel is owned by another parcel rather than by a
            ' person.
            Dim sError As String
            Dim kontakt = New Karteien.Adresse.Item
            With kontakt
                .ID = "Eigentumsverhaeltnis.RechtGrundstueck"
                .Suchbegriff = "Eigentumsverhaeltnis.RechtGrundstueck"
                .FullName = "Eigentumsverhaeltnis.RechtGrundstueck"
                .TYP = "C"
            End With

            sError = kontakt.Save("SYSTEM", m_ConnectGecko)
            If sError.Length <> 0 Then
                Return "Kontakt Eigentumsverhaeltnis.RechtGrundstueck konnte nicht gespeichert werden."
            End If
        End If

        Dim drHauptparzelle As DataRow
        ' For each parcel, the order is: build the ID, apply the whitelist, save the parcel,
        ' delete old owners and rights, then add new ones. The delete before the add lets a
        ' repeated import replace the data instead of duplicating it.
        For Each drHauptparzelle In mTableGrundstücke.Rows
            Dim sError As String
            Dim sParzG_ParzID, sColumn_Kreis, sColumn_ParzID As String
            Dim parzID As String     'alt Page 2039, neu Page 2039-B
            Dim uid As String
            ' uid is the file-internal TID used to join the tables; parzID, built below, is the ID
            ' used in the database.
            uid = Check.IsVar(drHauptparzelle.Item("TID"))
            sParzG_ParzID = Check.IsVar(drHauptparzelle.Item("EGRID"))
            sColumn_ParzID = Check.IsVar(drHauptparzelle.Item("Nummer"))     'alt "Page 2039", neu "Page 2039-B"
            sColumn_Kreis = Check.IsVar(drHauptparzelle.Item("SubKreis"))
            Dim sParzArt As String = Check.IsVar(drHauptparzelle.Item("ParzellenArt"))

            '> für Kt Bern: Parzelle mit Kreis
            '-------------------------------------------------------------------------
            parzID = sColumn_ParzID
            ' With the extended ID, parcels whose SubKreis is empty or "0" are skipped entirely,
            ' and the ID comes from ConfigID.Concat of Nummer and SubKreis under the current
            ' parameters; a Concat error aborts the whole import.
            If Me.m_geckoParamsBako.BakoParzelleIdExtend = True Then
                If sColumn_Kreis.Length = 0 Or sColumn_Kreis = "0" Then
                    Continue For
                End If
                Dim clsParzID As New Karteien.Parzelle.ConfigID
                Dim aParts As Karteien.Parzelle.ConfigID.Parts = clsParzID.Concat(sColumn_ParzID, sColumn_Kreis, m_geckoParamsBako)
                If aParts.HasError = True Then
                    Return aParts.ErrMessage
                End If
                parzID = aParts.ParzelleID
            End If
            '-------------------------------------------------------------------------

            If listOfParzellenIDs IsNot Nothing Then
                'Nur definierte Parzellen verarbeiten
                If listOfParzellenIDs.Contains(parzID) = False Then
                    ' The whitelist is checked against the final database ID, so with the extended
                    ' ID it must contain the combined IDs, not the plain Nummer values.
                    Continue For
                End If
            End If

            sError = SaveRecordParzelle(parzID, sParzG_ParzID)
            If sError.Length <> 0 Then
                Return sError
            End If

            ' Removes all owner rows and all rights stored under this parcel, so the rows written
            ' below are the complete new state.
            sError = Karteien.Grundeigentümer.Eigentümer.DeleteItems(parzID, m_ConnectGecko, "", False)
            If sError.Length <> 0 Then
                Return sError
            End If
            sError = Karteien.Grundeigentümer.Rechte.DeleteItems(parzID, m_ConnectGecko)
            If sError.Length <> 0 Then
                Return sError
            End If

            '> alle Besitzer der Hauptparzelle auflisten
            '-------------------------------------------------------------------------
            Dim sFilter = "betroffenesGrundstueck='" & uid & "'"
            ' Finds the RechtPerson rows whose betroffenesGrundstueck REF equals this parcel's
            ' TID.
            Dim foundRows_Berechtigte As DataRow() = mTableEigentümer.Select(sFilter)
            ' Neither branch returns an error directly. A failure inside is kept in
            ' m_ErrorBerechtigte and ends the import after this parcel. With no RechtPerson row, the parcel
            ' is owned only through rights of other parcels, which are followed recursively.
            m_ErrorBerechtigte = ""
            If foundRows_Berechtigte.Length = 0 Then
                '> für den Fall, wo nur Miteigentumsbeteilung aber kein Besitzer
                '------------------------------------------------------------------
                Call AddBerechtigteRekursive(pParzelleTopID:=parzID,
                                             pParzelle_TID:=uid,
                                             pParzelleIDÜber:=parzID)
            Else
                '> Besitzer erfassen
                '-------------------------------------------------------------------------
                Call CollectBerechtigte(parzID, foundRows_Berechtigte)
            End If
            If m_ErrorBerechtigte.Length <> 0 Then
                Return m_ErrorBerechtigte
            End If

        Next

        ' Reached only when every parcel was processed without error.
        Return String.Empty
    End Function

    '+++ CreateTableen +++
    '+++ CreateTableen +++
    '+++ CreateTableen +++

    Private Sub CreateTabelleParzellen(nodeList As Xml.XmlNodeList)
        ' Builds the parcel table; every column is a string, and columns with no matching child
        ' element stay DBNull.
        mTableGrundstücke = New DataTable("Parzellen")
        With mTableGrundstücke.Columns
            .Add("TID", Type.GetType("System.String"))
            .Add("ParzellenArt", Type.GetType("System.String"))
            .Add("EGRID", Type.GetType("System.String"))
            .Add("Nummer", Type.GetType("System.String"))
            .Add("SubKreis", Type.GetType("System.String"))
        End With

        Dim i As Integer
        For i = 0 To nodeList.Count - 1
            ' Only elements named GB2AV.Eigentumsverhaeltnis.Grundstueck become rows.
            If nodeList(i).Name <> "GB2AV.Eigentumsverhaeltnis.Grundstueck" Then
                Continue For
            End If

            Dim oNode = nodeList(i)
            Dim dr As DataRow = mTableGrundstücke.NewRow()

            dr.Item("TID") = GetAttribute(oNode, "TID")
            Dim ii As Integer = 0
            ' Art is read directly, while EGRID, Nummer and SubKreis sit two levels deeper, under
            ' Nummer/GB2AV.GrundstueckNummer; if several GrundstueckNummer children exist, the
            ' last value of each field wins.
            For ii = 0 To oNode.ChildNodes.Count - 1
                Select Case oNode.ChildNodes(ii).Name
                    Case "Art"
                        dr.Item("ParzellenArt") = oNode.ChildNodes(ii).InnerText
                    Case "Nummer"
                        Dim node As Xml.XmlNode = oNode.ChildNodes(ii)
                        '> Nummer 
                        '-------------------------------------------------------------------------
                        Dim iNummer As Integer
                        For iNummer = 0 To node.ChildNodes.Count - 1
                            If node.ChildNodes(iNummer).Name <> "GB2AV.GrundstueckNummer" Then
                                Continue For
                            End If

                            Dim iGB2AV As Integer
                            For iGB2AV = 0 To node.ChildNodes(iNummer).ChildNodes.Count - 1
                                Select Case node.ChildNodes(iNummer).ChildNodes(iGB2AV).Name
                                    Case "EGRID"
                                        dr.Item("EGRID") = node.ChildNodes(iNummer).ChildNodes(iGB2AV).InnerText
                                    Case "Nummer"
                                        dr.Item("Nummer") = node.ChildNodes(iNummer).ChildNodes(iGB2AV).InnerText
                                    Case "SubKreis"
                                        dr.Item("SubKreis") = node.ChildNodes(iNummer).ChildNodes(iGB2AV).InnerText
                                End Select
                            Next
                        Next

                End Select

            Next

            mTableGrundstücke.Rows.Add(dr)
        Next
        ' AcceptChanges marks all rows as unchanged; the table is only queried afterwards and
        ' never saved.
        mTableGrundstücke.AcceptChanges()

    End Sub

    ''' <summary>
    ''' One row per RechtPerson element. The two references come from the REF attribute of the child
    ''' elements, and Art and the share parts come from their inner text.
    ''' </summary>
    Private Sub CreateTableEigentümer(nodeList As Xml.XmlNodeList)
        mTableEigentümer = New DataTable("Eigentümer")
        With mTableEigentümer.Columns
            .Add("betroffenesGrundstueck", Type.GetType("System.String"))
            .Add("Berechtigter", Type.GetType("System.String"))
            .Add("Art", Type.GetType("System.String"))
            .Add("AnteilZaehler", Type.GetType("System.String"))
            .Add("AnteilNenner", Type.GetType("System.String"))
        End With

        Dim i As Integer
        For i = 0 To nodeList.Count - 1
            If nodeList(i).Name <> "GB2AV.Eigentumsverhaeltnis.RechtPerson" Then
                Continue For
            End If

            Dim oNode = nodeList(i)
            Dim dr As DataRow = mTableEigentümer.NewRow()

            Dim ii As Integer = 0
            For ii = 0 To oNode.ChildNodes.Count - 1
                Select Case oNode.ChildNodes(ii).Name
                    Case "betroffenesGrundstueck"
                        dr.Item("betroffenesGrundstueck") = GetAttribute(oNode.ChildNodes(ii), "REF")
                    Case "Berechtigter"
                        dr.Item("Berechtigter") = GetAttribute(oNode.ChildNodes(ii), "REF")
                    Case "Art"
                        dr.Item("Art") = oNode.ChildNodes(ii).InnerText
                    Case "AnteilZaehler"
                        dr.Item("AnteilZaehler") = oNode.ChildNodes(ii).InnerText
                    Case "AnteilNenner"
                        dr.Item("AnteilNenner") = oNode.ChildNodes(ii).InnerText
                End Select

            Next

            mTableEigentümer.Rows.Add(dr)
        Next

        mTableEigentümer.AcceptChanges()
    End Sub

    ''' <summary>
    ''' One row per RechtGrundstueck element, read the same way as the RechtPerson rows but without
    ''' an Art column.
    ''' </summary>
    Private Sub CreateTableMiteigentum(nodeList As Xml.XmlNodeList)
        mTableMiteigentum = New DataTable("RechtGrundstueck")
        With mTableMiteigentum.Columns
            .Add("betroffenesGrundstueck", Type.GetType("System.String"))
            .Add("berechtigtesGrundstueck", Type.GetType("System.String"))
            .Add("AnteilZaehler", Type.GetType("System.String"))
            .Add("AnteilNenner", Type.GetType("System.String"))
        End With

        Dim i As Integer
        For i = 0 To nodeList.Count - 1
            If nodeList(i).Name <> "GB2AV.Eigentumsverhaeltnis.RechtGrundstueck" Then
                Continue For
            End If

            Dim oNode = nodeList(i)
            Dim dr As DataRow = mTableMiteigentum.NewRow()

            Dim ii As Integer = 0
            For ii = 0 To oNode.ChildNodes.Count - 1
                Select Case oNode.ChildNodes(ii).Name
                    Case "betroffenesGrundstueck"
                        dr.Item("betroffenesGrundstueck") = GetAttribute(oNode.ChildNodes(ii), "REF")
                    Case "berechtigtesGrundstueck"
                        dr.Item("berechtigtesGrundstueck") = GetAttribute(oNode.ChildNodes(ii), "REF")
                    Case "AnteilZaehler"
                        dr.Item("AnteilZaehler") = oNode.ChildNodes(ii).InnerText
                    Case "AnteilNenner"
                        dr.Item("AnteilNenner") = oNode.ChildNodes(ii).InnerText
                End Select

            Next

            mTableMiteigentum.Rows.Add(dr)
        Next

        mTableMiteigentum.AcceptChanges()
    End Sub

    ''' <summary>
    ''' One row per Person element, keyed by its TID attribute.
    ''' </summary>
    Private Sub CreateTablePersonen(nodeList As Xml.XmlNodeList)
        mTablePersonen = New DataTable("Personen")
        With mTablePersonen.Columns
            .Add("TID", Type.GetType("System.String"))
            .Add("Name", Type.GetType("System.String"))
            .Add("Vorname", Type.GetType("System.String"))
            .Add("Strasse", Type.GetType("System.String"))
            .Add("Hausnummer", Type.GetType("System.String"))
            .Add("PLZ", Type.GetType("System.String"))
            .Add("Ortschaft", Type.GetType("System.String"))
            .Add("Land", Type.GetType("System.String"))

            .Add("Art", Type.GetType("System.String"))
            .Add("Sitz", Type.GetType("System.String"))

            .Add("Geburtsjahr", Type.GetType("System.String"))
            .Add("Geburtsmonat", Type.GetType("System.String"))
            .Add("Geburtstag", Type.GetType("System.String"))
        End With

        Dim i As Integer
        For i = 0 To nodeList.Count - 1
            If nodeList(i).Name <> "GB2AV.Eigentumsverhaeltnis.Person" Then
                Continue For
            End If

            Dim oNode = nodeList(i)
            Dim dr As DataRow = mTablePersonen.NewRow()

            dr.Item("TID") = GetAttribute(oNode, "TID")
            Dim ii As Integer = 0
            For ii = 0 To oNode.ChildNodes.Count - 1
                Try
                    ' The child element name is used directly as the column name; a child without
                    ' a matching column throws and is ignored by the Catch, so only the columns
                    ' defined above are kept.
                    dr.Item(oNode.ChildNodes(ii).Name) = oNode.ChildNodes(ii).InnerText
                Catch

                End Try

            Next

            mTablePersonen.Rows.Add(dr)
        Next

        mTablePersonen.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Reads GemeinschaftTeilhaber elements as pairs of community REF and member REF.
    ''' </summary>
    Private Sub CreateTableGemeinschaften(nodeList As Xml.XmlNodeList)
        mTableGemeinschaften = New DataTable("Gemeinschaften")
        With mTableGemeinschaften.Columns
            .Add("Gemeinschaft", Type.GetType("System.String"))
            .Add("Teilhaber", Type.GetType("System.String"))
        End With

        Dim i As Integer
        For i = 0 To nodeList.Count - 1
            If nodeList(i).Name <> "GB2AV.Eigentumsverhaeltnis.GemeinschaftTeilhaber" Then
                Continue For
            End If

            Dim oNode = nodeList(i)
            Dim dr As DataRow = mTableGemeinschaften.NewRow()

            Dim ii As Integer = 0
            For ii = 0 To oNode.ChildNodes.Count - 1
                Select Case oNode.ChildNodes(ii).Name
                    Case "Gemeinschaft"
                        dr.Item("Gemeinschaft") = GetAttribute(oNode.ChildNodes(ii), "REF")
                    Case "Teilhaber"
                        dr.Item("Teilhaber") = GetAttribute(oNode.ChildNodes(ii), "REF")
                End Select
            Next

            mTableGemeinschaften.Rows.Add(dr)
        Next

        mTableGemeinschaften.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Follows parcel-to-parcel rights downward from a parcel without direct owners. pParzelleTopID
    ''' is the imported parcel under which every right is filed, pParzelle_TID is the TID whose
    ''' RechtGrundstueck rows are followed, and pParzelleIDÜber is the database ID one level above.
    ''' For example, take parcel A with TID t1 and no owners, a right t1&lt;-t2, and parcel B with
    ''' TID t2 owned by person P. This saves a right with ParzelleID=A, Über=A, Unter=B and P's
    ''' address ID, plus an owner row linking B to P.
    ''' </summary>
    Private Sub AddBerechtigteRekursive(ByVal pParzelleTopID As String, ByVal pParzelle_TID As String, ByVal pParzelleIDÜber As String)
        Dim sFilter = "betroffenesGrundstueck='" & pParzelle_TID & "'"
        Dim foundRows_GrundstückRecht_BetroffeneParzelle As DataRow() = mTableMiteigentum.Select(sFilter)
        For Each drMiteigentum As DataRow In foundRows_GrundstückRecht_BetroffeneParzelle
            Dim berechtigtesGrundstueck = Check.IsVar(drMiteigentum.Item("berechtigtesGrundstueck"))

            sFilter = "TID='" & berechtigtesGrundstueck & "'"
            Dim foundRows_GrundstückBerechtigter As DataRow() = mTableGrundstücke.Select(sFilter) ' kann Berechtigter Parzelle sein?
            ' A holder TID that is not a parcel row is followed one step further, with the same
            ' upper parcel ID.
            If foundRows_GrundstückBerechtigter.Length = 0 Then
                Call AddBerechtigteRekursive(pParzelleTopID, berechtigtesGrundstueck, pParzelleIDÜber)

                Continue For
            End If

            For Each drHauptparzelle As DataRow In foundRows_GrundstückBerechtigter
                Dim uid = Check.IsVar(drHauptparzelle.Item("TID"))

                Dim sParzG_ParzID = Check.IsVar(drHauptparzelle.Item("EGRID"))
                Dim sColumn_ParzID = Check.IsVar(drHauptparzelle.Item("Nummer"))     'alt "Page 2039", neu "Page 2039-B"
                Dim sColumn_Kreis = Check.IsVar(drHauptparzelle.Item("SubKreis"))
                Dim sParzArt As String = Check.IsVar(drHauptparzelle.Item("ParzellenArt"))

                '> Für Kanton Bern mit "-B"-Parzellen
                '-------------------------------------------------------------------------
                Dim parzID_Untergeordnet As String = sColumn_ParzID
                If Me.m_geckoParamsBako.BakoParzelleIdExtend = True Then
                    ' A holding parcel without Kreis is skipped, as in the main loop.
                    If sColumn_Kreis.Length = 0 Or sColumn_Kreis = "0" Then
                        ' A parcel without Kreis here is skipped, as in the main loop.
                        Continue For
                    End If
                    Dim strParzID As New Karteien.Parzelle.ConfigID
                    Dim aParts As Karteien.Parzelle.ConfigID.Parts = strParzID.Concat(sColumn_ParzID, sColumn_Kreis, m_geckoParamsBako)
                    If aParts.HasError = True Then
                        Return
                    End If
                    parzID_Untergeordnet = aParts.ParzelleID
                End If

                sFilter = "betroffenesGrundstueck='" & uid & "'"
                Dim foundRows_EigentümerPlus As DataRow() = mTableEigentümer.Select(sFilter)

                ' A holding parcel without owners gets a right on the placeholder contact and is
                ' then followed deeper, becoming the new upper parcel.
                If foundRows_EigentümerPlus.Length = 0 Then
                    Dim sErrorRecht As String = AddGrundstückRecht(pParzelleTopID, pParzelleIDÜber, parzID_Untergeordnet, "", drMiteigentum)
                    If sErrorRecht.Length <> 0 Then
                        m_ErrorBerechtigte = sErrorRecht
                        Return
                    End If

                    Call AddBerechtigteRekursive(pParzelleTopID, uid, parzID_Untergeordnet)
                Else
                    For Each drEigentümer As DataRow In foundRows_EigentümerPlus
                        Dim berechtigterPerson As String = Check.IsVar(drEigentümer.Item("Berechtigter"))

                        sFilter = "TID='" & berechtigterPerson & "'"
                        Dim foundRows_Personen As DataRow() = mTablePersonen.Select(sFilter)
                        ' Only references that match exactly one Person row are stored; unlike
                        ' CollectBerechtigte, this path does not expand communities into their
                        ' members.
                        If foundRows_Personen.Length <> 1 Then
                            Continue For
                        End If

                        Dim person As DataRow = foundRows_Personen(0)
                        Dim PersonMitVornamen As GravisPerson = CollectDataPerson(person)
                        Dim resAdrSave As Import.resultAdrSave = SaveRecordAdresse(berechtigterPerson, PersonMitVornamen)
                        If resAdrSave.ErrMsg.Length <> 0 Then
                            m_ErrorBerechtigte = resAdrSave.ErrMsg
                            Return
                        End If

                        Dim adrID As String = resAdrSave.AdressID
                        Dim sErrorRecht As String = AddGrundstückRecht(pParzelleTopID, pParzelleIDÜber, parzID_Untergeordnet, adrID, drMiteigentum)
                        If sErrorRecht.Length <> 0 Then
                            m_ErrorBerechtigte = sErrorRecht
                            Return
                        End If

                        ' The owner row goes to the holding parcel (parzID_Untergeordnet), not to
                        ' the imported top parcel.
                        Dim sError As String = SaveRecordEigentümer(parzID_Untergeordnet, adrID, drEigentümer)
                        If sError.Length <> 0 Then
                            m_ErrorBerechtigte = sError
                            Return
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Handles parcels with direct owners. For each RechtPerson row, it builds a list that starts
    ''' with the Berechtigter TID and is followed by the member TIDs of any community with that TID,
    ''' then saves the list.
    ''' </summary>
    Private Sub CollectBerechtigte(ByVal strParzelleID As String, ByVal foundRows_Berechtigte As DataRow())
        For Each dr As DataRow In foundRows_Berechtigte
            Dim sError As String
            Dim berechtigter As String = Check.IsVar(dr.Item("Berechtigter"))
            Dim alEigentümer As ArrayList = AddEigentümer_Person(dr)

            'alle Bestandteile der Gemeinschaft suchen
            If mTableGemeinschaften IsNot Nothing Then
                ' A Berechtigter that is a single person has no rows here, so its list keeps one
                ' entry.
                Dim sFilter = "Gemeinschaft='" & berechtigter & "'"
                Dim foundRows As DataRow() = mTableGemeinschaften.Select(sFilter)
                For Each drGemein As DataRow In foundRows
                    alEigentümer.Add(Check.IsVar(drGemein.Item("Teilhaber")))
                Next
            End If

            sError = SaveEigentümer_PersonToDb(strParzelleID, dr, alEigentümer)
            If sError.Length <> 0 Then
                ' The first error stops the remaining owners of this parcel and is passed to the
                ' caller through m_ErrorBerechtigte.
                m_ErrorBerechtigte = sError
                Exit Sub
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns a new list whose first entry is the Berechtigter TID; SaveEigentümer_PersonToDb
    ''' relies on index 0 being the RechtPerson's own reference.
    ''' </summary>
    Private Function AddEigentümer_Person(dr As DataRow) As ArrayList
        Dim berechtigter As String = Check.IsVar(dr.Item("Berechtigter"))            'UID RechtPerson
        Dim sArt As String = Check.IsVar(dr.Item("Art"))

        Dim iAnteilZähler As Integer = 0
        If Check.IsInteger(dr.Item("AnteilZaehler")) = True Then
            iAnteilZähler = dr.Item("AnteilZaehler")
        End If

        Dim iAnteilNenner As Integer = 0
        If Check.IsInteger(dr.Item("AnteilNenner")) = True Then
            iAnteilNenner = dr.Item("AnteilNenner")
        End If

        Dim alEigentümer As New ArrayList
        alEigentümer.Add(berechtigter)
        Return alEigentümer
    End Function

    ''' <summary>
    ''' Index 0 is saved with the Art and share of the RechtPerson row; every later entry is a
    ''' community member, saved as "Miteigentum1" with share 1/(Count-1). For example, a community
    ''' with 3 members gives Count 4, so each member gets 1/3.
    ''' </summary>
    Private Function SaveEigentümer_PersonToDb(pParzelleID As String, berechtigter As DataRow, alEigentümer As ArrayList) As String
        For i As Integer = 0 To alEigentümer.Count - 1
            Dim berechtigterPerson As String = Check.IsVar(alEigentümer(i))

            Dim sFilter = "TID='" & berechtigterPerson & "'"
            Dim foundRows_Personen As DataRow() = mTablePersonen.Select(sFilter)
            ' Entries that do not match exactly one Person row are skipped; this is the case, for
            ' example, when the community itself has no Person element while its members do.
            If foundRows_Personen.Length <> 1 Then
                Continue For
            End If

            Dim person As DataRow = foundRows_Personen(0)
            Dim PersonMitVornamen As GravisPerson = CollectDataPerson(person)
            Dim resAdrSave As Import.resultAdrSave = SaveRecordAdresse(berechtigterPerson, PersonMitVornamen)
            If resAdrSave.ErrMsg.Length <> 0 Then
                Return resAdrSave.ErrMsg
            End If

            Dim adrID As String = resAdrSave.AdressID

            ' Each entry gets its own address lookup or creation before its owner row is saved,
            ' and the first error stops the list.
            If i = 0 Then
                Dim sError As String = SaveRecordEigentümer(pParzelleID, adrID, berechtigter)
                If sError.Length <> 0 Then
                    Return sError
                End If
            Else
                Dim sTxt As String = "Miteigentum1"
                Dim iName As Integer = 1
                Dim iNumb As Integer = alEigentümer.Count - 1
                Dim sError As String = SaveRecordEigentümer(pParzelleID, adrID, Nothing, sTxt, iName, iNumb)
                If sError.Length <> 0 Then
                    Return sError
                End If
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Saves one parcel-to-parcel right under the imported parcel. Callers pass the returned
    ''' message on through m_ErrorBerechtigte.
    ''' </summary>
    Private Function AddGrundstückRecht(ByVal pParzelleTopID As String, ByVal pParzelleUeberID As String, ByVal pParzelleUnterID As String, ByVal pAdressID As String, ByVal dr As DataRow) As String
        ' Share parts that Check.IsInteger rejects, including empty values, are saved as 0.
        Dim iAnteilZähler As Integer = 0
        If Check.IsInteger(dr.Item("AnteilZaehler")) = True Then
            iAnteilZähler = dr.Item("AnteilZaehler")
        End If

        Dim iAnteilNenner As Integer = 0
        If Check.IsInteger(dr.Item("AnteilNenner")) = True Then
            iAnteilNenner = dr.Item("AnteilNenner")
        End If
        ' An empty address ID means the holder is a parcel, so the placeholder contact created in
        ' DoImportEigentümer is used.
        If pAdressID.Length = 0 Then
            pAdressID = "Eigentumsverhaeltnis.RechtGrundstueck"
        End If

        ' The right is filed under the top parcel and records the upper and lower parcel IDs of
        ' this step in the chain.
        Dim rechtItem As New Karteien.Grundeigentümer.Rechte.Item
        With rechtItem
            .ID = ""
            .ParzelleID = pParzelleTopID
            .ParzelleÜber_ID = pParzelleUeberID
            .ParzelleUnter_ID = pParzelleUnterID
            .AdressID = pAdressID
            .AnteilZähler = iAnteilZähler
            .AnteilNenner = iAnteilNenner
        End With

        Dim sError As String = ""
        sError = rechtItem.Save(m_BenutzerID, m_ConnectGecko)
        If sError.Length <> 0 Then
            Return sError
        End If

        ' For the placeholder, the lower parcel also gets an owner row pointing at the placeholder
        ' contact, with the same share as the right.
        If pAdressID = "Eigentumsverhaeltnis.RechtGrundstueck" Then
            Dim item As New Karteien.Grundeigentümer.Eigentümer.Item
            With item
                .EigentümerID = pAdressID
                .ParzelleID = pParzelleUnterID
                .AnteilZähler = iAnteilZähler
                .AnteilNenner = iAnteilNenner
            End With

            sError = item.Save(m_BenutzerID, m_ConnectGecko)
            If sError.Length <> 0 Then
                Return sError
            End If
        End If
        Return ""
    End Function

    '+++ Analyse +++
    '+++ Analyse +++
    '+++ Analyse +++

    Private Function GetAttribute(pNode As Xml.XmlNode, pAttributeName As String) As String
        ' Linear scan over the attributes that returns the first exact name match, or an empty
        ' string when the attribute is missing.
        Dim sREF As String = ""

        Dim i As Integer = 0
        For i = 0 To pNode.Attributes.Count - 1
            If pNode.Attributes(i).Name = pAttributeName Then
                sREF = pNode.Attributes(i).Value
                Exit For
            End If
        Next

        Return sREF
    End Function

    ''' <summary>
    ''' Copies the Personen columns into a GravisPerson. The birth date is joined as day.month.year
    ''' exactly as written in the file, so 5, 3 and 1950 give "5.3.1950".
    ''' </summary>
    Private Function CollectDataPerson(drPerson As DataRow) As GravisPerson
        Dim strPerson As GravisPerson

        strPerson.Name = Check.IsVar(drPerson.Item("Name"))
        strPerson.Vorname = Check.IsVar(drPerson.Item("Vorname"))
        strPerson.Strasse = Check.IsVar(drPerson.Item("Strasse"))
        strPerson.Hausnummer = Check.IsVar(drPerson.Item("Hausnummer"))
        strPerson.PLZ = Check.IsVar(drPerson.Item("PLZ"))
        strPerson.Ortschaft = Check.IsVar(drPerson.Item("Ortschaft"))
        strPerson.Sitz = Check.IsVar(drPerson.Item("Sitz"))
        Dim geburtsjahr As String = Check.IsVar(drPerson.Item("Geburtsjahr"))
        Dim geburtsmonat As String = Check.IsVar(drPerson.Item("Geburtsmonat"))
        Dim geburtstag As String = Check.IsVar(drPerson.Item("Geburtstag"))
        If geburtsjahr.Length <> 0 And geburtsmonat.Length <> 0 And geburtstag.Length <> 0 Then
            strPerson.Geburtsdatum = geburtstag & "." & geburtsmonat & "." & geburtsjahr
        End If

        Return strPerson
    End Function

    ''' <summary>
    ''' Looks for one existing address, in this order: by external number in ADRNREXT2; then, for a
    ''' natural person (non-empty Vorname), by first name, last name and birth date, or, for any
    ''' other person, by BEZ1 and ORT equal to Sitz; and finally, for natural persons only, by first
    ''' name, last name and PLZ. A step counts only when it finds exactly one row, and Nothing tells
    ''' the caller to create a new address.
    ''' </summary>
    Private Function GetKontakt(pAdressNrExtern As String, oPerson As GravisPerson) As Karteien.Adresse.Item
        Dim bNatürlichePerson As Boolean = False
        If oPerson.Vorname.Length <> 0 Then
            bNatürlichePerson = True
        End If

        Dim sFilter As String
        ' Single quotes are doubled so that values containing an apostrophe keep the filter syntax
        ' intact.
        sFilter = "Adresse.ADRNREXT2='" + Replace(pAdressNrExtern, "'", "''") + "'"   ' sFilterGrav 
        Dim clsAdrs As New Karteien.Adresse.Items
        clsAdrs.Read(sFilter, "", m_ConnectGecko, Nothing)
        ' A unique match on the external number wins at once; more than one match ends the search
        ' with Nothing, without trying the name-based steps.
        If clsAdrs.List.Count = 1 Then
            Return clsAdrs.List.Item(0)
        ElseIf clsAdrs.List.Count > 1 Then

        Else
            If bNatürlichePerson = True Then
                Dim StrVollzug As String = oPerson.Strasse
                If oPerson.Hausnummer.Length <> 0 Then
                    StrVollzug = StrVollzug & " " & oPerson.Hausnummer
                End If

                sFilter = "Adresse.RUFNAME='" + Replace(oPerson.Vorname, "'", "''") + "'"
                sFilter = sFilter & " And Adresse.NACHNAME='" + Replace(oPerson.Name, "'", "''") + "'"
                sFilter = sFilter & " And Adresse.GEBDATUM='" + Replace(oPerson.Geburtsdatum, "'", "''") + "'"

            Else
                sFilter = "Adresse.BEZ1='" + Replace(oPerson.Name, "'", "''") + "'"
                sFilter = sFilter & " And Adresse.ORT='" + Replace(oPerson.Sitz, "'", "''") + "'"

            End If

            clsAdrs.Read(sFilter, "", m_ConnectGecko, Nothing)
            If clsAdrs.List.Count = 1 Then
                Return clsAdrs.List.Item(0)
            End If

            '> Suche ohne Strasse
            If bNatürlichePerson = True Then
                sFilter = "Adresse.RUFNAME='" + Replace(oPerson.Vorname, "'", "''") + "'"
                sFilter = sFilter & " And Adresse.NACHNAME='" + Replace(oPerson.Name, "'", "''") + "'"
                sFilter = sFilter & " And Adresse.PLZ='" + Replace(oPerson.PLZ, "'", "''") + "'"

                clsAdrs.Read(sFilter, "", m_ConnectGecko, Nothing)
                If clsAdrs.List.Count = 1 Then
                    Return clsAdrs.List.Item(0)
                End If
            End If

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' With a RechtPerson row, the ownership type is mapped from its Art through GetEigentumsart
    ''' with "NSP", and the row's shares override the optional arguments. With Nothing, the passed
    ''' type and shares are saved as given.
    ''' </summary>
    Private Function SaveRecordEigentümer(ByVal pParzelleID As String, ByVal pAdresseID As String, berechtiger As DataRow, Optional ByVal pEigentumsart As String = "", Optional ByVal iAnteilZähler As Integer = 0, Optional ByVal iAnteilNenner As Integer = 0) As String
        If berechtiger IsNot Nothing Then
            Dim sArt As String = Check.IsVar(berechtiger.Item("Art"))
            pEigentumsart = Karteien.Grundeigentümer.GetEigentumsart("NSP", sArt)
            If Check.IsInteger(berechtiger.Item("AnteilZaehler")) = True Then
                iAnteilZähler = berechtiger.Item("AnteilZaehler")
            End If
            If Check.IsInteger(berechtiger.Item("AnteilNenner")) = True Then
                iAnteilNenner = berechtiger.Item("AnteilNenner")
            End If
        End If

        Dim clsEignt As New Karteien.Grundeigentümer.Eigentümer.Item
        With clsEignt
            .ParzelleID = pParzelleID
            .EigentümerID = pAdresseID
            .EigentumsArt = pEigentumsart
            .AnteilZähler = iAnteilZähler
            .AnteilNenner = iAnteilNenner
        End With

        Dim sError As String = clsEignt.Save(m_BenutzerID, m_ConnectGecko)
        Return sError
    End Function

    ''' <summary>
    ''' Returns the address ID together with an error message. A matched address is reused and left
    ''' unchanged; otherwise a new address is created under a fresh ID from Db.GetNewID, which is
    ''' returned even if the save fails.
    ''' </summary>
    Private Function SaveRecordAdresse(ByVal pAdressNrExtern As String, ByVal oPerson As GravisPerson) As Import.resultAdrSave
        'Adresse-Daten:
        Dim bAddressExisting As Boolean, clsAdrs As Karteien.Adresse.Item

        Dim rValue As New Import.resultAdrSave
        rValue.ErrMsg = ""
        rValue.AdressID = ""
        Dim strAdresseID As String = ""
        bAddressExisting = False

        clsAdrs = GetKontakt(pAdressNrExtern, oPerson)
        If clsAdrs Is Nothing Then
            strAdresseID = Global.gecko.lib.Data.Db.GetNewID()

        Else
            strAdresseID = clsAdrs.ID
            bAddressExisting = True

        End If

        rValue.AdressID = strAdresseID
        If bAddressExisting = False Then
            Dim bNatürlichePerson As Boolean = False
            If oPerson.Vorname.Length <> 0 Then
                bNatürlichePerson = True
            End If

            clsAdrs = New Karteien.Adresse.Item
            With clsAdrs
                .ID = strAdresseID
                ' Stores the file's person TID on the new address.
                .AdressNrGravis = pAdressNrExtern
                .TYP = "Z"         'Person
                Dim strNachname, strVorname, strBez1 As String, strStrasse As String
                strNachname = oPerson.Name
                strVorname = oPerson.Vorname
                ' For Name X and Vorname Y, Suchbegriff becomes "X Y" and FullName becomes "Y X";
                ' without Vorname, both are just X.
                strBez1 = strNachname
                If strVorname.Length <> 0 Then
                    strBez1 = strNachname & " " & strVorname
                End If

                .Versand = True
                .Suchbegriff = strBez1
                If bNatürlichePerson Then
                    .Rufname = strVorname
                    .Nachname = strNachname
                    .FullName = strVorname & " " & strNachname
                Else
                    .FullName = strNachname
                End If

                strStrasse = oPerson.Strasse
                ' The street is set only when present, with the house number appended after a
                ' space.
                If strStrasse.Length <> 0 Then
                    If oPerson.Hausnummer.Length <> 0 Then
                        strStrasse = strStrasse & " " & oPerson.Hausnummer
                    End If
                    .Strasse = strStrasse
                End If

                .PLZ = oPerson.PLZ
                .Ort = oPerson.Ortschaft
                .RecordAdd = True
            End With

            Dim sError As String = clsAdrs.Save(m_BenutzerID, m_ConnectGecko)
            rValue.ErrMsg = sError
        End If

        Return rValue
    End Function

#Region "Parzelle"
    ''' <summary>
    ''' Creates or updates the parcel with the given database ID. An existing parcel (exactly one
    ''' match) only gets its EGRID replaced, and only when the new one is non-empty. Any other count
    ''' is saved as a new parcel with Status "1" and the given EGRID. Exceptions are returned as the
    ''' message text.
    ''' </summary>
    Private Function SaveRecordParzelle(ByVal pParzelleID As String, ByVal pEGRID As String) As String
        Dim sError As String = ""
        Try
            Dim clsItem As New Karteien.Parzelle.Item
            Dim clsItems As New Karteien.Parzelle.Items

            Dim sCriteria = "ID='" & Replace(pParzelleID, "'", "''") & "'"
            clsItems.Read(sCriteria, False, "", m_ConnectGecko)
            If clsItems.List.Count = 1 Then
                '> update
                '---------------------------------------------------------------------------------------------------------
                clsItem = clsItems.List.Item(0)

                If pEGRID.Length <> 0 Then
                    clsItem.EGRID = pEGRID
                End If
            Else
                If m_geckoParamsBako.BakoParzelleIdExtend = True Then
                    '> für Kt Bern: Konkatinierung von Parzelle+Kreis
                    '------------------------------------------------------------------------------------------------------
                    Dim clsParzID As New Karteien.Parzelle.ConfigID
                    ' With the extended ID, Split recovers the number and Kreis from the combined
                    ' ID; a Kreis of 0 is stored as an empty GrundbuchNr, and a Split error leaves
                    ' both fields unset.
                    Dim aParts As Karteien.Parzelle.ConfigID.Parts = clsParzID.Split(pParzelleID, m_geckoParamsBako)
                    If aParts.HasError = False Then
                        clsItem.KatasterNr = aParts.ParzelleNr
                        clsItem.GrundbuchNr = aParts.ParzelleKreisNr.ToString
                        If clsItem.GrundbuchNr = "0" Then
                            clsItem.GrundbuchNr = ""
                        End If
                    End If
                End If

                clsItem.Status = "1"
                clsItem.EGRID = pEGRID
            End If

            clsItem.ID = pParzelleID
            ' An empty Objektart is set to "10"; a value already set on an existing parcel is
            ' kept.
            If clsItem.Objektart.Length = 0 Then
                clsItem.Objektart = "10" 'Grundstück
            End If

            ' Saved with the Gravis source system ID, under the import user.
            sError = clsItem.Save(Karteien.Parzelle.Item.FremdsystemID.Gravis, m_BenutzerID, m_ConnectGecko)

        Catch ex As Exception
            sError = ex.Message.ToString
        End Try

        Return sError
    End Function
#End Region

End Class
End Namespace
