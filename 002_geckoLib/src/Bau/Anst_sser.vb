' Manages a building case's adjacent-owner rows in the PenVern table (rows with TYP 'A'): it reads
' them with a composed postal address, rebuilds them from parcel adjacency data, adds the owners
' of one adjacent parcel, updates mailing and return status, and deletes them. Every query is
' built as SQL text, with values escaped by SqlText, and run through Data.Db; each write method
' returns an empty string on success or a message. Add first takes a snapshot of the existing
' rows, deletes them, re-creates them from the adjacency lookup while keeping stored dates, notes
' and INFORM, and then restores snapshot rows that were not re-created. New rows go through
' Item.Save. An owner already present for the case gets INFORM '2', and Update leaves such rows
' alone.
Imports gecko.lib.Karteien.Adresse

Namespace Bau
  Public Class Anstösser
    ' Definitions-Struktur für Tabelle "PENVERN"
    ' --- Konstanten/Variablendefinition -------------------------------------------
    Friend Const cTableName As String = "PenVern"

    ''' <summary>
    ''' Holds the PenVern column names as constants. They are used as field lists for RecIsAdded and
    ''' RecAdd.
    ''' </summary>
    Public Structure DefTbl
      ''' <summary>
      ''' A VB Structure must declare at least one instance member, so this field exists only to
      ''' make the declaration legal.
      ''' </summary>
      Public dummy As String
      Public Const FALLID As String = "FALLID" ' 16 Stelliger Char               ndx  Kennziffer zu Baugesuch gehörend
      Public Const ZNR As String = "ZNR" ' 1 Stelliger Char                   ndx
      Public Const BAUPARZ As String = "BAUPARZ" ' 11 Stelliger Char              ndx  BauparzellenID
      Public Const PARZNR As String = "PARZNR" '                                    ndx  ParzellenID
      Public Const ID As String = "ID" ' 12 Stelliger Char               ndx  Adress ID
      Public Const TYP As String = "TYP" '                                    ndx  Immer A für Anstösser
      Public Const EDATUM As String = "EDATUM" '                                       Erfassungsdatum
      Public Const VERSANDT As String = "VERSANDT" '                                       Datum Mitteilung
      Public Const VERSAND As String = "VERSAND" ' 1 Stelliger Char                   J für versandt
      Public Const RETOURDT As String = "RETOURDT" '                                       Datum Mitteilung retour
      Public Const RETOUR As String = "RETOUR" ' 1 Stelliger Char                   J für retour
      Public Const INFORM As String = "INFORM" '                                    Kennziffer ob Betroffener Anstösser(1) oder nicht(2)
      Public Const BUCHTXT As String = "BUCHTXT" ' 64 Stelliger Char                  Notizfeld
      Public Const ANTEILNENNER As String = "ANTEILNENNER"
      Public Const ANTEILZAEHLER As String = "ANTEILZAEHLER"
      Public Const BEZ As String = "BEZ"
      Public Const BEZ1 As String = "BEZ1"
      Public Const STRASSE As String = "STRASSE"
      Public Const PLZ As String = "PLZ"
      Public Const ORT As String = "ORT"
    End Structure

    ''' <summary>
    ''' Get table with items of Anstösser for Dossier
    ''' </summary>
    ''' <returns>
    ''' Rows: PARZNR, POSTADR, ID, BAUPARZ.
    ''' </returns>
    Public Shared Function GetItems(
                            ByVal fallID As String,
                            ByVal fallZNR As String,
                            ByVal connectString As String,
                            Optional ByVal pParzelleID As String = "",
                            Optional ByVal pParzelleAngrenzend As String = "",
                            Optional ByVal pSetFriendlyColumnName As Boolean = False) As DataTable
      ' Joins each PenVern row to its address by ID. It joins to Besitzer on two keys at once:
      ' PARZNR to Besitzer.ID and the owner ID to Besitzer.ID2. Only owner rows whose GULTIGBIS is
      ' '-' or '--' are kept, so an owner without such a Besitzer row for that parcel does not
      ' appear at all.
      Dim strSQL As String

      strSQL = "SELECT PenVern.ID, PenVern.BAUPARZ, PenVern.PARZNR, "
      strSQL &= "PenVern.INFORM, PenVern.RETOUR, PenVern.VERSAND, "
      strSQL &= "Besitzer.ART, "
      ' BEZ1 is aliased to ANSTOESSER_NAME, which is the first line of the composed address.
      ' POSTADR is selected only to be overwritten below.
      strSQL &= "Adresse.BEZ0, Adresse.BEZ1 As ANSTOESSER_NAME, Adresse.TYP, Adresse.REFID, Adresse.POSTADR, "
      strSQL &= "Adresse.BEZ2, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT"
      strSQL &= " From PenVern, Adresse, Besitzer"

      strSQL &= " Where (PenVern.ID=Adresse.ID)"
      strSQL &= " And (PenVern.PARZNR=Besitzer.ID) And (PenVern.ID=Besitzer.ID2)"
      strSQL &= " And PenVern.FALLID='" & SqlText(fallID) & "'"
      strSQL &= " And PenVern.ZNR='" & SqlText(fallZNR) & "'"
      strSQL &= " And PenVern.TYP='A'"
      strSQL &= " And Besitzer.GULTIGBIS In ('-', '--')"

      ' Both optional filters are skipped when empty. With neither set, the result holds every
      ' adjacent owner of the case across all building parcels.
      If pParzelleID.Length <> 0 Then
        strSQL &= " And PenVern.BAUPARZ='" & SqlText(pParzelleID) & "'"
      End If

      If pParzelleAngrenzend.Length <> 0 Then
        strSQL &= " And PenVern.PARZNR='" & SqlText(pParzelleAngrenzend) & "'"
      End If

      strSQL &= " Order By PenVern.BAUPARZ, PenVern.PARZNR, Adresse.BEZ1"

      ' Assigning to the function name makes this DataTable the return value. The loop below edits
      ' its rows in place.
      GetItems = Data.Db.GetDataTable(strSQL, connectString, Data.Db.ConnectionType.Missing)

      Dim strTemp As String, strM As String

      If GetItems Is Nothing = False Then
        For Each objRow As DataRow In GetItems.Rows
          strTemp = Runtime.Check.IsVar(objRow("ANSTOESSER_NAME"))
          ' The separator is a line break for letter-style addresses, or ", " for a one-line
          ' display. Example: name "Muster", street "Weg 1", PLZ "8000", ORT "Bern" gives "Muster,
          ' Weg 1, 8000 Bern" when friendly names are requested.
          strM = Environment.NewLine
          If pSetFriendlyColumnName = True Then strM = ", "

          'Name 2 Anstoss (Mehrzahl)
          If Runtime.Check.IsVar(objRow("BEZ2")).Length <> 0 Then
            ' The second name part is appended through Anschrift.ResolveNameZusatz, which receives
            ' BEZ0, BEZ2 and the separator. How the two are combined is decided there.
            strTemp &= Anschrift.ResolveNameZusatz(Runtime.Check.IsVar(objRow("BEZ0")),
                                                   Runtime.Check.IsVar(objRow("BEZ2")),
                                                   strM)
          End If

          'Strasse
          If Runtime.Check.IsVar(objRow("STRASSE")).Length <> 0 Then
            strTemp &= strM & Runtime.Check.IsVar(objRow("STRASSE"))
          End If

          'Postleitzahl und Ort
          If Runtime.Check.IsVar(objRow("ORT")).Length <> 0 Then
            ' PLZ is added only together with ORT. If ORT is empty, the postal code is dropped
            ' even when it is filled.
            strTemp &= strM & Runtime.Check.IsVar(objRow("PLZ")) & " " &
                       Runtime.Check.IsVar(objRow("ORT"))
          End If

          'Ansprechpartner
          If Runtime.Check.IsVar(objRow("ART")) = "Ansprechpartner" Then
            ' The label for the "Ansprechpartner" ownership kind is appended directly, with no
            ' separator in front of it.
            strTemp &= Karteien.Grundeigentümer.EigentumsartBezeichnung("Ansprechpartner")
          End If

          objRow("POSTADR") = strTemp
        Next
      End If

      ' Reduces the table to two display columns: PARZNR renamed to "Parzelle" and the composed
      ' address renamed to "EigentümerIn". The other 14 selected columns are removed.
      ' AcceptChanges then marks the POSTADR edits as unchanged.
      If pSetFriendlyColumnName = True AndAlso GetItems Is Nothing = False Then
        With GetItems
          .Columns("PARZNR").ColumnName = "Parzelle"
          .Columns("POSTADR").ColumnName = "EigentümerIn"
          .Columns.Remove("ID")
          .Columns.Remove("BAUPARZ")
          .Columns.Remove("INFORM")
          .Columns.Remove("RETOUR")
          .Columns.Remove("VERSAND")
          .Columns.Remove("ART")
          .Columns.Remove("BEZ0")
          .Columns.Remove("ANSTOESSER_NAME")
          .Columns.Remove("BEZ2")
          .Columns.Remove("STRASSE")
          .Columns.Remove("ORT")
          .Columns.Remove("PLZ")
          .Columns.Remove("TYP")
          .Columns.Remove("REFID")
          .AcceptChanges()
        End With
      End If
    End Function

    ''' <summary>
    ''' Get item anstösser
    ''' </summary>
    Public Shared Function GetItem(ByVal fallID As String,
                                   ByVal fallZNR As String,
                                   ByVal strAdressID As String,
                                   ByVal parzelleID As String,
                                   ByVal connectString As String) As DataRow
      Dim strSQL As String
      Dim dtb As DataTable

      ' Stays Nothing when the query fails or finds no row. Callers must check for Nothing.
      GetItem = Nothing

      strSQL = "SELECT PenVern.*"
      strSQL &= ", Adresse.BEZ1, Adresse.STRASSE, Adresse.ORT, Adresse.GULTIGBIS"
      strSQL &= " From PenVern, Adresse"

      strSQL &= " WHERE (PenVern.ID=Adresse.ID)"
      strSQL &= " And PenVern.FALLID='" & SqlText(fallID) & "'"
      strSQL &= " And PenVern.ZNR='" & SqlText(fallZNR) & "'"
      strSQL &= " And PenVern.TYP='A'"
      strSQL &= " And PenVern.ID='" & SqlText(strAdressID) & "'"
      strSQL &= " And PenVern.PARZNR='" & SqlText(parzelleID) & "'"
      strSQL &= " Order By PenVern.FALLID, PenVern.ZNR"
      strSQL &= ", PenVern.TYP, Adresse.BEZ"

      ' Filters on case, owner ID and adjacent parcel. If several rows still match (for example
      ' the same pair under different building parcels), only the first one in sort order is
      ' returned.
      dtb = Data.Db.GetDataTable(strSQL, connectString, Data.Db.ConnectionType.Missing)
      If dtb Is Nothing = False Then
        If dtb.Rows.Count <> 0 Then
          GetItem = dtb.Rows(0)
        End If
      End If
    End Function

    ''' <summary>
    ''' Add Anstösser dataset by parzelle
    ''' </summary>
    ''' <returns>Message (=Empty for Ok) on error</returns>
    ''' <remarks>
    ''' Für jeden Anstösser der Plannummer ('pAnstösserPlanID')
    ''' </remarks>
    Public Shared Function Add(ByVal pFallID As String,
                             ByVal pFallZNR As String,
                             ByVal pBauParzelleID As String,
                             ByVal pAnstösserPlanID As String,
                             ByVal benutzerID As String,
                             ByVal connectString As String) As String
      ' Rebuilds the adjacent-owner rows of a case, either for one building parcel or, when
      ' pBauParzelleID is empty, for all of them. Existing rows are read first so their
      ' user-entered state survives the delete and re-insert.
      Dim strSQL As String, dtbPenVern As DataTable, strTemp As String
      Dim dtbAnstösserParzelle As DataTable

      'Table PenVern einlesen
      strSQL = "SELECT BAUPARZ, PARZNR, ID, EDATUM, VERSANDT, RETOURDT, INFORM, BUCHTXT,"
      strSQL &= " ANTEILNENNER, ANTEILZAEHLER, BEZ, BEZ1, STRASSE, PLZ, ORT"
      strSQL &= " From PenVern"
      strSQL &= " Where FALLID='" & SqlText(pFallID) & "'"
      strSQL &= " And ZNR='" & SqlText(pFallZNR) & "'"
      strSQL &= " And TYP='A'"

      If pBauParzelleID.Length <> 0 Then
        strSQL &= " And BAUPARZ='" & SqlText(pBauParzelleID) & "'"
      End If

      dtbPenVern = Data.Db.GetDataTable(strSQL, connectString, Data.Db.ConnectionType.Missing)
      ' If the snapshot cannot be read, the method returns success without deleting or adding
      ' anything.
      If dtbPenVern Is Nothing = True Then Return ""

      'Bestehende Anstösser dieser Parzelle löschen
      strTemp = Delete(pFallID, pFallZNR, pBauParzelleID, connectString)
      If strTemp.Length <> 0 Then Return strTemp

      'Anstösser Parzellen suchen
      Dim strBauParzIDs As String = String.Empty

      If pBauParzelleID.Length = 0 Then
        ' With no parcel given, the case's building parcels are fetched as a list string. A single
        ' given parcel is formatted the same way, as "('id')", so GetAnstösser receives one format
        ' in both cases.
        strBauParzIDs = Dossier.GetBauParzellen1(pFallID, pFallZNR, True, connectString, False, Nothing, Nothing)
      Else
        strBauParzIDs = "('" & SqlText(pBauParzelleID) & "')"
      End If

      dtbAnstösserParzelle = Nothing
      If strBauParzIDs.Length <> 0 Then
        dtbAnstösserParzelle = Karteien.AnstösserParzellen.GetAnstösser(strBauParzIDs, pAnstösserPlanID, connectString)
      End If

      ' A missing lookup result adds no new rows, and the snapshot rows are restored below.
      If dtbAnstösserParzelle Is Nothing = True Then dtbAnstösserParzelle = New DataTable

      'Zu jeder Bauparzelle 
      Dim strAnstSets() As String = {}, strGrundAnstSets() As String, objRowPenVern As DataRow
      Dim strInform As String, dateErfasst As String, dateVersandt As String
      Dim dateRetour As String, strNotizen As String
      Dim objRowsSel() As DataRow, objRowPenVernSel As DataRow
      Dim strSearch As String, objRowAnstParz As DataRow, strVersand As String
      Dim objItem As Item
      Dim strBauParz As String, strAnstParz As String, strGrundAnst As String

      'Alle Anstösser der Bauparzelle definieren
      For Each objRowAnstParz In dtbAnstösserParzelle.Rows
        strBauParz = Runtime.Check.IsVar(objRowAnstParz("ID_BauParz"))
        strAnstParz = Runtime.Check.IsVar(objRowAnstParz("ID_ParzAnstoss"))
        ' An empty adjacent-parcel ID is stored and searched as "0". This keeps PARZNR non-empty,
        ' and the snapshot lookup below must use the same "0" to find the earlier row.
        If strAnstParz.Length = 0 Then strAnstParz = "0"
        strGrundAnst = Runtime.Check.IsVar(objRowAnstParz("ID_Besitzer"))

        strVersand = Runtime.Check.IsVar(objRowAnstParz("VERSAND"))

        ' Defaults for a newly found owner: INFORM comes from the lookup's VERSAND column, the
        ' capture date is today, and dates and notes are "-". The snapshot overrides all of these
        ' when it has a row for the same owner and adjacent parcel.
        strInform = strVersand
        dateErfasst = Runtime.gFormat.FormatDate(Convert.ToString(Date.Today), "")
        dateVersandt = "-"
        dateRetour = "-"
        strNotizen = "-"

        If dtbPenVern Is Nothing = False Then
          ' SqlText's doubled quotes also escape values in DataTable.Select filter syntax. Only
          ' the first matching snapshot row is used.
          strSearch = "ID='" & SqlText(strGrundAnst) & "'"
          strSearch &= " And PARZNR='" & SqlText(strAnstParz) & "'"
          objRowsSel = dtbPenVern.Select(strSearch)
          If objRowsSel.Length <> 0 Then
            objRowPenVernSel = objRowsSel(0)
            strInform = Runtime.Check.IsVar(objRowPenVernSel("INFORM"))
            dateErfasst = Runtime.Check.IsVar(objRowPenVernSel("EDATUM"))
            strNotizen = Runtime.Check.IsVar(objRowPenVernSel("BUCHTXT"))
            dateVersandt = Runtime.Check.IsVar(objRowPenVernSel("VERSANDT"))
            dateRetour = Runtime.Check.IsVar(objRowPenVernSel("RETOURDT"))
          End If
        End If

        strGrundAnstSets = {DefTbl.FALLID, DefTbl.ZNR, DefTbl.ID, DefTbl.TYP}
        strAnstSets = {pFallID, pFallZNR, strGrundAnst, "A"}

        ' Checked against the table as it is now, so it includes rows already saved earlier in
        ' this loop. Example: owner 42 bordering parcels P1 and P2 keeps its INFORM on the first
        ' row and gets "2" on the second. Update skips rows marked "2".
        If Data.Db.RecIsAdded(cTableName, strGrundAnstSets, strAnstSets, connectString, Nothing) = True Then
          strInform = "2"
        End If

        'Item nur mit Bauparz_ID und ID_Grunpar aufstellen.
        objItem = New Item
        With objItem
          .FallID = pFallID
          .FallZNR = pFallZNR
          .BauparzelleID = strBauParz
          .AngrenzendeParzelleID = strAnstParz
          .EigentümerID = strGrundAnst
          .DatumErfasst = dateErfasst
          .DatumVersandt = dateVersandt
          .DatumRetour = dateRetour
          .Inform = strInform
          .Notizen = strNotizen
          .AnteilNenner = Runtime.Check.IsVar(objRowAnstParz("ANTEILNENNER"))
          .AnteilZähler = Runtime.Check.IsVar(objRowAnstParz("ANTEILZAEHLER"))
          .EigentümerName = Runtime.Check.IsVar(objRowAnstParz("BesitzerName"))
          .EigentümerNameZusatz = Runtime.Check.IsVar(objRowAnstParz("BesitzerNameZusatz"))
          .EigentümerStrasse = Runtime.Check.IsVar(objRowAnstParz("STRASSE"))
          .EigentümerPLZ = Runtime.Check.IsVar(objRowAnstParz("PLZ"))
          .EigentümerOrt = Runtime.Check.IsVar(objRowAnstParz("ORT"))
        End With

        'Record add
        strTemp = objItem.Save(objItem, benutzerID, connectString)
        If strTemp.Length <> 0 Then Return strTemp

      Next

      'Do not search for Anstösser on Anstossparzelle.
      'Anstösser noch anderen Parzellen suchen
      For Each objRowPenVern In dtbPenVern.Rows
        strBauParz = Runtime.Check.IsVar(objRowPenVern("BAUPARZ"))
        strAnstParz = Runtime.Check.IsVar(objRowPenVern("PARZNR"))
        strGrundAnst = Runtime.Check.IsVar(objRowPenVern("ID"))

        strGrundAnstSets = {DefTbl.FALLID, DefTbl.ZNR, DefTbl.BAUPARZ,
                            DefTbl.PARZNR, DefTbl.ID, DefTbl.TYP}

        strAnstSets = {pFallID, pFallZNR, strBauParz,
                       strAnstParz, strGrundAnst,
                       "A"}

        If Data.Db.RecIsAdded(cTableName, strGrundAnstSets, strAnstSets, connectString, Nothing) = False Then
          objItem = New Item
          With objItem
            .FallID = pFallID
            .FallZNR = pFallZNR
            .BauparzelleID = strBauParz
            .AngrenzendeParzelleID = strAnstParz
            .EigentümerID = strGrundAnst
            .DatumErfasst = Runtime.Check.IsVar(objRowPenVern("EDATUM"))
            .DatumVersandt = Runtime.Check.IsVar(objRowPenVern("VERSANDT"))
            .DatumRetour = Runtime.Check.IsVar(objRowPenVern("RETOURDT"))
            .Inform = Runtime.Check.IsVar(objRowPenVern("INFORM"))
            .Notizen = Runtime.Check.IsVar(objRowPenVern("BUCHTXT"))
            .AnteilNenner = Runtime.Check.IsVar(objRowPenVern("ANTEILNENNER"))
            .AnteilZähler = Runtime.Check.IsVar(objRowPenVern("ANTEILZAEHLER"))
            .EigentümerName = Runtime.Check.IsVar(objRowPenVern("BEZ"))
            .EigentümerNameZusatz = Runtime.Check.IsVar(objRowPenVern("BEZ1"))
            .EigentümerStrasse = Runtime.Check.IsVar(objRowPenVern("STRASSE"))
            .EigentümerPLZ = Runtime.Check.IsVar(objRowPenVern("PLZ"))
            .EigentümerOrt = Runtime.Check.IsVar(objRowPenVern("ORT"))
          End With

          'Record add
          strTemp = objItem.Save(objItem, benutzerID, connectString)
          If strTemp.Length <> 0 Then Return strTemp
        End If
      Next

      Return ""
    End Function

    ''' <summary>
    ''' Save Anstösser (add or replace) with grundeigentümer from adress book
    ''' </summary>
    ''' <remarks>
    ''' Grundeigentümer laut 'Adressbuch' für Parzelle 'pParzelleIdAngrenzend' ermitteln
    ''' </remarks>
    Public Shared Function AddGrundeigentümerAngrenzend(ByVal pFallID As String, ByVal pFallZNR As String,
                                                        ByVal pBauparzelleID As String,
                                                        ByVal pParzelleIdAngrenzend As String,
                                                        ByVal pAnstösserPlanID As String,
                                                        ByVal benutzerID As String,
                                                        ByVal connectString As String) As String
      ' Adds every owner of one adjacent parcel, as listed by Karteien.Grundeigentümer, for the
      ' given building parcel. Calling it twice adds nothing new because of the full-key check
      ' below.
      Dim strGrundAnstSets() As String, strAnstSets() As String
      Dim strInform As String, strM As String
      Dim objGrundeigentümer As New Karteien.Grundeigentümer.Items

      objGrundeigentümer.Read(pParzelleIdAngrenzend, False, "", connectString)

      If objGrundeigentümer Is Nothing = False Then
        For Each objItemEigentümer As Karteien.Grundeigentümer.Item In objGrundeigentümer.List
          ' Entries with this EigentümerID value are not added as adjacent owners.
          If objItemEigentümer.EigentümerID = "Eigentumsverhaeltnis.RechtGrundstueck" Then Continue For
          ' Skips an owner already stored for exactly this building parcel and adjacent parcel.
          If Data.Db.RecIsAdded(cTableName, {DefTbl.FALLID, DefTbl.ZNR, DefTbl.BAUPARZ, DefTbl.PARZNR, DefTbl.ID, DefTbl.TYP},
                                {pFallID, pFallZNR, pBauparzelleID, pParzelleIdAngrenzend, objItemEigentümer.EigentümerID, "A"},
                                connectString, Nothing) = True Then Continue For

          strGrundAnstSets = {DefTbl.FALLID, DefTbl.ZNR, DefTbl.ID, DefTbl.TYP}
          strAnstSets = {pFallID, pFallZNR, objItemEigentümer.EigentümerID, "A"}
          strInform = "1"
          ' Same rule as in Add: an owner already present anywhere in the case is stored with
          ' INFORM "2" instead of "1".
          If Data.Db.RecIsAdded(cTableName, strGrundAnstSets, strAnstSets, connectString, Nothing) = True Then
            strInform = "2"
          End If

          Dim objItem As New Item
          With objItem
            .FallID = pFallID
            .FallZNR = pFallZNR
            .BauparzelleID = pBauparzelleID
            .AngrenzendeParzelleID = pParzelleIdAngrenzend
            .EigentümerID = objItemEigentümer.EigentümerID
            ' DatumVersandt and DatumRetour keep the constructor's empty strings, so Save stores
            ' VERSAND and RETOUR as "N".
            .DatumErfasst = Runtime.gFormat.FormatDate(Convert.ToString(Date.Today), "")
            .Inform = strInform
            .AnteilNenner = objItemEigentümer.EigentümerAnteilNenner.ToString
            .AnteilZähler = objItemEigentümer.EigentümerAnteilZähler.ToString
            .EigentümerName = objItemEigentümer.EigentümerName
            .EigentümerNameZusatz = objItemEigentümer.EigentümerNameZusatz
            .EigentümerStrasse = objItemEigentümer.EigentümerAdresseStrasse
            .EigentümerPLZ = objItemEigentümer.EigentümerAdressePLZ
            .EigentümerOrt = objItemEigentümer.EigentümerAdresseOrt
          End With

          strM = objItem.Save(objItem, benutzerID, connectString)
          If strM.Length <> 0 Then Return strM
        Next
      End If

      Return ""
    End Function

    ''' <summary>
    ''' Update
    ''' </summary>
    ''' <returns>Message (empty if Ok) on error</returns>
