Imports System.IO
Imports gecko.runtime
Imports gecko.lib.Karteien

''' <summary>
''' Turns data into HTML reports. Each public builder reads records through the library's item
''' collections or DataLayer.GetData and concatenates table markup. Most builders wrap the markup
''' with GetHtmlHeader, while BauAusschreibungen writes its own head. The page is then saved under a
''' fixed .htm name in the temporary internet files folder. Results come back through the
''' OperationStatus held in m_opStatus. The Stammblatt builders can instead return only the body
''' markup for embedding in a web page.
''' </summary>
Public Class CreateHtmlSeite

  ''' <summary>
  ''' Chooses which kind-specific CSS block GetHtmlHeader adds. Prüfresultate, StammblattParzelle,
  ''' MailVersand, Fristen and GwrVergleichBuilding each get their own rules. BauHistory and
  ''' BauBewilligungen match none of the branches, so they get only the shared rules. Other builders
  ''' reuse kinds: StammblattKontakt uses StammblattParzelle and GwrVergleichProject uses
  ''' GwrVergleichBuilding.
  ''' </summary>
  Public Enum KindOfPage
    Prüfresultate
    Fristen
    BauBewilligungen
    BauHistory
    MailVersand
    StammblattParzelle
    GwrVergleichBuilding
  End Enum

  ''' <summary>
  ''' Chooses the date rule, the fourth cell label, the empty message and the title in
  ''' Baubewilligungen. Each value gives a different computation of fristDatum from the decision
  ''' date.
  ''' </summary>
  Public Enum Liste
    BaubewilligungenRechtskräftig
    BaubewilligungenVerfallenPreview
    BaubewilligungenVerfallen
  End Enum

  ''' <summary>
  ''' Every public builder returns this. Url holds the written file path on success. Message holds
  ''' the text for an empty result. ErrorString holds the exception message of a failed write, or
  ''' the missing-data text of the GWR comparisons. BodyInnerText holds the bare body markup in web
  ''' mode of the Stammblatt builders. Being a structure, the caller receives a copy of it.
  ''' </summary>
  Public Structure OperationStatus
    Public ErrorString As String
    Public Message As String
    Public Url As String
    Public BodyInnerText As String
  End Structure

  ''' <summary>
  ''' Shared by all builders of one instance and never reset after New. On a reused instance, a Url,
  ''' Message or ErrorString set by an earlier call stays in the returned copy unless the current
  ''' call overwrites that field.
  ''' </summary>
  Private m_opStatus As New OperationStatus

  ''' <summary>
  ''' Provider type handed to every DataLayer call in this class. It is fixed to SqlServer and
  ''' shared by all instances.
  ''' </summary>
  Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

  ''' <summary>
  ''' Each builder appends its file name directly to this path with no separator in between. A path
  ''' without a trailing separator would therefore produce a different file name in the parent
  ''' folder.
  ''' </summary>
  Private ReadOnly Property PathTemporaryInternetFiles As String
    Get
      Return Runtime.Umgebung.Path.TemporaryInternetFiles
    End Get
  End Property

  ''' <summary>
  ''' Sets all four status strings to empty rather than leaving them Nothing. This lets callers and
  ''' the Stammblatt web path read Length or compare them without null checks.
  ''' </summary>
  Public Sub New()
    m_opStatus.ErrorString = ""
    m_opStatus.Message = ""
    m_opStatus.Url = ""
    m_opStatus.BodyInnerText = ""
  End Sub

  ''' <summary>
  ''' Wraps a body fragment into a complete HTML 4.0 document with inline CSS, the SetVisible script
  ''' and a title paragraph. title and body are inserted as markup without encoding. subTitle must
  ''' not be Nothing, because its Length is read; callers pass an empty string when there is no
  ''' subtitle.
  ''' </summary>
  Public Shared Function GetHtmlHeader(ByVal pHeaderTyp As KindOfPage,
                                       ByVal title As String,
                                       ByVal subTitle As String, ByVal body As String) As String

    Dim HtmlString As String

    HtmlString = "<!DOCTYPE HTML PUBLIC '-//W3C//DTD HTML 4.0 Transitional//EN'>"
    HtmlString &= " <html><head>"
    HtmlString &= " <title>gecko.software</title>"
    HtmlString &= " <style type='text/css'>"
    HtmlString &= " h3 {font-family: Roboto, 'Segoe UI', Arial, sans-serif; font-size: 21px; font-weight:bolder; margin-bottom: 11px;}"
    HtmlString &= " p, td, th, li {font-family: Roboto, 'Segoe UI', Arial, sans-serif; font-size: 13px}"
    HtmlString &= " p.title {font-size: 16px; font-weight: bold; color:#333 }"
    HtmlString &= " span.subtitle {font-size: 14px; font-weight: normal; color:#333 }"
    HtmlString &= " p.header, td.header {font-size: 14px; font-weight: bold; color:#cc006a;}"
    HtmlString &= " p.header {margin:0 }"
    HtmlString &= " span.fett {font-weight:bold }"
    ' Only one kind-specific block is added, and it comes before the shared rules below. Because
    ' later CSS rules of equal specificity win, the shared td.bullet, ul and li rules override any
    ' same-selector rule in these blocks.
    If pHeaderTyp = KindOfPage.Prüfresultate Then
      HtmlString &= " table {border: solid 1px #ccc; margin-top: 5px; margin-bottom:25px; width: 98%}"
      HtmlString &= " table {border-bottom: none}"
      HtmlString &= " th {padding: 5px; text-align:left; background-color:#333; color:#fff}"
      HtmlString &= " td {padding: 5px; border-bottom: solid 1px #ccc}"
      HtmlString &= " th.colLeft, td.colLeft {width:40%; border-right: solid 1px #ccc }"
      HtmlString &= " th.colRight, td.colRight {width:60%}"
    ElseIf pHeaderTyp = KindOfPage.StammblattParzelle Then
      HtmlString &= " table {border-top: solid 1px #ccc; border-left: solid 1px #ccc; margin-top: 5px; margin-bottom:25px; width: auto}"
      HtmlString &= " th, td {padding: 3px; border-right: solid 1px #ccc; border-bottom: solid 1px #ccc}"
      HtmlString &= " th { text-align:left; font-weight:bold; background-color:#faeab1 }"
      HtmlString &= " table.blind {border: none; margin-top: 5px; margin-bottom:25px; width: auto}"
      HtmlString &= " tr.blind td {border-bottom:none; border-right: none}"
    ElseIf pHeaderTyp = KindOfPage.MailVersand Then
      HtmlString &= " table.blind {border-top: solid 1px #ccc;border-left: solid 1px #ccc}"
      HtmlString &= " tr.blind th {padding: 5px; text-align:left; background-color:#333; color:#fff}"
      HtmlString &= " tr.blind td {padding: 5px; border-right: solid 1px #ccc; border-bottom: solid 1px #ccc}"
    ElseIf pHeaderTyp = KindOfPage.Fristen Then
      HtmlString &= " th {padding: 5px; text-align:left; background-color:#333; color:#fff}"
      HtmlString &= " span.bulletRed {background-color: #FF0000; width:5px; height:3px; margin:0;padding:0;}"
      HtmlString &= " span.bulletGreen {background-color: #FFFF00; width:5px; height:3px; margin:0;padding:0;}"
    ElseIf pHeaderTyp = KindOfPage.GwrVergleichBuilding Then
      HtmlString &= " table {background-color:#ffffff; border:none; margin-bottom:11px; width: auto}"
      HtmlString &= " th {padding: 5px; font-size:16px; text-align:left; background-color:#333; color:#fff}"
      HtmlString &= " td {padding: 5px; font-size:16px; background-color:#ffffff; vertical-align:top;}"
      HtmlString &= " tr.alternate td {background-color:#f5f5f5;}"
      HtmlString &= " tr.rowtitle td {font-weight:bold;background-color:#dedede;}"
      HtmlString &= " tr.rowtitle-colored td {font-size:larger;font-weight:bold;background-color:lightblue;}"
    End If
    ' These rules are written for every page kind, including the ones with no specific block.
    HtmlString &= " td.bullet {color: red; margin: 0; padding: 3px 0px 0px 0px;}"
    HtmlString &= " span.dimgray {color: dimgray;}"
    HtmlString &= " ul {margin-top: 5px; margin-bottom:0}"
    HtmlString &= " li {font-size: 12px;}"
    HtmlString &= " </style>"
    ' SetVisible toggles an element by id between visible/displayed and hidden/display none.
    ' MailVersand gives its detail rows inline visibility:hidden, so the first click shows the row
    ' and the second hides it again. An unknown id does nothing, because of the null check.
    HtmlString &= " <script type='text/javascript' language='JavaScript'>"
    HtmlString &= " function SetVisible(idname) {"
    HtmlString &= "   var obj = document.getElementById(idname);"
    HtmlString &= "   if (obj != null) {"
    HtmlString &= "       if (obj.style.visibility == 'visible') {"
    HtmlString &= "            obj.style.visibility = 'hidden';"
    HtmlString &= "            obj.style.display = 'none'; }"
    HtmlString &= "       else {"
    HtmlString &= "            obj.style.visibility = 'visible';"
    HtmlString &= "            obj.style.display = ''; }"
    HtmlString &= "   }"
    HtmlString &= " }"
    HtmlString &= " </script>"
    HtmlString &= " </head>"
    HtmlString &= " <body>"
    ' The subtitle goes inside the same title paragraph after a line break, and only when it is
    ' not empty.
    HtmlString &= " <p class='title'>" & title

    If Not subTitle.Length = 0 Then
      HtmlString &= "<br /><span class='subtitle'>" & subTitle & "</span>"
    End If

    HtmlString &= " </p>"
    HtmlString &= body
    HtmlString &= " </body></html>"

    Return HtmlString

  End Function

  ''' <summary>
  ''' Runs up to three sections into one six-column table. The first section holds the open
  ''' QmsPendenz deadlines of the module. The second holds Inkasso deadlines when that table exists.
  ''' The third holds Verfahren steps unless excluded. All sections share the tableRows buffer and
  ''' the changeColor stripe flag. If no section adds a row, only a message is returned; otherwise
  ''' Gecko_Fristen.htm is written.
  ''' </summary>
  Public Function Fristen(ByVal modulID As String, ByVal fallBereichID As String,
                          ByVal pExcludeVerfahrensfristen As Boolean,
                          ByVal pLizenzierteModuleAktiv As ArrayList,
                          ByVal connectString As String) As OperationStatus

    ' Erstellt eine Tabelle der pendenten Fristen und Termine.

    Dim searchCriteria As String
    Dim orderFields As String
    Dim tableRows As String = String.Empty
    Dim tmpGeschäftsbereichID As String
    Dim bulletColor, bgColor As String
    Dim dueDateBoundaryString, dateOfDueBoundaryDayString As String
    Dim changeColor As Boolean = False
    Dim addedItem As Boolean = False

    ' Bestimmen, welche Fristen einbezogen werden sollen
    ' - abgeschlossene Pendenzen werden nicht berücksichtigt.
    Dim dueDateBoundary As DateTime = DateTime.Today.AddDays(5)
    ' Both strings describe today plus 5 days. The dd.MM.yyyy form goes to the Inkasso and
    ' Verfahren lookups. The yyyy.MM.dd form is compared as text against FRISTSORT below. Only the
    ' year-month-day order makes a text comparison match date order: a FRISTSORT six days ahead
    ' sorts after the boundary string, while one four days ahead sorts before it.
    dueDateBoundaryString = dueDateBoundary.ToString("dd.MM.yyyy")
    dueDateBoundary = DateTime.Today.AddDays(5)
    dateOfDueBoundaryDayString = dueDateBoundary.ToString("yyyy.MM.dd")

    ' For PEKO the items are sorted by GEBEREICH first. The group header logic in the loop only
    ' fires when GEBEREICH changes between consecutive items, so without this order one group
    ' could get several headers.
    orderFields = "QmsPendenz.FRISTSORT"
    If modulID = "PEKO" Then orderFields = "QmsPendenz.GEBEREICH, QmsPendenz.FRISTSORT"

    ' Selects Fristenkontrolle entries of the module whose STATUS is not 'J'. Module and area
    ' values are passed through SqlText so that an embedded quote does not end the SQL literal.
    searchCriteria = "QmsPendenz.RESSOURCE='Fristenkontrolle'"
    searchCriteria &= " And QmsPendenz.STATUS<>'J'"
    searchCriteria &= " And QmsPendenz.MODUL='" & SqlText(modulID) & "'"

    If fallBereichID.Length <> 0 Then
      searchCriteria &= " And QmsPendenz.GEBEREICH='" & SqlText(fallBereichID) & "'"
    End If

    ' Achtung die Datumseinschränkung bezieht sich nicht auf die Termine QmsTermin.DATUM,
    ' mit dem Inkasso und Verfahren synchronisiert werden. Sie bezieht sich auf das zu prüfende Datum.
    searchCriteria &= " And QmsPendenz.FRISTSORT<='" & dateOfDueBoundaryDayString & "'"

    ' Items are loaded with the assembled criteria and order. Their List is read directly below.
    Dim mergedItems As New Auftragskontrolle.Auftrag.Items
    mergedItems.Read_TOCHECK(searchCriteria, orderFields, connectString, modulID)

    ' Any loaded item marks the report as non-empty, even when the later sections find nothing.
    If Not mergedItems.List.Count = 0 Then

      addedItem = True
      tmpGeschäftsbereichID = String.Empty
      For Each itm As Auftragskontrolle.Auftrag.Item In mergedItems.List
        ' changeColor flips on every row and starts False, so the first row is white, the second
        ' #EFF3FB, the third white again. The flag is not reset between sections. After three
        ' pendency rows, the first Inkasso row is therefore #EFF3FB.
        bulletColor = "#FFFFFF"
        If changeColor Then
          bulletColor = "#EFF3FB"
          changeColor = False
        Else
          changeColor = True
        End If

        ' tmpGeschäftsbereichID starts empty, so for PEKO the first item gets a header unless its
        ' GeschäftsBereich is itself empty. Each later change of area inserts a spacer row, a
        ' header row with the group label and another spacer row, all six columns wide.
        If (Not tmpGeschäftsbereichID = itm.GeschäftsBereich) AndAlso
          modulID = "PEKO" Then
          Dim groupName As String = Registerkontrolle.Akte.GruppenBezeichnung(itm.GeschäftsBereich, False, False)
          tableRows &= "<tr><td colspan='6' height='5'></td></tr>"
          tableRows &= "<tr valign='top' bgcolor='ffffff'>"
          tableRows &= "<td colspan='6' class='header'>" & groupName & "</td>"
          tableRows &= "</tr>"
          tableRows &= "<tr><td colspan='6' height='5'></td></tr>"
        End If

        ' An item is marked overdue only when its FristDatum parses as a date earlier than today.
        ' A deadline due today, in the future or with unparsable text gets the bulletGreen span.
        Dim isOverdue As Boolean = False
        If IsDate(itm.FristDatum) AndAlso
          CDate(itm.FristDatum) < DateTime.Today Then
          isOverdue = True
        End If

        tableRows &= "<tr valign='top' bgcolor='" & bulletColor & "'>"
        If isOverdue Then
          tableRows &= "<td><span class='bulletRed'>&nbsp;</span></td>"
        Else
          tableRows &= "<td><span class='bulletGreen'>&nbsp;</span></td>"
        End If

        ' Dossier Nr.
        tableRows &= "<td nowrap>" & itm.GeschäftsNr & " " & itm.GeschäftsNrZusatz & "</td>"

        ' Bauprojekt Baugesuch
        If modulID = "PROJ" Then
          ' PROJ entries show title and subtitle stacked in one wrapping cell. Other modules show
          ' only the title in a cell that does not wrap.
          tableRows &= "<td>" & itm.Bezeichnung & "<br />"
          tableRows &= itm.Untertitel & "</td>"
        Else
          tableRows &= "<td nowrap>" & itm.Bezeichnung & "</td>"
        End If

        ' Notizen
        tableRows &= "<td>" & itm.Notizen & "</td>"

        ' Frist
        tableRows &= "<td nowrap>" & itm.FristDatum & "</td>"

        ' Verantwortlich
        tableRows &= "<td nowrap>" & itm.Empfänger & "</td>"
        tableRows &= "</tr>"

        ' Remembered for the next iteration's group change test.
        tmpGeschäftsbereichID = itm.GeschäftsBereich

      Next
    End If

    ' Das Inkasso ordentlich aufbereiten

    If DataLayer.DbTableExists("Inkasso", connectString, pt, "LC") Then

      ' The Inkasso lookup gets an empty first argument and the dd.MM.yyyy boundary. The rows must
      ' provide DATUM, FALLID, ZNR, NAME and BEZ, which are read by name below. Unlike the PEKO
      ' grouping, this section is always preceded by its own Inkassoverfahren header row, whatever
      ' the module.
      Dim dtInkasso As DataTable = Registerkontrolle.Inkasso.Basis.GetPendenteFristen("", dueDateBoundaryString, connectString)

      If dtInkasso IsNot Nothing AndAlso
        dtInkasso.Rows.Count <> 0 Then

        addedItem = True

        tableRows &= "<tr><td colspan='6' height='5'></td></tr>"
        tableRows &= "<tr valign='top' bgcolor='ffffff'>"
        tableRows &= "<td colspan='6' class='header'>" & "Inkassoverfahren" & "</td>"
        tableRows &= "</tr>"
        tableRows &= "<tr><td colspan='6' height='5'></td></tr>"

        For Each row As DataRow In dtInkasso.Rows

          bgColor = "#FFFFFF"
          If changeColor Then
            bgColor = "#EFF3FB"
            changeColor = False
          Else
            changeColor = True
          End If
          Dim isOverdue As Boolean = False

          ' The DATUM text is reused both for the overdue test, with the same rule as above, and
          ' for the Frist cell.
          Dim dueDateString As String = Format.ToString(row("DATUM"))

          If IsDate(dueDateString) AndAlso
            CDate(dueDateString) < DateTime.Today Then
            isOverdue = True
          End If

          tableRows &= "<tr valign='top' bgcolor='" & bgColor & "'>"
          If isOverdue Then
            tableRows &= "<td><span class='bulletRed'>&nbsp;</span></td>"
          Else
            tableRows &= "<td><span class='bulletGreen'>&nbsp;</span></td>"
          End If

          ' Dossier Nr.
          tableRows &= "<td nowrap>" & Format.ToString(row("FALLID")) & " " & Format.ToString(row("ZNR")) & "</td>"

          ' NAME fills the Bezeichnung column and BEZ fills the Aufgabe column. The Verantwortlich
          ' cell is left empty for Inkasso rows.
          tableRows &= "<td nowrap>" & Format.ToString(row("NAME")) & "</td>"
          tableRows &= "<td nowrap>" & Format.ToString(row("BEZ")) & "</td>"

          ' Datum
          tableRows &= "<td nowrap>" & Format.ToString(row("DATUM")) & "</td>"

          ' Verantwortlich
          tableRows &= "<td nowrap></td>"
          tableRows &= "</tr>"

        Next
      End If

    End If

    ' Die Fristenliste für die Verfahren ordentlich aufbereiten

    If Not pExcludeVerfahrensfristen Then

      Dim dtFristen As DataTable = Nothing
      Dim theFallID As String
      Dim theVerantwortliche As String
      Dim theBemerkungen As String
      Dim theSchlagwörter As String
      Dim theZNR As String
      Dim theBereich As String
      Dim theBezeichnung As String

      ' The Verfahren section needs at least one entry in the licensed-module list, whose contents
      ' are not inspected here. It also needs a non-empty modulID and an existing Verfahren table.
      If pLizenzierteModuleAktiv.Count <> 0 AndAlso modulID.Length <> 0 Then

        If DataLayer.DbTableExists("Verfahren", connectString, pt, "LC") Then

          ' The returned rows must contain DATUM, FALLID, ZNR, BEREICH, FALLBEZ, VERANTW, Notizen
          ' and MILESTONES. All of them are read by name, and a missing column throws.
          dtFristen = Verfahren.Basis.GetPendenteSchritte1(modulID, connectString, dueDateBoundaryString, "")

          If dtFristen IsNot Nothing AndAlso
            dtFristen.Rows.Count <> 0 Then

            addedItem = True

            For Each row As DataRow In dtFristen.Rows

              bulletColor = "#FFFFFF"
              If changeColor Then
                bulletColor = "#EFF3FB"
                changeColor = False
              Else
                changeColor = True
              End If
              Dim isOverdue As Boolean = False

              Dim dueDateString As String = Format.ToString(row("DATUM"))
              theFallID = Format.ToString(row("FALLID"))
              theZNR = Format.ToString(row("ZNR"))
              theBereich = Format.ToString(row("BEREICH"))
              theBezeichnung = Format.ToString(row("FALLBEZ"))
              theVerantwortliche = Format.ToString(row("VERANTW"))
              theBemerkungen = Format.ToString(row("Notizen"))
              theSchlagwörter = Format.ToString(row("MILESTONES"))

              If IsDate(dueDateString) AndAlso
                CDate(dueDateString) < DateTime.Today Then
                isOverdue = True
              End If

              tableRows &= "<tr valign='top' bgcolor='" & bulletColor & "'>"
              If isOverdue Then
                tableRows &= "<td><span class='bulletRed'>&nbsp;</span></td>"
              Else
                tableRows &= "<td><span class='bulletGreen'>&nbsp;</span></td>"
              End If

              ' Dossier Nr.
              tableRows &= "<td nowrap>" & theFallID & " " & theZNR & "</td>"

              tableRows &= "<td nowrap>" & theBezeichnung & "</td>"

              ' Bemerkungen
              tableRows &= "<td>" & theBemerkungen & "</td>"

              ' Datum
              tableRows &= "<td nowrap>" & dueDateString & "</td>"

              ' Verantwortlich
              tableRows &= "<td nowrap>" & theVerantwortliche & "</td>"
              tableRows &= "</tr>"

            Next
          End If

        End If

      End If

    End If

    ' With nothing added, no file is written and Url keeps whatever value it had.
    If Not addedItem Then
      m_opStatus.Message = "Keine pendenten Aufgaben und Fristen vorhanden."
      Return m_opStatus
    End If

    Dim tabelle As String = String.Empty
    ' The six header cells match the colspan of 6 used by the group and spacer rows above.
    tabelle = "<table cellpadding='5' cellspacing='0' style='border:none; width:98%'>"
    tabelle &= "<tr>"
    tabelle &= "<th style='width:5px'>&nbsp;</th>"
    tabelle &= "<th>Dossier, Objekt</th>"
    tabelle &= "<th>Bezeichnung</th>"
    tabelle &= "<th>Aufgabe</th>"
    tabelle &= "<th>Frist</th>"
    tabelle &= "<th>Verantwortlich</th>"
    tabelle &= "</tr>"
    tabelle &= tableRows
    tabelle &= "</table>"

    ' The Fristen page kind supplies the th styling and the bulletRed/bulletGreen spans used in
    ' the rows.
    Dim htmlString As String = GetHtmlHeader(KindOfPage.Fristen, "Aufgaben und Fristen", "", tabelle)

    ' An existing file is deleted first and then rewritten with Encoding.Default, whose code page
    ' depends on the runtime and the system. The Delete call lies outside the Try, so a failure
    ' there propagates to the caller. Only write failures are turned into ErrorString.
    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_Fristen.htm"
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(htmlString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Returns a markup fragment that starts with ", Grundstück(e):" and is meant to be appended
  ''' after an address. Empty input gives an empty string. Only when FirmaKanton is "LU" can the
  ''' parcel text become a link to the cantonal map viewer.
  ''' </summary>
  Public Shared Function ResolveGrundstückNr(ByVal strParzellen As String, ByVal params As Karteien.Mandant.CurrentParameter) As String

    ' VB's And evaluates both sides. Both strParzellen and params must therefore be non-Nothing,
    ' even when the parcel text is empty.
    If Not strParzellen.Length = 0 And params.FirmaKanton = "LU" Then

      ' Extended parcel ids are split on the configured separator. Only an exact two-part result
      ' produces a link; any other number of parts falls back to plain text.
      If params.BakoParzelleIdExtend And
        Not params.BakoParzelleIdSeparator.Length = 0 Then

        Dim listOfParzellen() As String = strParzellen.Split(params.BakoParzelleIdSeparator)
        If listOfParzellen.Length = 2 Then
          Dim nr_own, gb_own, url As String
          ' With separator "." the input "123.4" gives nr_own 123 and gb_own 4, so the parcel
          ' parameter becomes "4.123". With BakoParzelleIdNachGbNr set the parts swap, and the
          ' parameter becomes "123.4".
          nr_own = listOfParzellen(0)
          gb_own = listOfParzellen(1)
          If params.BakoParzelleIdNachGbNr = True Then
            nr_own = listOfParzellen(1)
            gb_own = listOfParzellen(0)
          End If
          url = "http://www.geo.lu.ch/map/grundbuchplan/?MAPSIZE=L&PARCEL="
          url = url & gb_own & "." & nr_own
          Return "<span style='color:#878787'>, Grundstück(e): </span><a style='color:#00008b' href='" & url & "' target='_blank'>" & strParzellen & "</a>"
        Else
          Return "<span style='color:#878787'>, Grundstück(e):</span> " + strParzellen
        End If

      Else
        ' Bei Parzellen aus verschiedenen Grundbuchkreisen
        ' keine Ansprache des Grundbuchplans. 
        If strParzellen.Contains(",") Then
          Return "<span style='color:#878787'>, Grundstück(e):</span> " + strParzellen
        End If

        Dim url As String
        ' A single unextended id is passed unchanged as the parcel parameter, so "1234" yields
        ' PARCEL=1234. The link text is the original parcel string.
        url = "http://www.geo.lu.ch/map/grundbuchplan/?MAPSIZE=L&PARCEL=" & strParzellen
        Return "<span style='color:#878787'>, Grundstück(e): </span><a style='color:#00008b' href='" & url & "' target='_blank'>" & strParzellen & "</a>"
      End If

    ElseIf Not strParzellen.Length = 0 Then
      ' Outside LU the parcels are listed as grey-labelled plain text without a link.
      Return "<span style='color:#878787'>, Grundstück(e):</span> " + strParzellen
    End If

    Return ""

  End Function

  ''' <summary>
  ''' Lists the open PenKopf cases (ABSCHLUSS 'N') whose public display ends today or later, ordered
  ''' by that end date. Each case is rendered as its own small inline-styled table. The page gets
  ''' its own minimal head instead of GetHtmlHeader, so all styling here is inline.
  ''' </summary>
  Public Function BauAusschreibungen(ByVal params As Karteien.Mandant.CurrentParameter, ByVal connectString As String) As OperationStatus

    ' Eine Tabelle mit aktuellen Baugesuchsausschreibungen erstellen und
    ' nach EndeAuflageFrist sortieren und ausgeben.

    ' PenKopf-Tabelle extrahieren

    Dim selectString As String
    selectString = "SELECT ID, ZNR, BEZ, BEZ2, OBJADR, ORTSTEIL, PARZSTR1,"
    selectString &= " EINGANG, AUFLVON, AUFLBIS, SUMME1"
    selectString &= " FROM PenKopf"
    selectString &= " WHERE ABSCHLUSS='N'"

    ' A null result returns the status untouched, with no message and no Url.
    Dim dt As DataTable = DataLayer.GetData(selectString, Nothing, connectString, pt, "", Nothing)
    If dt Is Nothing Then
      Return m_opStatus
    End If

    ' The GRDBUCHNR code table is loaded once and passed to every GetBauParzellen1 call in the
    ' loop.
    Dim grdDT As DataTable = Karteien.InternCode.GetCodes("GRDBUCHNR", connectString)

    ' A DateTime helper column makes the view below sort chronologically. Sorting the raw AUFLBIS
    ' values could sort them as text.
    dt.Columns.Add("SortAuflageBis", Type.GetType("System.DateTime"))

    ' Von allen Ausschreibungen ein Enddatum erfassen, ansonsten Eintrag löschen

    For Each row As DataRow In dt.Rows

      ' Rows without a valid AUFLBIS get no sort date and are deleted instead.
      If Validation.IsDate(row("AUFLBIS")) Then
        row("SortAuflageBis") = CDate(row("AUFLBIS"))
      Else
        row.Delete()
      End If

    Next
    ' Commits the deletions, so the DataView built next only contains rows that have a sort date.
    dt.AcceptChanges()

    Dim myView As New DataView(dt)
    ' The sort is ascending, so the display period ending soonest comes first.
    myView.Sort = "SortAuflageBis"

    ' Die Tabelle aufbereiten

    Dim auflageBis As DateTime

    Dim tab As String
    tab = String.Empty
    Dim addedItem As Boolean = False
    Dim bgColor As Boolean = False
    For i As Integer = 0 To myView.Count - 1

      Dim row As DataRow = myView.Item(i).Row

      If Not Validation.IsDate(row("AUFLBIS")) Then
        Continue For
      End If

      ' A period that ended yesterday is skipped, while one ending today is still listed, because
      ' only dates strictly before today are dropped.
      auflageBis = CDate(row("AUFLBIS"))
      If auflageBis < DateTime.Today Then
        Continue For
      End If

      addedItem = True
      Dim eintrag As String
      Dim id As String = Format.ToString(row("ID"))
      Dim znr As String = Format.ToString(row("ZNR"))
      Dim titel As String = Format.ToString(row("BEZ2"))
      Dim stichDatum As String = Format.ToString(row("EINGANG"))
      Dim summe As String = Format.ToString(row("SUMME1"))
      Dim objektAdresse As String = Format.ToString(row("OBJADR"))
      Dim ortsteil As String = Format.ToString(row("ORTSTEIL"))
      Dim auflageVon As String = Format.ToString(row("AUFLVON"))
      ' An unparsable start date is cleared, so the Auflage cell below stays empty instead of
      ' throwing in CDate.
      If Not Validation.IsDate(auflageVon) Then
        auflageVon = ""
      End If

      Dim parzellen As String = ""
      Dim gebäude As String = ""
      Dim adrGesuchsteller As String = ""
      Dim adrPlanverfasser As String = ""

      ' Without params, parcels and both addresses stay empty and the page heading is omitted.
      ' Building numbers are still loaded.
      If params IsNot Nothing Then
        parzellen = Bau.Dossier.GetBauParzellen1(id, znr, False, connectString, True, params, grdDT)
      End If

      gebäude = Bau.Dossier.GebäudeNrn(id, znr, False, connectString)

      If params IsNot Nothing Then
        adrGesuchsteller = Karteien.Adresse.GetAdressen("BAKO", "H", id, znr, Karteien.Adresse.FormatCode.Web, True, params, connectString)
      End If

      If params IsNot Nothing Then
        adrPlanverfasser = Karteien.Adresse.GetAdressen("BAKO", "V", id, znr, Karteien.Adresse.FormatCode.Web, False, params, connectString)
      End If

      ' DossierNr
      eintrag = ""
      ' The cards alternate background. bgColor starts False, so the first card is #F4F4F4, the
      ' second white, and so on.
      eintrag &= "<table class='Bauausschreibungen'"

      eintrag &= " cellpadding='0' cellspacing='2' style='"
      If bgColor Then
        eintrag &= "background-color: #FFFFFF;width:100%"
        bgColor = False
      Else
        eintrag &= "background-color: #F4F4F4;width:100%"
        bgColor = True
      End If
      eintrag &= ";margin-bottom:15px; color: #000; font-size: 13px; font-family: Roboto, 'Segoe UI', Arial, sans-serif'>"

      eintrag &= "<tr>"
      eintrag &= "<td style='width:150px'>" & id & " " & znr & "</td>"
      eintrag &= "<td style='width:110px'>"
      eintrag &= "<span style='color:#878787'>" & "Eingang</span>"
      eintrag &= "<br />" & Format.ToDateString(stichDatum, Format.FormatProvider.Datum) & "</td>"

      eintrag &= "<td style='width:110px'>"
      eintrag &= "<span style='color:#878787'>" & "Baukosten</span>"
      ' A numeric cost is rounded to whole units with group separators of the current culture; for
      ' example 1234567.8 becomes 1,234,568. Non-numeric text is shown as stored.
      If Validation.IsDouble(summe) Then
        eintrag &= "<br />" & CDbl(summe).ToString("#,##0") & "</td>"
      Else
        eintrag &= "<br />" & summe & "</td>"
      End If

      eintrag &= "<td>"
      If Not auflageVon.Length = 0 Then
        eintrag &= "<span style='color:#878787'>" & "Auflage" & "</span>" & "<br />"
        ' When start and end fall in the same year, the start uses the short same-year format and
        ' the end the full date. Across a year boundary, both use the full date format.
        If CDate(auflageVon).Year = auflageBis.Year Then
          eintrag &= Format.ToDateString(auflageVon, Format.FormatProvider.DatumMonatKurzSameYear)
          eintrag &= " bis " & Format.ToDateString(auflageBis, Format.FormatProvider.Datum)
        Else
          eintrag &= Format.ToDateString(auflageVon, Format.FormatProvider.Datum)
          eintrag &= " bis " & Format.ToDateString(auflageBis, Format.FormatProvider.Datum)
        End If
      End If
      eintrag &= "</td>"
      eintrag &= "</tr>"

      ' Titel
      eintrag &= "<tr>"
      eintrag &= "<td colspan='4' style='padding-top:10px;padding-bottom:10px;width:100%;font-weight:bolder'>" & titel & "</td>"
      eintrag &= "</tr>"

      ' Parzellen und ObjektAdresse
      eintrag &= "<tr>"
      eintrag &= "<td style='width:100%' colspan='4'>"
      eintrag &= "<span style='color:#878787'>" & "Lage:" & "</span> "
      eintrag &= objektAdresse
      ' parzellen is only non-empty when params was given, so the params passed to
      ' ResolveGrundstückNr here is not Nothing.
      If Not parzellen.Length = 0 Then
        eintrag &= ResolveGrundstückNr(parzellen, params)
      End If
      If Not gebäude.Length = 0 Then
        eintrag &= "<span style='color:#878787'>, Gebäude:</span> " & gebäude
      End If
      eintrag &= "</td></tr>"

      ' Gesuchsteller
      eintrag &= "<tr>"
      eintrag &= "<td style='width:100%' colspan='4'>"
      eintrag &= "<span style='color:#878787'>" & "Gesuchsteller/in:" & "</span>"
      eintrag &= "<br />" & adrGesuchsteller & "</td>"
      eintrag &= "</tr>"

      ' Planverfasser
      If Not adrPlanverfasser.Length = 0 Then
        eintrag &= "<tr>"
        eintrag &= "<td style='width:100%' colspan='4'>"
        eintrag &= "<span style='color:#878787'>" & "Planverfasser/in:" & "</span>"
        eintrag &= "<br />" & adrPlanverfasser & "</td>"
        eintrag &= "</tr>"
      End If

      eintrag &= "</table>"

      tab &= eintrag

    Next

    If Not addedItem Then
      m_opStatus.Message = "Keine Ausschreibungen vorhanden."
      Return m_opStatus
    End If

    Dim htmlString As String
    htmlString = "<!DOCTYPE HTML PUBLIC '-//W3C//DTD HTML 4.0 Transitional//EN'>"
    htmlString &= "<html><head>"
    htmlString &= "<title>gecko.software</title>"
    htmlString &= "</head>"
    htmlString &= "<body>"

    ' The heading with the company name is only possible with params, since FirmaName is read from
    ' it.
    If params IsNot Nothing Then
      htmlString &= "<p><font face='Verdana' color='#a52a2a' size='4'>"
      htmlString &= "<strong>Aktuelle Ausschreibungen " & params.FirmaName & "</strong></font></p>"
    End If

    htmlString &= "<table border='0' cellpadding='0' cellspacing='0'><tr><td>"
    htmlString &= tab
    htmlString &= "</td></tr></table>"
    htmlString &= "</body></html>"

    ' Shares Gecko_Baugesuche.htm with Baubewilligungen, so whichever of the two runs last
    ' determines the file's content.
    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_Baugesuche.htm"
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(htmlString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Reads all PenKopf cases with ABSCHLUSS 'E' and derives a reference date per case from the
  ''' decision date, or from a dispatch date when one exists. The chosen Liste decides whether a
  ''' case is listed. params must not be Nothing, because its Bako day counts and FirmaName are read
  ''' without a check.
  ''' </summary>
  Public Function Baubewilligungen(ByVal kindOfListe As Liste, ByVal params As Karteien.Mandant.CurrentParameter, ByVal connectString As String) As OperationStatus

    ' Eine Tabelle mit Baubewilligungen erstellen und ausgeben.

    Dim lookAheadDayChecked As Boolean = False
    ' Lead time for the preview list. The same 30 days are subtracted in the filter and added back
    ' for display.
    Dim previewLookAheadDays As Integer = 30


    ' Die Bedingung für den fortlaufenden Beobachtungszeitraum verunmöglicht die Indizierung der Tabelle.
    ' Hier macht es Sinn, auf die schnellere Suchmöglichkeit und auf eine sortierte Datenlese zu setzen.
    ' Also wird auf die Bedingung zur Zeitrauma verzichtet.

    Dim selectString As String
    ' The query has no date condition, so every decided case is fetched. The list rules are
    ' applied in the loop below.
    selectString = "Select ID, ZNR, BEREICH, BEZ2, OBJADR, EINGANG, ENTSCHEID"
    selectString &= " From PenKopf"
    selectString &= " Where ABSCHLUSS='E'"
    selectString &= " Order By ID, ZNR"

    Dim dt As DataTable = DataLayer.GetData(selectString, Nothing, connectString, pt, "", Nothing)
    If dt Is Nothing Then
      Return m_opStatus
    End If

    Dim grdDT As DataTable = Karteien.InternCode.GetCodes("GRDBUCHNR", connectString)

    Dim tab As String = String.Empty
    Dim addedItem As Boolean = False
    Dim bgColor As Boolean = False
    Dim fristDatum As DateTime
    For Each row As DataRow In dt.Rows

      ' s starts as the decision date ENTSCHEID. If the area defines a VERSANDBB control task and
      ' the Termin lookup returns a date, that date replaces s. All date calculations and the
      ' Bewilligung cell then use the replacement.
      Dim s As String = Format.ToString(row("ENTSCHEID"))
      Dim id As String = Format.ToString(row("ID"))
      Dim znr As String = Format.ToString(row("ZNR"))
      Dim bereichID As String = Format.ToString(row("BEREICH"))
      Dim versand As String = Karteien.Verfahrensschritt.Kontrollaufgabe("BAKO", bereichID, "VERSANDBB", connectString)
      If versand.Length <> 0 Then
        Dim termin As New Aufgaben.Termin("BAKO")
        ' Calls the default member of the Termin object with area, case, ZNR and task. An empty
        ' result keeps ENTSCHEID.
        Dim terminDatum As String = termin(bereichID, id, znr, versand, connectString)
        If terminDatum.Length <> 0 Then
          s = terminDatum
        End If
      End If
      ' Cases whose reference date is not a valid date are skipped for every list kind.
      If Validation.IsDate(s) Then
        Dim gebuchert As Boolean = False
        Dim auflageVon As String = Format.ToString(row("EINGANG"))

        If kindOfListe = Liste.BaubewilligungenRechtskräftig Then
          ' fristDatum is the date of legal force. With BakoTageRechtskraft 20 and s 18 days ago,
          ' fristDatum is today+2, which lies within today-5..today+5, so the case is listed. With
          ' s 30 days ago, fristDatum is today-10, which is outside the window.
          fristDatum = CDate(s).AddDays(params.BakoTageRechtskraft)
          If fristDatum >= DateTime.Today.AddDays(-5) And fristDatum <= DateTime.Today.AddDays(5) Then
            gebuchert = True
          End If
        ElseIf kindOfListe = Liste.BaubewilligungenVerfallenPreview Then
          ' The expiry is shifted 30 days earlier, so a case appears once its expiry is at most 30
          ' days ahead. With BakoTageVerfallBewilligung 365 and s 340 days ago, fristDatum is
          ' s+335, that is today-5, so the case is listed. Already expired cases also pass.
          fristDatum = CDate(s).AddDays(params.BakoTageVerfallBewilligung - previewLookAheadDays)
          If fristDatum <= DateTime.Today Then
            gebuchert = True
          End If
        ElseIf kindOfListe = Liste.BaubewilligungenVerfallen Then
          ' Lists cases whose expiry date, s plus BakoTageVerfallBewilligung, is today or earlier.
          fristDatum = CDate(s).AddDays(params.BakoTageVerfallBewilligung)
          If fristDatum <= DateTime.Today Then
            gebuchert = True
          End If
        End If

        If gebuchert Then
          ' Set together with addedItem. This flag decides whether the list-specific empty message
          ' is returned.
          lookAheadDayChecked = True
          Dim titel As String = Format.ToString(row("BEZ2"))
          Dim objektAdresse As String = Format.ToString(row("OBJADR"))
          Dim parzellen As String = Bau.Dossier.GetBauParzellen1(id, znr, False, connectString, True, params, grdDT)
          Dim gebäude As String = Bau.Dossier.GebäudeNrn(id, znr, False, connectString)

          Dim adrGesuchsteller As String = Karteien.Adresse.GetDossierAdresse("BAKO", "H", id, znr, False, False, False, True, params, connectString)
          Dim adrPlanverfasser As String = Karteien.Adresse.GetDossierAdresse("BAKO", "V", id, znr, False, False, False, False, params, connectString)

          addedItem = True

          ' Cards alternate starting with #ffffcc, then white.
          Dim backgroundColor As String = "#ffffcc"
          If bgColor Then
            backgroundColor = "#ffffff"
            bgColor = False
          Else
            bgColor = True
          End If

          tab &= "<table cellpadding='2' cellspacing='0' style='border:none;width:690px;margin-bottom:10px'"
          tab &= " bgcolor='" & backgroundColor & "'>"

          tab &= "<tr>"
          tab &= "<td>" & id & " " & znr & "</td>"

          tab &= "<td>"
          tab &= "<span class='dimgray'>Eingang</span><br />" & auflageVon & "</td>"

          tab &= "<td>"
          tab &= "<span class='dimgray'>Bewilligung</span><br />" & s & "</td>"

          ' The fourth cell depends on the list. For the preview the 30 days are added back, so it
          ' shows the real expiry; in the example above that is s+365, i.e. today+25.
          If kindOfListe = Liste.BaubewilligungenRechtskräftig Then
            tab &= "<td nowrap>"
            tab &= "<span class='dimgray'>Rechtskräftig</span><br />" & fristDatum.ToString("dd.MM.yyyy") & "</td>"
          ElseIf kindOfListe = Liste.BaubewilligungenVerfallenPreview Then
            tab &= "<td nowrap>"
            tab &= "<span class='dimgray'>Verfall per</span><br />" & fristDatum.AddDays(previewLookAheadDays).ToString("dd.MM.yyyy") & "</td>"
          ElseIf kindOfListe = Liste.BaubewilligungenVerfallen Then
            tab &= "<td nowrap>"
            tab &= "<span class='dimgray'>Verfallen seit</span><br />" & fristDatum.ToString("dd.MM.yyyy") & "</td>"
          End If

          tab &= "</tr>"

          ' Titel
          tab &= "<tr>"
          tab &= "<td width='100%' colspan='3'><strong><font color='darkred'>" & titel & "</font></strong></td>"
          tab &= "</tr>"

          ' Parzellen und ObjektAdresse
          tab &= "<tr>"
          tab &= "<td width='100%' colspan='3' style='padding-top:10px'>"
          tab &= "<span class='dimgray'>Grundstück(e):</span> " & parzellen & ", " & objektAdresse & "</td>"
          tab &= "</tr>"

          If gebäude.Length <> 0 Then
            tab &= "<tr>"
            tab &= "<td width='100%' colspan='3'><span class='dimgray'>Gebäude:</span> " & gebäude & "</td>"
            tab &= "</tr>"
          End If

          ' Gesuchsteller
          tab &= "<tr>"
          tab &= "<td width='100%' colspan='3'>"
          tab &= "<span class='dimgray'>" & Karteien.Adresse.GruppeName("H", False) & ":</span> " & adrGesuchsteller & "</td>"
          tab &= "</tr>"

          ' Planverfasser
          tab &= "<tr>"
          tab &= "<td width='100%' colspan='3'>"
          tab &= "<span class='dimgray'>" & Karteien.Adresse.GruppeName("V", False) & ":</span> " & adrPlanverfasser & "</td>"
          tab &= "</tr>"

          tab &= "<tr>"
          tab &= "</tr></table>"

        End If

      End If

    Next

    ' The Rechtskräftig message spells out the same window of today-5 to today+5 that the filter
    ' used.
    If Not lookAheadDayChecked Then
      If kindOfListe = Liste.BaubewilligungenRechtskräftig Then
        m_opStatus.Message = "Keine rechtskräftigen Baubewilligungen für die Zeit vom " &
          DateTime.Today.AddDays(-5).ToString("dd.MM.yyyy") & " bis " &
          DateTime.Today.AddDays(5).ToString("dd.MM.yyyy") & " vorhanden."
      ElseIf kindOfListe = Liste.BaubewilligungenVerfallenPreview Then
        m_opStatus.Message = "Keine Baubewilligungen vorhanden, die innert Monatsfrist verfallen werden."
      Else
        m_opStatus.Message = "Keine verfallenen Baubewilligungen vorhanden."
      End If
      Return m_opStatus
    End If

    Dim title As String
    If kindOfListe = Liste.BaubewilligungenRechtskräftig Then
      title = "Rechtskräftige Baubewilligungen [" & params.FirmaName & "]"
    ElseIf kindOfListe = Liste.BaubewilligungenVerfallenPreview Then
      title = "Baubewilligungen, die innert Monatsfrist verfallen oder bereits verfallen sind [" & params.FirmaName & "]"
    Else
      title = "Verfallene Baubewilligungen [" & params.FirmaName & "]"
    End If

    Dim htmlString As String = GetHtmlHeader(KindOfPage.BauBewilligungen, title, "", tab)

    ' Same file name as BauAusschreibungen; the later call overwrites the earlier page.
    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_Baugesuche.htm"
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(htmlString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Builds a case history for one parcel using one of three queries. The first finds building
  ''' applications for a building on that parcel, when gebäudeNr is given. The second finds building
  ''' applications for the parcel. The third finds special-tax cases of the areas HSV and GGS. The
  ''' row rendering reads FALLID, ZNR, OBJADR, BEZ, GRUPPE, EINGANG and ENTSCHEID by name, so every
  ''' query aliases its columns to those names. parzelleID and gebäudeNr must not be Nothing.
  ''' </summary>
  Public Function History(ByVal searchForBaugesuche As Boolean, ByVal parzelleID As String, ByVal gebäudeNr As String,
                          ByVal params As Karteien.Mandant.CurrentParameter,
                          ByVal connectString As String) As OperationStatus

    ' Eine Tabelle mit der Bauhistory einer Parzelle oder eines Gebäudes erstellen

    Dim selectString As String

    Dim title As String = ""
    Dim subTitle As String = ""

    Dim objektAdresse As String = ""
    ' The subtitle names the parcel and, when one is found, its object address. It is only set
    ' when a parcel id is given.
    If parzelleID.Length <> 0 Then
      objektAdresse = Karteien.Parzelle.Objektadresse(parzelleID, True, connectString)
      subTitle = "Grundstück " & parzelleID
      If objektAdresse.Length <> 0 Then
        subTitle &= ", " & objektAdresse
      End If
    End If

    selectString = ""
    ' Alle Baugesuche zu einem Parzelle suchen
    If searchForBaugesuche Then
      If Not gebäudeNr.Length = 0 Then
        title = "Bauten Gebäude-/Assekuranz-Nr. " & gebäudeNr
        ' Joins the building link to its parcel row and to the case header. It filters on both the
        ' parcel and the building number and skips rows with LC 'J'. It is the only query that
        ' returns PARZNR, which the loop reads when gebäudeNr is set.
        selectString = "Select PenParzGeb.PARZNR, PenParzGeb.FALLID, PenParzGeb.ZNR,"
        selectString &= " PenKopf.BEZ2 As BEZ, PenKopf.OBJADR, PenKopf.BEREICH As GRUPPE,"
        selectString &= " PenKopf.EINGANG, PenKopf.ENTSCHEID"
        selectString &= " FROM PenParzGeb"
        selectString &= " INNER JOIN PenParz ON (PenParzGeb.FALLID=PenParz.FALLID AND PenParzGeb.ZNR=PenParz.ZNR"
        selectString &= " AND PenParzGeb.PARZNR=PenParz.ID)"
        selectString &= " INNER JOIN PenKopf ON (PenParzGeb.FALLID=PenKopf.ID AND PenParzGeb.ZNR=PenKopf.ZNR)"
        selectString &= " WHERE PenParz.ID='" & SqlText(parzelleID) & "'"
        selectString &= " And PenParzGeb.GEBNR='" & SqlText(gebäudeNr) & "'"
        selectString &= " And PenParzGeb.LC<>'J'"
        selectString &= " Order By PenParzGeb.GEBNR, PenParzGeb.FALLID Desc, PenParzGeb.ZNR"
      Else
        title = "Bauten Parzelle " & parzelleID
        selectString = "Select PenParz.ID As ParzNr, PenParz.FALLID, PenParz.ZNR,"
        selectString &= " PenKopf.BEZ2 As BEZ, PenKopf.OBJADR, PenKopf.BEREICH As GRUPPE,"
        selectString &= " PenKopf.EINGANG, PenKopf.ENTSCHEID"
        selectString &= " FROM PenParz"
        selectString &= " INNER JOIN PenKopf ON (PenParz.FALLID=PenKopf.ID AND PenParz.ZNR=PenKopf.ZNR)"
        selectString &= " WHERE PenParz.ID='" & SqlText(parzelleID) & "'"
        selectString &= " And PenParz.LC<>'J'"
        selectString &= " Order By PenParz.ID, PenParz.FALLID Desc, PenParz.ZNR"
      End If
    Else
      ' Alle Sondersteuerfälle der Parzelle suchen
      title = "Sondersteuern Parzelle " & parzelleID
      ' The special-tax query also joins on BEREICH and returns both BEREICH and GRUPPE. BEREICH
      ' is read in the loop only in this mode.
      selectString = "SELECT PendenzParz.ID As ParzNr, PendenzParz.FALLID, PendenzParz.ZNR,"
      selectString &= " Pendenz.BEZ, Pendenz.INFO3 As OBJADR, Pendenz.BEREICH, Pendenz.GRUPPE,"
      selectString &= " Pendenz.DATUM1 As EINGANG, Pendenz.DATUM2 As ENTSCHEID"
      selectString &= " FROM PendenzParz"
      selectString &= " INNER JOIN Pendenz ON (PendenzParz.FALLID=Pendenz.ID AND PendenzParz.ZNR=Pendenz.ZNR"
      selectString &= " AND PendenzParz.BEREICH=Pendenz.BEREICH)"
      selectString &= " WHERE PendenzParz.BEREICH IN ('HSV','GGS')"
      selectString &= " And PendenzParz.ID='" & SqlText(parzelleID) & "'"
      selectString &= " And PendenzParz.LC<>'J'"
      selectString &= " ORDER BY PendenzParz.ID, PendenzParz.FALLID Desc, PendenzParz.ZNR"
    End If

    ' A null result returns the status untouched.
    Dim dt As DataTable = DataLayer.GetData(selectString, Nothing, connectString, pt, "", Nothing)
    If dt Is Nothing Then
      Return m_opStatus
    End If

    ' Die Tabelle aufbereiten
    Dim index As Integer = 0
    Dim tableRows As String = String.Empty
    Dim bgColor As Boolean = False
    For Each row As DataRow In dt.Rows

      ' Counts rendered cases. Zero after the loop means the query returned no rows.
      index += 1
      Dim groupId As String = ""
      If Not searchForBaugesuche Then
        groupId = Format.ToString(row("BEREICH"))
      End If

      Dim id As String = Format.ToString(row("FALLID"))
      Dim znr As String = Format.ToString(row("ZNR"))
      Dim objektadr As String = Format.ToString(row("OBJADR"))

      ' In building mode the parcel number is prefixed to the address. PARZNR 512 with address A
      ' shows as "512, A".
      If Not gebäudeNr.Length = 0 Then
        Dim zielzonenFlurNature As String = Format.ToString(row("PARZNR"))
        If zielzonenFlurNature.Length <> 0 Then
          objektadr = zielzonenFlurNature & ", " & objektadr
        End If
      End If


      Dim adrGesuchsteller As String = ""
      Dim adrPlanverfasser As String = ""
      ' Applicant and plan author addresses are only looked up for building applications, one
      ' lookup pair per row.
      If searchForBaugesuche Then
        adrGesuchsteller = Karteien.Adresse.GetDossierAdresse("BAKO", "H", id, znr, False, False, False, True, params, connectString)
        adrPlanverfasser = Karteien.Adresse.GetDossierAdresse("BAKO", "V", id, znr, False, False, False, False, params, connectString)
      End If

      Dim frontgelb As String = "#ffffff"
      If bgColor Then
        frontgelb = "#EFF3FB"
        bgColor = False
      Else
        bgColor = True
      End If

      tableRows &= "<tr bgcolor='" & frontgelb & "'>"

      ' Special-tax rows add the group label of their BEREICH after the case number. GRUPPE is
      ' printed below it in every mode.
      tableRows &= "<td>" & id & " " & znr
      If Not searchForBaugesuche Then
        tableRows &= " (" & Registerkontrolle.Akte.GruppenBezeichnung(groupId, False, False) & ")"
      End If
      tableRows &= "<br />" & Format.ToString(row("GRUPPE")) & "</td>"

      tableRows &= "<td>"
      tableRows &= "<span class='dimgray'>Eingang:</span>"
      tableRows &= "<br />" & Format.ToString(row("EINGANG")) & "&nbsp;</td>"

      tableRows &= "<td>"
      tableRows &= "<span class='dimgray'>Entscheid:</span>"
      tableRows &= "<br />" & Format.ToString(row("ENTSCHEID")) & "&nbsp;</td>"

      tableRows &= "</tr>"

      tableRows &= "<tr bgcolor='" & frontgelb & "'>"
      tableRows &= "<td colspan='3'>"
      tableRows &= "<strong>" & Format.ToString(row("BEZ")) & "</strong>"
      tableRows &= "</td>"
      tableRows &= "</tr>"

      tableRows &= "<tr bgcolor='" & frontgelb & "'>"
      tableRows &= "<td colspan='3' style='padding-top:10px'>"
      tableRows &= "<span class='dimgray'>Objekt:&nbsp;</span>" & objektadr & "</td>"
      tableRows &= "</tr>"

      If searchForBaugesuche Then

        tableRows &= "<tr bgcolor='" & frontgelb & "'>"
        tableRows &= "<td colspan='3'>"
        tableRows &= "<span class='dimgray'>" & Karteien.Adresse.GruppeName("H", False) & ":</span>"
        tableRows &= "<br />" & adrGesuchsteller & "&nbsp;</td>"
        tableRows &= "</tr>"

        tableRows &= "<tr bgcolor='" & frontgelb & "'>"
        tableRows &= "<td colspan='3'>"
        tableRows &= "<span class='dimgray'>" & Karteien.Adresse.GruppeName("V", False) & ":</span>"
        tableRows &= "<br />" & adrPlanverfasser & "&nbsp;</td>"
        tableRows &= "</tr>"

      End If

      ' A 15-pixel spacer row separates consecutive cases.
      tableRows &= "<tr height='15'><td colspan='3'>&nbsp;</td></tr>"

    Next

    If index = 0 Then
      m_opStatus.Message = "Historie: Keine Einträge vorhanden."
      Return m_opStatus
    End If

    ' Daten aufbereiten

    Dim tab As String
    tab = ""
    tab &= "<table cellpadding='2' cellspacing='0' style='border:none;width:100%;'>"
    tab &= tableRows
    tab &= "</table>"

    ' BauHistory has no kind-specific CSS block, so only the shared rules apply.
    Dim htmlString As String = GetHtmlHeader(KindOfPage.BauHistory, title, subTitle, tab)

    ' Shares Gecko_History.htm with VerbundeneBauprojekte; the last call wins.
    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_History.htm"
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(htmlString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Lists the building projects linked to one building id. The projects come from BauBuilding
  ''' rows, joined to the building for parcel, number and EGID, and to BauPRO for project data. Rows
  ''' with LC 'J' are skipped, and the highest FALLID comes first.
  ''' </summary>
  Public Function VerbundeneBauprojekte(ByVal pGebäudeID As String, ByVal params As Karteien.Mandant.CurrentParameter,
                                        ByVal connectString As String) As OperationStatus

    ' Eine Tabelle mit den Bauprojekten eines Gebäudes erstellen

    Dim selectString As String = ""

    selectString = "SELECT BauBuilding.FALLID"
    selectString &= ", BauBuilding.ZNR"
    selectString &= ", Gebaeude.PARZNR"
    selectString &= ", Gebaeude.GEBNR"
    selectString &= ", Gebaeude.EGID"
    selectString &= ", BauPRO.PROJBEZ"
    selectString &= ", BauPRO.EPROID"
    selectString &= ", BauPRO.KONTROLLE"

    selectString &= " FROM BauBuilding"
    selectString &= " INNER JOIN Gebaeude ON (BauBuilding.GEBID=Gebaeude.ID)"
    selectString &= " INNER JOIN BauPRO ON (BauBuilding.FALLID=BauPRO.FALLID"
    selectString &= " AND BauBuilding.ZNR=BauPRO.ZNR)"
    selectString &= " WHERE BauBuilding.GEBID='" & SqlText(pGebäudeID) & "'"
    selectString &= " AND BauBuilding.LC<>'J'"
    selectString &= " Order By BauBuilding.FALLID Desc, BauBuilding.ZNR"

    Dim title As String = "Bauprojekte (Statistik) für Gebäude-/Assekuranz-Nr. "
    Dim subTitle As String = ""

    Dim dt As DataTable = DataLayer.GetData(selectString, Nothing, connectString, pt, "", Nothing)
    If dt Is Nothing Then
      Return m_opStatus
    End If
    ' Unlike History, an empty result is detected before rendering.
    If dt.Rows.Count = 0 Then
      m_opStatus.Message = "Historie: Keine Einträge vorhanden."
      Return m_opStatus
    End If

    ' Die Tabelle aufbereiten
    Dim index As Integer = 0
    Dim zeile As String = String.Empty
    Dim bgColor As Boolean = False
    For Each row As DataRow In dt.Rows

      index += 1

      Dim fallid As String = Format.ToString(row("FALLID"))
      Dim znr As String = Format.ToString(row("ZNR"))
      ' Overwritten on every row, so the title ends with the GEBNR of the last row read.
      subTitle = Format.ToString(row("GEBNR"))
      Dim egid As String = Format.ToString(row("EGID"))
      Dim zielzonenFlurNature As String = Format.ToString(row("PARZNR"))
      Dim eproID As String = Format.ToString(row("EPROID"))
      Dim kontrolle As String = Format.ToString(row("KONTROLLE"))
      Dim projektBez As String = Format.ToString(row("PROJBEZ"))

      ' Stripes alternate starting with white, then #ffffcc.
      Dim frontgelb As String = "#ffffff"
      If bgColor Then
        frontgelb = "#ffffcc"
        bgColor = False
      Else
        bgColor = True
      End If

      zeile &= "<tr bgcolor='" & frontgelb & "'>"
      zeile &= "<td width='200px'><span class='dimgray'>Amtliche Dossier Nr.:</span><br />" & fallid & " " & znr & "</td>"
      zeile &= "<td width='110px'><span class='dimgray'>EPROID:</span>"
      zeile &= "<br />" & eproID & "&nbsp;</td>"
      zeile &= "<td><span class='dimgray'>Status:</span>"
      ' The KONTROLLE code is shown as the name returned by NameOfProjektStatus.
      zeile &= "<br />" & Bau.Statistik8.NameOfProjektStatus(kontrolle) & "&nbsp;</td>"
      zeile &= "</tr>"

      zeile &= "<tr bgcolor='" & frontgelb & "'>"
      zeile &= "<td colspan='3' style='padding-top:10px'><strong>" & projektBez & "</strong></td>"
      zeile &= "</tr>"

      zeile &= "<tr bgcolor='" & frontgelb & "'>"
      zeile &= "<td><span class='dimgray'>Parzelle:</span><br>" & zielzonenFlurNature & "</td>"
      zeile &= "<td><span class='dimgray'>EGID:&nbsp;</span><br>" & egid & "</td>"
      zeile &= "</tr>"

      zeile &= "<tr height='15'><td width='100%' colspan='3'>&nbsp;</td></tr>"

    Next

    ' Daten aufbereiten

    Dim tab As String = ""
    tab &= "<table cellpadding='2' cellspacing='0' style='border:none;width:690px;'>"
    tab &= zeile
    tab &= "</table>"

    ' The building number is appended to the title text itself, and the subtitle parameter stays
    ' empty.
    Dim htmlString As String = GetHtmlHeader(KindOfPage.BauHistory, title & subTitle, "", tab)

    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_History.htm"
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(htmlString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Lists the mails sent for one case. Each mail gets a summary row whose date link toggles a
  ''' hidden detail row showing the mail body.
  ''' </summary>
  Public Function MailVersand(ByVal pTableName As String, ByVal pFallID As String, ByVal pFallBereichID As String,
                              ByVal params As Karteien.Mandant.CurrentParameter,
                              ByVal connectString As String) As OperationStatus

    ' For PenKopf the area is forced to "BG", whatever the caller passed.
    If pTableName = "PenKopf" Then
      pFallBereichID = "BG"
    End If

    ' Eine Tabelle mit den versandten E-Mails eines Falls erstellen

    Dim title As String = "Versandte E-Mails " & pFallID

    Dim searchCriteria As String
    searchCriteria = "FALLID='" & SqlText(pFallID) & "'"
    ' Without an area, mails of the case from every area match.
    If Not pFallBereichID.Length = 0 Then
      searchCriteria &= " And BEREICH='" & SqlText(pFallBereichID) & "'"
    End If

    Dim myItems As New MailVersand.Items(False)
    myItems.Read(searchCriteria, "", connectString)

    ' An empty mail list returns the status untouched, with no message and no Url.
    If Not myItems.List.Count = 0 Then

      ' Die Tabelle aufbereiten
      Dim index As Integer = 0
      Dim tableRows As String = String.Empty
      Dim bgColor As Boolean = False

      ' The header row is part of tableRows, so it shares the blind row styling of the MailVersand
      ' page kind.
      tableRows &= "<tr class='blind'>"
      tableRows &= "<th>Datum</th>"
      tableRows &= "<th>Von</th>"
      tableRows &= "<th>An</th>"
      tableRows &= "<th>Betreff</th>"
      tableRows &= "</tr>"

      For Each mvItem As MailVersand.Item In myItems.List

        index += 1
        Dim color As String = "#ffffff"
        If bgColor Then
          color = "#f2f2f2"
          bgColor = False
        Else
          bgColor = True
        End If

        tableRows &= "<tr class='blind' bgcolor='" & color & "'>"

        tableRows &= "<td>"
        ' The running index ties each date link to its detail row: the third mail calls
        ' SetVisible(3), and getElementById receives that number as the id "3".
        tableRows &= "<a href='javascript:;' onclick='SetVisible(" & index.ToString & ");'>"
        tableRows &= mvItem.Datum & "</a>"
        tableRows &= "</td>"

        tableRows &= "<td>" & mvItem.MailFrom & "</td>"
        tableRows &= "<td>" & mvItem.MailTo & "</td>"
        tableRows &= "<td>" & mvItem.Subject & "</td>"
        tableRows &= "</tr>"

        ' The detail row starts hidden both ways, matching what SetVisible tests. The mail body is
        ' inserted as markup.
        tableRows &= "<tr style='visibility:hidden;display:none;' id='" & index.ToString & "'>"
        tableRows &= "<td colspan='4' style='width:600px;background-color:#ffffcc'>" & mvItem.Body & "</td>"
        tableRows &= "</tr>"

      Next

      If index = 0 Then
        m_opStatus.Message = "Keine Einträge vorhanden."
        Return m_opStatus
      End If

      ' Daten aufbereiten

      Dim tab As String
      tab = ""

      tab &= "<table class='blind' cellpadding='0' cellspacing='0'>"

      tab &= tableRows

      tab &= "</table>"

      Dim htmlString As String = GetHtmlHeader(KindOfPage.MailVersand, title, "", tab)

      Dim fileName As String = PathTemporaryInternetFiles & "Gecko_MailVersand.htm"
      If File.Exists(fileName) Then
        File.Delete(fileName)
      End If
      Try
        Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
          sw.WriteLine(htmlString)
        End Using
        m_opStatus.Url = fileName
      Catch ex As Exception
        m_opStatus.ErrorString = ex.Message.ToString
        Return m_opStatus
      End Try

    End If

    Return m_opStatus

  End Function

  Public Function StammblattParzelle(ByVal parzelleID As String, ByVal pCreateForWeb As Boolean, ByVal connectString As String) As OperationStatus

    ' Opening tag shared by the owner, building, apartment and neighbour tables.
    Const tableBorder As String = "<table class='table' cellpadding='0' cellspacing='0'>"

    ' In web mode a missing Parzelle table yields an empty body. File mode skips this check.
    If pCreateForWeb Then
      If Not DataLayer.DbTableExists("Parzelle", connectString, pt, "LC") Then
        m_opStatus.BodyInnerText = ""
        Return m_opStatus
      End If
    End If

    Dim title As String = "Grundstück " & parzelleID
    Dim searchCriteria As String
    searchCriteria = "Parzelle.ID='" & SqlText(parzelleID) & "'"

    Dim myItems As New Karteien.Parzelle.Items
    ' Only the first matching parcel is rendered.
    myItems.Read(searchCriteria, pCreateForWeb, "", connectString)

    ' If no parcel is found, nothing is set. In web mode BodyInnerText keeps its previous value,
    ' which is empty after New.
    If Not myItems.List.Count = 0 Then

      Dim item As Karteien.Parzelle.Item = myItems.List(0)

      Dim result As String = ""
      result &= "<table class='table blind' cellpadding='0' cellspacing='0'>"

      result &= "<tr class='blind'>"
      result &= "<td>Grundstück</td><td><span class='fett'>" & item.KatasterNr.ToString

      ' The land register number is appended only when it is neither empty nor "0"; for example
      ' cadastre 1234 with GB 5 shows "1234, GB 5".
      If item.GrundbuchNr.Length = 0 Or item.GrundbuchNr = "0" Then
        result &= "</span></td>"
      Else
        result &= ", GB " & item.GrundbuchNr & "</span></td>"
      End If
      result &= "<td style='text-align:right'>EGRID</td><td><span class='fett'>" & item.EGRID & "&nbsp;</span></td>"
      result &= "</tr>"

      result &= "<tr class='blind'>"
      result &= "<td>Objektadresse</td>"
      Dim strasse As String = item.Strasse
      If item.HausNr.Length <> 0 Then
        strasse &= " " & item.HausNr
      End If
      result &= "<td colspan='3'><span class='fett'>" & strasse & "</span></td>"
      result &= "</tr>"

      result &= "<tr class='blind'>"
      result &= "<td>Katasterwert CHF</td><td><span class='fett'>" & item.Katasterwert & "</span></td>"
      result &= "<td style='text-align:right'>Fläche (m2)</td><td><span class='fett'>" & item.Fläche & "</span></td>"
      result &= "</tr>"

      ' The Gestaltungsplan row appears only when a plan number is set. Its name comes from the
      ' GESTPLAN internal codes.
      If item.GestaltungsPlanNr.Length <> 0 Then
        result &= "<tr class='blind'>"
        result &= "<td>Gestaltungsplan</td>"
        result &= "<td colspan='3'><span class='fett'>" & Karteien.InternCode.Bezeichnung("GESTPLAN", item.GestaltungsPlanNr, connectString) & "</span></td>"
        result &= "</tr>"
      End If

      result &= "</table>"

      'Eigentümer

      result &= "<p class='header'>Eigentümer</p>"

      Dim ownerItems As New Karteien.Grundeigentümer.Items
      ownerItems.Read(parzelleID, False, "", connectString)

      If ownerItems.List.Count = 0 Then
        result &= "<p>Keine Einträge vorhanden.</p><br />"
      Else

        Dim tableRows As String = String.Empty
        Dim bgColor As Boolean = False

        ' The first owner decides whether the two parcel-rights columns exist. The flag then
        ' applies to every row, so the header and all rows keep the same column count.
        Dim grundstückRechte As Boolean = ownerItems.List(0).HatGrundstückRechte

        tableRows = ""
        tableRows &= "<tr>"
        If grundstückRechte Then
          tableRows &= "<th>Grdst.</th>"
          tableRows &= "<th>Anteil an</th>"
        End If
        tableRows &= "<th>Name</th>"
        tableRows &= "<th>Adresse</th>"
        tableRows &= "<th>Eigentumsart</th>"
        tableRows &= "<th>Anteil</th>"
        tableRows &= "</tr>"

        For Each ownerItem As Karteien.Grundeigentümer.Item In ownerItems.List
          Dim color As String = "#ffffff"
          If bgColor Then
            color = "#EFF3FB"
            bgColor = False
          Else
            bgColor = True
          End If

          tableRows &= "<tr bgcolor='" & color & "'>"
          If grundstückRechte Then
            tableRows &= "<td>" & ownerItem.ParzelleUnter_ID & "&nbsp;</td>"
            tableRows &= "<td>" & ownerItem.AnteilGrundstückAn & "&nbsp;</td>"
          End If
          tableRows &= "<td>" & ownerItem.EigentümerName & "&nbsp;</td>"
          tableRows &= "<td>" & ownerItem.EigentümerAdresse & "&nbsp;</td>"
          tableRows &= "<td>" & Karteien.Grundeigentümer.EigentumsartBezeichnung(ownerItem.EigentumsArt) & "&nbsp;</td>"
          tableRows &= "<td>" & ownerItem.EigentümerAnteil & "&nbsp;</td>"
          tableRows &= "</tr>"

        Next

        result &= tableBorder
        result &= tableRows
        result &= "</table>"

      End If


      'Gebäude

      result &= "<p class='header'>Gebäude</p>"

      Dim gebEingangItems As New Karteien.GebEingang.Items
      searchCriteria = "Gebaeude.PARZNR='" & SqlText(parzelleID) & "'"
      ' Sorting by EGID and then EDID keeps the entrances of one building adjacent. The blanking
      ' of repeated numbers below depends on that.
      Dim orderFields As String = "GebEingang.EGID,GebEingang.EDID"
      gebEingangItems.Read_TOCHECK(searchCriteria, orderFields, connectString, False, False)
      If gebEingangItems.List.Count = 0 Then
        result &= "<p>Keine Einträge vorhanden.</p><br />"
      Else

        Dim tableRows As String = String.Empty
        Dim bgColor As Boolean = False

        tableRows &= "<tr>"
        tableRows &= "<th>Nr.</th>"
        tableRows &= "<th>EGID</th>"
        tableRows &= "<th>Adresse</th>"
        tableRows &= "<th>Kategorie</th>"
        tableRows &= "<th class='hidden-xs'>Klasse</th>"
        tableRows &= "<th class='hidden-xs'>Status</th>"
        tableRows &= "</tr>"

        Dim itemEGID As String
        itemEGID = ""
        For Each itm As Karteien.GebEingang.Item In gebEingangItems.List
          Dim color As String = "#ffffff"
          If bgColor Then
            color = "#EFF3FB"
            bgColor = False
          Else
            bgColor = True
          End If

          tableRows &= "<tr bgcolor='" & color & "'>"
          ' Number and EGID are shown only on the first entrance of each building. For a building
          ' with two entrances, the second row shows only its address and building data.
          If Not itemEGID = itm.EGID Then
            tableRows &= "<td>" & itm.Gebäude.VersNr & "</td>"
            tableRows &= "<td>" & itm.EGID & "</td>"
          Else
            tableRows &= "<td>&nbsp;</td>"
            tableRows &= "<td>&nbsp;</td>"
          End If
          tableRows &= "<td>" & itm.StrassenameLang & " " & itm.HausNr & "</td>"
          tableRows &= "<td>" & Karteien.Gebäude.NameKategorie(itm.Gebäude.Kategorie, False) & "&nbsp;</td>"
          tableRows &= "<td class='hidden-xs'>" & Karteien.Gebäude.NameKlasse(itm.Gebäude.Klasse, False) & "&nbsp;</td>"
          tableRows &= "<td class='hidden-xs'>" & Karteien.Gebäude.StatusName(itm.Gebäude.Status, True) & "&nbsp;</td>"
          tableRows &= "</tr>"

          itemEGID = itm.EGID
        Next

        result &= tableBorder
        result &= tableRows
        result &= "</table>"
      End If

      'Wohnungen

      For Each itm As Karteien.GebEingang.Item In gebEingangItems.List

        ' One apartment section follows per entrance, each with a heading naming the address and
        ' EGID. With no entrances the loop adds nothing.
        result &= "<p class='header'>" & "Wohnungen " & itm.StrassenameLang & " " & itm.HausNr & " (EGID: " & itm.EGID & ")" & "</p>"

        ' Apartments are matched on both EGID and EDID, so each entrance lists only its own
        ' apartments.
        searchCriteria = "Wohnung.EGID='" & itm.EGID & "'"
        searchCriteria &= " AND Wohnung.EDID='" & itm.EDID & "'"
        Dim wohnungItems As New Karteien.Wohnung.Items
        orderFields = "Wohnung.AMTLWHGNR, Wohnung.WSTWK"
        wohnungItems.Read(searchCriteria, orderFields, connectString, False)
        If wohnungItems.List.Count = 0 Then
          result &= "<p>Keine Einträge vorhanden.</p><br />"
        Else

          Dim tableRows As String = String.Empty
          Dim bgColor As Boolean = False

          tableRows &= "<tr>"
          tableRows &= "<th class='hidden-xs'>aWNr.</th>"
          tableRows &= "<th>Stockwerk</th>"
          tableRows &= "<th>Lage</th>"
          tableRows &= "<th style='text-align:right'>Zimmer</th>"
          tableRows &= "<th style='text-align:right'>Fläche</th>"
          tableRows &= "<th class='hidden-xs'>EWID</th>"
          tableRows &= "</tr>"

          For Each itmWohnung As Karteien.Wohnung.Item In wohnungItems.List
            Dim color As String = "#ffffff"
            If bgColor Then
              color = "#EFF3FB"
              bgColor = False
            Else
              bgColor = True
            End If

            tableRows &= "<tr bgcolor='" & color & "'>"
            tableRows &= "<td class='hidden-xs'>" & itmWohnung.WohnungsNrAmtlich & "&nbsp;</td>"
            tableRows &= "<td>" & Karteien.Wohnung.StockwerksName(itmWohnung.Stockwerk) & "&nbsp;</td>"
            tableRows &= "<td>" & itmWohnung.Bezeichnung & "&nbsp;</td>"
            tableRows &= "<td style='text-align:right'>" & itmWohnung.AnzahlZimmer.ToString & "&nbsp;</td>"
            tableRows &= "<td style='text-align:right'>" & itmWohnung.Fläche.ToString & "&nbsp;</td>"
            tableRows &= "<td class='hidden-xs'>" & itmWohnung.EWID & "</td>"
            tableRows &= "</tr>"
          Next

          result &= tableBorder
          result &= tableRows
          result &= "</table>"

        End If

      Next


      'Angrenzende Grundstücke

      Dim parzellen As String = "('" & SqlText(parzelleID) & "')"
      ' The parcel is passed as a one-element SQL IN list, for example ('1234'), together with the
      ' plan name "Basisplan".
      Dim tblAnstösser As DataTable = Karteien.AnstösserParzellen.GetAnstösser(parzellen, "Basisplan", connectString)
      If tblAnstösser IsNot Nothing AndAlso
        tblAnstösser.Rows.Count <> 0 Then

        result &= "<p class='header'>Angrenzende Grundstücke</p>"

        Dim tableRows As String = String.Empty
        Dim bgColor As Boolean = False

        tableRows &= "<tr>"
        tableRows &= "<th>Grundstück</th>"
        tableRows &= "<th>Eigentümer</th>"
        tableRows &= "</tr>"

        ' Rows are grouped by consecutive ID_ParzAnstoss. Only the first row of a group shows the
        ' parcel and switches the stripe colour. Further owners of the same parcel reuse that
        ' colour with an empty first cell. With parcel A having two owners and parcel B one, both
        ' A rows are white and the B row is #EFF3FB.
        Dim anstöserParzelleIDNext As String = ""
        Dim color As String = "#ffffff"

        For Each rowParzelle As DataRow In tblAnstösser.Rows

          Dim anstöserParzelleIDThis As String = Format.ToString(rowParzelle("ID_ParzAnstoss"))

          If Not anstöserParzelleIDThis = anstöserParzelleIDNext Then
            If bgColor Then
              color = "#EFF3FB"
              bgColor = False
            Else
              color = "#ffffff"
              bgColor = True
            End If

            tableRows &= "<tr bgcolor='" & color & "'>"
            tableRows &= "<td>" & Format.ToString(rowParzelle("GrundstueckRechte")) & "</td>"

            tableRows &= "<td>" & Format.ToString(rowParzelle("BesitzerName"))
            If Format.ToString(rowParzelle("BesitzerNameZusatz")).Length <> 0 Then
              tableRows &= " " & Format.ToString(rowParzelle("BesitzerNameZusatz"))
            End If

            If Format.ToString(rowParzelle("STRASSE")).Length <> 0 Then
              tableRows &= ", " & Format.ToString(rowParzelle("STRASSE"))
            End If
            tableRows &= ", " & Format.ToString(rowParzelle("PLZ")) & " " & Format.ToString(rowParzelle("ORT")) & "</td>"
            tableRows &= "</tr>"

          Else
            tableRows &= "<tr bgcolor='" & color & "'>"
            tableRows &= "<td>&nbsp;</td>"

            tableRows &= "<td>" & Format.ToString(rowParzelle("BesitzerName"))

            If Format.ToString(rowParzelle("BesitzerNameZusatz")).Length <> 0 Then
              tableRows &= " " & Format.ToString(rowParzelle("BesitzerNameZusatz"))
            End If
            If Format.ToString(rowParzelle("STRASSE")).Length <> 0 Then
              tableRows &= ", " & Format.ToString(rowParzelle("STRASSE"))
            End If
            tableRows &= ", " & Format.ToString(rowParzelle("PLZ")) & " " & Format.ToString(rowParzelle("ORT")) & "</td>"
            tableRows &= "</tr>"

          End If

          anstöserParzelleIDNext = anstöserParzelleIDThis

        Next

        result &= tableBorder
        result &= tableRows
        result &= "</table>"

      End If


      'Baugesuche

      result &= "<p class='header'>Baugesuche</p>"

      Dim myBauItems As New Bau.Dossier.Items
      ' Only cases whose PARZSTR1 equals the parcel id are found.
      searchCriteria = "PenKopf.PARZSTR1='" & SqlText(parzelleID) & "'"
      myBauItems.Read(searchCriteria, "", connectString)
      If myBauItems.List.Count = 0 Then
        result &= "<p>Keine Einträge vorhanden.</p><br />"

      Else

        Dim tableRows As String = String.Empty
        Dim bgColor As Boolean = False

        tableRows = ""
        tableRows &= "<tr>"
        tableRows &= "<th>Dossier Nr.</th>"
        tableRows &= "<th>Idx</th>"
        tableRows &= "<th class='hidden-xs'>Leitverfahren</th>"
        tableRows &= "<th>Bezeichnung</th>"
        tableRows &= "<th>Eingang</th>"
        tableRows &= "<th>Entscheid</th>"
        tableRows &= "<th class='hidden-xs' style='text-align:right'>Bausumme</th>"
        tableRows &= "</tr>"

        For Each itm As Bau.Dossier.Item In myBauItems.List

          Dim color As String = "#ffffff"

          If bgColor Then
            color = "#EFF3FB"
            bgColor = False
          Else
            bgColor = True
          End If

          tableRows &= "<tr bgcolor='" & color & "'>"
          tableRows &= "<td>" & itm.ID & "</td>"
          tableRows &= "<td>" & itm.ZNR & "</td>"
          tableRows &= "<td class='hidden-xs'>" & itm.Bereich & "</td>"
          tableRows &= "<td>" & itm.Bezeichnung & "&nbsp;</td>"
          tableRows &= "<td>" & itm.DatumEingang & "&nbsp;</td>"
          tableRows &= "<td>" & itm.DatumBewilligung & "&nbsp;</td>"
          ' The building sum is formatted with group separators and no decimals. Like Nummer and
          ' Leitverfahren, it carries hidden-xs, which has no rule in GetHtmlHeader's styles and
          ' only takes effect where the embedding page defines it.
          tableRows &= "<td class='hidden-xs' style='text-align:right'>" & itm.Bausumme1.ToString("#,##0") & "&nbsp;</td>"
          tableRows &= "</tr>"

        Next

        result &= "<table class='table' cellpadding='0' cellspacing='0'>"
        result &= tableRows
        result &= "</table>"

      End If

      ' Web mode returns only the body fragment, without the head, title or file. The temporary
      ' file is not touched in this case.
      If pCreateForWeb Then
        m_opStatus.BodyInnerText = result
        Return m_opStatus
      End If

      Dim fileName As String = PathTemporaryInternetFiles & "Gecko_StammblattParzelle.htm"
      If File.Exists(fileName) Then
        File.Delete(fileName)
      End If

      Dim htmlString As String = GetHtmlHeader(KindOfPage.StammblattParzelle, title, "", result)
      Try
        Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
          sw.WriteLine(htmlString)
        End Using
        m_opStatus.Url = fileName
      Catch ex As Exception
        m_opStatus.ErrorString = ex.Message.ToString
        Return m_opStatus
      End Try

    End If

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Builds a contact sheet. It shows name and address, contact numbers, personal data for persons
  ''' with a Rufname, relations, land ownership, building applications where the contact is
  ''' applicant, and one case table per PEKO area where the contact is linked. In web mode the
  ''' result is the body fragment only.
  ''' </summary>
  Public Function StammblattKontakt(ByVal pAdressID As String, ByVal params As Karteien.Mandant.CurrentParameter,
                                    ByVal pCreateForWeb As Boolean, ByVal connectString As String) As OperationStatus

    Dim title As String = "Kontakt " & pAdressID
    Dim selectString As String

    ' An unknown address id returns the status untouched, with no message.
    Dim adrItem As Adresse.Item = Adresse.GetItem(pAdressID, connectString)

    If adrItem IsNot Nothing Then

      Dim showVorname As Boolean = False

      title = "Kontakt " & adrItem.FullName
      Dim result As String = ""
      result &= "<table class='blind' cellpadding='0' cellspacing='0'>"
      result &= "<tr class='blind'>"
      ' A non-empty Rufname switches the name to Rufname plus Nachname. It also sets showVorname,
      ' which enables the AHV, insurance number and Heimatort rows below.
      If adrItem.Rufname.Length = 0 Then
        result &= "<td>Name</td><td><strong>" & adrItem.FullName & "</strong></td>"
      Else
        showVorname = True
        result &= "<td>Name</td><td><strong>" & adrItem.Rufname & " " & adrItem.Nachname & "</strong></td>"
      End If
      result &= "</tr>"

      result &= "<tr class='blind'>"
      result &= "<td>Adresse</td>"

      ' Builds a one-line address. Street S with PLZ 6000 and Ort O gives "S, 6000 O". Without a
      ' PLZ it gives "S, O", and with neither only "S".
      Dim strasse As String = adrItem.Strasse
      If adrItem.PLZ.Length <> 0 Then
        strasse &= ", " & adrItem.PLZ
        If adrItem.Ort.Length <> 0 Then
          strasse &= " " & adrItem.Ort
        End If
      ElseIf adrItem.Ort.Length <> 0 Then
        strasse &= ", " & adrItem.Ort
      End If

      ' The address is first JavaScript-string-encoded for the quoted literal and then
      ' HTML-encoded as a whole for the single-quoted onclick attribute. The browser decodes the
      ' attribute before running the script, so quotes in the address end neither the literal nor
      ' the attribute.
      If pCreateForWeb Then
        Dim googleCode As String = "javascript:GoogleShowAddress('" & System.Web.HttpUtility.JavaScriptStringEncode(strasse) & "');"
        result &= "<td><strong>"
        result &= "<a title='Google Map' href='javascript:;'"
        result &= " onclick='" & System.Net.WebUtility.HtmlEncode(googleCode) & "'>"
        result &= System.Net.WebUtility.HtmlEncode(strasse) & "</a></strong></td>"
      Else
        result &= "<td><strong>" & System.Net.WebUtility.HtmlEncode(strasse) & "</strong></td>"
      End If

      result &= "</tr>"

      If adrItem.Telefon.Length <> 0 Then
        result &= "<tr class='blind'><td>Tel-Nr.</td><td><strong>" & adrItem.Telefon & "</strong></td></tr>"
      End If
      If adrItem.Natel.Length <> 0 Then
        result &= "<tr class='blind'><td>Mobile</td><td><strong>" & adrItem.Natel & "</strong></td></tr>"
      End If
      If adrItem.Email.Length <> 0 Then
        result &= "<tr class='blind'><td>E-Mail</td><td><strong>" & adrItem.Email & "</strong></td></tr>"
      End If
      If adrItem.Debitor.Length <> 0 Then
        result &= "<tr class='blind'><td>Einzelkonto FIBU</td><td><strong>" & adrItem.Debitor & "</strong></td></tr>"
      End If
      ' The personal rows appear only for contacts with a Rufname, and each row only when its
      ' value is set. Heimatort 2 and 3 follow the first one outside the bold span.
      If showVorname Then
        If adrItem.AhvNr.Length <> 0 Then
          result &= "<tr class='blind'><td>AHV-Nr.</td><td><strong>" & adrItem.AhvNr & "</strong></td></tr>"
        End If
        If adrItem.AhvNr_Neu.Length <> 0 Then
          result &= "<tr class='blind'><td>Versicherten-Nr.</td><td><strong>" & adrItem.AhvNr_Neu & "</strong></td></tr>"
        End If
        If adrItem.Heimatort1.Length <> 0 Then
          result &= "<tr class='blind'><td>Heimatort(e)</td>"
          result &= "<td><strong>" & adrItem.Heimatort1 & "</strong>"
          If adrItem.Heimatort2.Length <> 0 Then
            result &= ", " & adrItem.Heimatort2
          End If
          If adrItem.Heimatort3.Length <> 0 Then
            result &= ", " & adrItem.Heimatort3
          End If
          result &= "</td></tr>"
        End If
      End If

      result &= "</table>"

      'Verwandtschaft

      result &= "<p class='header'>Verwandschaft</p>"

      ' Relations are read for the given address id. Each row costs one more StrasseOrt lookup for
      ' the related address.
      Dim adrGruppen As New AdressGruppen.Items(pAdressID)
      adrGruppen.Read("", "", connectString, True)

      If adrGruppen.List.Count = 0 Then
        result &= "<p>Keine Einträge vorhanden.</p><br />"
      Else
        Dim tableRows As String = String.Empty
        Dim bgColor As Boolean = False
        tableRows &= "<tr>"
        tableRows &= "<th>Beziehung</th>"
        tableRows &= "<th>Name</th>"
        tableRows &= "<th>Adresse</th>"
        tableRows &= "</tr>"

        For Each itm As AdressGruppen.Item In adrGruppen.List
          Dim color As String = "#ffffff"
          If bgColor Then
            color = "#EFF3FB"
            bgColor = False
          Else
            bgColor = True
          End If

          tableRows &= "<tr bgcolor='" & color & "'>"
          tableRows &= "<td>" & itm.GruppeName & "</td>"
          tableRows &= "<td>" & itm.AdresseRelatedName & "</td>"
          tableRows &= "<td>" & Adresse.StrasseOrt(itm.AdressIdRelated, connectString) & "</td>"
          tableRows &= "</tr>"
        Next

        result &= "<table cellpadding='0' cellspacing='0'>"
        result &= tableRows
        result &= "</table>"
      End If


      'Grundeigentum

      result &= "<p class='header'>Grundeigentum</p>"

      ' Owner records are selected by Besitzer.ID2 equal to the contact id.
      Dim searchCriteria As String = "Besitzer.ID2='" & SqlText(pAdressID) & "'"
      Dim eigentümerItems As New Karteien.Grundeigentümer.Eigentümer.Items

      eigentümerItems.Read(True, searchCriteria, connectString)

      If eigentümerItems.List.Count = 0 Then
        result &= "<p>Keine Einträge vorhanden.</p><br />"
      Else
        Dim tableRows As String = String.Empty
        Dim bgColor As Boolean = False
        tableRows &= "<tr>"
        tableRows &= "<th>Parzelle</th>"
        tableRows &= "<th>Adresse</th>"
        tableRows &= "<th>Eigentumsart</th>"
        tableRows &= "<th>Anteil</th>"
        tableRows &= "</tr>"

        For Each itm As Karteien.Grundeigentümer.Eigentümer.Item In eigentümerItems.List
          Dim color As String = "#ffffff"
          If bgColor Then
            color = "#EFF3FB"
            bgColor = False
          Else
            bgColor = True
          End If

          tableRows &= "<tr bgcolor='" & color & "'>"
          tableRows &= "<td>" & itm.ParzelleID & "</td>"
          tableRows &= "<td>" & itm.ObjektAdresse & "</td>"
          tableRows &= "<td>" & Karteien.Grundeigentümer.EigentumsartBezeichnung(itm.EigentumsArt) & "&nbsp;</td>"
          ' The share is shown as a fraction, for example 1 / 2.
          tableRows &= "<td>" & itm.AnteilZähler.ToString & " / " & itm.AnteilNenner.ToString & "</td>"
          tableRows &= "</tr>"
        Next

        result &= "<table cellpadding='0' cellspacing='0'>"
        result &= tableRows
        result &= "</table>"
      End If


      ' Baugesuche

      result &= "<p class='header'>Baugesuche</p>"

      ' Joins case addresses to case headers in the WHERE clause. Only links of type 'H' for this
      ' contact and cases without LC 'J' are kept.
      selectString = "Select PenKopf.ID, PenKopf.ZNR, PenKopf.BEZ, PenKopf.EINGANG, "
      selectString &= "PenKopf.ENTSCHEID, PenKopf.BEREICH, PenKopf.PRODUKT, PenKopf.PARZSTR1 As Parzelle"
      selectString &= " FROM PenAdr, PenKopf"
      selectString &= " WHERE (PenAdr.FALLID=PenKopf.ID) And (PenAdr.ZNR=PenKopf.ZNR)"
      selectString &= " AND PenKopf.LC<>'J'"
      selectString &= " And PenAdr.TYP='H'"
      selectString &= " And PenAdr.ID='" & SqlText(pAdressID) & "'"
      selectString &= " Order By PenKopf.ID, PenKopf.ZNR"

      Dim dtBaugesuche As DataTable = DataLayer.GetData(selectString, Nothing, connectString, pt, "", Nothing)

      ' A null result leaves the Baugesuche heading without any content.
      If dtBaugesuche IsNot Nothing Then
        If dtBaugesuche.Rows.Count = 0 Then
          result &= "<p>Keine Einträge vorhanden.</p><br />"
        Else
          Dim tableRows As String = String.Empty
          Dim bgColor As Boolean = False
          tableRows &= "<tr>"
          tableRows &= "<th>Dossier</th>"
          tableRows &= "<th>Bezeichnung</th>"
          tableRows &= "<th>Eingang</th>"
          tableRows &= "<th>Entscheid</th>"
          tableRows &= "<th>Parzelle</th>"
          tableRows &= "<th>Leitverfahren</th>"
          tableRows &= "<th>Klassifizierung</th>"
          tableRows &= "</tr>"

          For Each row As DataRow In dtBaugesuche.Rows
            Dim color As String = "#ffffff"
            If bgColor Then
              color = "#EFF3FB"
              bgColor = False
            Else
              bgColor = True
            End If

            tableRows &= "<tr bgcolor='" & color & "'>"
            tableRows &= "<td>" & Format.ToString(row("ID")) & " " & Format.ToString(row("ZNR")) & "</td>"
            tableRows &= "<td>" & Format.ToString(row("BEZ")) & "</td>"
            tableRows &= "<td>" & Format.ToString(row("EINGANG")) & "&nbsp;</td>"
            tableRows &= "<td>" & Format.ToString(row("ENTSCHEID")) & "&nbsp;</td>"
            tableRows &= "<td>" & Format.ToString(row("Parzelle")) & "&nbsp;</td>"
            tableRows &= "<td>" & Format.ToString(row("BEREICH")) & "&nbsp;</td>"
            tableRows &= "<td>" & Format.ToString(row("PRODUKT")) & "&nbsp;</td>"
            tableRows &= "</tr>"
          Next

          result &= "<table cellpadding='0' cellspacing='0'>"
          result &= tableRows
          result &= "</table>"
        End If
      End If

      ' Pendenten
      Dim dtBereiche As DataTable = Karteien.Bereich.LoadBereiche("PEKO", connectString)

      ' Each PEKO area gets a query for open cases where the contact is linked with type 'S'.
      ' Areas without rows add no heading and no table at all.
      If dtBereiche IsNot Nothing Then
        For Each bereichRow As DataRow In dtBereiche.Rows

          Dim bereichID As String = Format.ToString(bereichRow("ID"))
          Dim printParzelleNr As Boolean = Registerkontrolle.Geschäft.HasObjektdaten(bereichID)

          selectString = "Select Pendenz.ID, Pendenz.ZNR, Pendenz.BEZ, Pendenz.DATUM1, "
          selectString &= "Pendenz.DATUM2, Pendenz.DATUM3, Pendenz.DATUM4, Pendenz.PARZSTR1 As Parzelle"
          selectString &= " FROM PendenzAdr"
          selectString &= " INNER JOIN Pendenz ON (PendenzAdr.BEREICH=Pendenz.BEREICH And PendenzAdr.FALLID=Pendenz.ID"
          selectString &= " AND PendenzAdr.ZNR=Pendenz.ZNR)"
          selectString &= " WHERE Pendenz.LC<>'J'"
          selectString &= " AND PendenzAdr.TYP='S'"
          selectString &= " AND PendenzAdr.ID='" & SqlText(pAdressID) & "'"
          selectString &= " AND Pendenz.BEREICH='" & bereichID & "'"
          selectString &= " Order By Pendenz.ID, Pendenz.ZNR"

          Dim dtPendenzen As DataTable = DataLayer.GetData(selectString, Nothing, connectString, pt, "", Nothing)
          If dtPendenzen IsNot Nothing AndAlso
            dtPendenzen.Rows.Count <> 0 Then
            ' The default labels are used when the area's header definition cannot be opened.
            ' Because they are non-empty, the third and fourth date columns then appear. With an
            ' opened definition, an empty DATUM3 or DATUM4 label drops that column from both the
            ' header and the rows.
            Dim header01 As String = "Eingang"
            Dim header02 As String = "Datum 2"
            Dim header03 As String = "Datum 3"
            Dim header04 As String = "Datum 4"
            Dim headerItem As Registerkontrolle.HeaderItem = New Registerkontrolle.HeaderItem()
            If headerItem.Open(bereichID, connectString) = True Then
              header01 = headerItem.DATUM1
              header02 = headerItem.DATUM2
              header03 = headerItem.DATUM3
              header04 = headerItem.DATUM4
            End If
            result &= "<p class='header'>" & Registerkontrolle.Akte.GruppenBezeichnung(bereichID, True, False) & "</p>"
            Dim tableRows As String = String.Empty
            Dim bgColor As Boolean = False
            tableRows &= "<tr>"
            tableRows &= "<th>Dossier</th>"
            tableRows &= "<th>Bezeichnung</th>"
            tableRows &= "<th>" & header01 & "</th>"
            tableRows &= "<th>" & header02 & "</th>"
            If Not header03.Length = 0 Then
              tableRows &= "<th>" & header03 & "</th>"
            End If
            If Not header04.Length = 0 Then
              tableRows &= "<th>" & header04 & "</th>"
            End If
            ' The parcel column appears only for areas that HasObjektdaten reports as having
            ' object data.
            If printParzelleNr Then
              tableRows &= "<th>Parzelle</th>"
            End If
            tableRows &= "</tr>"

            For Each row As DataRow In dtPendenzen.Rows
              Dim color As String = "#ffffff"
              If bgColor Then
                color = "#EFF3FB"
                bgColor = False
              Else
                bgColor = True
              End If

              tableRows &= "<tr bgcolor='" & color & "'>"
              tableRows &= "<td>" & Format.ToString(row("ID")) & " " & Format.ToString(row("ZNR")) & "</td>"
              tableRows &= "<td>" & Format.ToString(row("BEZ")) & "</td>"
              tableRows &= "<td>" & Format.ToString(row("DATUM1")) & "&nbsp;</td>"
              tableRows &= "<td>" & Format.ToString(row("DATUM2")) & "&nbsp;</td>"
              If Not header03.Length = 0 Then
                tableRows &= "<td>" & Format.ToString(row("DATUM3")) & "&nbsp;</td>"
              End If
              If Not header04.Length = 0 Then
                tableRows &= "<td>" & Format.ToString(row("DATUM4")) & "&nbsp;</td>"
              End If
              If printParzelleNr Then
                tableRows &= "<td>" & Format.ToString(row("Parzelle")) & "&nbsp;</td>"
              End If
              tableRows &= "</tr>"
            Next

            result &= "<table cellpadding='0' cellspacing='0'>"
            result &= tableRows
            result &= "</table>"

          End If

        Next
      End If

      ' The document reuses the StammblattParzelle page kind for its table styles.
      Dim htmlString As String = GetHtmlHeader(KindOfPage.StammblattParzelle, title, "", result)

      ' The old file is deleted in both modes. In web mode only BodyInnerText is set and no new
      ' file is written.
      Dim fileName As String = PathTemporaryInternetFiles & "Gecko_StammblattKontakt.htm"
      If File.Exists(fileName) Then
        File.Delete(fileName)
      End If
      If pCreateForWeb Then
        m_opStatus.BodyInnerText = result
      Else
        Try
          Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
            sw.WriteLine(htmlString)
          End Using
          m_opStatus.Url = fileName
        Catch ex As Exception
          m_opStatus.ErrorString = ex.Message.ToString
          Return m_opStatus
        End Try
      End If

    End If

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Compares one building between the local database and the GWR data passed in. It shows the
  ''' building attributes and energy systems, then each GWR entrance with its apartments. Each GWR
  ''' entry is matched to a local entrance by EDID and a local apartment by EWID. Unmatched local
  ''' cells stay empty.
  ''' </summary>
  Public Function GwrVergleichBuilding(ByVal egid As String,
                                       ByVal itemGWR As ConvertGwrBuildingToItemResult,
                                       ByVal params As Karteien.Mandant.CurrentParameter,
                                       ByVal connectString As String) As OperationStatus

    ' Es werden geco Daten mit GWR-Daten verglichen.
    ' Der Code ist nicht allgemein, sondern auf das Projekt SO ausgerichtet (Parameter, Übergabedaten).

    Dim mySearchCriteria As String
    Dim gebiede As Karteien.Gebäude.Items
    Dim gebEingänge As Karteien.GebEingang.Items
    Dim wohnungen As Karteien.Wohnung.Items
    Dim itemGecko As Karteien.Gebäude.Item

    itemGecko = Nothing

    ' Only the first local building with this EGID is compared.
    mySearchCriteria = "Gebaeude.EGID='" & SqlText(egid) & "'"
    gebiede = New Karteien.Gebäude.Items
    gebiede.Read(mySearchCriteria, "", connectString)

    If gebiede IsNot Nothing Then
      If gebiede.List.Count <> 0 Then
        itemGecko = gebiede.List(0)
      End If
    End If

    ' Entrances and apartments are loaded before the null check. They serve only as lookup lists
    ' for the Find calls in the entrance loop.
    mySearchCriteria = "GebEingang.EGID='" & SqlText(egid) & "'"
    gebEingänge = New Karteien.GebEingang.Items
    gebEingänge.Read_TOCHECK(mySearchCriteria, "", connectString, False, False)

    mySearchCriteria = "Wohnung.EGID='" & SqlText(egid) & "'"
    wohnungen = New Karteien.Wohnung.Items
    wohnungen.Read(mySearchCriteria, "", connectString, False)

    ' HtmlString aufbereiten
    If itemGecko Is Nothing Or itemGWR Is Nothing Then
      ' A missing local building or missing GWR data stops the comparison with this error, and no
      ' file is written.
      m_opStatus.ErrorString = "Mind. eine Datenquelle hat den Wert null."
      Return m_opStatus
    End If

    ' Every comparison row has three cells: label, local value and GWR value. The 'alternate' rows
    ' get the grey background of the GwrVergleichBuilding styles.
    Dim htmlString As String = "<h3>Gebäude</h3>"
    Dim itemEingang As Karteien.GebEingang.Item

    htmlString &= "<table cellpadding='0' cellspacing='0'>"
    htmlString &= "<tr>"
    htmlString &= "<th>Merkmal</th>"
    htmlString &= "<th>gecko DB</th>"
    htmlString &= "<th>GWR</th>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>EGID</td>"
    htmlString &= "<td>" & itemGecko.EidgGebIdentifikator & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.EidgGebIdentifikator & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Name des Gebäudes</td>"
    htmlString &= "<td>" & itemGecko.Bezeichnung & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Bezeichnung & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>amtliche Gebäude-Nr</td>"
    htmlString &= "<td>" & itemGecko.GebVersNr & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.GebVersNr & "</td>"
    htmlString &= "</tr>"

    ' Gebaeude-Kategorie
    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Gebäudekategorie</td>"
    htmlString &= "<td>" & itemGecko.Kategorie & "<br />" & Karteien.Gebäude.NameKategorie(itemGecko.Kategorie, False) & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Kategorie
    ' The GWR code gets its own name line only when it differs from the local code. Equal codes
    ' show the name once, in the local cell. Status and Klasse follow the same rule.
    If Not itemGecko.Kategorie = itemGWR.Gebäude.Kategorie Then
      htmlString &= "<br />" & Karteien.Gebäude.NameKategorie(itemGWR.Gebäude.Kategorie, False)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Gebäudeklasse</td>"
    htmlString &= "<td>" & itemGecko.Klasse & "<br />" & Karteien.Gebäude.NameKlasse(itemGecko.Klasse, False) & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Klasse
    If Not itemGecko.Klasse = itemGWR.Gebäude.Klasse Then
      htmlString &= "<br />" & Karteien.Gebäude.NameKlasse(itemGWR.Gebäude.Klasse, False)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Kataster-Nr.</td>"
    htmlString &= "<td>" & itemGecko.ParzelleKatasterNr & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.ParzelleKatasterNr & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Grundbuch-Kreis</td>"
    htmlString &= "<td>" & itemGecko.ParzelleGrundbuchNr & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.ParzelleGrundbuchNr & "</td>"
    htmlString &= "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>E/N-Koordinaten</td>"
    htmlString &= "<td>" & itemGecko.KoordinateE.ToString & " / " & itemGecko.KoordinateN.ToString & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.KoordinateE.ToString & " / " & itemGWR.Gebäude.KoordinateN.ToString & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='rowtitle'>"
    htmlString &= "<td colspan='3'>Struktur und Dimensionen</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Anz. Geschosse</td>"
    htmlString &= "<td>" & itemGecko.Geschosse.ToString & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Geschosse.ToString & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Gebäudefläche m2</td>"
    htmlString &= "<td>" & itemGecko.Fläche.ToString & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Fläche.ToString & "</td>"
    htmlString &= "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Volumen m3</td>"
    htmlString &= "<td>" & itemGecko.Volumen.ToString & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Volumen.ToString & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Anzahl Wohnräume</td>"
    htmlString &= "<td>" & itemGecko.SeparateWohnräume.ToString & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.SeparateWohnräume.ToString & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Zivilschutzräume</td>"
    If itemGecko.Zivilschutzräume Then
      htmlString &= "<td>Ja</td>"
    Else
      htmlString &= "<td>Nein</td>"
    End If
    If itemGWR.Gebäude.Zivilschutzräume Then
      htmlString &= "<td>Ja</td>"
    Else
      htmlString &= "<td>Nein</td>"
    End If
    htmlString &= "</tr>"

    htmlString &= "<tr class='rowtitle'>"
    htmlString &= "<td colspan='3'>Hilfsmerkmale</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Status</td>"
    htmlString &= "<td>" & itemGecko.Status & "<br />" & Karteien.Gebäude.StatusName(itemGecko.Status, False) & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Status
    If Not itemGecko.Status = itemGWR.Gebäude.Status Then
      htmlString &= "<br />" & Karteien.Gebäude.StatusName(itemGWR.Gebäude.Status, False)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Plausibilität</td>"
    htmlString &= "<td>" & itemGecko.PlausibilitätsStatus & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.PlausibilitätsStatus & "</td>"
    htmlString &= "</td>"
    htmlString &= "</tr>"

    ' Energie
    '--------
    htmlString &= "<tr class='rowtitle'>"
    htmlString &= "<td colspan='3'>Energie</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Energiebezugsfläche</td>"
    htmlString &= "<td>" & itemGecko.Energiebezugsfläche.ToString & "</td>"
    htmlString &= "<td>" & itemGWR.Gebäude.Energiebezugsfläche.ToString & "</td>"
    htmlString &= "</td>"
    htmlString &= "</tr>"

    ' Appends the primary systems (index 0) and then the secondary systems (index 1) into the same
    ' table.
    htmlString &= GwrVergleichBuildingEnergiesystem(0, itemGecko, itemGWR.Gebäude)

    htmlString &= GwrVergleichBuildingEnergiesystem(1, itemGecko, itemGWR.Gebäude)

    htmlString &= "</table>"


    ' Gebäude-Eingänge

    htmlString &= "<h3>Eingänge und Wohnungen</h3>"
    ' The heading is always written. The entrance table only appears when the GWR result has an
    ' entrance list.
    If itemGWR.Eingänge IsNot Nothing Then

      htmlString &= "<table cellpadding='0' cellspacing='0'>"
      htmlString &= "<tr>"
      htmlString &= "<th>Merkmal</th>"
      htmlString &= "<th>gecko DB</th>"
      htmlString &= "<th>GWR</th>"
      htmlString &= "</tr>"

      Dim eingangIndex As Integer = 0
      For Each itemGwrEingang As ConvertGwrBuildingEntranceToItemResult In itemGWR.Eingänge

        ' Numbers the entrance headings 1, 2, 3 in the order of the GWR list.
        eingangIndex += 1

        ' Adresse

        itemEingang = Karteien.GebEingang.ItemsCollection.Find(itemGwrEingang.Eingang.EDID, gebEingänge)

        ' itemEingang is the local entrance whose EDID matches this GWR entrance. When none
        ' matches, every local cell of the entrance block is left empty.
        htmlString &= "<tr class='rowtitle-colored'>"
        htmlString &= "<td colspan='3'>Hauseingang " & eingangIndex.ToString & " </td>"
        htmlString &= "</tr>"

        htmlString &= "<tr>"
        htmlString &= "<td>EDID</td>"
        If itemEingang IsNot Nothing Then
          htmlString &= "<td>" & itemEingang.EDID & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itemGwrEingang.Eingang.EDID & "</td>"
        htmlString &= "</tr>"

        htmlString &= "<tr class='alternate'>"
        htmlString &= "<td>Adresse</td>"
        If itemEingang IsNot Nothing Then
          htmlString &= "<td>" & itemEingang.StrassenameKurz & " " & itemEingang.HausNr & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itemGwrEingang.Eingang.StrassenameKurz & " " & itemGwrEingang.Eingang.HausNr & "</td>"
        htmlString &= "</tr>"

        ' Ortschaft

        htmlString &= "<tr>"
        htmlString &= "<td>Ortschaft</td>"
        If itemEingang IsNot Nothing Then
          htmlString &= "<td>" & itemEingang.PostCode.postcodeForAddress & " " & itemEingang.PostCode.nameOfPlace & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itemGwrEingang.Eingang.PostCode.postcodeForAddress & " " & itemGwrEingang.Eingang.PostCode.nameOfPlace
        ' The long place name is added in parentheses only when it differs from the short one.
        If Not itemGwrEingang.Eingang.PostCode.nameOfPlaceLong = itemGwrEingang.Eingang.PostCode.nameOfPlace Then
          htmlString &= " (" & itemGwrEingang.Eingang.PostCode.nameOfPlaceLong & ")"
        End If
        htmlString &= "</td>"
        htmlString &= "</tr>"

        ' Wohnungen
        '----------
        If itemGwrEingang.Wohnungen IsNot Nothing Then

          ' The apartment heading appears only when the GWR entrance carries an apartment list. An
          ' empty list produces a single "Keine Wohnungen eingetragen." row.
          htmlString &= "<tr class='rowtitle-colored'>"
          htmlString &= "<td colspan='3'>Wohnungen</td>"
          htmlString &= "</tr>"

          If itemGwrEingang.Wohnungen.Count = 0 Then

            htmlString &= "<tr>"

            htmlString &= "<td colspan='3'>Keine Wohnungen eingetragen.</td>"

            htmlString &= "</tr>"

          Else

            For Each itemGwrWhg As Karteien.Wohnung.Item In itemGwrEingang.Wohnungen

              ' A GWR apartment that matches a local apartment of a different entrance is skipped
              ' entirely. If GWR lists EWID 3 under entrance 1 but locally it belongs to entrance
              ' 2, no rows appear for it here. Apartments without any local match are still shown,
              ' with empty local cells.
              Dim itemWhg As Karteien.Wohnung.Item = Karteien.Wohnung.ItemsCollection.Find(itemGwrWhg.EWID, wohnungen)

              If itemWhg IsNot Nothing AndAlso Not itemWhg.EingangEDID = itemGwrWhg.EingangEDID Then
                Continue For
              End If

              ' EWID
              '-----
              htmlString &= "<tr class='rowtitle'>"
              htmlString &= "<td>EWID</td>"
              If itemWhg IsNot Nothing Then
                htmlString &= "<td>" & itemWhg.EWID & "</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & itemGwrWhg.EWID & "</td>"
              htmlString &= "</tr>"

              ' Admin.Nr.
              htmlString &= "<tr class='alternate'>"
              htmlString &= "<td>Admin. Nr.</td>"
              If itemWhg IsNot Nothing Then
                htmlString &= "<td>" & itemWhg.WohnungsNrAmtlich & "</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & itemGwrWhg.WohnungsNrAmtlich & "</td>"
              htmlString &= "</tr>"

              ' Stockwerk
              htmlString &= "<tr>"
              htmlString &= "<td>Stockwerk</td>"
              If itemWhg IsNot Nothing Then
                htmlString &= "<td>" & Karteien.Wohnung.StockwerksName(itemWhg.Stockwerk) & "</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & Karteien.Wohnung.StockwerksName(itemGwrWhg.Stockwerk) & "</td>"
              htmlString &= "</tr>"

              ' Lage
              '-----
              htmlString &= "<tr class='alternate'>"
              htmlString &= "<td>Lage</td>"
              If itemWhg IsNot Nothing Then
                htmlString &= "<td>" & itemWhg.Bezeichnung & "</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & itemGwrWhg.Bezeichnung & "</td>"
              htmlString &= "</tr>"

              ' Zimmer
              '-------
              htmlString &= "<tr>"
              htmlString &= "<td>Zimmer</td>"
              If itemWhg IsNot Nothing Then
                htmlString &= "<td>" & itemWhg.AnzahlZimmer.ToString & "</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & itemGwrWhg.AnzahlZimmer.ToString & "</td>"
              htmlString &= "</tr>"

              ' Fläche
              '-------
              htmlString &= "<tr class='alternate'>"
              htmlString &= "<td>Fläche</td>"
              If itemWhg IsNot Nothing Then
                htmlString &= "<td>" & itemWhg.Fläche.ToString & " m2</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & itemGwrWhg.Fläche.ToString & " m2</td>"
              htmlString &= "</tr>"

              ' Status
              '-------
              htmlString &= "<tr>"
              htmlString &= "<td>Status</td>"
              If itemWhg IsNot Nothing Then
                ' Both sides show the status code with its name in parentheses, even when the
                ' codes agree.
                htmlString &= "<td>" & itemWhg.Status & "<br />(" & Karteien.Wohnung.StatusName(itemWhg.Status, False) & ")" & "</td>"
              Else
                htmlString &= "<td></td>"
              End If
              htmlString &= "<td>" & itemGwrWhg.Status & "<br />(" & Karteien.Wohnung.StatusName(itemGwrWhg.Status, False) & ")" & "</td>"
              htmlString &= "</tr>"

            Next

          End If

        End If

      Next

      htmlString &= "</table>"

    End If

    ' HtmlDokument aufbereiten

    Dim subTitle As String = "Datenvergleich GWR " & itemGecko.EidgGebIdentifikator
    ' Uses the GwrVergleichBuilding page kind for the comparison table styles.
    Dim headerString As String = GetHtmlHeader(KindOfPage.GwrVergleichBuilding, subTitle, "", htmlString)

    ' Datei abspeichern
    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_GwrVergleichBuilding.htm"
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(headerString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Input for GwrVergleichBuilding: the GWR building as a local item type plus its entrances. A
  ''' Nothing entrance list suppresses the entrance table.
  ''' </summary>
  Public Class ConvertGwrBuildingToItemResult
    Public Property Gebäude As Karteien.Gebäude.Item
    Public Eingänge As List(Of ConvertGwrBuildingEntranceToItemResult)
    Public Sub New()
    End Sub
  End Class

  ''' <summary>
  ''' One GWR entrance with its apartments. A Nothing apartment list suppresses the apartment block,
  ''' while an empty list yields the no-apartments row.
  ''' </summary>
  Public Class ConvertGwrBuildingEntranceToItemResult
    Public Eingang As Karteien.GebEingang.Item
    Public Wohnungen As List(Of Karteien.Wohnung.Item)
    Public Sub New()
    End Sub
  End Class

  ''' <summary>
  ''' Returns comparison rows for one heating system and one warm-water system. Index 0 selects the
  ''' primary fields and 1 the secondary ones. The section for a secondary system is left out when
  ''' its local generator value is empty.
  ''' </summary>
  Private Function GwrVergleichBuildingEnergiesystem(index As Integer,
                                                     gecko As Karteien.Gebäude.Item,
                                                     gwr As Karteien.Gebäude.Item) As String

    Dim htmlString As String = ""

    ' The variables start with the primary-system values and are replaced when index is 1.
    Dim versionLabel As String = "Leistungsstärkstes Heizsystem"

    Dim heizungWärmeerzeugerGecko As String = gecko.HeizungPrimärWärmeerzeuger
    Dim heizungWärmeerzeugerGwr As String = gwr.HeizungPrimärWärmeerzeuger
    Dim heizungEnergiequelleGecko As String = gecko.HeizungPrimärEnergiequelle
    Dim heizungEnergiequelleGwr As String = gwr.HeizungPrimärEnergiequelle
    ' The GWR information source and update date go into one cell, separated by a line break. The
    ' local cell of this row is always empty.
    Dim heizungInfoquelleDatum As String = gwr.HeizungInformationsQuelle_1 & "<br />" & gwr.HeizungAktualisierungsdatum_1
    Dim versionWarmwasser As String = "Leistungsstärkstes System für Warmwasser"
    Dim warmwasserWärmeerzeugerGecko As String = gecko.WarmwasserPrimärWärmeerzeuger
    Dim warmwasserWärmeerzeugerGwr As String = gwr.WarmwasserPrimärWärmeerzeuger
    Dim warmwasserEnergiequelleGecko As String = gecko.WarmwasserPrimärEnergiequelle
    Dim warmwasserEnergiequelleGwr As String = gwr.WarmwasserPrimärEnergiequelle
    Dim warmwasserInfoquelleDatum As String = gwr.WarmwasserInformationsQuelle_1 & "<br />" & gwr.WarmwasserAktualisierungsdatum_1

    ' For the secondary warm-water system, the local generator and energy source are taken from
    ' the secondary heating fields, not from warm-water fields. The generator code gets "74"
    ' replaced by "76".
    If index = 1 Then
      versionLabel = "Zusätzliches Heizsystem"
      heizungWärmeerzeugerGecko = gecko.HeizungSekundärWärmeerzeuger
      heizungWärmeerzeugerGwr = gwr.HeizungSekundärWärmeerzeuger
      heizungEnergiequelleGecko = gecko.HeizungSekundärEnergiequelle
      heizungEnergiequelleGwr = gwr.HeizungSekundärEnergiequelle
      heizungInfoquelleDatum = gwr.HeizungInformationsQuelle_2 & "<br />" & gwr.HeizungAktualisierungsdatum_2
      versionWarmwasser = "Zusätzliches System für Warmwasser"
      warmwasserWärmeerzeugerGecko = gecko.HeizungSekundärWärmeerzeuger.Replace("74", "76")
      warmwasserWärmeerzeugerGwr = gwr.WarmwasserSekundärWärmeerzeuger
      warmwasserEnergiequelleGecko = gecko.HeizungSekundärEnergiequelle
      warmwasserEnergiequelleGwr = gwr.WarmwasserSekundärEnergiequelle
      warmwasserInfoquelleDatum = gwr.WarmwasserInformationsQuelle_2 & "<br />" & gwr.WarmwasserAktualisierungsdatum_2
    End If

    ' For the secondary system the heating rows are skipped when the local generator is empty. GWR
    ' values are then not shown even if they exist.
    If index = 1 And heizungWärmeerzeugerGecko.Length = 0 Then
      GoTo skipHeizsystem
    End If

    htmlString &= "<tr class='rowtitle'>"
    htmlString &= "<td colspan='3'>" & versionLabel & "</td>"
    htmlString &= "</tr>"

    ' Wärmeerzeuger
    '--------------
    htmlString &= "<tr>"
    htmlString &= "<td>Wärmeerzeuger</td>"
    htmlString &= "<td>" & heizungWärmeerzeugerGecko & "<br />" & Karteien.Gebäude.WärmeerzeugerToString(heizungWärmeerzeugerGecko) & "</td>"
    htmlString &= "<td>" & heizungWärmeerzeugerGwr
    If Not heizungWärmeerzeugerGecko = heizungWärmeerzeugerGwr Then
      htmlString &= "<br />" & Karteien.Gebäude.WärmeerzeugerToString(heizungWärmeerzeugerGwr)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    ' Energieträger
    '---------------
    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Energieträger</td>"
    htmlString &= "<td>" & heizungEnergiequelleGecko & "<br />" & Karteien.Gebäude.EnergiequelleToString(heizungEnergiequelleGecko) & "</td>"
    htmlString &= "<td>" & heizungEnergiequelleGwr
    If Not heizungEnergiequelleGecko = heizungEnergiequelleGwr Then
      htmlString &= "<br />" & Karteien.Gebäude.EnergiequelleToString(heizungEnergiequelleGwr)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    ' Informationsquelle
    '-------------------
    htmlString &= "<tr>"
    htmlString &= "<td>Informationsquelle<br />Aktualisierungsdatum</td>"
    htmlString &= "<td></td>"
    htmlString &= "<td>" & heizungInfoquelleDatum & "</td>"
    htmlString &= "</tr>"

skipHeizsystem:

    ' Same rule for the secondary warm-water rows, tested on the derived local generator value.
    If index = 1 And warmwasserWärmeerzeugerGecko.Length = 0 Then
      GoTo skipWarmwassersystem
    End If

    ' Warmwasser
    '-----------
    htmlString &= "<tr class='rowtitle'>"
    htmlString &= "<td colspan='3'>" & versionWarmwasser & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Wärmeerzeuger</td>"

    ' "wie Heizung" can only appear for the primary system, because the secondary system jumped
    ' past this block when its value is empty.
    If warmwasserWärmeerzeugerGecko.Length = 0 Then
      htmlString &= "<td>wie Heizung</td>"
    Else
      htmlString &= "<td>" & warmwasserWärmeerzeugerGecko & "<br />" & Karteien.Gebäude.WärmeerzeugerToString(warmwasserWärmeerzeugerGecko) & "</td>"
    End If

    htmlString &= "<td>" & warmwasserWärmeerzeugerGwr
    If Not warmwasserWärmeerzeugerGecko = warmwasserWärmeerzeugerGwr Then
      htmlString &= "<br />" & Karteien.Gebäude.WärmeerzeugerToString(warmwasserWärmeerzeugerGwr)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    ' Energieträger
    '---------------
    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Energieträger</td>"

    If warmwasserEnergiequelleGecko.Length = 0 Then
      htmlString &= "<td>wie Heizung</td>"
    Else
      htmlString &= "<td>" & warmwasserEnergiequelleGecko & "<br />" & Karteien.Gebäude.EnergiequelleToString(warmwasserEnergiequelleGecko) & "</td>"
    End If

    htmlString &= "<td>" & warmwasserEnergiequelleGwr
    If Not warmwasserEnergiequelleGecko = warmwasserEnergiequelleGwr Then
      htmlString &= "<br />" & Karteien.Gebäude.EnergiequelleToString(warmwasserEnergiequelleGwr)
    End If
    htmlString &= "</td>"
    htmlString &= "</tr>"

    ' Informationsquelle
    '-------------------
    htmlString &= "<tr>"
    htmlString &= "<td>Informationsquelle<br />Aktualisierungsdatum</td>"
    htmlString &= "<td></td>"
    htmlString &= "<td>" & warmwasserInfoquelleDatum & "</td>"
    htmlString &= "</tr>"

skipWarmwassersystem:

    Return htmlString

  End Function

  ''' <summary>
  ''' Compares one building project, found locally by EPROID, with the GWR project passed in. It
  ''' then compares each GWR building with the local building of the same EGID. It writes
  ''' Gecko_GwrVergleichProject.htm, or sets an error when either project is missing.
  ''' </summary>
  Public Function GwrVergleichProject(ByVal eproid As String,
                                      ByVal itemGWR As Bau.Statistik8.Projekt.Item,
                                      ByVal buildingsGWR As List(Of Karteien.Gebäude.Item),
                                      ByVal params As Karteien.Mandant.CurrentParameter,
                                      ByVal connectString As String) As OperationStatus

    ' Es werden geco Daten mit GWR-Daten verglichen.
    ' Der Code ist nicht allgemein, sondern auf das Projekt SO ausgerichtet (Parameter, Übergabedaten).

    Dim projektItems As Bau.Statistik8.Projekt.Items
    Dim mySearchCriteria As String
    Dim itemGecko As Bau.Statistik8.Projekt.Item

    itemGecko = Nothing

    mySearchCriteria = "BauPRO.EPROID='" & SqlText(eproid) & "'"
    projektItems = New Bau.Statistik8.Projekt.Items
    ' Only the first project with this EPROID is compared.
    projektItems.Read(mySearchCriteria, "", params, connectString)

    If projektItems IsNot Nothing Then
      If projektItems.List.Count <> 0 Then
        itemGecko = projektItems.List(0)
      End If
    End If

    ' HtmlString aufbereiten
    If itemGecko Is Nothing Or itemGWR Is Nothing Then
      m_opStatus.ErrorString = "Mind. eine Datenquelle hat den Wert null."
      Return m_opStatus
    End If

    Dim htmlString As String = "<h3>Projekt</h3>"
    Dim itemGebäude As Karteien.Gebäude.Item

    htmlString &= "<table cellpadding='0' cellspacing='0'>"
    htmlString &= "<tr>"
    htmlString &= "<th>Merkmal</th>"
    htmlString &= "<th>gecko DB</th>"
    htmlString &= "<th>GWR</th>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>EPROID</td>"
    htmlString &= "<td>" & itemGecko.EPROID & "</td>"
    htmlString &= "<td>" & itemGWR.EPROID & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Erhebungsstelle</td>"
    htmlString &= "<td>" & itemGecko.Erhebungsstelle & "</td>"
    htmlString &= "<td>" & itemGWR.Erhebungsstelle & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Baudossier-Nr.</td>"
    htmlString &= "<td>" & itemGecko.FallID & " [" & itemGecko.FallZNR & "]" & "</td>"
    htmlString &= "<td>" & itemGWR.FallID & " [" & itemGWR.FallZNR & "]" & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Umschreibung</td>"
    htmlString &= "<td>" & itemGecko.Bezeichnung & "</td>"
    htmlString &= "<td>" & itemGWR.Bezeichnung & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Projektstatus</td>"
    htmlString &= "<td>" & itemGecko.Status & "<br />" & Bau.Statistik8.NameOfProjektStatus(itemGecko.Status) & "</td>"
    htmlString &= "<td>" & itemGWR.Status & "<br />" & Bau.Statistik8.NameOfProjektStatus(itemGWR.Status) & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Projektkosten CHF</td>"
    ' The local cost is multiplied by 1000 before formatting, while the GWR cost is formatted as
    ' it is. A stored local value of 450 shows as 450,000.
    htmlString &= "<td>" & (itemGecko.Projektkosten * 1000).ToString("#,##0") & "</td>"
    htmlString &= "<td>" & itemGWR.Projektkosten.ToString("#,##0") & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Art der Bauwerke</td>"
    htmlString &= "<td>" & itemGecko.ArtOfBauwerk
    ' The bracketed suffix depends only on whether the local text equals "T - Tiefbau" exactly.
    ' Any other text, including an empty one, gets the other suffix.
    If itemGecko.ArtOfBauwerk = "T - Tiefbau" Then
      htmlString &= " [6010]"
    Else
      htmlString &= " [6011]"
    End If
    htmlString &= "</td>"
    htmlString &= "<td>" & itemGWR.ArtOfBauwerk & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Typ der Bauwerke</td>"
    htmlString &= "<td>62" & itemGecko.TypOfBauwerk & "</td>"
    htmlString &= "<td>" & itemGWR.TypOfBauwerk & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Bewilligungsgrund</td>"
    htmlString &= "<td>" & itemGecko.BewilligungAusserhalbBZ & "</td>"
    htmlString &= "<td>" & itemGWR.BewilligungAusserhalbBZ & "</td>"
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Projekteingabe</td>"
    htmlString &= "<td>" & itemGecko.DatumEingang & "</td>"
    ' Local dates are printed as stored, while GWR dates are reformatted to dd.MM.yyyy. When a GWR
    ' date does not parse, the third cell is left out and the row has only two cells. The
    ' following three date rows behave the same way.
    If Validation.IsDate(itemGWR.DatumEingang) Then
      htmlString &= "<td>" & Convert.ToDateTime(itemGWR.DatumEingang).ToString("dd.MM.yyyy") & "</td>"
    End If
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Bewilligung</td>"
    htmlString &= "<td>" & itemGecko.DatumBewilligung & "</td>"
    If Validation.IsDate(itemGWR.DatumBewilligung) Then
      htmlString &= "<td>" & Convert.ToDateTime(itemGWR.DatumBewilligung).ToString("dd.MM.yyyy") & "</td>"
    End If
    htmlString &= "</tr>"

    htmlString &= "<tr class='alternate'>"
    htmlString &= "<td>Baubeginn</td>"
    htmlString &= "<td>" & itemGecko.DatumBaubeginn & "</td>"
    If Validation.IsDate(itemGWR.DatumBaubeginn) Then
      htmlString &= "<td>" & Convert.ToDateTime(itemGWR.DatumBaubeginn).ToString("dd.MM.yyyy") & "</td>"
    End If
    htmlString &= "</tr>"

    htmlString &= "<tr>"
    htmlString &= "<td>Bauende</td>"
    htmlString &= "<td>" & itemGecko.DatumBauende & "</td>"
    If Validation.IsDate(itemGWR.DatumBauende) Then
      htmlString &= "<td>" & Convert.ToDateTime(itemGWR.DatumBauende).ToString("dd.MM.yyyy") & "</td>"
    End If
    htmlString &= "</tr>"

    htmlString &= "</table>"

    ' Gebäude
    '=======
    If buildingsGWR IsNot Nothing AndAlso
      buildingsGWR.Count <> 0 Then

      ' The building section appears only for a non-empty GWR building list.
      htmlString &= "<h3>Verbundene Gebäude und Wohnungen</h3>"
      htmlString &= "<table cellpadding='0' cellspacing='0'>"
      htmlString &= "<tr>"
      htmlString &= "<th>Merkmal</th>"
      htmlString &= "<th>gecko DB</th>"
      htmlString &= "<th>GWR</th>"
      htmlString &= "</tr>"

      For Each itm As Karteien.Gebäude.Item In buildingsGWR

        ' EGID
        '-----
        itemGebäude = Karteien.Gebäude.GetItemByEGID(itm.EidgGebIdentifikator, connectString)
        ' Each GWR building needs one GetItemByEGID lookup. Without a local match the local cells
        ' stay empty.
        htmlString &= "<tr>"
        htmlString &= "<td>EGID</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.EidgGebIdentifikator & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.EidgGebIdentifikator & "</td>"
        htmlString &= "</tr>"

        ' Nummer
        '-------
        htmlString &= "<tr class='alternate'>"
        htmlString &= "<td>Gebäudenummer</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.GebVersNr & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.GebVersNr & "</td>"
        htmlString &= "</tr>"

        ' Bezeichnung
        '------------
        htmlString &= "<tr>"
        htmlString &= "<td>Bezeichnung</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.Bezeichnung & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.Bezeichnung & "</td>"
        htmlString &= "</tr>"

        ' Kategorie
        '----------
        htmlString &= "<tr class='alternate'>"
        htmlString &= "<td>Gebäudekategorie</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.Kategorie & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.Kategorie & "</td>"
        htmlString &= "</tr>"

        ' Klasse
        '-------
        htmlString &= "<tr>"
        htmlString &= "<td>Gebäudeklasse</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.Klasse & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.Klasse & "</td>"
        htmlString &= "</tr>"

        ' Fläche
        '-------
        htmlString &= "<tr class='alternate'>"
        htmlString &= "<td>Fläche in m2</td>"
        If itemGebäude IsNot Nothing Then
          ' Areas are formatted with group separators and no decimals on both sides.
          htmlString &= "<td>" & itemGebäude.Fläche.ToString("#,##0") & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.Fläche.ToString("#,##0") & "</td>"
        htmlString &= "</tr>"

        ' Geschosse
        '----------
        htmlString &= "<tr>"
        htmlString &= "<td>Geschosse</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.Geschosse.ToString & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.Geschosse.ToString & "</td>"
        htmlString &= "</tr>"

        ' koordinaten
        '------------
        htmlString &= "<tr class='alternate'>"
        htmlString &= "<td>Koordinaten (E/N)</td>"
        If itemGebäude IsNot Nothing Then
          htmlString &= "<td>" & itemGebäude.KoordinateE.ToString & " / " & itemGebäude.KoordinateN.ToString & "</td>"
        Else
          htmlString &= "<td></td>"
        End If
        htmlString &= "<td>" & itm.KoordinateE.ToString & " / " & itm.KoordinateN.ToString & "</td>"

        htmlString &= "</tr>"

      Next

      htmlString &= "</table>"

    End If


    Dim subTitle As String = "Datenvergleich GWR " & itemGecko.EPROID
    ' Reuses the GwrVergleichBuilding page kind, since both comparisons share the same table
    ' styling.
    Dim headerString As String = GetHtmlHeader(KindOfPage.GwrVergleichBuilding, subTitle, "", htmlString)

    ' Datei abspeichern
    Dim fileName As String = PathTemporaryInternetFiles & "Gecko_GwrVergleichProject.htm"
    ' A file name of its own, so a building comparison and a project comparison do not overwrite
    ' each other.
    If File.Exists(fileName) Then
      File.Delete(fileName)
    End If
    Try
      Using sw As New StreamWriter(fileName, False, System.Text.Encoding.Default)
        sw.WriteLine(headerString)
      End Using
      m_opStatus.Url = fileName
    Catch ex As Exception
      m_opStatus.ErrorString = ex.Message.ToString
      Return m_opStatus
    End Try

    Return m_opStatus

  End Function

  ''' <summary>
  ''' Renders any DataView as a bordered table. The header cells come from the underlying table's
  ''' columns, and numeric column types are right-aligned.
  ''' </summary>
  Public Overloads Shared Function CreateTable(ByVal dv As DataView) As String

    Dim font As String = "14px"

    Dim result As String = "<table style='width:100%;font-size:" & font & "; border: solid 1px #333; border-right:none' cellspacing='0' cellpadding='5'>"

    ' Header

    result &= "<tr valign='top'>"
    For Each col As DataColumn In dv.Table.Columns
      result &= "<td style='border-right:solid 1px #333; background-color:#333; color:#fff'"
      If SetColumnRight(col.DataType.FullName) Then
        result &= " align='right'"
      End If
      result &= ">" & col.ColumnName & "</td>"
    Next
    result &= "</tr>"

    ' Inhalt

    For i As Integer = 0 To dv.Count - 1
      ' Rows follow the view's current sort and row filter, unlike the DataTable overload, which
      ' uses table order.
      result &= CreateTableInsertRow(dv(i).Row)
    Next

    result &= "</table>"

    Return result

  End Function

  ''' <summary>
  ''' Same layout as the DataView overload, but rows are written in the table's own order.
  ''' </summary>
  Public Overloads Shared Function CreateTable(ByVal dt As DataTable) As String

    Dim font As String = "14px"

    Dim result As String = "<table style='width:100%;font-size:" & font & "; border: solid 1px #333; border-right:none' cellspacing='0' cellpadding='5'>"

    ' Header
    result &= "<tr valign='top'>"
    For Each col As DataColumn In dt.Columns
      result &= "<td style='border-right:solid 1px #333; background-color:#333; color:#fff'"
      If SetColumnRight(col.DataType.FullName) Then
        result &= " align='right'"
      End If
      result &= ">" & col.ColumnName & "</td>"
    Next
    result &= "</tr>"

    ' Inhalt
    For Each row As DataRow In dt.Rows
      result &= CreateTableInsertRow(row)
    Next

    result &= "</table>"

    Return result

  End Function

  ''' <summary>
  ''' Renders one row over all columns of its table. Empty values become &amp;nbsp; so the cell
  ''' keeps its borders. In right-aligned numeric columns, a parsable value is rounded and grouped,
  ''' so 1234.56 becomes 1,235 with the current culture's separator; other text, including
  ''' &amp;nbsp;, is written unchanged.
  ''' </summary>
  Public Shared Function CreateTableInsertRow(ByVal dr As DataRow) As String

    Dim result As String = "<tr valign='top'>"
    For Each col As DataColumn In dr.Table.Columns
      Dim strValue As String = Format.ToString(dr(col.ColumnName))
      If strValue.Length = 0 Then
        strValue = "&nbsp;"
      End If
      result &= "<td style='border-top:solid 1px #ccc;border-right:solid 1px #333'"
      If SetColumnRight(col.DataType.FullName) Then
        result &= " align='right'>"
        If Validation.IsDouble(strValue) Then
          result &= CDbl(strValue).ToString("#,##0")
        Else
          result &= strValue
        End If
      Else
        result &= ">" & strValue
      End If
      result &= "</td>"
    Next
    result &= "</tr>"

    Return result

  End Function

  ''' <summary>
  ''' Only Int16, Int32, Int64, Single and Double columns count as numeric. Decimal and every other
  ''' type stays left-aligned and unformatted.
  ''' </summary>
  Private Shared Function SetColumnRight(ByVal columnType As String) As Boolean

    If columnType = "System.Int32" Or
      columnType = "System.Int64" Or
      columnType = "System.Int16" Or
      columnType = "System.Single" Or
      columnType = "System.Double" Then
      Return True
    End If

    Return False

  End Function

  ''' <summary>
  ''' Doubles every single quote so a value can sit inside a quoted SQL literal, turning O'Brien
  ''' into O''Brien. Nothing becomes an empty string instead of throwing.
  ''' </summary>
  Private Shared Function SqlText(ByVal value As String) As String

    If value Is Nothing Then
      Return ""
    End If

    Return value.Replace("'", "''")

  End Function

End Class
