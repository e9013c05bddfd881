' Checks the asset tables, repairs what it can, and gathers its findings into an HTML report.
' Start first calls CheckKategorie, which copies KATEGORIE into KLASSE for assets where both are
' set and differ. It then makes sure InventarKlasse has a KATEGORIE column and fills empty class
' categories through ResolveKategorie. Next it lists classes and bookings whose account columns
' match no TYP='Y' Stamm row, and creates a placeholder Finanzkonto for an unknown booking
' account. Each finding passes through AddEintrag into mHtmlBody; any database error stops the
' pass and is returned in ErrorMessage.
Imports gecko.lib.Karteien
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Inventar
Public Class Validierung
  ''' <summary>
  ''' A non-empty ErrorMessage means the pass stopped at that step. HtmlBody is set only when the
  ''' run completes.
  ''' </summary>
  Public Structure Resultate
    Public ErrorMessage As String
    Public HtmlBody As String
  End Structure

  Private mConnectString As String = ""
  Private mParams As Mandant.CurrentParameter
  ''' <summary>
  ''' Collects report sections across AddEintrag calls. It is never reset, so a second Start on the
  ''' same instance repeats the earlier sections.
  ''' </summary>
  Private mHtmlBody As String = ""

  Public Sub New(connectString As String)
    mConnectString = connectString
    mParams = New Mandant.CurrentParameter(Mandant.GruppeCd.Alle, connectString, False)
  End Sub

  Public Function Start() As Resultate
    Dim rcSet As Resultate = New Resultate()
    rcSet.ErrorMessage = ""
    ' CheckKategorie runs first, and an error from it ends Start before any schema change.
    rcSet.ErrorMessage = CheckKategorie()
    If rcSet.ErrorMessage.Length <> 0 Then
      Return rcSet
    End If
    ' The column is added before the SELECT below reads InventarKlasse.KATEGORIE; without it that
    ' query would fail.
    If Not Db.DbFieldExists("InventarKlasse", "KATEGORIE", mConnectString) Then
      If Not Db.DbFieldAdd("InventarKlasse", "KATEGORIE", "Text", 20, mConnectString) Then
        rcSet.ErrorMessage = "Tabelle InventarKlasse: Feld KATEGORIE konnte nicht erstellt werden."
        Return rcSet
      End If
    End If
    Dim strSql As String = "SELECT InventarKlasse.ID"
    strSql &= ", InventarKlasse.BEZ"
    strSql &= ", InventarKlasse.KATEGORIE"
    strSql &= ", InventarKlasse.NDAUER"
    strSql &= ", InventarKlasse.NDAUERHRM2"
    strSql &= " FROM InventarKlasse"
    Dim dt As DataTable = Db.GetDataTable(strSql, mConnectString, Db.ConnectionType.Missing)
    If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then
      Dim lst As ArrayList = New ArrayList()
      For Each mr As DataRow In dt.Rows
        Dim id As String = Check.IsVar(mr("ID"))
        Dim bez As String = Check.IsVar(mr("BEZ"))
        Dim cat As String = Check.IsVar(mr("KATEGORIE"))
        ' Only classes with an empty KATEGORIE are handled. Each one is listed even when
        ' ResolveKategorie returns nothing; in that case the line ends with an empty category and
        ' no UPDATE runs.
        If cat.Length = 0 Then
          Dim newCat As String = ResolveKategorie(id, bez)
          If newCat.Length <> 0 Then
            strSql = "UPDATE InventarKlasse"
            strSql &= " SET KATEGORIE='" & Replace(newCat, "'", "''") & "'"
            strSql &= " WHERE ID='" & Replace(id, "'", "''") & "'"
            ' The first failed UPDATE ends Start with that message, and no report is returned.
            rcSet.ErrorMessage = Db.DbsExecuteNoneQuery(strSql, mConnectString)
            If rcSet.ErrorMessage.Length <> 0 Then
              Return rcSet
            End If
          End If
          Dim line As String = id & " " & bez
          line &= ": Kategorie " & newCat
          lst.Add(line)
        End If
      Next
      If lst.Count <> 0 Then
        Dim msg As String = "Bei den folgenden Klassen wurde die Kategorie HRM2 zugewiesen."
        Dim act As String = "Wähle «Anlagen|Anlageklassen» und prüfe die Angaben in der Übersichtsliste."
        AddEintrag("Anlageklassen: Zuweisung Kategorien", msg, act, lst)
      End If
    End If
    ' For each of the four account columns, the LEFT JOIN with the IS NULL test finds classes of
    ' AART 0 or 1 whose account value matches no TYP='Y' Stamm row, including NULL values. akonten
    ' and bezkontoAnlkl are parallel, so index i pairs each column with its label.
    Dim akonten As String() = New String(3) {}
    akonten(0) = "KONTO1"
    akonten(1) = "KONTO2"
    akonten(2) = "KONTO3"
    akonten(3) = "KONTO4"
    Dim bezkontoAnlkl As String() = New String(3) {}
    bezkontoAnlkl(0) = "Investitionskonto"
    bezkontoAnlkl(1) = "Abschreibungen FIBU"
    bezkontoAnlkl(2) = "Abschreibungen KORE"
    bezkontoAnlkl(3) = "kalk. Zinsen"
    For i As Integer = 0 To akonten.Length - 1
      strSql = "SELECT InventarKlasse.ID"
      strSql &= ", InventarKlasse.BEZ"
      strSql &= " FROM InventarKlasse"
      strSql &= " LEFT JOIN Stamm ON (InventarKlasse." & akonten(i) & "=Stamm.ID"
      strSql &= " AND Stamm.TYP='Y')"
      strSql &= " WHERE InventarKlasse.AART IN ('0','1')"
      strSql &= " AND Stamm.ID IS NULL"
      dt = Db.GetDataTable(strSql, mConnectString, Db.ConnectionType.Missing)
      If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then
        Dim lst As ArrayList = New ArrayList()
        For Each mr As DataRow In dt.Rows
          Dim id As String = Check.IsVar(mr("ID"))
          id &= " (" & Check.IsVar(mr("BEZ")) & ")"
          lst.Add(id)
        Next
        Dim msg As String = "Bei den folgenden Klassen ist kein oder ein falsches Konto zugewiesen."
        Dim act As String = "Wähle «Anlagen|Anlageklassen». Doppelklicke den Eintrag in der Übersichtsliste und"
        act &= " erfasse ein gültiges Konto für " & bezkontoAnlkl(i)
        AddEintrag("Anlageklassen: " & bezkontoAnlkl(i), msg, act, lst)
      End If
    Next
    Dim bkonten As String() = New String(1) {}
    bkonten(0) = "KONTO"
    bkonten(1) = "HKTO"
    Dim bezkonto As String() = New String(1) {}
    bezkonto(0) = "SOLL-Konto"
    bezkonto(1) = "Gegenkonto"
    ' For bookings, the join finds non-empty KONTO or HKTO values that have no TYP='Y' Stamm row,
    ' grouped per account value with a row count.
    For i As Integer = 0 To bkonten.Length - 1
      strSql = "SELECT InventarBuch." & bkonten(i)
      strSql &= ", COUNT(InventarBuch.LC) AS TOTAL"
      strSql &= " FROM InventarBuch"
      strSql &= " LEFT JOIN Stamm ON (InventarBuch." & bkonten(i) & "=Stamm.ID"
      strSql &= " AND Stamm.TYP='Y')"
      strSql &= " WHERE Stamm.ID IS NULL"
      strSql &= " AND InventarBuch." & bkonten(i) & "<>''"
      strSql &= " GROUP BY InventarBuch." & bkonten(i)
      dt = Db.GetDataTable(strSql, mConnectString, Db.ConnectionType.Missing)
      If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then
        ' Only the first group returned is reported and repaired: its count goes into the message,
        ' and its account ID becomes a new Finanzkonto. If two accounts are unknown, the second
        ' one appears on the next run.
        Dim total As Integer = Convert.ToInt32(dt.Rows(0)("TOTAL"))
        Dim koID As String = Check.IsVar(dt.Rows(0)(bkonten(i)))
        Dim msg As String = "Bei " & total.ToString() & " Buchungen ist ein falsches " & bezkonto(i) & " zugewiesen."
        Dim act As String = "Wir haben das Konto " & koID & " ergänzt. Wähle «Anlagen|Finanzkonten»."
        act &= " Doppelklicke das Konto in der Übersichtsliste und prüfe die Angaben."
        AddEintrag("Buchungen: " & bezkonto(i), msg, act, Nothing)
        ' The placeholder is an ER account in range ANBU. It gets side S for the KONTO column (i =
        ' 0) and H for HKTO, and is labelled as missing. It is saved as user SYSTEM, and a
        ' non-empty result ends Start.
        Dim mandantKo As Finanzkonto.Item = New Finanzkonto.Item()
        mandantKo.ID = koID
        mandantKo.Rechnungskreis = "ER"
        mandantKo.KontoBereich = "ANBU"
        If i = 0 Then
          mandantKo.Bezeichnung = "FEHLENDES KONTO"
          mandantKo.SollHaben = "S"
        Else
          mandantKo.Bezeichnung = "FEHLENDES GEGENKONTO"
          mandantKo.SollHaben = "H"
        End If
        Dim retCd As String = mandantKo.Save("SYSTEM", mConnectString)
        If Not String.IsNullOrEmpty(retCd) Then
          rcSet.ErrorMessage = retCd
          Return rcSet
        End If
      End If
    Next
    rcSet.HtmlBody = mHtmlBody
    Return rcSet
  End Function

  ''' <summary>
  ''' Maps the fixed class IDs 500 to 508 to category strings and passes through any ID that already
  ''' starts with '14'; anything else gives an empty string. For example, '505' gives '1406.00',
  ''' '1420' gives '1420', and '600' gives ''.
  ''' </summary>
  Private Function ResolveKategorie(klasseId As String, bez As String) As String
    If klasseId = "500" Then
      Return "1400"
    End If
    If klasseId = "501" Then
      Return "1404"
    End If
    If klasseId = "502" Then
      Return "1401"
    End If
    If klasseId = "503" Then
      Return "1402"
    End If
    If klasseId = "504" Then
      Return "1429"
    End If
    If klasseId = "505" Then
      Return "1406.00"
    End If
    If klasseId = "506" Then
      Return "1406.50"
    End If
    If klasseId = "507" Then
      Return "1406.40"
    End If
    If klasseId = "508" Then
      Return "1403"
    End If
    If klasseId.StartsWith("14") Then
      Return klasseId
    End If
    Return ""
  End Function

  ''' <summary>
  ''' When an asset row has a non-empty KLASSE and KATEGORIE that differ, KLASSE is overwritten with
  ''' KATEGORIE for that ID and ZNR; for example, KLASSE '502' with KATEGORIE '1401' becomes '1401'.
  ''' Returns the first UPDATE error, or an empty string.
  ''' </summary>
  Private Function CheckKategorie() As String
    Dim retVal As String = ""
    Dim strSql As String
    strSql = "SELECT Inventar.BEZ"
    strSql &= ", Inventar.ID"
    strSql &= ", Inventar.ZNR"
    strSql &= ", Inventar.KLASSE"
    strSql &= ", Inventar.KATEGORIE"
    strSql &= " FROM Inventar"
    Dim dt As DataTable = Db.GetDataTable(strSql, mConnectString, Db.ConnectionType.Missing)
    If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then
      Dim lst As ArrayList = New ArrayList()
      For Each mr As DataRow In dt.Rows
        Dim id As String = Check.IsVar(mr("ID"))
        Dim znr As String = Check.IsVar(mr("ZNR"))
        Dim klasse As String = Check.IsVar(mr("KLASSE"))
        Dim kateg As String = Check.IsVar(mr("KATEGORIE"))
        ' And evaluates all three comparisons. A row with either side empty is skipped.
        If klasse.Length <> 0 And kateg.Length <> 0 And klasse <> kateg Then
          Dim line As String = id & " " & znr
          line &= " (" & Check.IsVar(mr("BEZ")) & ")"
          line &= ". Klasse " & klasse & ": " & kateg
          lst.Add(line)
          strSql = "UPDATE Inventar"
          strSql &= " SET KLASSE='" & Replace(kateg, "'", "''") & "'"
          strSql &= " WHERE ID='" & Replace(id, "'", "''") & "'"
          strSql &= " AND ZNR='" & Replace(znr, "'", "''") & "'"
          retVal = Db.DbsExecuteNoneQuery(strSql, mConnectString)
          If retVal.Length <> 0 Then
            ' On an error the loop stops. The failing asset has already been added to lst, so the
            ' error section lists it.
            Exit For
          End If
        End If
      Next
      ' A success section is written even when lst is empty; it then has its message but no list.
      ' The error section uses the database message as its problem text.
      If retVal.Length = 0 Then
        Dim msg As String = "Bei den folgenden Anlagen wurde eine neue Klasse zugewiesen."
        Dim act As String = "Wir haben die Klasse gemäss HRM2 zugewiesen."
        act &= " Wähle «Anlagen|Anlagen». Doppelklicke die Anlage"
        act &= " in der Übersichtsliste. Markiere die Position in der Registerkarte 'Zugänge'"
        act &= " und prüfe in der Registerkarte 'Detail 1' die Klasse."
        AddEintrag("Anlagen: Kategorien", msg, act, lst)
      Else
        Dim act As String = "Bei der Zuweisung der Anlagenklasse entstand ein"
        act &= " Fehler. Maile diese Seite an den Software-Hersteller."
        AddEintrag("Anlagen: Kategorien", retVal, act, lst)
      End If
    End If
    Return retVal
  End Function

  ''' <summary>
  ''' Appends one report section: a header paragraph and a two-column table. The problem and measure
  ''' row is written only when fehler is non-empty, and the bullet list only when liste has entries.
  ''' All texts are concatenated into the markup as given.
  ''' </summary>
  Private Sub AddEintrag(title As String,
                         fehler As String,
                         massnahme As String,
                         liste As ArrayList)
    Dim msg As String = ""
    msg &= "<p class='header'>" & title & "</p>"
    msg &= "<table cellpadding='0' cellspacing='0'>"
    msg &= "<tr><th class='colLeft'>Problem</th>"
    msg &= "<th class='colRight'>Massnahme</th></tr>"
    If fehler.Length <> 0 Then
      msg &= "<tr valign='top'>"
      msg &= "<td class='colLeft'>" & fehler
      If Not liste Is Nothing AndAlso liste.Count <> 0 Then
        msg &= "<br /><ul>"
        For i As Integer = 0 To liste.Count - 1
          msg &= "<li>" & Check.IsVar(liste(i)) & "</li>"
        Next
        msg &= "</ul>"
      End If
      msg &= "</td>"
      msg &= "<td class='colRight'>" & massnahme & "</td>"
      msg &= "</tr>"
    End If
    msg &= "</table>"
    mHtmlBody &= msg
  End Sub
End Class
End Namespace
