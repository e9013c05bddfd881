' Builds statistics export tables from construction-project, building, entrance and dwelling
' records, and maintains the project rows behind them. GetItemsForExport switches on gwrData: when
' it is False the returned DataSet holds only the project table read through
' Statistik8.Projekt.Items; when it is True it holds building, entrance and dwelling tables read
' from the [Lib].Karteien registers. The other methods find a project by FALLID and ZNR or by
' EPROID, delete it, set its LC flag, or assign missing project and building IDs. SetExternalIDs
' depends on ProjectID, SetExternalConstructionProjectID and NextExternalConstructionProjectID,
' which all work on the PROJNR column of BauPRO.
Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Bau
Partial Public Class Statistik8

  Partial Public Class Projekt

#Region "Liefert Eingabewerte für Experten-Ebene WOHN"
    ''' <summary>
    ''' Liefert Eingabewerte für Experten-Ebene WOHN
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetItemsForExport(ByVal gwrData As Boolean, ByVal params As [Lib].Karteien.Mandant.CurrentParameter, ByVal connectString As String) As DataSet
      ' xDataSet collects the tables to return, and xTable is reused for each table in turn:
      ' project, then building, then entrance, then dwelling.
      Dim xDataSet As New DataSet
      Dim xTable As DataTable = Nothing

      ' Only the non-GWR path builds the project table, so a gwrData call returns no project rows.
      If Not gwrData Then
        xTable = CreateTableBfs()

        ' Exported projects have BAUSTAT 'J', are not marked VERBUCHT '1', and have an EPROID
        ' other than the placeholder values '-', '--' and '0'.
        Dim xCriteria As String = "PenKopf.BAUSTAT='J'"
        xCriteria &= " And BauPRO.VERBUCHT<>'1'"
        xCriteria &= " And BauPRO.EPROID NOT IN ('-','--','0')"

        Dim xItems As New Statistik8.Projekt.Items
        ' An empty sort string is passed, so rows arrive in whatever order Items.Read yields for
        ' an empty sort.
        xItems.Read(xCriteria, "", params, connectString)

        If Not xItems Is Nothing Then
          For Each xItem As Statistik8.Projekt.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            xRow("EPROID") = xItem.EPROID
            xRow("PESTNR") = xItem.Erhebungsstelle
            xRow("PBABID") = xItem.ExternalConstructionProjectID
            xRow("PBDNR") = xItem.FallID
            xRow("PBDNRSX") = xItem.FallZNR
            xRow("PBEZ") = xItem.Bezeichnung
            xRow("PGDENR") = xItem.Bauort
            xRow("PGBKR") = xItem.GrundbuchNr
            xRow("PPARZ") = xItem.KatasterNr
            ' PBZFLAG is "1" by default and becomes "2" for a project outside the building zone.
            ' Only then is PARTBZ filled with the permit type, so rows inside the zone get no
            ' PARTBZ value.
            xRow("PBZFLAG") = "1"
            If xItem.AusserhalbBauzone Then
              xRow("PBZFLAG") = "2"
              xRow("PARTBZ") = xItem.BewilligungAusserhalbBZ
            End If
            ' The code is "61" plus the first two characters of the client type, so "12 …" becomes
            ' "6112". PTYPAG stays unset when the text has fewer than two characters.
            If xItem.TypOfAuftraggeber.Length >= 2 Then xRow("PTYPAG") = "61" & xItem.TypOfAuftraggeber.Substring(0, 2)
            xRow("PAGNAME2") = ""
            xRow("PAGNAMZ") = ""
            xRow("PAGSTR") = ""
            xRow("PAGEINR") = ""
            xRow("PAGADRZ") = ""
            xRow("PAGPLZ4") = ""
            xRow("PAGPLZZ") = ""
            ' The work type takes only its first character after the "600" prefix, so "3 …" gives
            ' "6003". An empty value leaves PARTAB unset.
            If xItem.ArtDerArbeit.Length >= 1 Then xRow("PARTAB") = "600" & xItem.ArtDerArbeit.Substring(0, 1)
            ' PARTBW defaults to "6011" and changes to "6010" only when ArtOfBauwerk equals
            ' exactly "T - Tiefbau". Any other spelling keeps "6011".
            xRow("PARTBW") = "6011"
            If xItem.ArtOfBauwerk = "T - Tiefbau" Then xRow("PARTBW") = "6010"
            ' Same prefix scheme as PTYPAG but with "62": "20 …" becomes "6220".
            If xItem.TypOfBauwerk.Length >= 2 Then xRow("PTYPBW") = "62" & xItem.TypOfBauwerk.Substring(0, 2)
            ' Projektkosten is multiplied by 1000 on export, so a stored 250 is written as 250000.
            xRow("PKOST") = xItem.Projektkosten * 1000
            xRow("PSTAT") = xItem.Status
            xRow("PDATIN") = xItem.DatumEingang
            xRow("PDATOK") = xItem.DatumBewilligung
            xRow("PDATBB") = xItem.DatumBaubeginn
            xRow("PVBD") = xItem.DauerBauphase
            xRow("PDATBE") = xItem.DatumBauende
            xRow("PWHGNT") = xItem.NeueWohnungenTotal
            xRow("PWHGNF") = xItem.NeueWohnungenFertig
            xRow("PGEBMWT") = xItem.NeueGebäudeMitWohnnutzungTotal
            xRow("PGEBMWF") = xItem.NeueGebäudeMitWohnnutzungFertig
            xRow("PGEBOWT") = xItem.NeueGebäudeOhneWohnnutzungTotal
            xRow("PGEBOWF") = xItem.NeueGebäudeOhneWohnnutzungFertig
            xRow("PGGRFLAG") = ""
            xRow("PPLAUS") = ""
            xRow("PGEBT") = ""
            xRow("PMUTDAT") = ""
            xRow("PEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If

        xDataSet.Tables.Add(xTable)

      End If


      ' The building table is created on both paths, and the branch below decides which source
      ' fills it.
      xTable = Statistik8.Gebäude.CreateTableBfs()

      If gwrData Then
        ' Buildings with a placeholder EGID ('-', '--', '0') or with GSTAT '1009' are left out,
        ' and rows are sorted by EGID.
        Dim xCriteria As String = "Gebaeude.EGID Not In ('-','--','0')"
        xCriteria &= " And Gebaeude.GSTAT<>'1009'"
        Dim xSort As String = "Gebaeude.EGID"

        Dim xItems As New [Lib].Karteien.Gebäude.Items
        xItems.Read(xCriteria, xSort, connectString)

        If Not xItems Is Nothing Then
          For Each xItem As [Lib].Karteien.Gebäude.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            xRow("EGID") = xItem.EidgGebIdentifikator
            xRow("EPROID") = ""
            xRow("GESTNR") = ""
            xRow("GPBABID") = ""
            xRow("GBAGID") = ""
            xRow("GDENR") = xItem.GemeindeNr
            xRow("GEGRID") = xItem.EidgParzelleID
            xRow("GGBKR") = xItem.ParzelleGrundbuchNr
            xRow("GPARZ") = xItem.ParzelleKatasterNr
            xRow("GEBNR") = xItem.GebVersNr
            xRow("GBEZ") = xItem.Bezeichnung
            xRow("GANZDOM") = xItem.AnzahlGebäudeeingänge
            xRow("GKODE") = xItem.KoordinateE
            xRow("GKODN") = xItem.KoordinateN
            xRow("GKODX") = xItem.KoordinateX
            xRow("GKODY") = xItem.KoordinateY
            xRow("GKSCE") = ""
            xRow("GLOC1") = ""
            xRow("GLOC2") = ""
            xRow("GLOC3") = ""
            xRow("GLOC4") = ""
            xRow("GSTAT") = xItem.Status
            xRow("GKAT") = xItem.Kategorie
            xRow("GKLAS") = xItem.Klasse
            xRow("GBAUJ") = xItem.JahrBau
            xRow("GBAUP") = ""
            xRow("GRENJ") = xItem.JahrRenovation
            xRow("GRENP") = ""
            xRow("GABBJ") = xItem.JahrAbbruch
            xRow("GAREA") = xItem.Fläche
            xRow("GASTW") = xItem.Geschosse
            xRow("GAZZI") = xItem.SeparateWohnräume
            xRow("GANZWHG") = xItem.AnzahlWohnungen
            xRow("GHEIZ") = xItem.HeizungsartVersion2
            xRow("GENHZ") = xItem.HeizungEnergieträgerVersion2
            ' GWWV starts as 0 and is set to "1" only when the building has warm water.
            xRow("GWWV") = 0
            If xItem.Warmwasser Then xRow("GWWV") = "1"
            xRow("GENWW") = xItem.WarmwasserEnergieträgerVersion21
            xRow("GADOM") = ""
            xRow("GAWHG") = ""
            xRow("GKPLAUS") = ""
            xRow("GWHGSTD") = ""
            xRow("GWHGVER") = ""
            xRow("GPLAUS") = ""
            xRow("GBAUM") = xItem.Baumonat
            xRow("GRENM") = ""
            xRow("GABBM") = ""
            xRow("GMUTDAT") = ""
            xRow("GEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If

      Else
        ' The non-GWR source is read with empty criteria, so every row from that source is taken,
        ' ordered by BauBuilding.EGID. Each value is reached through the item's nested Gebäude
        ' object.
        Dim xSort As String = "BauBuilding.EGID"

        Dim xItems As New Statistik8.Gebäude.Items
        xItems.Read("", xSort, params, connectString)

        If Not xItems Is Nothing Then
          For Each xItem As Statistik8.Gebäude.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            xRow("EGID") = xItem.Gebäude.EidgGebIdentifikator
            xRow("EPROID") = ""
            xRow("GESTNR") = ""
            xRow("GPBABID") = ""
            xRow("GBAGID") = ""
            xRow("GDENR") = xItem.Gebäude.GemeindeNr
            xRow("GEGRID") = xItem.Gebäude.EidgParzelleID
            xRow("GGBKR") = xItem.Gebäude.ParzelleGrundbuchNr
            xRow("GPARZ") = xItem.Gebäude.ParzelleKatasterNr
            xRow("GEBNR") = xItem.Gebäude.GebVersNr
            xRow("GBEZ") = xItem.Gebäude.Bezeichnung
            xRow("GANZDOM") = xItem.Gebäude.AnzahlGebäudeeingänge
            xRow("GKODE") = xItem.Gebäude.KoordinateE
            xRow("GKODN") = xItem.Gebäude.KoordinateN
            xRow("GKODX") = xItem.Gebäude.KoordinateX
            xRow("GKODY") = xItem.Gebäude.KoordinateY
            xRow("GKSCE") = ""
            xRow("GLOC1") = ""
            xRow("GLOC2") = ""
            xRow("GLOC3") = ""
            xRow("GLOC4") = ""
            xRow("GSTAT") = xItem.Gebäude.Status
            xRow("GKAT") = xItem.Gebäude.Kategorie
            xRow("GKLAS") = xItem.Gebäude.Klasse
            xRow("GBAUJ") = xItem.Gebäude.JahrBau
            xRow("GBAUP") = ""
            xRow("GRENJ") = xItem.Gebäude.JahrRenovation
            xRow("GRENP") = ""
            xRow("GABBJ") = xItem.Gebäude.JahrAbbruch
            xRow("GAREA") = xItem.Gebäude.Fläche
            xRow("GASTW") = xItem.Gebäude.Geschosse
            xRow("GAZZI") = xItem.Gebäude.SeparateWohnräume
            xRow("GANZWHG") = xItem.Gebäude.AnzahlWohnungen
            xRow("GHEIZ") = xItem.Gebäude.HeizungsartVersion2
            xRow("GENHZ") = xItem.Gebäude.HeizungEnergieträgerVersion2
            xRow("GWWV") = 0
            If xItem.Gebäude.Warmwasser Then xRow("GWWV") = "1"
            xRow("GENWW") = xItem.Gebäude.WarmwasserEnergieträgerVersion21
            xRow("GADOM") = ""
            xRow("GAWHG") = ""
            xRow("GKPLAUS") = ""
            xRow("GWHGSTD") = ""
            xRow("GWHGVER") = ""
            xRow("GPLAUS") = ""
            xRow("GBAUM") = xItem.Gebäude.Baumonat
            xRow("GRENM") = ""
            xRow("GABBM") = ""
            xRow("GMUTDAT") = ""
            xRow("GEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If
      End If

      ' The building table is added to the result only when gwrData is True.
      If gwrData Then xDataSet.Tables.Add(xTable)


      xTable = Statistik8.Eingang.CreateTableBfs()

      If gwrData Then
        ' Entrances use the same building filter as the building table and also drop entrances
        ' whose DSTAT is '2009'.
        Dim xCriteria As String = "Gebaeude.EGID Not In ('-','--','0')"
        xCriteria &= " And Gebaeude.GSTAT<>'1009'"
        xCriteria &= " And GebEingang.DSTAT<>'2009'"

        Dim xSort As String = "GebEingang.EGID, GebEingang.EDID"

        Dim xItems As New [Lib].Karteien.GebEingang.Items
        ' Rows come sorted by building and then by entrance, so all entrances of one EGID are next
        ' to each other.
        xItems.Read_TOCHECK(xCriteria, xSort, connectString, False, False)

        If Not xItems Is Nothing Then
          For Each xItem As [Lib].Karteien.GebEingang.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            xRow("EGID") = xItem.EGID
            xRow("EDID") = xItem.EDID
            xRow("DESTNR") = ""
            xRow("DBABID") = ""
            xRow("DBAGID") = ""
            xRow("DBADID") = ""
            xRow("GGDENR") = xItem.GDENR
            xRow("DSTAT") = xItem.Status
            xRow("DSTR") = xItem.StrassenameLang
            xRow("DEINR") = xItem.HausNr
            xRow("DKODE") = xItem.KoordinateE
            xRow("DKODN") = xItem.KoordinateN
            xRow("DSTRANR") = xItem.DSTRANR
            xRow("DSTRID") = xItem.DSTRID
            xRow("DADRC") = xItem.GADRC
            ' The four-digit postcode and its extension both come from the entrance's PostCode
            ' object.
            xRow("DPLZ4") = xItem.PostCode.postcodeForAddress
            xRow("DPLZZ") = xItem.PostCode.extensionOfPostcode
            xRow("DKODX") = ""
            xRow("DKODY") = ""
            xRow("DPLAUS") = ""
            xRow("DMUTDAT") = ""
            xRow("DEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If

      Else
        Dim xSort As String = "BauBuildEnt.EGID, BauBuildEnt.EDID"

        Dim xItems As New Statistik8.Eingang.Items
        xItems.Read("", xSort, connectString)

        If Not xItems Is Nothing Then
          For Each xItem As Statistik8.Eingang.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            xRow("EGID") = xItem.GebäudeEGID
            xRow("EDID") = xItem.EDID
            xRow("DESTNR") = ""
            xRow("DBABID") = ""
            xRow("DBAGID") = ""
            xRow("DBADID") = ""
            xRow("GGDENR") = xItem.GDENR
            xRow("DSTAT") = xItem.Status
            xRow("DSTR") = xItem.StrassenName
            xRow("DEINR") = xItem.HausNr
            xRow("DKODE") = xItem.KoordinateE
            xRow("DKODN") = xItem.KoordinateN
            xRow("DSTRANR") = xItem.DSTRANR
            ' DSTRID takes ESID when it is present and falls back to ESTRID1 when ESID is an empty
            ' string.
            If xItem.ESID.Length = 0 Then
              xRow("DSTRID") = xItem.ESTRID1
            Else
              xRow("DSTRID") = xItem.ESID
            End If
            xRow("DADRC") = xItem.GADRC
            xRow("DPLZ4") = xItem.DPLZ4
            xRow("DPLZZ") = xItem.DPLZZ
            xRow("DKODE") = ""
            xRow("DKODN") = ""
            xRow("DKODX") = ""
            xRow("DKODY") = ""
            xRow("DPLAUS") = ""
            xRow("DMUTDAT") = ""
            xRow("DEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If
      End If

      ' As with the buildings, the entrance table goes into the DataSet only on the GWR path.
      If gwrData Then xDataSet.Tables.Add(xTable)


      ' The dwelling table is built the same way: a register source for GWR and a Statistik8
      ' source otherwise.
      xTable = Statistik8.Wohnung.CreateTableBfs()

      If gwrData Then
        Dim xSort As String = "Wohnung.EGID, Wohnung.EWID"

        Dim xCriteria As String = "Wohnung.EGID Not In ('-','--','0')"
        ' Dwellings with WSTAT '3009' are dropped, and so are those whose entrance has DSTAT
        ' '2009'. The criteria name GebEingang columns, so the Read call must make that table
        ' available.
        xCriteria &= " And Wohnung.WSTAT<>'3009'"
        xCriteria &= " And GebEingang.DSTAT<>'2009'"

        Dim xItems As New [Lib].Karteien.Wohnung.Items
        xItems.Read(xCriteria, xSort, connectString, False)

        If Not xItems Is Nothing Then
          For Each xItem As [Lib].Karteien.Wohnung.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            ' Each dwelling row carries its building EGID and entrance EDID, which link it to rows
            ' in the building and entrance tables.
            xRow("EGID") = xItem.GebäudeEGID
            xRow("EWID") = xItem.EWID
            xRow("WEDID") = xItem.EingangEDID
            xRow("WESTNR") = ""
            xRow("WBABID") = ""
            xRow("WBAGID") = ""
            xRow("WBAWID") = ""
            xRow("WBADID") = ""
            xRow("GGDENR") = xItem.GemeindeNr
            xRow("WHGNR") = xItem.WohnungsNrAmtlich
            xRow("WSTWK") = xItem.Stockwerk
            xRow("WEINR") = xItem.EingangsNrPhysisch
            xRow("WBEZ") = xItem.Bezeichnung
            xRow("WSTAT") = xItem.Status
            xRow("WBAUJ") = xItem.JahrBau
            xRow("WABBJ") = xItem.JahrAbbruch
            xRow("WAZIM") = xItem.AnzahlZimmer
            xRow("WAREA") = xItem.Fläche
            xRow("WKCHE") = xItem.Küche
            xRow("WNART") = xItem.Nutzungsart
            xRow("WPLAUS") = ""
            xRow("WMUTDAT") = ""
            xRow("WEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If

      Else
        ' The non-GWR dwelling source is again read without criteria, sorted by EGID and EWID,
        ' with values taken from the nested Wohnung object.
        Dim xSort As String = "BauDwelling.EGID, BauDwelling.EWID"

        Dim xItems As New Statistik8.Wohnung.Items
        xItems.Read("", xSort, connectString)

        If Not xItems Is Nothing Then
          For Each xItem As Statistik8.Wohnung.Item In xItems.List

            Dim xRow As DataRow = xTable.NewRow

            xRow("EGID") = xItem.Wohnung.GebäudeEGID
            xRow("EWID") = xItem.Wohnung.EWID
            xRow("WEDID") = xItem.Wohnung.EingangEDID
            xRow("WESTNR") = ""
            xRow("WBABID") = ""
            xRow("WBAGID") = ""
            xRow("WBAWID") = ""
            xRow("WBADID") = ""
            xRow("GGDENR") = xItem.Wohnung.GemeindeNr
            xRow("WHGNR") = xItem.Wohnung.WohnungsNrAmtlich
            xRow("WSTWK") = xItem.Wohnung.Stockwerk
            xRow("WEINR") = xItem.Wohnung.EingangsNrPhysisch
            xRow("WBEZ") = xItem.Wohnung.Bezeichnung
            xRow("WSTAT") = xItem.Wohnung.Status
            xRow("WBAUJ") = xItem.Wohnung.JahrBau
            xRow("WABBJ") = xItem.Wohnung.JahrAbbruch
            xRow("WAZIM") = xItem.Wohnung.AnzahlZimmer
            xRow("WAREA") = xItem.Wohnung.Fläche
            xRow("WKCHE") = xItem.Wohnung.Küche
            xRow("WNART") = xItem.Wohnung.Nutzungsart
            xRow("WPLAUS") = ""
            xRow("WMUTDAT") = ""
            xRow("WEXPDAT") = ""

            xTable.Rows.Add(xRow)
          Next
        End If
      End If

      If gwrData Then xDataSet.Tables.Add(xTable)

      ' With gwrData False the result has one table (projects); with True it has three (buildings,
      ' entrances, dwellings).
      Return xDataSet
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Liefert eine Einheit.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="params"></param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    Public Shared Function GetItem(ByVal fallID As String,
                                   ByVal fallZNR As String,
                                   ByVal params As gecko.lib.Karteien.Mandant.CurrentParameter,
                                   ByVal connectString As String) As Projekt.Item
      ' The key is matched by building an SQL literal. Each single quote is doubled so the value
      ' stays inside the quotes: "A'1" becomes 'A''1'.
      Dim xCriteria As String = ""

      xCriteria = "BauPRO.FALLID='" & Replace(fallID, "'", "''") & "'"
      xCriteria &= " AND BauPRO.ZNR='" & Replace(fallZNR, "'", "''") & "'"

      Dim aReturnItem As Projekt.Item
      Dim xItems As New Projekt.Items
      xItems.Read(xCriteria, "", params, connectString)

      ' Only the first matching project is returned. Nothing comes back when the read yields no
      ' rows or the collection is Nothing.
      aReturnItem = Nothing
      If Not xItems Is Nothing Then
        If xItems.List.Count <> 0 Then
          aReturnItem = xItems.List.Item(0)
        End If
      End If

      Return aReturnItem
    End Function

    ''' <summary>
    ''' Liefert eine Einheit.
    ''' </summary>
    ''' <param name="eproid"></param>
    ''' <param name="params"></param>
    ''' <param name="connectString"></param>
    ''' <returns></returns>
    Public Shared Function GetItem(ByVal eproid As String,
                                   ByVal params As Karteien.Mandant.CurrentParameter,
                                   ByVal connectString As String) As Projekt.Item
      Dim xCriteria As String = ""

      ' Same lookup as the FALLID/ZNR overload but by EPROID, with the same quote doubling and the
      ' same first-row-or-Nothing result.
      xCriteria = "BauPRO.EPROID='" & Replace(eproid, "'", "''") & "'"

      Dim xItem As Projekt.Item
      Dim xItems As New Projekt.Items
      xItems.Read(xCriteria, "", params, connectString)

      xItem = Nothing
      If Not xItems Is Nothing Then
        If xItems.List.Count <> 0 Then
          xItem = xItems.List.Item(0)
        End If
      End If
      Return xItem
    End Function

    ''' <summary>
    ''' Löscht alle Rohdaten zu einem Bauprojekt.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="connectString"></param>
    Public Shared Function Delete(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String()
      'RESULT 0 = ERROR_MESSAGE, 1 = ERROR_DETAILS
      Dim aResult(1) As String
      ' Both entries stay empty on success, so callers can test aResult(0).Length to detect an
      ' error.
      aResult(0) = ""
      aResult(1) = ""

      ' Without both key parts the WHERE clauses below could not identify one project, so the
      ' method stops before any database call.
      If (fallID.Length = 0 Or fallZNR.Length = 0) Then
        aResult(0) = "Schlüsselwerte nicht bekannt."
        Return aResult
      End If

      Dim xResult As DbOperationResult


      'Zuerst Tabellen mit 1:n Beziehung
      Dim xTables(3) As String
      ' Child tables are listed first so their rows keyed by FALLID and ZNR are removed before the
      ' project row itself is deleted at the end.
      xTables(0) = "BauBuilding"
      xTables(1) = "BauBuildEnt"
      xTables(2) = "BauDwelling"
      xTables(3) = "BauUnbinded"

      For i As Integer = 0 To xTables.Length - 1
        ' A table is skipped when DbTableExists returns False for the table name and "LC", so
        ' missing tables do not stop the deletion.
        If Not DbTableExists(xTables(i), connectString, pt, "LC") Then
          Continue For
        End If

        Dim cmdText As String = "DELETE FROM " & xTables(i)
        cmdText &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
        cmdText &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
        ' The loop returns at the first table whose DELETE reports an error. Later tables, the
        ' status reset and the project row are then left untouched.
        xResult = ExecuteSqlCommand(cmdText, connectString, pt)
        If xResult.ErrorMessage.Length <> 0 Then
          aResult(0) = "Datensatz in Tabelle '" & xTables(i) & "' konnte nicht gelöscht werden."
          aResult(1) = xResult.ErrorMessage
          Return aResult
        End If
      Next

      ' ResetBauprojekt1 reports failure as a non-empty string. The test relies on a non-zero
      ' Length converting to True.
      Dim xError As String = Dossier.ResetBauprojekt1(fallID, fallZNR, connectString)
      If xError.Length Then
        aResult(0) = "Status für Bauprojekt konnte nicht zurückgesetzt werden."
        aResult(1) = xError
        Return aResult
      End If

      Dim xPrimaryKeyColumnNames(1) As String
      xPrimaryKeyColumnNames(0) = "FALLID"
      xPrimaryKeyColumnNames(1) = "ZNR"

      Dim xPrimaryKeyValues(1) As String
      xPrimaryKeyValues(0) = fallID
      xPrimaryKeyValues(1) = fallZNR

      ' The project row in cConstructionProject is removed by its two-part key, FALLID and ZNR. An
      ' error here is still reported through aResult.
      xResult = DeleteRow(cConstructionProject, xPrimaryKeyColumnNames, xPrimaryKeyValues, connectString, pt)
      If xResult.ErrorMessage.Length Then
        aResult(0) = "Bauprojekt konnte nicht gelöscht werden."
        aResult(1) = xResult.ErrorMessage
      End If

      Return aResult
    End Function

    ''' <summary>
    ''' Deaktiviert eine Bauprojekt.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="connectString"></param>
    Public Shared Function DeOrReactivate(ByVal fallID As String, ByVal fallZNR As String, ByVal reactivate As Boolean, ByVal connectString As String) As String()
      'RESULT 0 = ERROR_MESSAGE, 1 = ERROR_DETAILS
      Dim aResult(1) As String
      aResult(0) = ""
      aResult(1) = ""

      If (fallID.Length = 0 Or fallZNR.Length = 0) Then
        aResult(0) = "Schlüsselwerte nicht bekannt."
        Return aResult
      End If

      Dim xResult As DbOperationResult
      ' LC is set to 'J' to deactivate and to 'N' to reactivate, in the same column in every
      ' table.
      Dim xValue As String = "J"
      If reactivate Then xValue = "N"

      'Zuerst Tabellen mit 1:n Beziehung
      Dim xTables(3) As String
      xTables(0) = "BauBuilding"
      xTables(1) = "BauBuildEnt"
      xTables(2) = "BauDwelling"
      ' Unlike Delete, the project table itself is part of the loop, so the project row gets the
      ' same LC value as its children.
      xTables(3) = cConstructionProject

      For i As Integer = 0 To xTables.Length - 1
        ' Tables for which DbTableExists returns False (name plus "LC") are skipped instead of
        ' failing the UPDATE.
        If Not DbTableExists(xTables(i), connectString, pt, "LC") Then
          Continue For
        End If

        Dim xCmdText As String = "UPDATE " & xTables(i)
        xCmdText &= " SET LC='" & xValue & "'"
        xCmdText &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
        xCmdText &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
        xResult = ExecuteSqlCommand(xCmdText, connectString, pt)
        ' The first failing UPDATE ends the method, with the message worded by direction. Tables
        ' later in the list keep their old LC value.
        If xResult.ErrorMessage.Length <> 0 Then
          If reactivate Then
            aResult(0) = "Datensatz in der Tabelle '" & xTables(i) & "' konnte nicht reaktiviert werden."
          Else
            aResult(0) = "Datensatz in der Tabelle '" & xTables(i) & "' konnte nicht deaktiviert werden."
          End If
          aResult(1) = xResult.ErrorMessage
          Return aResult
        End If
      Next

      Return aResult
    End Function

    ''' <summary>
    ''' Setzt Projekt- und Gebäude-IDs falls leer.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="params"></param>
    ''' <param name="connectString"></param>
    Public Shared Function SetExternalIDs(ByVal fallID As String, ByVal fallZNR As String, ByVal params As [Lib].Karteien.Mandant.CurrentParameter, ByVal connectString As String) As String
      'Projekt-ID holen
      Dim projectID As String = Projekt.ProjectID(fallID, fallZNR, connectString)
      ' A new PROJNR is assigned when the stored one is empty or still equals fallID. For example,
      ' FALLID "4711" with PROJNR "4711" gets a fresh number.
      If projectID.Length = 0 Or projectID = fallID Then
        'Neue PROJNR setzen
        Dim xError As String = SetExternalConstructionProjectID(fallID, fallZNR, connectString)
        If Not xError.Length = 0 Then
          Return xError
        End If
      End If

      'Gebäude
      Dim xItems As Gebäude.Item()
      ' Each building of the project is checked for a BAG ID. SetBAGID is called with True as its
      ' first flag when none exists and with False when one is present; the second flag is True in
      ' both cases.
      xItems = Gebäude.GetItems(fallID, fallZNR, params, connectString)
      If Not xItems Is Nothing Then
        For i As Integer = 0 To xItems.Length - 1
          Dim gebäudeID As String = xItems(i).GebäudeID
          Dim bagID As String = [Lib].Karteien.Gebäude.BAGID(gebäudeID, connectString)
          If bagID.Length = 0 Then
            Dim xError As String = [Lib].Karteien.Gebäude.SetBAGID(gebäudeID, True, True, connectString)
            ' The first SetBAGID error is returned at once, and the remaining buildings are not
            ' processed.
            If Not xError.Length = 0 Then Return xError
          Else
            Dim xError As String = [Lib].Karteien.Gebäude.SetBAGID(gebäudeID, False, True, connectString)
            If Not xError.Length = 0 Then Return xError
          End If
        Next
      End If

      ' An empty string means the project number and all building IDs were handled without error.
      Return ""
    End Function

    ''' <summary>
    ''' Setzt neue PROJNR.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="connectString"></param>
    Public Shared Function SetExternalConstructionProjectID(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String
      'Neue PROJNR
      Dim xStatNr As String = NextExternalConstructionProjectID(connectString)
      ' An empty result from NextExternalConstructionProjectID is treated as failure, and BauPRO
      ' is not updated.
      If xStatNr.Length = 0 Then
        Return "Neue PROJNR konnte nicht ermittelt werden."
      End If

      'UPDATE setzen
      Dim cmdText As String = "UPDATE BauPRO"
      ' The number from NextExternalConstructionProjectID is written into PROJNR of the row keyed
      ' by FALLID and ZNR, with the keys quote-escaped as in the lookups.
      cmdText &= " SET " & "PROJNR" & "='" & xStatNr & "'"
      cmdText &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
      cmdText &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
      Dim xResult As DbOperationResult = ExecuteSqlCommand(cmdText, connectString, pt)
      If xResult.ErrorMessage.Length <> 0 Then
        Return xResult.ErrorMessage
      End If

      Return ""
    End Function

    ''' <summary>
    ''' Liefert projektinterne ID.
    ''' </summary>
    ''' <param name="fallID"></param>
    ''' <param name="fallZNR"></param>
    ''' <param name="connectString"></param>
    Public Shared ReadOnly Property ProjectID(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String
      Get
        ' Reads PROJNR for one project, using the same escaped FALLID/ZNR key as the other
        ' methods. The value is returned exactly as GetSingleStringValue yields it.
        Dim cmdText As String = "SELECT " & "PROJNR" & " FROM BauPRO"
        cmdText &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
        cmdText &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
        Dim statNr As String = GetSingleStringValue(cmdText, Nothing, connectString, pt, "", Nothing)
        Return statNr
      End Get
    End Property

    ''' <summary>
    ''' Liefert die nächste freie Stat-Nummer.
    ''' </summary>
    ''' <param name="connectString"></param>
    Public Shared ReadOnly Property NextExternalConstructionProjectID(ByVal connectString As String) As String
      Get
        ' This value is returned when BauPRO has no PROJNR that passes Validation.IsLong, which
        ' makes it the first number handed out.
        Dim xReturnValue As String = "1000000000"

        Dim cmdText As String = "SELECT " & "PROJNR" & " FROM BauPRO"
        ' Rows are read in descending PROJNR order, and the loop takes the first one that parses
        ' as Long. With values "ABC", "1000000041" and "1000000007", "ABC" is skipped and the
        ' result is "1000000042".
        cmdText &= " ORDER BY PROJNR DESC"
        Dim xTable As DataTable = GetData(cmdText, Nothing, connectString, pt, "", Nothing)

        If Not xTable Is Nothing Then
          For Each xRow As DataRow In xTable.Rows
            If Validation.IsLong(xRow("PROJNR")) Then
              Dim xLong As Long = CLng(xRow("PROJNR")) + 1
              xReturnValue = xLong.ToString
              Exit For
            End If
          Next
        End If

        Return xReturnValue
      End Get
    End Property
#End Region


  End Class

End Class
End Namespace
