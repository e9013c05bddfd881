' Reads and writes construction-project statistics for one case, identified by FALLID and ZNR,
' across BauPRO and its BauBuilding, BauBuildEnt and BauDwelling tables. Most methods build SQL
' text with quote-doubled literals from SqlText and run it through the runtime DataLayer on the
' caller's connection string. NeueGebäudeUndWohnungenUpdate reads the project row, calls
' NeueGebäudeUndWohnEinheiten to tally buildings and dwellings, and writes the six counts back.
' Close and ResetClose move the VERBUCHT flags of the project and its child tables in step.
' UpdateExportDatum and UpdateFlagNeu stamp the same tables, and the read-only properties share
' GetValue to fetch a single BauPRO column.
Imports gecko.lib.Karteien.Mandant
Imports gecko.lib.Bau.Statistik8.Projekt
Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Bau
  Partial Public Class Statistik8

    Partial Public Class Projekt

      ''' <summary>
      ''' Doubles every single quote so the value can sit inside a '...' SQL literal; for example
      ''' O'Brien becomes O''Brien. Nothing is returned unchanged, and concatenating Nothing with
      ''' &amp; yields an empty literal in VB.
      ''' </summary>
      Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
      End Function

      ''' <summary>
      ''' Tallies one case's buildings as with or without residential use, tallies the dwellings
      ''' that belong to those buildings, and counts which of each are finished. A "finished" count
      ''' rises only when statusBauprojekt is 6704 and the building status is 1004 or the dwelling
      ''' status is 3004. Both queries ignore link rows whose LC is 'J'.
      ''' </summary>
      Public Shared Function NeueGebäudeUndWohnEinheiten(fallID As String, fallZNR As String, statusBauprojekt As String, connectString As String) As Gebäudeeinheiten
        Dim dtbWhg As DataTable
        Dim sql As String
        Dim tblGeb As DataTable
        ' The six counters are set explicitly, so if either query returns Nothing the object still
        ' comes back with zeros for the part that was not counted.
        Dim dosobjGeb As New Gebäudeeinheiten
        dosobjGeb.NeueGebäudeMitWohnnutzungFertig = 0
        dosobjGeb.NeueGebäudeMitWohnnutzungTotal = 0
        dosobjGeb.NeueGebäudeOhneWohnnutzungFertig = 0
        dosobjGeb.NeueGebäudeOhneWohnnutzungTotal = 0
        dosobjGeb.NeueWohnungenFertig = 0
        dosobjGeb.NeueWohnungenTotal = 0
        ' First query: all dwellings of the case, with their building ID and status. The table is
        ' kept in memory and filtered per building below, so only two queries run, whatever the
        ' number of buildings.
        sql = "SELECT BauDwelling.GEBID," & "Wohnung.WSTAT"
        sql += " FROM BauDwelling"
        sql += " INNER JOIN Wohnung ON (BauDwelling.WHGID=Wohnung.ID)"
        sql += " WHERE BauDwelling.FALLID='" & SqlText(fallID) & "'"
        sql += " And BauDwelling.ZNR='" & SqlText(fallZNR) & "'"
        sql += " And BauDwelling.LC<>'J'"
        dtbWhg = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        sql = "SELECT BauBuilding.FALLID"
        sql += ", BauBuilding.ZNR"
        sql += ", BauBuilding.GEBID"
        sql += ", Gebaeude.GKAT"
        sql += ", Gebaeude.GSTAT"
        sql += " FROM BauBuilding"
        sql += " INNER JOIN Gebaeude ON (BauBuilding.GEBID=Gebaeude.ID)"
        sql += " WHERE BauBuilding.FALLID='" & SqlText(fallID) & "'"
        sql += " And BauBuilding.ZNR='" & SqlText(fallZNR) & "'"
        sql += " And BauBuilding.LC<>'J'"
        tblGeb = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        If Not (tblGeb Is Nothing) Then
          For Each drwGeb As DataRow In tblGeb.Rows
            Dim gebID As String
            Dim strFilter As String
            Dim gKategorie As String
            Dim gStatus As String
            Dim drwsWhg() As DataRow
            Dim drwWhg As DataRow
            Dim wStatus As String
            gebID = gecko.runtime.Format.ToString(drwGeb.Item("GEBID"))
            gStatus = gecko.runtime.Format.ToString(drwGeb.Item("GSTAT"))
            gKategorie = gecko.runtime.Format.ToString(drwGeb.Item("GKAT"))
            ' Buildings with status 1007 or 1009 are skipped entirely. Because the dwelling loop
            ' runs inside this loop, their dwellings are not counted either.
            If (gStatus = "1007") Or (gStatus = "1009") Then
              Continue For
            End If
            ' Categories 1060, 1010 and 1080 count as without residential use, and every other
            ' category counts as with it, an empty one included. Example: GKAT values 1010, 1020
            ' and empty give Ohne total 1 and Mit total 2.
            If (gKategorie = "1060") Or (gKategorie = "1010") Or (gKategorie = "1080") Then
              dosobjGeb.NeueGebäudeOhneWohnnutzungTotal += 1
              If (statusBauprojekt = "6704") And (gStatus = "1004") Then
                dosobjGeb.NeueGebäudeOhneWohnnutzungFertig += 1
              End If
            Else
              dosobjGeb.NeueGebäudeMitWohnnutzungTotal += 1
              If (statusBauprojekt = "6704") And (gStatus = "1004") Then
                dosobjGeb.NeueGebäudeMitWohnnutzungFertig += 1
              End If
            End If
            If Not (dtbWhg Is Nothing) Then
              ' The in-memory Select keeps only this building's dwellings. A dwelling whose GEBID
              ' matches no counted building is never counted.
              strFilter = "GEBID='" & gebID & "'"
              drwsWhg = dtbWhg.Select(strFilter)
              If Not (drwsWhg Is Nothing) Then
                For Each drwWhg In drwsWhg
                  dosobjGeb.NeueWohnungenTotal += 1
                  wStatus = gecko.runtime.Format.ToString(drwWhg.Item("WSTAT"))
                  ' Example: project status 6704 and one building with dwellings in status 3004
                  ' and 3001 give total +2 and finished +1. Under any other project status,
                  ' finished stays 0.
                  If (statusBauprojekt = "6704") And (wStatus = "3004") Then
                    dosobjGeb.NeueWohnungenFertig += 1
                  End If
                Next
              End If
            End If
          Next
        End If
        Return dosobjGeb
      End Function


      ''' <summary>
      ''' Recomputes the six counts and writes them to the case's project row. Returns the update's
      ''' error message on failure. Returns an empty string when no row was read, when the
      ''' ART/ARBEIT condition fails (then nothing is written), or when the update succeeds.
      ''' </summary>
      Public Shared Function NeueGebäudeUndWohnungenUpdate(fallID As String, fallZNR As String, connectString As String) As String
        Dim sql As String
        Dim drwBau As DataRow
        Dim arbeitBauprojekt As String
        Dim artOfProjekt As String
        Dim statusBauprojekt As String
        Dim objGeb As Gebäudeeinheiten
        sql = "SELECT BauPRO.ARBEIT"
        sql += ", BauPRO.ART"
        sql += ", BauPRO.KONTROLLE"
        sql += " FROM BauPRO"
        sql += " WHERE BauPRO.FALLID='" & SqlText(fallID) & "'"
        sql += " AND BauPRO.ZNR='" & SqlText(fallZNR) & "'"
        sql += " And BauPRO.LC<>'J'"
        ' KONTROLLE is read in the same row. Inside the branch it is passed on as the project
        ' status that decides what counts as finished.
        drwBau = gecko.runtime.DataLayer.GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)
        If Not (drwBau Is Nothing) Then
          arbeitBauprojekt = gecko.runtime.Format.ToString(drwBau.Item("ARBEIT"))
          artOfProjekt = gecko.runtime.Format.ToString(drwBau.Item("ART"))
          ' ARBEIT is accepted either as code 6001 or as one of the two literal texts, so either
          ' stored form of the value passes the check.
          If (artOfProjekt = "H - Hochbau") And ((arbeitBauprojekt = "6001") Or (arbeitBauprojekt = "3 - Neubau mit Abbruch") Or (arbeitBauprojekt = "4 - Neubau ohne Abbruch")) Then
            Dim keyName(1) As String
            Dim keyValue(1) As String
            ' The upper bounds 1 and 5 give 2 key slots and 6 column slots. updColumn(i) pairs
            ' with updValue(i), so both arrays must keep the same order.
            Dim updColumn(5) As String
            Dim updValue(5) As String
            Dim updResult As DbOperationResult
            statusBauprojekt = gecko.runtime.Format.ToString(drwBau.Item("KONTROLLE"))
            objGeb = NeueGebäudeUndWohnEinheiten(fallID, fallZNR, statusBauprojekt, connectString)
            keyName(0) = "FALLID"
            keyName(1) = "ZNR"
            keyValue(0) = fallID
            keyValue(1) = fallZNR
            updColumn(0) = "WHGNT"
            updColumn(1) = "WHGNF"
            updColumn(2) = "GEBMWT"
            updColumn(3) = "GEBMWF"
            updColumn(4) = "GEBOWT"
            updColumn(5) = "GEBOWF"
            updValue(0) = objGeb.NeueWohnungenTotal.ToString
            updValue(1) = objGeb.NeueWohnungenFertig.ToString
            updValue(2) = objGeb.NeueGebäudeMitWohnnutzungTotal.ToString
            updValue(3) = objGeb.NeueGebäudeMitWohnnutzungFertig.ToString
            updValue(4) = objGeb.NeueGebäudeOhneWohnnutzungTotal.ToString
            updValue(5) = objGeb.NeueGebäudeOhneWohnnutzungFertig.ToString
            ' Keyed on FALLID and ZNR. All six counts are sent as strings, with "SYSTEM" passed to
            ' UpdateRow.
            updResult = gecko.runtime.DataLayer.UpdateRow(cConstructionProject, keyName, keyValue, updColumn, updValue, "SYSTEM", connectString, pt, False, False)
            If (updResult.ErrorMessage.Length <> 0) Then
              Return (updResult.ErrorMessage)
            End If
          End If
        End If
        Return String.Empty
      End Function

      ''' <summary>
      ''' Counts the case's building links with LC not 'J' that join to a Gebaeude row. An empty
      ''' status counts all of them; otherwise only those whose GSTAT equals status are counted.
      ''' status must not be Nothing, since its Length is read.
      ''' </summary>
      Public Shared Function RecCountGeb(vFallID As String, vFallZNr As String, status As String, connectString As String) As Integer
        Dim strsql As String
        Dim singValue As String
        strsql = "SELECT COUNT(BauBuilding.LC)"
        strsql += " FROM BauBuilding"
        strsql += " INNER JOIN Gebaeude ON (BauBuilding.GEBID=Gebaeude.ID)"
        strsql += " WHERE BauBuilding.FALLID='" & SqlText(vFallID) & "'"
        strsql += " And BauBuilding.ZNR='" & SqlText(vFallZNr) & "'"
        strsql += " And BauBuilding.LC<>'J'"
        If Not (status.Length = 0) Then
          strsql += " And Gebaeude.GSTAT='" & SqlText(status) & "'"
        End If
        singValue = gecko.runtime.DataLayer.GetSingleStringValue(strsql, Nothing, connectString, pt, "", Nothing)
        ' The count comes back as text and is converted with Validation.ToInteger.
        Return gecko.runtime.Validation.ToInteger(singValue)
      End Function

      ''' <summary>
      ''' Counts the case's dwellings, optionally for one building. With boolAufgehoben only status
      ''' 3007 counts; without it, 3007, 3008 and 3009 are excluded, so the two modes never overlap.
      ''' Example: statuses 3001, 3007 and 3008 give 1 in either mode.
      ''' </summary>
      Public Shared Function RecCountWhg(strFallID As String, strFallZNr As String, gebäudeID As String, boolAufgehoben As Boolean, connectString As String) As Integer
        Dim strsql As String
        Dim singValue As String
        strsql = "SELECT COUNT(BauDwelling.LC)"
        strsql += " FROM BauDwelling"
        strsql += " INNER JOIN Wohnung ON (BauDwelling.WHGID=Wohnung.ID)"
        strsql += " WHERE BauDwelling.FALLID='" & SqlText(strFallID) & "'"
        strsql += " And BauDwelling.ZNR='" & SqlText(strFallZNr) & "'"
        strsql += " And BauDwelling.LC<>'J'"
        If boolAufgehoben Then strsql += " And Wohnung.WSTAT='3007'" Else strsql += " And Wohnung.WSTAT Not In ('3007', '3008', '3009')"
        ' An empty gebäudeID counts across all buildings of the case. gebäudeID must not be
        ' Nothing.
        If Not (gebäudeID.Length = 0) Then strsql += " And BauDwelling.GEBID='" & SqlText(gebäudeID) & "'"
        singValue = gecko.runtime.DataLayer.GetSingleStringValue(strsql, Nothing, connectString, pt, "", Nothing)
        Return gecko.runtime.Validation.ToInteger(singValue)
      End Function

      ''' <summary>
      ''' Counts the case's dwellings in status 3001, 3002 or 3003; any other status, empty
      ''' included, is ignored. Unlike NeueGebäudeUndWohnEinheiten, it does not look at building
      ''' status. Example: 3001, 3004 and 3003 give 2.
      ''' </summary>
      Public Shared Function NeueWohnungen1(strFallID As String, strFallZNr As String, connectString As String) As Integer
        Dim sql As String
        Dim tblWhg As DataTable
        Dim drwWhg As DataRow
        Dim wStatus As String
        Dim i As Integer

        i = 0
        sql = "SELECT Wohnung.WSTAT"
        sql += " FROM BauDwelling"
        sql += " INNER JOIN Wohnung ON (BauDwelling.WHGID=Wohnung.ID)"
        sql += " WHERE BauDwelling.FALLID='" & SqlText(strFallID) & "'"
        sql += " And BauDwelling.ZNR='" & SqlText(strFallZNr) & "'"
        sql += " And BauDwelling.LC<>'J'"
        tblWhg = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        If Not (tblWhg Is Nothing) Then
          For Each drwWhg In tblWhg.Rows
            wStatus = gecko.runtime.Format.ToString(drwWhg.Item("WSTAT"))
            If (wStatus = "3001") Or (wStatus = "3002") Or (wStatus = "3003") Then i += 1
          Next
        End If
        Return i
      End Function

      ''' <summary>
      ''' Writes EPROID on every BauPRO row of the case. There is no LC or VERBUCHT filter. The
      ''' error message is returned as is.
      ''' </summary>
      Public Shared Function SetEPROID(fallID As String, fallZNR As String, strEPROID As String, connectString As String) As String
        Dim sql As String
        Dim updresult As DbOperationResult
        sql = "UPDATE BauPRO"
        sql += " SET EPROID='" & SqlText(strEPROID) & "'"
        sql += " WHERE FALLID='" & SqlText(fallID) & "'"
        sql += " AND ZNR='" & SqlText(fallZNR) & "'"
        updresult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
        Return updresult.ErrorMessage
      End Function

      ''' <summary>
      ''' Reverse lookup: returns a two-element array {FALLID, ZNR} for the project carrying this
      ''' EPROID. Both elements stay "" when no row is found. No LC filter applies here, unlike
      ''' KindOfWork.
      ''' </summary>
      Public Shared Function GetAmtlicheDossierNr(strEPROID As String, connectString As String) As String()
        Dim strResults(1) As String
        Dim strSql As String
        Dim drwResult As DataRow
        strResults(0) = ""
        strResults(1) = ""
        strSql = "SELECT "
        strSql += "FALLID"
        strSql += ", ZNR"
        strSql += " FROM BauPRO"
        strSql += " WHERE EPROID='" & SqlText(strEPROID) & "'"
        drwResult = gecko.runtime.DataLayer.GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)
        If Not (drwResult Is Nothing) Then
          strResults(0) = gecko.runtime.Format.ToString(drwResult.Item("FALLID"))
          strResults(1) = gecko.runtime.Format.ToString(drwResult.Item("ZNR"))
        End If
        Return strResults
      End Function

      ''' <summary>
      ''' Stamps today's date as dd.MM.yyyy text into export-date columns. With buildings, four
      ''' tables are updated in order, each in its own column. Processing stops at the first error,
      ''' leaving earlier tables stamped. Without buildings, only BauPRO.BDATEXP is set.
      ''' </summary>
      Public Shared Function UpdateExportDatum(fallID As String, fallZNR As String, bProjectHasBuildings As Boolean,
                                               connectString As String) As String
        Dim strToday As String
        strToday = Date.Today.ToString("dd.MM.yyyy")
        If bProjectHasBuildings Then
          Dim aSql As String
          Dim useTabs() As String
          ReDim useTabs(3)
          useTabs(0) = cConstructionProject
          useTabs(1) = "BauBuilding"
          useTabs(2) = "BauBuildEnt"
          useTabs(3) = "BauDwelling"
          Dim updCol() As String
          Dim updResult As DbOperationResult
          ' updCol(i) is the date column of useTabs(i), so both arrays must keep the same order
          ' and length.
          ReDim updCol(3)
          updCol(0) = "BDATEXP"
          updCol(1) = "GDATEXP"
          updCol(2) = "DDATEXP"
          updCol(3) = "WDATEXP"
          For indTab = 0 To useTabs.Length - 1
            aSql = "UPDATE " & useTabs(indTab)
            aSql += " SET " & updCol(indTab) & "='" & strToday & "'"
            aSql += " WHERE FALLID='" & SqlText(fallID) & "'"
            aSql += " And ZNR='" & SqlText(fallZNR) & "'"
            ' The first table is filtered on VERBUCHT other than '1', while the child tables are
            ' filtered only on VERBUCHT = 'N'. Child rows already set to 'J' by Close therefore
            ' keep their old date.
            If (useTabs(indTab) = cConstructionProject) Then aSql += " And VERBUCHT<>'1'" Else aSql += " And VERBUCHT='N'"
            updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(aSql, connectString, pt)
            If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage
          Next
        Else
          Dim aSql As String
          Dim updResult As DbOperationResult
          aSql = "UPDATE BauPRO"
          aSql += " SET BDATEXP='" & strToday & "'"
          aSql += " WHERE FALLID='" & SqlText(fallID) & "'"
          aSql += " And ZNR='" & SqlText(fallZNR) & "'"
          aSql += " And VERBUCHT<>'1'"
          updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(aSql, connectString, pt)
          If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage
        End If
        Return ""
      End Function

      ''' <summary>
      ''' Sets NEU='1' on building, entrance and dwelling rows of the case that have no identifier
      ''' yet. For buildings and dwellings that means EGID or EWID is '0', '-' or '--'; for
      ''' entrances it means DDATEXP is null. strKeys(i) pairs with useTabs(i), and processing stops
      ''' at the first error.
      ''' </summary>
      Public Shared Function UpdateFlagNeu(fallID As String, fallZNR As String, connectString As String) As String
        Dim aSql As String
        Dim strKeys() As String
        Dim useTabs() As String
        ReDim useTabs(2)
        useTabs(0) = "BauBuilding"
        useTabs(1) = "BauBuildEnt"
        useTabs(2) = "BauDwelling"
        ReDim strKeys(2)
        strKeys(0) = "EGID"
        strKeys(1) = "DDATEXP"
        strKeys(2) = "EWID"
        Dim updResult As DbOperationResult
        For indTab = 0 To useTabs.Length - 1
          aSql = "UPDATE " & useTabs(indTab)
          aSql += " SET NEU='1'"
          aSql += " WHERE FALLID='" & SqlText(fallID) & "'"
          aSql += " And ZNR='" & SqlText(fallZNR) & "'"
          If (useTabs(indTab) = "BauBuildEnt") Then
            aSql += " And " & strKeys(indTab) & " Is Null"
          Else
            aSql += " And " & strKeys(indTab) & " In ('0','-','--')"
          End If
          updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(aSql, connectString, pt)
          If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage
        Next
        Return ""
      End Function

      ''' <summary>
      ''' Books the case. BauPRO gets VERBUCHT '1', BSJAHR and KONTROLLE, then the child tables move
      ''' from VERBUCHT 'N' to 'J' with JAHR. The project row is written first, so an error in a
      ''' child table leaves the project booked while some children are not.
      ''' </summary>
      Public Shared Function Close(fallID As String, fallZNR As String, meldeJahr As String, fallStatus As String, connectString As String) As String
        Dim sql As String
        Dim updResult As DbOperationResult
        Dim tblsUpdate() As String
        Dim indTab As Integer
        ' An empty meldeJahr is replaced by the current year as a four-digit string, used for both
        ' BSJAHR and JAHR.
        If (meldeJahr.Length = 0) Then meldeJahr = CDate(Date.Today).Year.ToString
        Dim aKONTROLLE As String = "6704"
        ' KONTROLLE becomes 6700 when fallStatus is "Z" or "6700"; every other status, empty
        ' included, gives 6704.
        If (fallStatus = "Z") Or (fallStatus = "6700") Then aKONTROLLE = "6700"
        sql = "UPDATE BauPRO"
        sql += " SET VERBUCHT='1'"
        sql += ", BSJAHR='" & SqlText(meldeJahr) & "'"
        sql += ", KONTROLLE='" & aKONTROLLE & "'"
        sql += " WHERE FALLID='" & SqlText(fallID) & "'"
        sql += " AND ZNR='" & SqlText(fallZNR) & "'"
        updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
        If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage

        ReDim tblsUpdate(2)
        tblsUpdate(0) = "BauBuilding"
        tblsUpdate(1) = "BauBuildEnt"
        tblsUpdate(2) = "BauDwelling"
        For indTab = 0 To tblsUpdate.Length - 1
          sql = "UPDATE " & tblsUpdate(indTab)
          sql += " SET VERBUCHT='J'"
          sql += ", JAHR='" & SqlText(meldeJahr) & "'"
          sql += " WHERE FALLID='" & SqlText(fallID) & "'"
          sql += " And ZNR='" & SqlText(fallZNR) & "'"
          sql += " And VERBUCHT='N'"
          updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
          If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage
        Next
        Return ""
      End Function

      ''' <summary>
      ''' Undoes Close as far as the flags go. BauPRO gets VERBUCHT 'J' rather than its earlier
      ''' value, and BSJAHR gets defBUCHJAHR. Unless onlyBauprojekt is set, child rows go back from
      ''' 'J' to 'N' with the same year.
      ''' </summary>
      Public Shared Function ResetClose(fallID As String, fallZNR As String,
                                        onlyBauprojekt As Boolean,
                                        connectString As String) As String
        Dim sql As String
        Dim updResult As DbOperationResult
        Dim tblsUpdate() As String
        Dim indTab As Integer
        Dim vSjahr As String = defBUCHJAHR
        sql = "UPDATE BauPRO"
        ' With 'J' instead of '1', the row passes VERBUCHT<>'1' filters again: IsClosed reports
        ' False, and UpdateExportDatum and GetItems treat the project as pending.
        sql += " SET VERBUCHT='J'"
        sql += ", BSJAHR='" & vSjahr & "'"
        sql += " WHERE FALLID='" & SqlText(fallID) & "'"
        sql += " And ZNR='" & SqlText(fallZNR) & "'"
        updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
        If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage

        If (onlyBauprojekt = True) Then Return ""

        ReDim tblsUpdate(2)
        tblsUpdate(0) = "BauBuilding"
        tblsUpdate(1) = "BauBuildEnt"
        tblsUpdate(2) = "BauDwelling"
        For indTab = 0 To tblsUpdate.Length - 1
          sql = "UPDATE " & tblsUpdate(indTab)
          sql += " SET VERBUCHT='N'"
          sql += ", JAHR='" & vSjahr & "'"
          sql += " WHERE FALLID='" & SqlText(fallID) & "'"
          sql += " And ZNR='" & SqlText(fallZNR) & "'"
          sql += " And VERBUCHT='J'"
          updResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
          If (updResult.ErrorMessage.Length <> 0) Then Return updResult.ErrorMessage
        Next
        Return ""
      End Function

      ''' <summary>
      ''' Returns "" without writing when either key is empty. Empty classification texts are stored
      ''' as "-". LC is set to 'N', which makes the row visible to the queries that exclude LC 'J'.
      ''' </summary>
      Public Shared Function Update(fallID As String, fallZNR As String, projektKosten As Single, artOfAuftraggeber As String, typOfAuftraggeber As String, artOfBauwerk As String, typOfBauwerk As String, connectString As String) As String
        Dim sql As String
        Dim updresult As DbOperationResult
        If (fallID.Length = 0) Or (fallZNR.Length = 0) Then Return ("")
        If (artOfAuftraggeber.Length = 0) Then artOfAuftraggeber = "-"
        If (typOfAuftraggeber.Length = 0) Then typOfAuftraggeber = "-"
        If (artOfBauwerk.Length = 0) Then artOfBauwerk = "-"
        If (typOfBauwerk.Length = 0) Then typOfBauwerk = "-"
        ' Projektkosten are stored in 1000 Franken
        projektKosten = projektKosten / 1000
        sql = "UPDATE BauPRO"
        sql += " SET PROJKOST=" & projektKosten.ToString
        sql += ", KLASSE='" & SqlText(artOfAuftraggeber) & "'"
        sql += ", AGEBER='" & SqlText(typOfAuftraggeber) & "'"
        sql += ", ART='" & SqlText(artOfBauwerk) & "'"
        sql += ", OBJEKT='" & SqlText(typOfBauwerk) & "'"
        sql += ", LC='N'"
        sql += " WHERE FALLID='" & SqlText(fallID) & "'"
        sql += " AND ZNR='" & SqlText(fallZNR) & "'"
        updresult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
        Return updresult.ErrorMessage
      End Function

      ''' <summary>
      ''' Returns True exactly when the LC read for the case's row with VERBUCHT other than '1'
      ''' comes back empty. A row booked by Close therefore reads as closed, and a row reset by
      ''' ResetClose reads as open.
      ''' </summary>
      Public Shared ReadOnly Property IsClosed(strFallID As String, strFallZNR As String, connectString As String) As Boolean
        Get
          Dim sql As String
          Dim strValue As String

          sql = "SELECT LC FROM BauPRO"
          sql += " WHERE FALLID='" & SqlText(strFallID) & "'"
          sql += " AND ZNR='" & SqlText(strFallZNR) & "'"
          sql += " AND VERBUCHT<>'1'"
          strValue = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
          If (strValue.Length = 0) Then Return True Else Return False
        End Get
      End Property

      ''' <summary>
      ''' Returns True when a non-empty LC is read for this EPROID. Neither LC nor VERBUCHT is
      ''' filtered.
      ''' </summary>
      Public Shared ReadOnly Property IsExistingByEproid(eproid As String, connectString As String) As Boolean
        Get
          Dim sql As String
          Dim strValue As String
          sql = "SELECT LC FROM BauPRO"
          sql += " WHERE EPROID='" & SqlText(eproid) & "'"
          strValue = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
          If (strValue.Length <> 0) Then Return True Else Return False
        End Get
      End Property

      ''' <summary>
      ''' With excludeProjekteExportiert, a row booked by Close ('1') reads as not existing. Without
      ''' it, any row with a non-empty LC counts.
      ''' </summary>
      Public Shared ReadOnly Property IsExisting(strFallID As String, strFallZNR As String, excludeProjekteExportiert As Boolean,
                                                 connectString As String) As Boolean
        Get
          Dim sql As String
          Dim strValue As String
          sql = "SELECT LC FROM BauPRO"
          sql += " WHERE FALLID='" & SqlText(strFallID) & "'"
          sql += " AND ZNR='" & SqlText(strFallZNR) & "'"
          If excludeProjekteExportiert Then sql += " AND VERBUCHT<>'1'"
          strValue = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
          If (strValue.Length <> 0) Then Return True Else Return False
        End Get
      End Property

      ''' <summary>
      ''' KONTROLLE is the column Close sets to 6704 or 6700. NeueGebäudeUndWohnungenUpdate reads it
      ''' as the project status.
      ''' </summary>
      Public Shared ReadOnly Property CurrentStatus(fallID As String, fallZNR As String, connectString As String) As String
        Get
          Dim strValue As String
          strValue = GetValue(fallID, fallZNR, "KONTROLLE", connectString)
          Return strValue
        End Get
      End Property
      ''' <summary>
      ''' Returns True when BDATEXP holds a valid date, such as the dd.MM.yyyy text that
      ''' UpdateExportDatum writes.
      ''' </summary>
      Public Shared ReadOnly Property IsPublished(fallID As String, fallZNR As String, connectString As String) As Boolean
        Get
          Dim strValue As String
          strValue = GetValue(fallID, fallZNR, "BDATEXP", connectString)
          If gecko.runtime.Validation.IsDate(strValue) Then Return True Else Return False
        End Get
      End Property

      Public Shared ReadOnly Property EPROID(fallID As String, fallZNR As String, connectString As String) As String
        Get
          Dim strValue As String
          strValue = GetValue(fallID, fallZNR, "EPROID", connectString)
          ' A stored "0" is reported as no EPROID, the same as an empty value.
          If (strValue = "0") Then strValue = ""
          Return strValue
        End Get
      End Property

      Public Shared ReadOnly Property ArtDerArbeit(fallID As String, fallZNR As String, connectString As String) As String
        Get
          Dim strArt As String
          strArt = GetValue(fallID, fallZNR, "ARBEIT", connectString)
          Return strArt
        End Get
      End Property

      ''' <summary>
      ''' Reads one named BauPRO column for the case, ignoring rows with LC 'J'. strColumnBEZ is
      ''' inserted without quoting, so only fixed column names should be passed, as the properties
      ''' above do.
      ''' </summary>
      Private Shared Function GetValue(fallID As String, fallZNR As String, strColumnBEZ As String, connectString As String) As String
        Dim connString As String = connectString
        Dim sql As String
        Dim sigleValue As String
        sql = "SELECT " & strColumnBEZ & " FROM BauPRO"
        sql += " WHERE FALLID='" & SqlText(fallID) & "'"
        sql += " AND ZNR='" & SqlText(fallZNR) & "'"
        sql += " AND LC<>'J'"
        sigleValue = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connString, pt, "", Nothing)
        Return sigleValue
      End Function

      ''' <summary>
      ''' Maps the project's ARBEIT value to a code. "5 - Umbau, Erweiterung usw." or 6002 gives
      ''' 6002, and "7 - Abbruch oder Abgang" or 6007 gives 6007. Anything else, an empty result
      ''' included, gives 6001; "4 - Neubau ohne Abbruch" is one example.
      ''' </summary>
      Public Shared Function KindOfWork(eproid As String, connectString As String) As String
        Dim sql As String
        Dim arbeit As String
        sql = "SELECT ARBEIT"
        sql += " FROM BauPRO"
        sql += " WHERE EPROID='" & SqlText(eproid) & "'"
        sql += " AND LC<>'J'"
        arbeit = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
        If arbeit = "5 - Umbau, Erweiterung usw." Or arbeit = "6002" Then Return "6002"
        If arbeit = "7 - Abbruch oder Abgang" Or arbeit = "6007" Then Return "6007"
        Return "6001"
      End Function


      ''' <summary>
      ''' Returns a six-column string table, one row per project that Items.Read finds, copying ID,
      ''' EPROID, name and land-register fields. The columns are added first, so an empty result is
      ''' still a table with these columns.
      ''' </summary>
      Public Shared Function GetItems(
                                      nurPendenteProjekte As Boolean,
                                      params As gecko.lib.Karteien.Mandant.CurrentParameter, connectString As String,
                                      Optional pAlleGemeldetenUndPendentenProjekte As Boolean = False
                                     ) As DataTable
        Dim tblResults As New DataTable
        Dim drwResult As DataRow
        With tblResults
          .Columns.Add("FALLID", Type.GetType("System.String"))
          .Columns.Add("ZNR", Type.GetType("System.String"))
          .Columns.Add("EPROID", Type.GetType("System.String"))
          .Columns.Add("BEZ", Type.GetType("System.String"))
          .Columns.Add("PARZNR", Type.GetType("System.String"))
          .Columns.Add("GBKREIS", Type.GetType("System.String"))
        End With
        Dim strFilter As String
        strFilter = ""
        ' The BAUSTAT condition is always present. nurPendenteProjekte adds VERBUCHT other than
        ' '1'. The optional flag additionally drops EPROID '-' and ABSCHLUSS values 'F' and 'Y'.
        ' All conditions are joined with AND.
        strFilter = "PenKopf.BAUSTAT='J'"
        If (nurPendenteProjekte = True) Then strFilter += " AND BauPRO.VERBUCHT<>'1'"
        If pAlleGemeldetenUndPendentenProjekte = True Then
          strFilter += " AND BauPRO.EPROID NOT IN ('-')"
          Dim aValues As String = "('F','Y')"
          strFilter += " AND PenKopf.ABSCHLUSS NOT IN " & aValues
        End If
        Dim objItems As New Items
        objItems.Read(strFilter, "", params, connectString)
        If Not (objItems Is Nothing) Then
          For Each objItem As Item In objItems.List
            drwResult = tblResults.NewRow
            drwResult.Item("FALLID") = objItem.FallID
            drwResult.Item("ZNR") = objItem.FallZNR
            drwResult.Item("EPROID") = objItem.EPROID
            drwResult.Item("BEZ") = objItem.Bezeichnung
            drwResult.Item("PARZNR") = objItem.KatasterNr
            drwResult.Item("GBKREIS") = objItem.GrundbuchNr
            tblResults.Rows.Add(drwResult)
          Next
        End If
        Return tblResults
      End Function


    End Class

  End Class
End Namespace
