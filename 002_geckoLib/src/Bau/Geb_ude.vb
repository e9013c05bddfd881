' Keeps the links between a case (FALLID plus ZNR), its parcels and its buildings in table
' PenParzGeb, and reads them back joined with parcel, case-header and building data. Every query
' is built as SQL text, with each string value passed through SqlWert, and runs through the
' gecko.lib.Data.Db helpers; writes use RecAdd or DbsExecuteNoneQuery, whose returned text is
' empty on success and is passed on unchanged. The read queries skip rows whose LC column is 'J'.
' The bulk Add picks building-entry records by the case's BfS code and hands each one to the
' single Add, which inserts only when no link with the same four keys exists. GetItems merges the
' link rows with building-entry details and then adds one empty row for each parcel of the case
' that has no link.
Imports gecko.[lib].Karteien
Imports gecko.[lib].Karteien.GebEingang
Imports gecko.[lib].Karteien.Parzelle

Namespace Bau

Public Class Gebäude

#Region "DB Definition: PenParzGeb"

    ''' <summary>
    ''' Table name put into every statement, so all methods here read and write the same table.
    ''' </summary>
    Const cTableName As String = "PenParzGeb"
    ''' <summary>
    ''' Column names used to build SQL and to index DataRows, so a renamed column only has to change
    ''' here.
    ''' </summary>
    Public Structure DefTbl
        Const FALLID = "FALLID"
        Const ZNR = "ZNR"
        Const GEBID = "GEBID"
        Const GEBNR = "GEBNR"
        Const PARZNR = "PARZNR"

        Const BENUTZER = "BENUTZER"
        Const MDATUM = "MDATUM"
        Const LC = "LC"

        ''' <summary>
        ''' A Visual Basic structure must declare at least one instance field, so this private field
        ''' lets the structure compile while it only carries constants.
        ''' </summary>
        Private Dummy As String
    End Structure

#End Region

#Region "Funktionen"

    ''' <summary>
    ''' Wert für SQL-Text (Hochkommas verdoppelt).
    ''' </summary>
    Private Shared Function SqlWert(ByVal pWert As String) As String
        ' Nothing becomes an empty string, so the statement gets '' instead of failing on the
        ' Replace call.
        If (pWert Is Nothing) Then Return String.Empty
        ' Doubles each quote so the value stays inside its quoted literal, for example a'b becomes
        ' a''b.
        Return pWert.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Anzahl Items (Gebäude), die der Parzelle zugeordnet sind.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="parzelleID"></param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ItemsCount(ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleID As String, ByVal connectString As String) As Integer

        ' Counts matching rows by loading them and taking the list length; the selected LC column
        ' itself is not read.
        Dim mySql As String = "SELECT LC"
        mySql &= " FROM " & cTableName
        mySql &= " WHERE FALLID='" & SqlWert(fallID) & "'"
        mySql &= " AND ZNR='" & SqlWert(fallZNR) & "'"
        mySql &= " AND PARZNR='" & SqlWert(parzelleID) & "'"

        mySql &= " AND LC<>'J'"
        Dim myAL As ArrayList = gecko.[lib].Data.Db.LoadDataArray(mySql, connectString)

        ' A Nothing result from LoadDataArray gives -1, so callers can tell a failed load from
        ' zero links.
        If (Not (myAL Is Nothing)) Then
            Return myAL.Count
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Returns the cases linked to one building number on one parcel, together with each case's
    ''' BEZ, BEREICH, EINGANG and ABSCHLUSS from PenKopf.
    ''' </summary>
    Public Shared Function GetGesuche(ByVal pGebäudeNr As String, ByVal pParzelleID As String, ByVal connectString As String) As DataTable

        Dim mySql As String = "Select " & cTableName & ".FALLID, " & cTableName & ".ZNR,"
        mySql &= " PenKopf.BEZ, PenKopf.BEREICH, PenKopf.EINGANG, PenKopf.ABSCHLUSS"
        mySql &= " From " & cTableName & ", PenParz, PenKopf"
        ' Joins the link table to PenParz on case, version and parcel ID, and to PenKopf on case
        ' ID and version, so only links whose parcel and case header both exist are returned.
        mySql &= " Where (" & cTableName & ".FALLID=PenParz.FALLID) And (" & cTableName & ".ZNR=PenParz.ZNR)"
        mySql &= " And (" & cTableName & ".PARZNR=PenParz.ID)"
        mySql &= " And (" & cTableName & ".FALLID=PenKopf.ID) And (" & cTableName & ".ZNR=PenKopf.ZNR)"

        mySql &= " And PenParz.ID='" & SqlWert(pParzelleID) & "'"
        mySql &= " And " & cTableName & ".GEBNR='" & SqlWert(pGebäudeNr) & "'"

        mySql &= " And " & cTableName & ".LC<>'J'"
        ' Sorting by GEBNR first has no effect on order while the filter above fixes a single
        ' GEBNR, so rows in effect come out by case and version.
        mySql &= " Order By " & cTableName & ".GEBNR, " & cTableName & ".FALLID, " & cTableName & ".ZNR"

        Dim myDT As DataTable = Data.Db.GetDataTable(mySql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)

        Return myDT

    End Function

    ''' <summary>
    ''' DataTable mit Gebäuden, die der Arbeit zugeordnet sind.
    ''' PARZNR GEBID GEBNR EGID GSTAT
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ToTable(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String _
                                   , Optional ByVal pParzelleID As String = "") As DataTable

        ' Takes parcel and building ID from the link table and number, EGID and status from
        ' Gebaeude; the inner join drops links whose GEBID has no Gebaeude row.
        Dim mySql As String = "SELECT " & cTableName & "." & DefTbl.PARZNR
        mySql &= ", " & cTableName & "." & DefTbl.GEBID
        mySql &= ", Gebaeude.GEBNR"
        mySql &= ", Gebaeude.EGID"
        mySql &= ", Gebaeude.GSTAT"

        mySql &= " FROM " & cTableName
        mySql &= " INNER JOIN Gebaeude ON (" & cTableName & "." & DefTbl.GEBID _
               & "=Gebaeude.ID)"

        mySql &= " WHERE " & cTableName & "." & DefTbl.FALLID & "='" & SqlWert(fallID) & "'"
        mySql &= " AND " & cTableName & "." & DefTbl.ZNR & "='" & SqlWert(fallZNR) & "'"

        mySql &= " AND " & cTableName & "." & DefTbl.LC & "<>'J'"

        ' An empty parcel ID leaves out this filter and returns the buildings of every parcel of
        ' the case.
        If (pParzelleID.Length <> 0) Then
            mySql &= " AND " & cTableName & "." & DefTbl.PARZNR & "='" & SqlWert(pParzelleID) & "'"
        End If

        mySql &= " ORDER BY " & cTableName & "." & DefTbl.PARZNR _
               & ",Gebaeude.GEBNR"

        Dim myDT As DataTable = gecko.[lib].Data.Db.GetDataTable(mySql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)

        '[Evtl. Helper]
        If (Not (myDT Is Nothing)) Then
            Dim myDR As DataRow
            For Each myDR In myDT.Rows
                If (gecko.[lib].Runtime.Check.IsVar(myDR("EGID")) = "0") Then
                    myDR("EGID") = ""
                End If
                myDR("GSTAT") = gecko.[lib].Karteien.Gebäude.StatusName(gecko.[lib].Runtime.Check.IsVar(myDR("GSTAT")), True)
            Next myDR
        End If

        Return myDT
    End Function

    ''' <summary>
    ''' Gebäude (GEBNR, EGID, STATUS BEZ) in Arbeit mit Parzellen.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="connectString"></param>
    ''' <param name="pParzelleID">Parzelle (optional). Falls leer, alle Parzellen von Arbeit; falls bestimmt -> nur diese Parzelle.</param>
    ''' <param name="pSetFriendlyColumnName">True=Änderung Columnnamen GEBNR u.a. (Vorsicht Update!); False (Default)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetItems(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String _
                                    , Optional ByVal pParzelleID As String = "", Optional ByVal pSetFriendlyColumnName As Boolean = False) As DataTable

        '- Gebäude-Eingang lesen, aber als DataTable (bereits zugeordnete selektieren -> dann aus Tabelle entfernen)
        '- Tabelle ergänzen mit fehlenden Parzellen

        Dim myActDT As New DataTable
        ' Builds the result table by hand so that link rows and rows for parcels without links
        ' share the same six string columns.
        With myActDT
            .Columns.Add(DefTbl.PARZNR, Type.GetType("System.String"))
            .Columns.Add(DefTbl.GEBNR, Type.GetType("System.String"))
            .Columns.Add("BEZ", Type.GetType("System.String"))
            .Columns.Add("EGID", Type.GetType("System.String"))
            .Columns.Add("STATUS", Type.GetType("System.String"))
            .Columns.Add(DefTbl.GEBID, Type.GetType("System.String"))
        End With

        '- Gebäude-Eingang
        Dim myDT As DataTable = gecko.[lib].Karteien.GebEingang.GetGebäudeByParzelle("", "", connectString)

        Dim myZugeordnet As String = ""
        '- Link anzeigen Gebäude (nur mit Referenz)
        Dim mySql As String = "SELECT " & DefTbl.PARZNR
        mySql &= ", " & DefTbl.GEBID
        mySql &= ", " & DefTbl.GEBNR

        mySql &= " FROM " & cTableName

        mySql &= " WHERE " & DefTbl.FALLID & "='" & SqlWert(fallID) & "'"
        mySql &= " AND " & DefTbl.ZNR & "='" & SqlWert(fallZNR) & "'"
        If (pParzelleID.Length <> 0) Then
            mySql &= " AND " & DefTbl.PARZNR & "='" & SqlWert(pParzelleID) & "'"
        End If

        mySql &= " AND " & DefTbl.LC & "<>'J'"

        mySql &= " ORDER BY " & DefTbl.PARZNR & ", " & DefTbl.GEBNR

        ' Reads the raw link rows of the case; building details are filled from the building-entry
        ' table below instead of a database join.
        Dim myDT_PZGEB As DataTable = gecko.[lib].Data.Db.GetDataTable(mySql, connectString, gecko.[lib].Data.Db.ConnectionType.Missing)

        Dim myParzelle As String
        Dim myGebäudeID As String
        Dim myGebäudeVersNr As String
        Dim myDR As DataRow
        If (Not myDT_PZGEB Is Nothing) Then

            For Each myDR In myDT_PZGEB.Rows
                myParzelle = gecko.[lib].Runtime.Check.IsVar(myDR(DefTbl.PARZNR))
                myGebäudeID = gecko.[lib].Runtime.Check.IsVar(myDR(DefTbl.GEBID))
                myGebäudeVersNr = gecko.[lib].Runtime.Check.IsVar(myDR(DefTbl.GEBNR))

                '- Adresse, EGID, Status finden in DataTable
                Dim myGebäudeBEZ As String = ""
                Dim myGebäudeStatus As String = ""
                Dim myGebäudeEGID As String = ""
                ' Without building-entry data, the row is still added with empty address, EGID and
                ' status.
                If (Not myDT Is Nothing) Then

                    Dim mySql2 As String = "GEBID='" & SqlWert(myGebäudeID) & "'"
                    ' Finds the building-entry rows with this building ID, sorted by EINGNR, and
                    ' uses only the first one for address, EGID and status.
                    Dim myDRFound() As DataRow = myDT.Select(mySql2, "EINGNR")

                    If (myDRFound.Length <> 0) Then
                        ' The address is GSTR and GEINR joined by one space, so when both are
                        ' empty BEZ is a single space.
                        myGebäudeBEZ = gecko.[lib].Runtime.Check.IsVar(myDRFound(0)("GSTR"))
                        myGebäudeBEZ &= " " & gecko.[lib].Runtime.Check.IsVar(myDRFound(0)("GEINR"))

                        myGebäudeEGID = gecko.[lib].Runtime.Check.IsVar(myDRFound(0)("EGID"))
                        ' EGID "0" is shown as empty, the same as in ToTable.
                        If (myGebäudeEGID = "0") Then
                            myGebäudeEGID = ""
                        End If

                        myGebäudeStatus = gecko.[lib].Karteien.Gebäude.StatusName(gecko.[lib].Runtime.Check.IsVar(myDRFound(0)("GSTAT")), True)
                    End If

                End If

                Dim myActDR As DataRow
                myActDR = myActDT.NewRow

                myActDR("PARZNR") = myParzelle
                myActDR("GEBNR") = myGebäudeVersNr
                myActDR("BEZ") = myGebäudeBEZ
                myActDR("EGID") = myGebäudeEGID
                myActDR("STATUS") = myGebäudeStatus
                myActDR("GEBID") = myGebäudeID

                myActDT.Rows.Add(myActDR)

                '- Gebäude-Eingang reduzieren durch Marke
                myZugeordnet &= "'" & SqlWert(myParzelle) & "', "
            Next myDR

            ' Cuts the final ", " and adds brackets, for example parcels A and B give "'A', 'B', "
            ' and then "('A', 'B')".
            If (myZugeordnet.Length <> 0) Then
                '- Die letzten 2 Zeichen abschneiden
                myZugeordnet = myZugeordnet.Substring(0, myZugeordnet.Length - 2)
                myZugeordnet = "(" & myZugeordnet & ")"
            End If

        End If

        '- Parzellen-Verweise ergänzen (Parzellen ohne Zuordnung)
        mySql = "Select ID As Parzelle From PenParz"
        mySql &= " Where " & DefTbl.FALLID & "='" & SqlWert(fallID) & "'"
        mySql &= " And " & DefTbl.ZNR & "='" & SqlWert(fallZNR) & "'"

        ' With no linked parcels the exclusion is left out, so every parcel of the case gets an
        ' empty row.
        If (myZugeordnet.Length <> 0) Then
            mySql &= " And ID Not In " & myZugeordnet
        End If

        mySql &= " Order By ID"

        Dim myPAL As ArrayList = gecko.[lib].Data.Db.LoadDataArray(mySql, connectString)

        If (Not myPAL Is Nothing) Then
            If (myPAL.Count <> 0) Then
                ' Each remaining parcel gets one row with every column except PARZNR empty, placed
                ' after all the link rows.
                For I As Integer = 0 To myPAL.Count - 1
                    Dim myPALParzelle As String = gecko.[lib].Runtime.Check.IsVar(myPAL.Item(I))
                    Dim myNewDR As DataRow
                    myNewDR = myActDT.NewRow
                    myNewDR(DefTbl.PARZNR) = myPALParzelle
                    myNewDR(DefTbl.GEBNR) = String.Empty
                    myNewDR("BEZ") = String.Empty
                    myNewDR("EGID") = String.Empty
                    myNewDR("STATUS") = String.Empty
                    myNewDR(DefTbl.GEBID) = String.Empty

                    myActDT.Rows.Add(myNewDR)
                Next I
            End If
        End If

        '- Kolonnennamen, sofern gewünscht (Korrektur ev. Obsolete DBS)
        If (pSetFriendlyColumnName) Then
            ' The renamed and removed columns break later lookups by DefTbl names on the returned
            ' table, and AcceptChanges marks all rows as unchanged.
            With myActDT
                .Columns(DefTbl.GEBNR).ColumnName = "Gebäude-Nr."
                .Columns("BEZ").ColumnName = "Adresse"
                .Columns("STATUS").ColumnName = "Status"
                .Columns.Remove(DefTbl.PARZNR)
                .Columns.Remove(DefTbl.GEBID)
                .AcceptChanges()
            End With
        End If

        Return myActDT
    End Function

    ''' <summary>
    ''' Setzt Referenz Gebäude.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="parzelleID"></param>
    ''' <param name="gebäudeVersNr"></param>
    ''' <param name="gebäudeID"></param>
    ''' <param name="connectString"></param>
    ''' <returns>Leer=OK; sonst Fehlertext</returns>
    ''' <remarks></remarks>
    Public Shared Function SetGebäudeReferenz(ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleID As String _
                                              , ByVal gebäudeVersNr As String, ByVal gebäudeID As String _
                                              , ByVal connectString As String) As String

        ' Checks run before any SQL is built, so each missing key returns its message and the
        ' database is not touched.
        If (parzelleID.Length = 0 Or parzelleID = "0") Then Return "Parzelle nicht definiert"
        If (gebäudeVersNr.Length = 0) Then Return "Gebäude-Vers.-Nr. nicht definiert"
        If (gebäudeID.Length = 0) Then Return "ID Gebäude nicht definiert"

        Dim mySql As String
        ' Sets GEBID on every link row matching case, version, parcel and building number; when
        ' none matches, nothing changes and the Db helper's result is returned.
        mySql = "UPDATE " & cTableName
        mySql &= " SET " & DefTbl.GEBID & "='" & SqlWert(gebäudeID) & "'"
        mySql &= " WHERE " & DefTbl.FALLID & "='" & SqlWert(fallID) & "'"
        mySql &= " AND " & DefTbl.ZNR & "='" & SqlWert(fallZNR) & "'"
        mySql &= " AND " & DefTbl.PARZNR & "='" & SqlWert(parzelleID) & "'"
        mySql &= " AND " & DefTbl.GEBNR & "='" & SqlWert(gebäudeVersNr) & "'"

        Dim myErg As String = gecko.[lib].Data.Db.DbsExecuteNoneQuery(mySql, connectString)

        Return myErg
    End Function

    ''' <summary>
    ''' Verweise setzen Gebäude-Parzelle falls fehlend. Basis: Gebäude-Eingang. Setzt Parzelle-Gesuch.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="alParzelle">WN der Parzellen der Arbeit. Falls Leer -> alle Parzellen</param>
    ''' <param name="benutzerID"></param>
    ''' <param name="connectString"></param>
    ''' <returns>Leer=Alles OK sonst Fehlertext</returns>
    ''' <remarks></remarks>
    Public Shared Function Add(ByVal fallID As String, ByVal fallZNR As String _
                               , ByVal alParzelle() As String _
                               , ByVal benutzerID As String, ByVal connectString As String) As String

        '----------------------------------------------------------------------------------------------------------------
        'Gebäude selektieren, welche für die Selektion (BfS) zugelassen sind
        '----------------------------------------------------------------------------------------------------------------
        Dim myCodeBfS As String = Statistik8.Projekt.GetCodeBfsArbeit(fallID, fallZNR, connectString)
        ' Without a BfS code for the case, no building is linked and success is returned.
        If (myCodeBfS.Length = 0) Then Return String.Empty

        Dim myParzellenListe As String = ""
        ' Trims each parcel ID and joins them as quoted items, for example {" 12 ", "7"} gives
        ' "'12','7',", and then "('12','7')" once the last comma is cut.
        For i As Integer = 0 To alParzelle.Length - 1
            myParzellenListe += "'" & SqlWert(alParzelle(i).Trim) & "',"
        Next i

        If (myParzellenListe.Length <> 0) Then
            myParzellenListe = myParzellenListe.Substring(0, myParzellenListe.Length - 1)
            myParzellenListe = "(" & myParzellenListe & ")"
        Else
            ' An empty list takes the case's parcels, as Statistik8.Gebäude.Add does.
            myParzellenListe = Dossier.GetBauParzellen1(fallID, fallZNR, True, connectString)
        End If

        ' Building-entry records with GSTAT 1007, 1008 or 1009 are never linked.
        Dim myWhere As String = "Gebaeude.PARZNR IN " & myParzellenListe
        myWhere &= " AND Gebaeude.GSTAT NOT IN ('1007', '1008', '1009')"

        ' The BfS code decides the EGID filter: the first group takes only buildings with EGID
        ' '0', '-' or '--', the second group only the others, and any other code adds no EGID
        ' filter.
        If (myCodeBfS = "6001" Or myCodeBfS = "4 - Neubau ohne Abbruch" Or
            myCodeBfS = "3 - Neubau mit Abbruch") Then
            myWhere &= " AND Gebaeude.EGID IN ('0', '-', '--')"

        ElseIf (myCodeBfS = "6002" Or myCodeBfS = "6007" Or
                myCodeBfS = "5 - Umbau, Erweiterung usw." Or
                myCodeBfS = "7 - Abbruch oder Abgang") Then
            myWhere &= " AND Gebaeude.EGID NOT IN ('0', '-', '--')"
        End If

        '----------------------------------------------------------------------------------------------------------------
        Dim myGebE As New GebEingang.Items
        ' Loads the building-entry records matching the filter; an empty result is success with
        ' nothing added.
        myGebE.Read_TOCHECK(myWhere, String.Empty, connectString, False, False)
        If (myGebE.List.Count = 0) Then Return String.Empty

        Dim myGebEItem As GebEingang.Item
        For Each myGebEItem In myGebE.List
            ' Each record is passed to the single Add with the duplicate check turned on, so
            ' running this again does not add a link a second time.
            Dim myErg As String = Add(fallID, fallZNR, myGebEItem.Gebäude.ParzelleID, myGebEItem.GebäudeID, myGebEItem.Gebäude.VersNr, True, benutzerID, connectString)

            ' The first failure stops the loop and returns its message, and links added before it
            ' stay in the table.
            If (myErg.Length <> 0) Then
                Return myErg

            End If
        Next myGebEItem

        Return String.Empty

    End Function

    ''' <summary>
    ''' Add wenn gleiche Parzelle+Gebäude noch nicht vorhanden (oder optional ohne Prüfung). Setzt Parzelle-Gesuch.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="parzelleID"></param>
    ''' <param name="gebäudeID">Datensatz Tabelle Gebäude. ACHTUNG: 1:n-Zuordnung (Bestehendes (Alt-)Gebäude hat evtl. mehr Gebäude-Nr.)</param>
    ''' <param name="gebäudeVersNr">Gebäude-Versicherungs-Nr. gem. Gebäude-Eingang. Wird als Referenz gespeichert (GEBID leer/0 bei Neubauten)</param>
    ''' <param name="checkIfExisting">True=mit Check ob schon zugeordnet; False=ohne Check</param>
    ''' <param name="benutzerID"></param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    ''' <remarks>Strikte 1:1-Zuordnung (d.h. zur ID Gebäude wird Nr. Gebäude-Eingang gespeichert)</remarks>
    Public Shared Function Add(ByVal fallID As String, ByVal fallZNR As String _
                               , ByVal parzelleID As String, ByVal gebäudeID As String, ByVal gebäudeVersNr As String, ByVal checkIfExisting As Boolean _
                               , ByVal benutzerID As String, ByVal connectString As String) As String

        '- Check Exists
        Dim myMandColumnAssNames() As String = New String() {DefTbl.FALLID, DefTbl.ZNR, DefTbl.PARZNR, DefTbl.GEBID}
        Dim myMandDataValues() As String = New String() {fallID, fallZNR, parzelleID, gebäudeID}

        Dim myColumnAssNames() As String = New String() {DefTbl.FALLID, DefTbl.ZNR, DefTbl.PARZNR, DefTbl.GEBID, DefTbl.GEBNR}
        Dim myDataValues() As String = New String() {fallID, fallZNR, parzelleID, gebäudeID, gebäudeVersNr}

        Dim myErg As String = String.Empty
        If (checkIfExisting) Then
            ' When a matching row exists, empty text is returned and nothing is written, the same
            ' as a successful insert.
            If (gecko.[lib].Data.Db.RecIsAdded(cTableName, myMandColumnAssNames, myMandDataValues, connectString, Nothing)) Then Return myErg
            ' Inserts all five key columns plus the building number, with benutzerID passed to
            ' RecAdd.
            myErg = gecko.[lib].Data.Db.RecAdd(cTableName, myColumnAssNames, myDataValues, benutzerID, connectString, False)
        Else
            myErg = gecko.[lib].Data.Db.RecAdd(cTableName, myColumnAssNames, myDataValues, benutzerID, connectString, False)
        End If

        Return myErg
    End Function

    ''' <summary>
    ''' Deletes the case's links for a parcel, a building ID or both; a key left empty widens the
    ''' delete.
    ''' </summary>
    Public Shared Function Delete(ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleID As String, ByVal gebäudeID As String, ByVal connectString As String) As String

        '- Check
        If (parzelleID.Length = 0 And gebäudeID.Length = 0) Then Return "Weder PARZNR noch GEBID definiert."

        '- Delete
        Dim mySql As String
        mySql = "DELETE FROM " & cTableName

        mySql &= " WHERE " & DefTbl.FALLID & "='" & SqlWert(fallID) & "'"
        mySql &= " AND " & DefTbl.ZNR & "='" & SqlWert(fallZNR) & "'"

        ' With only a building ID given, the links of that building on every parcel of the case
        ' are deleted, for example parzelleID "" and gebäudeID "X" removes every X link of the
        ' case.
        If (parzelleID.Length <> 0) Then
            mySql &= " AND " & DefTbl.PARZNR & "='" & SqlWert(parzelleID) & "'"
        End If
        If (gebäudeID.Length <> 0) Then
            mySql &= " AND " & DefTbl.GEBID & "='" & SqlWert(gebäudeID) & "'"
        End If

        Dim myErg As String = gecko.[lib].Data.Db.DbsExecuteNoneQuery(mySql, connectString)

        Return myErg
    End Function

    ''' <summary>
    ''' Deletes links by building number instead of building ID, and only rows whose GEBID is '-' or
    ''' '--', so links with a real building ID stay.
    ''' </summary>
    Public Shared Function DeleteByGebäudeNr(ByVal fallID As String, ByVal fallZNR As String, ByVal parzelleID As String, ByVal gebäudeVersNr As String, ByVal connectString As String) As String

        '-- Für Löschung ohne Gebäude. Löscht nur -/-- und wenn keine Zuordnung.

        '- Check
        If (parzelleID.Length = 0 And gebäudeVersNr.Length = 0) Then Return "Weder PARZNR noch GEBNR definiert."

        '- Delete
        Dim mySql As String
        mySql = "DELETE FROM " & cTableName

        mySql &= " WHERE " & DefTbl.FALLID & "='" & SqlWert(fallID) & "'"
        mySql &= " AND " & DefTbl.ZNR & "='" & SqlWert(fallZNR) & "'"

        If (parzelleID.Length <> 0) Then
            mySql &= " AND " & DefTbl.PARZNR & "='" & SqlWert(parzelleID) & "'"
        End If
        ' The building-number filter is always added, even when only the parcel check above
        ' passed.
        mySql &= " AND GEBNR='" & SqlWert(gebäudeVersNr) & "'"
        mySql &= " AND GEBID IN ('-','--')"

        Dim myErg As String = gecko.[lib].Data.Db.DbsExecuteNoneQuery(mySql, connectString)

        Return myErg
    End Function

#End Region

End Class
End Namespace
