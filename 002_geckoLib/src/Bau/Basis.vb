' Checks and records the order of steps in a building application (Baueingabe). It also fills cost
' fields and creates a linked business-control case (Geschäftskontrolle). Every method is Shared
' and stateless, and builds SQL text by concatenating values that have been passed through
' SqlText. FolgeNrNext and FolgeNrLast read the sequence numbers stored in PenPos for one case
' (FALLID plus ZNR). InsertKostengruppen writes aggregated PenAufgabe amounts into the caller's
' row. AddAkteToGeschäftskontrolle chains several saves and stops at the first one that returns an
' error text.
Namespace Bau
''' <summary>
''' Diverse Funktionen rund um die Baueingabe.
''' </summary>
Public Class Basis

  ''' <summary>
  ''' Prüft, ob die Folgenummer aufgrund der aktuellen Folgenummer in der Baubearbeitung als nächste Nummer gespeichert werden darf.
  ''' </summary>
  ''' <param name="fallID">Die FallID</param>
  ''' <param name="fallZNR">Die FallZNR</param>
  ''' <param name="folgeNr">Die neue Folgenummer</param>
  ''' <param name="params">Die Parameterwerte der Baubearbeitung</param>
  ''' <param name="connectString">Der ConnectString</param>
  Public Shared Function FolgeNrNext(ByVal fallID As String, ByVal fallZNR As String, ByVal folgeNr As String, ByVal params As Karteien.Mandant.CurrentParameter, ByVal connectString As String) As Boolean

    '------------------------------------------------------------------
    'Einzelne Schritten dürfen bzw. müssen übersprungen werden.
    '------------------------------------------------------------------
    If folgeNr = params.BakoBauEingang Then
    ElseIf folgeNr = params.BakoBauBewilligung Then
    ElseIf folgeNr = params.BakoBauBeginn Then
    ElseIf folgeNr = params.BakoBauEnde Then
    Else
      ' Only the four controlled steps (Eingang, Bewilligung, Beginn, Ende) are checked; any other
      ' sequence number may always be saved.
      Return True
    End If

    '------------------------------------------------------------------
    'Mindestens eine Schritte müssen vorher abgearbeitet sein.
    '------------------------------------------------------------------
    Dim strFolgeValue As String
    ' Builds the SQL IN list from the four controlled step numbers, so the query only sees rows
    ' for these steps.
    strFolgeValue = "('" & SqlText(params.BakoBauEingang) & "','" & SqlText(params.BakoBauBewilligung) & "'"
    strFolgeValue = strFolgeValue & ",'" & SqlText(params.BakoBauBeginn) & "','" & SqlText(params.BakoBauEnde) & "')"

    Dim sql As String
    sql = "Select FOLGE From PenPos"
    sql = sql & " Where FALLID='" & SqlText(fallID) & "'"
    sql = sql & " And ZNR='" & SqlText(fallZNR) & "'"
    sql = sql & " And FOLGE In " & strFolgeValue
    ' Descending order puts the highest stored controlled step in the first row. The order is by
    ' the column's value, which for text columns is string order.
    sql = sql & " Order By FOLGE Desc"

    Dim alData As ArrayList
    alData = Data.Db.LoadDataArray(sql, connectString)

    ' A failed load yields False, so the step is refused when the database cannot be read.
    If alData Is Nothing Then
      Return False
    ElseIf alData.Count = 0 Then
      ' When none of the controlled steps exists yet for the case, only the entry step (Eingang)
      ' may be saved.
      If folgeNr = params.BakoBauEingang Then
        Return True
      Else
        Return False
      End If
    Else
      Dim vValue As String
      vValue = Runtime.Check.IsVar(alData(0))
      ' Pads a one-digit value to two characters, so "5" becomes "05" before it is compared with
      ' the parameter values.
      vValue = vValue.PadLeft(2, "0"c)

      '------------------------------------------------------------------
      'Die neue Folgenummer bestimmen.
      '------------------------------------------------------------------
      Dim vFolgeNr As String = ""
      ' Maps the highest existing step to the only step allowed next. Ende maps to itself, so Ende
      ' may be stored again. Example with parameters 10/20/30/40: highest stored "20" gives "30",
      ' so folgeNr "30" returns True and "40" returns False.
      If vValue = params.BakoBauEingang Then
        vFolgeNr = params.BakoBauBewilligung
      ElseIf vValue = params.BakoBauBewilligung Then
        vFolgeNr = params.BakoBauBeginn
      ElseIf vValue = params.BakoBauBeginn Then
        vFolgeNr = params.BakoBauEnde
      ElseIf vValue = params.BakoBauEnde Then
        vFolgeNr = params.BakoBauEnde
      End If

      ' A stored value that matches none of the four parameters leaves vFolgeNr empty, and the
      ' step is refused.
      If vFolgeNr.Length <> 0 Then
        ' Compares as integers, so "030" and "30" count as equal. CInt raises an exception if
        ' either value is not numeric.
        If CInt(folgeNr) = CInt(vFolgeNr) Then
          Return True
        Else
          Return False
        End If
      Else
        Return False
      End If
    End If
  End Function

  ''' <summary>
  ''' Prüft, ob Bau wieder aufgegriffen werden kann gemäss letzter Folgenummer.
  ''' </summary>
  Public Shared Function FolgeNrLast(ByVal vFallID As String, ByVal vFallZNR As String, ByVal vFolgeNr As String, ByVal vConnectString As String) As Boolean
    Dim alData As ArrayList

    Dim sql As String
    sql = "Select FOLGE From PenPos"
    sql = sql & " Where FALLID='" & SqlText(vFallID) & "'"
    sql = sql & " And ZNR='" & SqlText(vFallZNR) & "'"
    ' Rows with LC set to 'J' are ignored, so only the highest of the remaining rows counts as the
    ' last step.
    sql = sql & " And LC<>'J'"
    sql = sql & " Order By FOLGE Desc"

    alData = Data.Db.LoadDataArray(sql, vConnectString)
    ' With no usable rows, the case cannot be taken up again.
    If alData Is Nothing OrElse alData.Count = 0 Then Return False

    ' An exact string comparison without padding, unlike FolgeNrNext, so "5" does not match "05".
    If vFolgeNr = Runtime.Check.IsVar(alData(0)) Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Gibt eine Liste der den Baubearbeitungen zugeordnete Folgenummern zurück.
  ''' </summary>
  ''' <param name="connectString">Der Connect zur Datenbank</param>
  ''' <returns>Die Liste der Folgenummern mit Bezeichnung.</returns>
  Public Shared Function GetBauAufaben1(ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
    ' Returns ID/BEZ pairs of the BAUAUFGABE codes in the order the database delivers them, since
    ' the query has no Order By.
    Dim aBauAufgabe As New List(Of KeyValuePair(Of String, String))

    Dim dtAufgaben As DataTable
    Dim sql As String
    sql = "Select ID, BEZ"
    sql = sql & " From MyInternCode"
    sql = sql & " Where GRUPPE='BAUAUFGABE'"
    dtAufgaben = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

    ' A table that fails to load gives an empty list, not Nothing.
    If dtAufgaben IsNot Nothing Then
      For Each drData As DataRow In dtAufgaben.Rows
        aBauAufgabe.Add(New KeyValuePair(Of String, String)(Runtime.Check.IsVar(drData("ID")), Runtime.Check.IsVar(drData("BEZ"))))
      Next
    End If
    Return aBauAufgabe
  End Function

  ''' <summary>
  ''' Einfügen der Kostenangaben in die Baueingabe
  ''' </summary>
  ''' <param name="fallID">Die FallID</param>
  ''' <param name="fallZNR">Die FallZNR</param>
  ''' <param name="drMain">Die Dataarea APPBAU</param>
  ''' <returns>Die Dataarea mit den Kostenangaben.</returns>
  Public Shared Function InsertKostengruppen(ByVal fallID As String, ByVal fallZNR As String, ByVal drMain As DataRow, ByVal connectString As String) As DataRow

    Dim dtKosten As DataTable
    Dim sql As String

    ' TOTAL1 sums BETRAG and TOTAL2 sums AKONTO for each cost group. The group is the OPTION2
    ' value of the joined BAUAUFGABE code.
    sql = "Select Sum(PenAufgabe.BETRAG) As TOTAL1," & _
          " Sum(PenAufgabe.AKONTO) As TOTAL2,"
    sql = sql & " MyInternCode.OPTION2"
    sql = sql & " From PenAufgabe, MyInternCode"
    sql = sql & " Where (PenAufgabe.ID = MyInternCode.ID)"
    sql = sql & " And MyInternCode.GRUPPE='BAUAUFGABE'"
    sql = sql & " And PenAufgabe.FALLID='" & SqlText(fallID) & "'"
    sql = sql & " And PenAufgabe.ZNR='" & SqlText(fallZNR) & "'"
    sql = sql & " Group By MyInternCode.OPTION2"
    dtKosten = Data.Db.GetDataTable(sql, connectString, Data.Db.ConnectionType.Missing)

    ' Writes into the passed row itself and returns that same row. KOSTEN columns whose group has
    ' no rows keep their previous content.
    If dtKosten IsNot Nothing Then
      For Each drData As DataRow In dtKosten.Rows
        Dim preSufix As String = Runtime.Check.IsVar(drData("OPTION2"))

        Dim total2, total1 As Double
        total1 = 0
        total2 = 0
        ' A sum that is not numeric, such as a database Null, counts as 0.
        If Runtime.Check.IsNumeric(drData("TOTAL2")) Then total2 = CDbl(drData("TOTAL2"))
        If Runtime.Check.IsNumeric(drData("TOTAL1")) Then total1 = CDbl(drData("TOTAL1"))

        ' Formats with the current culture, e.g. 1234.5 becomes "1,234.50" under an English
        ' culture. OPTION2 values not listed here are ignored.
        If preSufix = "ENTSCHEID" Then
          drMain("KOSTEN01") = total1.ToString("#,##0.00")
        ElseIf preSufix = "KONTROLLE" Then
          drMain("KOSTEN02") = total1.ToString("#,##0.00")
        ElseIf preSufix = "GEOMETER" Then
          drMain("KOSTEN03") = total1.ToString("#,##0.00")
        ElseIf preSufix = "ZSERSATZ" Then
          drMain("KOSTEN04") = total1.ToString("#,##0.00")
        ElseIf preSufix = "ZSDEPOT" Then
          drMain("KOSTEN05") = total1.ToString("#,##0.00")

        ElseIf preSufix = "KANAL1" Then
          ' KANAL1, WASSER1 and GAS fill two columns each: first the akonto total, then the amount
          ' total.
          drMain("KOSTEN06") = total2.ToString("#,##0.00")
          drMain("KOSTEN07") = total1.ToString("#,##0.00")
        ElseIf preSufix = "KANAL2" Then
          drMain("KOSTEN08") = total1.ToString("#,##0.00")
        ElseIf preSufix = "FEUERSCHAU" Then
          drMain("KOSTEN09") = total1.ToString("#,##0.00")
        ElseIf preSufix = "WASSER1" Then
          drMain("KOSTEN10") = total2.ToString("#,##0.00")
          drMain("KOSTEN11") = total1.ToString("#,##0.00")
        ElseIf preSufix = "WASSER2" Then
          drMain("KOSTEN12") = total1.ToString("#,##0.00")
        ElseIf preSufix = "GAS" Then
          drMain("KOSTEN13") = total2.ToString("#,##0.00")
          drMain("KOSTEN14") = total1.ToString("#,##0.00")
        ElseIf preSufix = "VAR1" Then
          drMain("KOSTEN15") = total1.ToString("#,##0.00")
        ElseIf preSufix = "VAR2" Then
          drMain("KOSTEN16") = total1.ToString("#,##0.00")
        ElseIf preSufix = "VAR3" Then
          drMain("KOSTEN17") = total1.ToString("#,##0.00")
        End If
      Next
    End If

    Return drMain
  End Function

  ''' <summary>
  ''' Einfügen einer Geschäftskontrolle aufgrund der Bauabgabe.
  ''' </summary>
  ''' <param name="strBereichIdPEKO">Der Bereich</param>
  ''' <param name="strBezeichnung">Die Bezeichnung der Geschäftskontrolle</param>
  ''' <param name="strFallID_BAU">Die FallID der Bauabgabe</param>
  ''' <param name="strFallZNR_BAU">Die FallZNR der Bauabgabe</param>
  ''' <param name="strDatum">Das Datum der Geschäftskontrolle</param>
  ''' <param name="strParzelleID">Die Parzelle</param>
  ''' <param name="benutzerLogin">Der Input</param>
  ''' <param name="connectString">Die Datenbankverbindung</param>
  ''' <returns>Fehlerbeschreibung, wenn sie zutrifft.</returns>
  Public Shared Function AddAkteToGeschäftskontrolle(ByVal strBereichIdPEKO As String, ByVal strBezeichnung As String, _
                                                    ByVal strFallID_BAU As String, ByVal strFallZNR_BAU As String, _
                                                    ByVal strDatum As String, ByVal strParzelleID As String, _
                                                    ByVal benutzerLogin As String, ByVal connectString As String) As String
    Dim strResult As String

    Dim CoAkteHeader As New Registerkontrolle.HeaderItem
    ' A header that cannot be opened returns an error text, so the caller sees the failure.
    If CoAkteHeader.Open(strBereichIdPEKO, connectString) = False Then
      ' The header is needed later to supply the first deadline (FOLGE1 fields). If it cannot be
      ' opened, nothing is created.
      Return "Der Bereich '" & strBereichIdPEKO & "' der Geschäftskontrolle konnte nicht geöffnet werden."
    End If
    Dim strDatumY As String = Runtime.Extrakt.Datum(strDatum, "y")

    Dim strFallID_PEKO, strFallZNR_PEKO As String
    ' The control case reuses the building case's ID and ZNR, which links the two cases by key.
    strFallID_PEKO = strFallID_BAU
    strFallZNR_PEKO = strFallZNR_BAU
    ' An existing control case for this key and area counts as success and is left unchanged, so
    ' repeated calls create no duplicates.
    If Registerkontrolle.Geschäft.IsExisting(strFallID_BAU, strFallZNR_BAU, strBereichIdPEKO, connectString) = True Then
      Return String.Empty
    End If

    '---------------------------------------------------------
    'Die Geschäftskontrolle erfassen.
    '---------------------------------------------------------
    Dim CoAkteGeschaeft As New Registerkontrolle.Geschäft.Item
    CoAkteGeschaeft.ID = strFallID_PEKO
    CoAkteGeschaeft.ZNR = strFallZNR_PEKO
    CoAkteGeschaeft.Bereich = strBereichIdPEKO
    CoAkteGeschaeft.Bezeichnung = strBezeichnung
    CoAkteGeschaeft.Datum1 = strDatum
    CoAkteGeschaeft.ParzelleID = strParzelleID
    ' Each save returns an error text, or an empty string on success. The method returns at the
    ' first error, and records saved by earlier steps stay in place.
    strResult = CoAkteGeschaeft.Save(benutzerLogin, connectString)
    If strResult.Length <> 0 Then
      Return strResult
    End If

    '---------------------------------------------------------
    'Die Adresse der Bauabgabe und die Parzelle aufzeichnen.
    '---------------------------------------------------------
    Dim CoDossierAdressen As New DossierAdressen.Items
    Dim strWhere As String
    ' Selects the case's addresses of type 'U' that belong to the given parcel. These are copied
    ' into the control case.
    strWhere = "PenAdr.FALLID='" & SqlText(strFallID_BAU) & "'"
    strWhere = strWhere & " AND PenAdr.ZNR='" & SqlText(strFallZNR_BAU) & "'"
    strWhere = strWhere & " AND PenAdr.TYP='U'"
    strWhere = strWhere & " AND PenAdr.PARZNR='" & SqlText(strParzelleID) & "'"
    CoDossierAdressen.Read1(strWhere, "", connectString)
    If CoDossierAdressen IsNot Nothing Then
      For Each CoAdresse As DossierAdressen.Item In CoDossierAdressen.List
        Dim strAdressId As String = CoAdresse.AdressID

        Dim CoAdresseAKTE As New Registerkontrolle.Adressen.Item
        CoAdresseAKTE.FallBereich = strBereichIdPEKO
        CoAdresseAKTE.FallID = strFallID_PEKO
        CoAdresseAKTE.FallZNR = strFallZNR_PEKO
        CoAdresseAKTE.AdressID = strAdressId
        ' Copied addresses are stored under address group "S" and keep their default-address flag
        ' from the building case.
        CoAdresseAKTE.AdressGruppe = "S"
        ' The formatted name and address are stored with the copy, so the control case holds the
        ' text as it reads at this moment.
        CoAdresseAKTE.NameAndAdresse = Karteien.Adresse.GetAdresse(strAdressId, Karteien.Adresse.FormatAdresse.Allgemein, connectString, False, False)
        CoAdresseAKTE.DefaultAdresse = CoAdresse.DefaultAdresse
        strResult = CoAdresseAKTE.Save(True, benutzerLogin, connectString)
        If strResult.Length <> 0 Then
          Return strResult
        End If
      Next
    End If
    '---------------------------------------------------------
    'Die Parzelle(n)
    '---------------------------------------------------------
    Dim strParzelleIDs() As String = Dossier.GetBauParzellen(strFallID_BAU, strFallZNR_BAU, connectString)
    ' Reads as (strParzelleIDs Is Nothing) = False, so the parcels are added only when the lookup
    ' returned an array.
    If strParzelleIDs Is Nothing = False Then
      strResult = Registerkontrolle.Parzellen.Add(strBereichIdPEKO, strFallID_PEKO, strFallZNR_PEKO, strParzelleIDs, True, True, benutzerLogin, connectString)
      If strResult.Length <> 0 Then
        Return strResult
      End If
    End If

    '---------------------------------------------------------
    'Ersten Termin einfügen.
    '---------------------------------------------------------
    Dim CoAkteTermin As New Aufgaben.Termin.Item("PEKO")
    CoAkteTermin.FALLID = strFallID_PEKO
    CoAkteTermin.ZNR = strFallZNR_PEKO
    CoAkteTermin.Bereich = strBereichIdPEKO
    CoAkteTermin.FolgeNr = CoAkteHeader.FOLGE1
    CoAkteTermin.ID = CoAkteHeader.FOLGE1_ID
    CoAkteTermin.Bezeichnung = CoAkteHeader.FOLGE1_BEZ
    CoAkteTermin.Datum = strDatum
    CoAkteTermin.Verantwortlich = CoAkteHeader.FOLGE1_VERANTW
    strResult = CoAkteTermin.Save(benutzerLogin, connectString)
    If strResult.Length <> 0 Then
      Return strResult
    End If

    ' An empty string signals that every step succeeded, or that the control case already existed.
    Return String.Empty
  End Function

  ''' <summary>
  ''' Verdoppelt Hochkommas, damit der Wert sicher in einem SQL-Text steht.
  ''' </summary>
  Private Shared Function SqlText(ByVal value As String) As String
    ' Doubles each apostrophe so the value stays inside a single-quoted SQL literal, e.g. "Rue
    ' d'Or" becomes "Rue d''Or". Nothing is returned unchanged, and concatenating it adds no text.
    If value Is Nothing Then Return value
    Return value.Replace("'", "''")
  End Function

End Class
End Namespace