Public Shared Function Update(ByVal fallID As String,
                              ByVal fallZNR As String,
                              ByVal adressID As String,
                              ByVal mitteilungAm As String,
                              ByVal stellungAm As String,
                              ByVal anstösserSchreiben As Boolean,
                              ByVal notizen As String,
                              ByVal benutzerID As String,
                              ByVal connectString As String) As String
    ' Updates one owner's rows for the case across all its parcels, since there is no PARZNR
    ' filter. Rows with INFORM '2' are excluded.
    Dim strMsg As String, strSQL As String, strMitteilung As String, strStellung As String, strInform As String


    If fallID.Length = 0 Then Return "FallID nicht definiert"
    If fallZNR.Length = 0 Then Return "FallZNR nicht definiert"
    If adressID.Length = 0 Then Return "AdressID Eigentümer nicht definiert."
    ' Empty notes are stored as "-", which matches the placeholder Add uses for notes.
    If notizen.Length = 0 Then notizen = "-"

    strMitteilung = "N"
    ' Each date is validated independently. A valid date sets its flag to "J"; anything else
    ' stores "-" and "N". Example: mitteilungAm "abc" is written as VERSANDT '-' with VERSAND 'N'.
    If Runtime.Check.IsDate(mitteilungAm) = True Then
      strMitteilung = "J"
    Else
      mitteilungAm = "-"
    End If

    strStellung = "N"
    If Runtime.Check.IsDate(stellungAm) = True Then
      strStellung = "J"
    Else
      stellungAm = "-"
    End If

    ' INFORM becomes "1" when the owner is to be written to, and "0" otherwise.
    strInform = "0"
    If anstösserSchreiben = True Then strInform = "1"

    'Tabelle updaten
    strSQL = "UPDATE PenVern"
    strSQL &= " SET VERSANDT='" & SqlText(mitteilungAm) & "'"
    strSQL &= ", RETOURDT='" & SqlText(stellungAm) & "'"
    strSQL &= ", BUCHTXT='" & SqlText(notizen) & "'"
    strSQL &= ", VERSAND='" & strMitteilung & "'"
    strSQL &= ", RETOUR='" & strStellung & "'"
    strSQL &= ", INFORM='" & strInform & "'"
    ' The modification date is always formatted as dd.MM.yyyy, regardless of the current culture.
    strSQL &= ", MDATUM='" & Date.Today.ToString("dd.MM.yyyy") & "'"
    strSQL &= ", BENUTZER='" & SqlText(benutzerID) & "'"
    strSQL &= ", LC='N'"
    strSQL &= " WHERE FALLID='" & SqlText(fallID) & "'"
    strSQL &= " And ZNR='" & SqlText(fallZNR) & "'"
    strSQL &= " And ID='" & SqlText(adressID) & "'"
    strSQL &= " And TYP='A'"
    ' Rows marked as repeats of an owner (INFORM '2') keep their values, so only the owner's
    ' primary rows record mailing, return and notes.
    strSQL &= " And INFORM<>'2'"

    strMsg = Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

    Return strMsg
  End Function

    ''' <summary>
    ''' Update Datum
    ''' </summary>
    ''' <returns>On success string.Empty is returned. No error if record not found in the DB</returns>
    Public Shared Function UpdateDatumVersand(ByVal fallID As String,
                                          ByVal fallZNR As String,
                                          ByVal datum As String,
                                          ByVal connectString As String) As String
    ' Marks every TYP 'A' row of the case as mailed on the given date. Unlike Update, this
    ' includes rows with INFORM '2'. The date string is stored as given, without validation.
    Dim strMsg As String, strSQL As String

    strSQL = "UPDATE PenVern"
    strSQL &= " SET VERSANDT='" & SqlText(datum) & "'"
    strSQL &= ", VERSAND='J'"
    strSQL &= " WHERE FALLID='" & SqlText(fallID) & "'"
    strSQL &= " And ZNR='" & SqlText(fallZNR) & "'"
    strSQL &= " And TYP='A'"

    strMsg = Data.Db.DbsExecuteNoneQuery(strSQL, connectString)

    Return strMsg
  End Function

    ''' <summary>
    ''' Delete Anstösser
    ''' </summary>
    ''' <param name="deleteAdresseInAllParzellen">
    '''   Delete adresse in all parzellen
    '''   adressID must be set, parzelleID may be empty (string.Empty)</param>
    ''' <returns>On success Empty is returned. ('record does not exists' is not an error)</returns>
    Public Shared Function Delete(ByVal fallID As String,
                                  ByVal fallZNR As String,
                                  ByVal parzelleID As String,
                                  ByVal adressID As String,
                                  ByVal deleteAdresseInAllParzellen As Boolean,
                                  ByVal connectString As String) As String
    ' Deletes by adjacent parcel (PARZNR), by owner, or by both. Valid cases: parcel only removes
    ' all owners of that adjacent parcel; parcel and owner removes that pair; owner only is
    ' allowed only with deleteAdresseInAllParzellen and removes the owner everywhere in the case.
    Dim strMsg As String, strSql As String

    If fallID.Length = 0 Then Return "FallID nicht definiert"
    If fallZNR.Length = 0 Then Return "FallZNR nicht definiert"

    If parzelleID.Length = 0 And adressID.Length = 0 Then
      Return "Weder PARZNR noch ID Eigentümer definiert."
    End If

    ' The flag is checked only when no parcel is given. With a parcel set it has no effect.
    If parzelleID.Length = 0 AndAlso adressID.Length <> 0 AndAlso Not deleteAdresseInAllParzellen Then
      Return "PARZNR nicht definiert."
    End If

    strSql = "DELETE FROM PenVern"
    strSql &= " WHERE FALLID='" & SqlText(fallID) & "'"
    strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
    strSql &= " And TYP='A'"

    If parzelleID.Length <> 0 Then
      strSql &= " And PARZNR='" & SqlText(parzelleID) & "'"
    End If

    If adressID.Length <> 0 Then
      strSql &= " And ID='" & SqlText(adressID) & "'"
    End If

    strMsg = Data.Db.DbsExecuteNoneQuery(strSql, connectString)

    Return strMsg
  End Function

    ''' <summary>
    ''' Delete all items of anstösser for one bauparzelle
    ''' </summary>
    ''' <returns>Message (==empty for Ok) on error</returns>
    Public Shared Function Delete(ByVal fallID As String, ByVal fallZNR As String,
                                ByVal bauParzelleID As String, ByVal connectString As String) As String
    ' Deletes by building parcel (BAUPARZ), not by adjacent parcel. An empty bauParzelleID deletes
    ' every adjacent-owner row of the case.
    Dim strMsg As String, strSql As String

    strSql = "DELETE FROM PenVern"
    strSql &= " WHERE FALLID='" & SqlText(fallID) & "'"
    strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
    strSql &= " And TYP='A'"

    If bauParzelleID.Length <> 0 Then
      strSql &= " And BAUPARZ='" & SqlText(bauParzelleID) & "'"
    End If

    strMsg = Data.Db.DbsExecuteNoneQuery(strSql, connectString)

    Return strMsg
  End Function

    ''' <summary>
    ''' Escapes a value for use inside a quoted SQL literal
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
      ' Doubles single quotes so the value stays inside its quoted literal, e.g. "O'Brien" becomes
      ' "O''Brien". Nothing is returned unchanged, and VB's & operator concatenates it as an empty
      ' string.
      If value Is Nothing Then Return value
      Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Holds one PenVern row to be inserted. Fields are strings because RecAdd takes string values.
    ''' </summary>
    Friend Class Item
      Friend FallID As String
      Friend FallZNR As String
      Friend BauparzelleID As String
      Friend AngrenzendeParzelleID As String
      Friend AnteilNenner As String
      Friend AnteilZähler As String
      Friend DatumErfasst As String
      Friend DatumVersandt As String
      Friend DatumRetour As String
      Friend Inform As String
      Friend Notizen As String
      Friend EigentümerID As String
      Friend EigentümerName As String
      Friend EigentümerNameZusatz As String
      Friend EigentümerStrasse As String
      Friend EigentümerPLZ As String
      Friend EigentümerOrt As String


      Public Sub New()
        FallID = ""
        FallZNR = ""
        BauparzelleID = ""
        AngrenzendeParzelleID = ""
        ' Defaults: shares are "0" and INFORM is "1". Callers that do not set these fields insert
        ' a first-occurrence owner with no share.
        AnteilNenner = "0"
        AnteilZähler = "0"
        DatumErfasst = ""
        DatumVersandt = ""
        DatumRetour = ""
        Inform = "1"
        Notizen = ""
        EigentümerID = ""
        EigentümerName = ""
        EigentümerNameZusatz = ""
      EigentümerStrasse = ""
      EigentümerPLZ = ""
      EigentümerOrt = ""
      End Sub

      ''' <summary>
      ''' Inserts the item through Data.Db.RecAdd as type 'A'. The fields and values arrays must
      ''' stay in the same order: index 6 is VERSAND and index 8 is RETOUR.
      ''' </summary>
      Friend Function Save(ByVal pItem As Item, ByVal userLogin As String, ByVal connectString As String) As String
      Dim strMsg As String, strSearchFields() As String, strSearchData() As String

        strSearchFields = {DefTbl.FALLID, DefTbl.ZNR, DefTbl.ID, DefTbl.TYP}
        strSearchData = {pItem.FallID, pItem.FallZNR, pItem.EigentümerID, "A"}

        Dim strFields() As String
        Dim strValues() As String

        strFields = {
        DefTbl.FALLID, DefTbl.ZNR, DefTbl.ID, DefTbl.TYP,
        DefTbl.EDATUM, DefTbl.VERSANDT, DefTbl.VERSAND, DefTbl.RETOURDT,
        DefTbl.RETOUR, DefTbl.INFORM, DefTbl.BUCHTXT, DefTbl.PARZNR,
        DefTbl.BAUPARZ, DefTbl.ANTEILNENNER, DefTbl.ANTEILZAEHLER, DefTbl.BEZ,
        DefTbl.BEZ1, DefTbl.STRASSE, DefTbl.PLZ, DefTbl.ORT}
        strValues = {pItem.FallID, pItem.FallZNR, pItem.EigentümerID, "A",
                     pItem.DatumErfasst, pItem.DatumVersandt, "N", pItem.DatumRetour,
                     "N", pItem.Inform, pItem.Notizen, pItem.AngrenzendeParzelleID,
                     pItem.BauparzelleID, pItem.AnteilNenner.ToString, pItem.AnteilZähler.ToString, pItem.EigentümerName,
                     pItem.EigentümerNameZusatz, pItem.EigentümerStrasse, pItem.EigentümerPLZ, pItem.EigentümerOrt}

        ' The flags are derived from the dates rather than copied. Example: DatumVersandt "-"
        ' leaves VERSAND "N", while a parseable date sets it to "J".
        If Runtime.Check.IsDate(pItem.DatumVersandt) = True Then strValues(6) = "J"
        If Runtime.Check.IsDate(pItem.DatumRetour) = True Then strValues(8) = "J"

        strMsg = Data.Db.RecAdd(cTableName, strFields, strValues, userLogin, connectString, False)

        Return strMsg
      End Function
    End Class
  End Class

End Namespace
