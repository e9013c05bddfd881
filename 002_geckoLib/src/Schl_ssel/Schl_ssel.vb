' Manages keys stored in table KeyNr, which are grouped by plan (KeyPlan) and by compartment
' number FACHNR, along with their issues recorded in KeyInhaber. The shared methods build SQL text
' by concatenation, escape every embedded value with SqlText, and run it through DataLayer using
' the SQL Server provider type held in pt. Stock is the summed KeyNr.MENGE of rows with status
' Vorhanden. The issued count is the summed KeyInhaber.MENGE of rows whose RETOUR is still '-' or
' '--', and availability is stock minus issued. Rückgabe takes an issue out of that set by writing
' a date into RETOUR. Most queries skip rows with LC = 'J', and the nested Item class carries one
' KeyNr row: GetItem fills it and Save writes it back.
Imports gecko.runtime

Namespace Schlüssel
Public Class Schlüssel

#Region "Datenstrukturen (öffentlich)"

  Public Const Trennzeichen As String = "-"
  ''' <summary>
  ''' Its value matches the width of 4 that GetNextFreeFachNr and Item.Save pass to PadLeft,
  ''' although both of them use the literal 4 instead of this constant.
  ''' </summary>
  Public Const iFillFachNr As Integer = 4

  ''' <summary>
  ''' Holds the KeyNr column names used to index DataRows in GetItem and Copy and to build the
  ''' column lists in Item.Save. The two validity constants map to column names written without the
  ''' umlaut.
  ''' </summary>
  Public Structure DefTbl
    Public dummy As String

    Const ID As String = "ID"

    Const BEZ As String = "BEZ"

    Const KEYNR As String = "KEYNR"
    Const PLANID As String = "PLANID"

    Const GÜLTIGVON As String = "GULTIGVON"
    Const GÜLTIGBIS As String = "GULTIGBIS"

    Const MENGE As String = "MENGE"
    Const NOTIZ As String = "NOTIZ"
    Const STATUS As String = "STATUS"
    Const FACHNR As String = "FACHNR"

    Const MDATUM As String = "MDATUM"
    Const BENUTZER As String = "BENUTZER"
  End Structure

  ''' <summary>
  ''' Holds the status codes stored in KeyNr.STATUS. Each code is identical to its display text.
  ''' Only Vorhanden counts toward stock in the queries below.
  ''' </summary>
  Public Structure StatusCd
    Public Dummy As String

    Const Vorhanden = "Vorhanden"
    Const Reserve = "Reserve"
    Const Verloren = "Verloren"
    Const Vernichtet = "Vernichtet"
  End Structure

  ''' <summary>
  ''' Maps a stored code to its display text. For the four known codes this returns the same string.
  ''' Any other value, including an empty string or a status column that is DBNull and was
  ''' converted, gives "N/A".
  ''' </summary>
  Public Shared Function StatusName(status As String) As String
    Select Case status
      Case StatusCd.Vorhanden
        Return "Vorhanden"
      Case StatusCd.Reserve
        Return "Reserve"
      Case StatusCd.Verloren
        Return "Verloren"
      Case StatusCd.Vernichtet
        Return "Vernichtet"
      Case Else
        Return "N/A"
    End Select
  End Function

  ''' <summary>
  ''' Builds the status choice list. The first entry has an empty code and "..." as its text, and
  ''' the four statuses follow in a fixed order. A caller can therefore read an empty code as
  ''' "nothing selected".
  ''' </summary>
  Public Shared Function LoadStatus() As ArrayList
    Dim a As New ArrayList
    a.Add(New myItems("", "..."))
    a.Add(New myItems(StatusCd.Vorhanden, StatusName(StatusCd.Vorhanden)))
    a.Add(New myItems(StatusCd.Reserve, StatusName(StatusCd.Reserve)))
    a.Add(New myItems(StatusCd.Verloren, StatusName(StatusCd.Verloren)))
    a.Add(New myItems(StatusCd.Vernichtet, StatusName(StatusCd.Vernichtet)))
    Return a
  End Function

  ' ****************************************************************************************************
  Public Shared Function LoadSchlüsselVerfügbar(pPlanID As String, connectString As String) As ArrayList

    Dim cTable As New ArrayList
    Dim dt As DataTable
    Dim dr As DataRow
    Dim myTable As String = "KeyNr"

    cTable.Add(New myItems("", "..."))

    Dim strSql As String = "SELECT ID"
    strSql &= ", KEYNR"
    strSql &= ", MENGE"
    strSql &= ", FACHNR"
    strSql &= " FROM " & myTable
    strSql &= " WHERE LC<>'J'"
    ' An empty plan ID drops the plan filter, so keys from all plans are listed.
    If pPlanID.Length <> 0 Then strSql &= " AND PLANID='" & SqlText(pPlanID) & "'"
    strSql &= " AND STATUS='" & StatusCd.Vorhanden & "'"
    strSql &= " ORDER BY PLANID,KEYNR"

    dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

    If dt IsNot Nothing Then
      For Each dr In dt.Rows
        Dim pItemID As String = Format.ToString(dr("ID"))
        Dim pFachNr As String = Format.ToString(dr("FACHNR"))
        ' Keeps only rows whose compartment is empty or numeric. Rows with any other FACHNR text
        ' never reach the list.
        If pFachNr.Length = 0 Or Validation.IsInteger(pFachNr) Then
          ' MENGE > Vorhanden - Ausgaben
          If Schlüssel.IstVerfügbar(pItemID, 0, connectString) Then
            cTable.Add(New myItems(pItemID, Format.ToString(dr("KEYNR"))))
          End If
        End If
      Next
    End If

    Return cTable

  End Function

  ''' <summary>
  ''' Produces a control list with one row per compartment and key name, optionally split by status.
  ''' Each row shows the plan, the number of pieces out on loan (Ausleihe) and the pieces left in
  ''' the cabinet (Schrank). Two queries are merged in memory.
  ''' </summary>
  Public Shared Function Kontrollliste(schliessplanID As String, includeStatus As Boolean, connectString As String) As DataTable

    Dim cDt As DataTable
    Dim cDr As DataRow
    Dim myDt As System.Data.DataTable
    Dim myDr As DataRow
    Dim cTable As New DataTable
    Dim pSql As String

    With cTable
      .Columns.Add("Fach", Type.GetType("System.String"))
      .Columns.Add("Schlüssel", Type.GetType("System.String"))
      .Columns.Add("Schliessplan", Type.GetType("System.String"))
      .Columns.Add("Objekt", Type.GetType("System.String"))
      ' The Status column exists only when includeStatus is set, and the consolidation below
      ' writes it under the same condition. Both places must stay in step or the row assignment
      ' fails on a missing column.
      If includeStatus Then
        .Columns.Add("Status", Type.GetType("System.String"))
      End If
      .Columns.Add("Ausleihe", Type.GetType("System.String"))
      .Columns.Add("Schrank", Type.GetType("System.String"))
    End With

    ' ****************************************************************************************************
    ' Ausgaben
    ' ****************************************************************************************************
    pSql = "SELECT SUM(KeyInhaber.MENGE) As AUSGABE"
    pSql &= ", KeyNr.FACHNR"
    pSql &= ", KeyNr.BEZ"
    pSql &= " FROM KeyInhaber"
    pSql &= " INNER JOIN KeyNr ON (KeyInhaber.KEYID=KeyNr.ID)"
    ' RETOUR values '-' and '--' mark issues that have not been returned. Rückgabe replaces them
    ' with a date, which removes the issue from this sum.
    pSql &= " WHERE KeyInhaber.RETOUR IN ('-','--')"
    pSql &= " And KeyInhaber.LC<>'J'"
    If schliessplanID.Length <> 0 Then pSql &= " And KeyNr.PLANID='" & SqlText(schliessplanID) & "'"
    pSql &= " GROUP BY KeyNr.FACHNR,KeyNr.BEZ"
    myDt = DataLayer.GetData(pSql, Nothing, connectString, pt, "", Nothing)

    ' ****************************************************************************************************
    ' Bestand exkl. Ausgaben
    ' ****************************************************************************************************
    pSql = "SELECT KeyNr.FACHNR"
    pSql &= ", KeyNr.BEZ"
    pSql &= ", SUM(KeyNr.MENGE) As BESTAND"
    pSql &= ", KeyPlan.BEZ As SCHLIESSPLAN"
    pSql &= ", KeyPlan.PLANNR"
    If includeStatus Then
      pSql &= ", KeyNr.STATUS"
    End If
    pSql &= " FROM KeyNr"
    pSql &= " INNER JOIN KeyPlan ON (KeyNr.PLANID=KeyPlan.ID)"
    pSql &= " WHERE KeyNr.STATUS='" & StatusCd.Vorhanden & "'"
    pSql &= " And KeyNr.LC<>'J'"
    If schliessplanID.Length <> 0 Then pSql &= " And KeyNr.PLANID='" & SqlText(schliessplanID) & "'"
    pSql &= " GROUP BY KeyNr.FACHNR, KeyNr.BEZ"
    pSql &= ", KeyPlan.BEZ, KeyPlan.PLANNR"
    ' The GROUP BY must list every non-aggregated column in the SELECT, so STATUS is added here
    ' exactly when it was added to the select list.
    If includeStatus Then
      pSql &= ", KeyNr.STATUS"
    End If
    pSql &= " ORDER BY KeyNr.FACHNR ASC, KeyNr.BEZ"
    cDt = DataLayer.GetData(pSql, Nothing, connectString, pt, "", Nothing)

    ' ****************************************************************************************************
    ' Bestand und Ausgaben konsolidieren
    ' ****************************************************************************************************
    If cDt IsNot Nothing Then
      For Each cDr In cDt.Rows
        ' Stock rows whose FACHNR is not an integer are skipped entirely, even if they have
        ' issues.
        If Validation.IsInteger(cDr("FACHNR")) Then
          Dim pFachNr As String = Format.ToString(cDr("FACHNR"))
          Dim pKeyBez As String = Format.ToString(cDr("BEZ"))
          ' Ausgaben aggregieren
          Dim pAusgabe As Integer = 0
          If myDt IsNot Nothing Then
            ' DataTable.Select takes an expression in which string literals are quoted with single
            ' quotes, so the same quote doubling from SqlText keeps key names containing an
            ' apostrophe intact. The issue rows are matched on compartment and key name only.
            Dim pFilter As String = "FACHNR='" & SqlText(pFachNr) & "'"
            pFilter &= " And BEZ='" & SqlText(pKeyBez) & "'"
            Dim rowsFound() As DataRow = myDt.Select(pFilter)
            For Each myDr In rowsFound
              pAusgabe += Validation.ToInteger(myDr("AUSGABE"))
            Next
          End If
          ' Bestand exkl. Ausgabe
          Dim pMenge As Integer = 0
          If Validation.IsInteger(cDr("BESTAND")) Then
            ' Example: BESTAND 5 with 2 issued gives Ausleihe 2 and Schrank 3. If BESTAND is not
            ' an integer, Schrank stays 0 even when issues exist.
            pMenge = CInt(cDr("BESTAND")) - pAusgabe
          End If
          ' --------------------
          Dim nDr As DataRow = cTable.NewRow
          nDr("Fach") = pFachNr
          nDr("Schlüssel") = Format.ToString(cDr("BEZ"))
          nDr("Schliessplan") = Format.ToString(cDr("PLANNR"))
          nDr("Objekt") = Format.ToString(cDr("Schliessplan"))
          If includeStatus Then
            nDr("Status") = StatusName(Format.ToString(cDr("STATUS")))
          End If
          ' Zero values are not written, so those cells stay DBNull and show up blank rather than
          ' as 0.
          If pAusgabe <> 0 Then nDr("Ausleihe") = pAusgabe
          If pMenge <> 0 Then nDr("Schrank") = pMenge
          cTable.Rows.Add(nDr)
        End If
      Next
    End If

    Return cTable

  End Function

  ''' <summary>
  ''' Lists every key in one compartment together with its plan. The LEFT JOIN keeps keys that have
  ''' no open issue, with null person, quantity and issue-date columns. A key with several open
  ''' issues appears once per issue.
  ''' </summary>
  Public Shared Function Ausgaben1(fachNr As String, connectString As String) As DataTable

    Dim cDt As DataTable

    Dim strSql As String = "SELECT KeyNr.KEYNR"
    strSql &= ", KeyPlan.BEZ"
    strSql &= ", KeyPlan.PLANNR"
    strSql &= ", KeyInhaber.BEZ AS PersonName"
    strSql &= ", KeyInhaber.MENGE"
    strSql &= ", KeyInhaber.AUSGABE"
    strSql &= " FROM KeyNr"
    strSql &= " INNER JOIN KeyPlan ON (KeyNr.PLANID=KeyPlan.ID)"
    strSql &= " LEFT JOIN KeyInhaber ON (KeyNr.ID=KeyInhaber.KEYID"
    strSql &= " AND KeyInhaber.RETOUR IN ('-','--')"
    strSql &= " AND KeyInhaber.LC<>'J'"
    strSql &= " )"
    strSql &= " WHERE KeyNr.FACHNR='" & SqlText(fachNr) & "'"
    strSql &= " ORDER BY KeyNr.KEYNR"

    cDt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

    Return cDt

  End Function

  ''' <summary>
  ''' Finds the lowest compartment number from 1 upward that no key uses, and returns it padded to
  ''' four digits. With no compartments at all the result is "0001".
  ''' </summary>
  Public Shared Function GetNextFreeFachNr(connectString As String) As String
    Dim cSchrankfächer As ArrayList
    Dim nextFree As Integer = 1
    ' The list arrives sorted ascending and free of duplicates. The walk below relies on that
    ' order to stop at the first gap.
    cSchrankfächer = Schlüssel.GetSchrankfächer(connectString)
    If cSchrankfächer.Count <> 0 Then
      Dim y As Integer = 1
      Dim i As Integer = 0
      For i = 0 To cSchrankfächer.Count - 1
        Dim nItem As String = Format.ToString(cSchrankfächer(i))
        ' Values below the current candidate, such as "0000", are skipped. Example: "0000",
        ' "0001", "0002", "0004" skips 0, advances y to 2 and then 3, and stops at 4, giving
        ' "0003".
        If CInt(nItem) < y Then Continue For
        If CInt(nItem) <> y Then
          Exit For
        End If
        y += 1
      Next
      nextFree = y
    End If
    ' PadLeft does not truncate, so a candidate above 9999 comes back with more than four digits.
    Return nextFree.ToString.PadLeft(4, "0"c)
  End Function

  ' ****************************************************************************************************
  Public Shared Function GetSchrankfächer(connectString As String) As ArrayList
    Dim cSchrankfächer As New ArrayList
    Dim dt As DataTable
    Dim dr As DataRow
    Dim myTable As String = "KeyNr"
    Dim strSql As String

    strSql = "SELECT FACHNR"
    strSql &= " FROM " & myTable
    strSql &= " WHERE LC<>'J'"
    strSql &= " ORDER BY FACHNR ASC"

    dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)

    If dt IsNot Nothing Then
      Dim oldNr As String = ""
      For Each dr In dt.Rows
        Dim newNr As String = Format.ToString(dr("FACHNR"))
        ' Duplicates are removed by comparing each value with the previous row. This works only
        ' because of the ORDER BY. oldNr is also updated for non-numeric values, so the comparison
        ' always uses the row directly before.
        If newNr <> oldNr Then
          If Validation.IsInteger(newNr) Then
            cSchrankfächer.Add(newNr)
          End If
        End If
        oldNr = newNr
      Next
    End If
    Return cSchrankfächer
  End Function

  ''' <summary>
  ''' Returns one row per numeric compartment, containing the pieces still in stock (MENGE, already
  ''' minus issued) and the pieces issued (AUSGEGEBEN). It is built from the two grouped queries of
  ''' GetSqlBestand.
  ''' </summary>
  Public Shared Function GetSchrankfächerBestand(connectString As String) As DataTable

    Dim cDt As DataTable
    Dim cDr As DataRow
    Dim myDt As DataTable
    Dim myDr As DataRow
    Dim cTable As New DataTable
    Dim pSql As String

    ' ****************************************************************************************************
    ' Create datatable
    ' ****************************************************************************************************
    With cTable
      .Columns.Add("FACHNR", Type.GetType("System.String"))
      .Columns.Add("MENGE", Type.GetType("System.Int32"))
      .Columns.Add("AUSGEGEBEN", Type.GetType("System.Int32"))
    End With

    ' ****************************************************************************************************
    ' Get aggregated ausgaben
    ' ****************************************************************************************************
    pSql = GetSqlBestand(False, True)
    myDt = DataLayer.GetData(pSql, Nothing, connectString, pt, "", Nothing)

    ' ****************************************************************************************************
    ' Get aggregated bestand
    ' ****************************************************************************************************
    pSql = GetSqlBestand(True, True)
    cDt = DataLayer.GetData(pSql, Nothing, connectString, pt, "", Nothing)

    ' ****************************************************************************************************
    ' Bestand und Ausgaben konsolidieren
    ' ****************************************************************************************************
    If cDt IsNot Nothing Then
      Dim oldNr As String = ""
      For Each cDr In cDt.Rows
        Dim newNr As String = Format.ToString(cDr("FACHNR"))
        ' The stock query is grouped and ordered by FACHNR, so this check only collapses rows that
        ' follow each other and have equal numbers.
        If newNr <> oldNr Then
          If Validation.IsInteger(newNr) Then
            ' Ausgaben aggregieren
            Dim pAusgabe As Integer = 0
            ' Compartments that have issues but no stock row with status Vorhanden get no output
            ' row, because only stock rows are iterated.
            Dim pFilter As String = "FACHNR='" & newNr & "'"
            Dim rowsFound() As DataRow = myDt.Select(pFilter)
            For Each myDr In rowsFound
              pAusgabe += Validation.ToInteger(myDr("AUSGABE"))
            Next
            ' Bestand exkl. Ausgabe
            Dim pMenge As Integer = 0
            If Validation.IsInteger(cDr("BESTAND")) Then
              ' Example: stock 4 and issued 1 give MENGE 3 and AUSGEGEBEN 1. MENGE goes negative
              ' if more pieces are issued than are in stock.
              pMenge = CInt(cDr("BESTAND")) - pAusgabe
            End If
            ' --------------------
            Dim nDr As DataRow = cTable.NewRow
            nDr("FACHNR") = newNr
            nDr("MENGE") = pMenge
            nDr("AUSGEGEBEN") = pAusgabe
            cTable.Rows.Add(nDr)
          End If
        End If
        oldNr = newNr
      Next
    End If

    Return cTable

  End Function

  ' ****************************************************************************************************
  Public Shared ReadOnly Property BestandVerfügbar(pSchlüsselID As String, connectString As String) As Integer
    Get

      Dim pBestand As Integer = 0
      Dim pAusgabe As Integer = 0
      Dim strSql As String
      Dim strResult As String

      strSql = GetSqlBestand(True, False, pSchlüsselID)
      strResult = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
      If strResult.Length <> 0 Then
        pBestand = Validation.ToInteger(strResult)
      End If

      strSql = GetSqlBestand(False, False, pSchlüsselID)
      strResult = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
      If strResult.Length <> 0 Then
        pAusgabe = Validation.ToInteger(strResult)
      End If

      Return pBestand - pAusgabe

    End Get
  End Property

  ''' <summary>
  ''' Builds the aggregate SQL used for availability. pGetBestand selects either the stock sum from
  ''' KeyNr or the open-issue sum from KeyInhaber. With pIncludeColumnFachNr the sums are grouped
  ''' and returned per compartment. Without it they are grouped per key, so together with a key ID
  ''' the query yields one scalar for that key.
  ''' </summary>
  Private Shared Function GetSqlBestand(
    pGetBestand As Boolean, pIncludeColumnFachNr As Boolean, Optional pSchlüsselID As String = "") As String

    Dim pSql As String
    Dim cTable As String

    If pGetBestand = True Then

      cTable = "KeyNr"
      pSql = "SELECT SUM(" & cTable & ".MENGE) As BESTAND"
      If pIncludeColumnFachNr = True Then pSql &= ", " & cTable & ".FACHNR"
      pSql &= " FROM " & cTable
      pSql &= " WHERE " & cTable & ".STATUS='" & StatusCd.Vorhanden & "'"
      If pSchlüsselID.Length <> 0 Then pSql &= " And " & cTable & ".ID='" & SqlText(pSchlüsselID) & "'"
      pSql &= " And " & cTable & ".LC<>'J'"
      If pIncludeColumnFachNr = True Then
        pSql &= " GROUP BY " & cTable & ".FACHNR"
        pSql &= " ORDER BY " & cTable & ".FACHNR ASC"
      Else
        pSql &= " GROUP BY " & cTable & ".ID"
      End If

    Else

      cTable = "KeyInhaber"
      pSql = "SELECT SUM(" & cTable & ".MENGE) As AUSGABE"
      ' The issue rows carry no compartment of their own, so the per-compartment variant joins
      ' KeyNr through KEYID to read FACHNR. The per-key variant reads KeyInhaber alone.
      If pIncludeColumnFachNr = True Then
        pSql &= ", KeyNr.FACHNR"
        pSql &= " FROM " & cTable
        pSql &= " INNER JOIN KeyNr ON (" & cTable & ".KEYID=KeyNr.ID)"
        pSql &= " WHERE " & cTable & ".RETOUR IN ('-','--')"
      Else
        pSql &= " FROM " & cTable
        pSql &= " WHERE " & cTable & ".RETOUR IN ('-','--')"
      End If
      ' In the issue branch the key ID filters KEYID, while the stock branch filters KeyNr.ID.
      ' Both refer to the same key.
      If pSchlüsselID.Length <> 0 Then pSql &= " And " & cTable & ".KEYID='" & SqlText(pSchlüsselID) & "'"
      pSql &= " And " & cTable & ".LC<>'J'"
      If pIncludeColumnFachNr = True Then
        pSql &= " GROUP BY KeyNr.FACHNR"
      Else
        pSql &= " GROUP BY " & cTable & ".KEYID"
      End If

    End If

    Return pSql

  End Function

  ''' <summary>
  ''' True only when the key has positive available stock that is at least the requested quantity.
  ''' Example: stock 2 with a request of 3 gives False, and stock 1 with a request of 0 gives True.
  ''' </summary>
  Public Shared ReadOnly Property IstVerfügbar(pSchlüsselID As String, pMengeAusgabe As Integer, connectString As String) As Boolean
    Get
      Dim pBestand As Integer = BestandVerfügbar(pSchlüsselID, connectString)
      If pBestand <= 0 Then Return False
      Dim i As Integer = pBestand - pMengeAusgabe
      If i < 0 Then Return False
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Marks one issue row as returned by writing the given date into RETOUR, which drops it from
  ''' every open-issue sum. It also records the user and today's date. An unparseable date returns
  ''' an empty string without touching the database. Otherwise the caller gets the DataLayer error
  ''' message.
  ''' </summary>
  Public Shared Function Rückgabe(pAusgabeItemID As String, datum As String, userLogin As String, connectString As String) As String

    If Validation.IsDate(datum) Then
      ' The date is stored as text in dd.MM.yyyy form, the same form used for MDATUM below.
      datum = CDate(datum).ToString("dd.MM.yyyy")
    Else
      Return ""
    End If

    Dim result As DataLayer.DbOperationResult, strSqlCommand As String

    strSqlCommand = "UPDATE KeyInhaber"
    strSqlCommand &= " SET RETOUR='" & datum & "'"
    strSqlCommand &= ", BENUTZER='" & SqlText(userLogin) & "'"
    strSqlCommand &= ", MDATUM='" & Today.ToString("dd.MM.yyyy") & "'"
    strSqlCommand &= " WHERE ID='" & SqlText(pAusgabeItemID) & "'"

    result = DataLayer.ExecuteSqlCommand(strSqlCommand, connectString, pt)

    Return result.ErrorMessage

  End Function

  ''' <summary>
  ''' Result of Copy. Message holds user-facing text and ErrorMessage holds the storage error. The
  ''' two IDs are filled only after a successful save.
  ''' </summary>
  Public Class CopyResult
    Public Message As String = ""
    Public ErrorMessage As String = ""
    Public SchliessplanID As String = ""
    Public SchlüsselID As String = ""
  End Class

  ' ****************************************************************************************************
  Public Shared Function Copy(strID_OLD As String, benutzerLogin As String, connectString As String) As CopyResult

    Dim cTable As DataTable
    Dim cDr As DataRow
    Dim cResult As New CopyResult

    If strID_OLD.Length = 0 Then
      cResult.Message = "ID Schlüssel nicht definiert."
      Return cResult
    End If

    cTable = DB.GetSchlüssel("", strID_OLD, False, connectString)

    If cTable IsNot Nothing Then

      If cTable.Rows.Count <> 0 Then

        Dim pPlanID As String
        Dim pKeyName As String
        Dim pOldMenge As Integer

        cDr = cTable.Rows(0)
        pPlanID = Format.ToString(cDr(Schlüssel.DefTbl.PLANID))
        pKeyName = Format.ToString(cDr(Schlüssel.DefTbl.BEZ))

        ' Counts the keys in the plan that have the same name, excluding those with LC = 'J'.
        ' Example: name "A" with 2 existing rows yields key number "A-3" for the copy.
        pOldMenge = Schlüssel.AnzahlSchlüssel(pPlanID, pKeyName, connectString)

        With New Item

          ' Setting the ID before Save keeps Save from generating another GUID, so the ID returned
          ' in the result is the one written.
          .ID = FormatValue.NewGUID
          .SchlüsselNr = pKeyName & "-" & (pOldMenge + 1).ToString
          .Bezeichnung = pKeyName & " KOPIE"
          .PlanID = pPlanID
          Dim pFachNr As String = Format.ToString(cDr(DefTbl.FACHNR))
          ' A compartment that is missing or not numeric becomes "0000". GetNextFreeFachNr skips
          ' that value when it looks for a gap.
          If Validation.IsInteger(pFachNr) = False Then pFachNr = "0000"
          .FachNr = pFachNr
          .Menge = 1
          .Status = StatusCd.Vorhanden

          Dim strResult As String = .Save(benutzerLogin, connectString)
          If strResult.Length <> 0 Then
            cResult.Message = "Kopierter Schlüssel konnte nicht gespeichert werden."
            cResult.ErrorMessage = strResult
            Return cResult
          Else
            cResult.SchliessplanID = pPlanID
            cResult.SchlüsselID = .ID
          End If

        End With

      End If

    End If

    Return cResult

  End Function

  ' ****************************************************************************************************
  Public Shared ReadOnly Property PlanNr(pSchliessplanID As String, connectString As String) As String
    Get

      Dim strSql As String
      Dim pResult As String

      strSql = "SELECT KeyPlan.PLANNR"
      strSql &= " FROM KeyNr"
      strSql &= " INNER JOIN KeyPlan ON (KeyNr.PLANID=KeyPlan.ID)"
      strSql &= " WHERE KeyNr.PLANID='" & SqlText(pSchliessplanID) & "'"

      pResult = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

      Return pResult

    End Get
  End Property

  Public Shared ReadOnly Property FachNr(pSchlüsselID As String, connectString As String) As String
    Get

      Dim strSql As String
      Dim pResult As String

      strSql = "SELECT KeyNr.FACHNR"
      strSql &= " FROM KeyNr"
      strSql &= " WHERE KeyNr.ID='" & SqlText(pSchlüsselID) & "'"

      pResult = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

      Return pResult

    End Get
  End Property

  ' ****************************************************************************************************
  Public Shared Function Delete(strKeyID As String, connectString As String) As String()

    Dim result As DataLayer.DbOperationResult
    Dim strSqlCommand As String
    Dim cResult(1) As String

    cResult(0) = ""
    cResult(1) = ""

    ' Issue rows are removed first. If that fails, the method returns before deleting the key, so
    ' no issue row is left pointing at a deleted key.
    strSqlCommand = "DELETE FROM KeyInhaber"
    strSqlCommand &= " WHERE KEYID='" & SqlText(strKeyID) & "'"

    result = DataLayer.ExecuteSqlCommand(strSqlCommand, connectString, pt)

    If result.ErrorMessage.Length <> 0 Then

      cResult(0) = "Einträge in der Tabelle " & "KeyInhaber" & " konnten nicht gelöscht werden."
      cResult(1) = result.ErrorMessage
      Return cResult

    Else

      strSqlCommand = "DELETE FROM KeyNr"
      strSqlCommand &= " WHERE ID='" & SqlText(strKeyID) & "'"

      result = DataLayer.ExecuteSqlCommand(strSqlCommand, connectString, pt)

      If result.ErrorMessage.Length <> 0 Then
        cResult(0) = "Schlüssel konnte in der Datenbank nicht gelöscht werden."
        cResult(1) = result.ErrorMessage
      End If

    End If

    Return cResult

  End Function

  ''' <summary>
  ''' Counts the keys in a plan, optionally only those with the given name, ignoring rows with LC =
  ''' 'J'. An empty scalar result counts as 0.
  ''' </summary>
  Private Shared ReadOnly Property AnzahlSchlüssel(pSchliessplanID As String, pSchlüsselName As String, connectString As String) As Integer
    Get
      Dim pSql As String
      pSql = "SELECT COUNT(LC) AS TOTAL FROM KeyNr"
      pSql &= " WHERE PLANID='" & SqlText(pSchliessplanID) & "'"
      If pSchlüsselName.Length <> 0 Then pSql &= " And BEZ='" & SqlText(pSchlüsselName) & "'"
      pSql &= " And LC<>'J'"
      Dim strResult As String = DataLayer.GetSingleStringValue(pSql, Nothing, connectString, pt, "", Nothing)
      If strResult.Length = 0 Then Return 0
      Return Validation.ToInteger(strResult)
    End Get
  End Property

  ' ****************************************************************************************************
  Public Class Item

    Public Property ID As String = ""
    Public Property SchlüsselNr As String = ""
    Public Property Status As String = ""
    Public Property PlanID As String = ""
    Public Property FachNr As String = ""
    Public Property Bezeichnung As String = ""
    Public Property GültigAb As String = ""
    Public Property GültigBis As String = ""
    Public Property Menge As Integer = 0
    Public Property Notiz As String = ""
    Public Property MutiertAm As String = ""
    Public Property MutiertDurch As String = ""

    ''' <summary>
    ''' Checks and normalises the fields, then hands the row to DataLayer.UpdateRow for table KeyNr
    ''' with ID as the key column. It returns the error message, and an empty plan ID is rejected
    ''' before any database call.
    ''' </summary>
    Public Function Save(benutzerID As String, connectString As String) As String

      If Me.PlanID.Length = 0 Then Return "PLANID nicht definiert"
      If Me.ID.Length = 0 Then Me.ID = FormatValue.NewGUID()
      ' Key number and name are cut to 20 and 50 characters, so longer input is silently shortened
      ' rather than rejected.
      If Me.SchlüsselNr.Length > 20 Then Me.SchlüsselNr = Me.SchlüsselNr.Substring(0, 20)
      If Me.Bezeichnung.Length > 50 Then Me.Bezeichnung = Me.Bezeichnung.Substring(0, 50)

      If Validation.IsInteger(Me.FachNr) Then
        ' Numeric compartments are normalised to four digits, for example "7" becomes "0007",
        ' which keeps text sorting in GetSchrankfächer numeric. Non-numeric values are stored
        ' unchanged.
        Me.FachNr = CInt(Me.FachNr).ToString.PadLeft(4, "0"c)
      End If

      ' A quantity of 0 is saved as 1, so a key row never adds zero stock.
      If Me.Menge = 0 Then Me.Menge = 1

      ' The column-name and value arrays are matched by position, so an entry added to one array
      ' needs its counterpart at the same index in the other. MutiertAm and MutiertDurch are not
      ' in these lists.
      Dim colName() As String = {DefTbl.ID}
      Dim colValue() As String = {Me.ID}
      Dim notColName() As String = {
      DefTbl.KEYNR, DefTbl.BEZ, DefTbl.PLANID,
      DefTbl.MENGE,
      DefTbl.GÜLTIGVON, DefTbl.GÜLTIGBIS, DefTbl.NOTIZ, DefTbl.STATUS,
      DefTbl.FACHNR
      }
      Dim notColValue() As String = {
      Me.SchlüsselNr, Me.Bezeichnung, Me.PlanID,
      Me.Menge.ToString,
      Me.GültigAb, Me.GültigBis, Me.Notiz, Me.Status,
      Me.FachNr
      }

      Dim result As DataLayer.DbOperationResult = DataLayer.UpdateRow(
      Schlüssel.cTableName, colName, colValue, notColName, notColValue,
      benutzerID, connectString, Schlüssel.pt, False, False
      )

      Return result.ErrorMessage

    End Function

  End Class

  ' ****************************************************************************************************
  Public Shared Function GetItem(pSchlüsselID As String, connectString As String) As Item

    Dim strSql As String = "SELECT * FROM KeyNr"
    strSql &= " WHERE ID='" & SqlText(pSchlüsselID) & "'"
    strSql &= " AND LC<>'J'"

    Dim dr As DataRow = DataLayer.GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)

    If dr IsNot Nothing Then

      Dim cItem As New Schlüssel.Item

      cItem.PlanID = Format.ToString(dr(DefTbl.PLANID))

      cItem.ID = Format.ToString(dr(DefTbl.ID))
      cItem.Bezeichnung = Format.ToString(dr(DefTbl.BEZ))
      cItem.SchlüsselNr = Format.ToString(dr(DefTbl.KEYNR))
      cItem.Status = Format.ToString(dr(DefTbl.STATUS))

      cItem.GültigAb = Format.ToString(dr(DefTbl.GÜLTIGVON))
      cItem.GültigBis = Format.ToString(dr(DefTbl.GÜLTIGBIS))

      cItem.FachNr = Format.ToString(dr(DefTbl.FACHNR))
      cItem.Menge = Validation.ToInteger(dr(DefTbl.MENGE))
      cItem.Notiz = Format.ToString(dr(DefTbl.NOTIZ))

      cItem.MutiertAm = Format.ToString(dr(DefTbl.MDATUM))
      cItem.MutiertDurch = Format.ToString(dr(DefTbl.BENUTZER))

      Return cItem

    End If

    Return Nothing

  End Function

#End Region

#Region "Datenstrukturen (privat)"

  Private Const cTableName As String = "KeyNr"
  ''' <summary>
  ''' Every DataLayer call in this class passes this provider type.
  ''' </summary>
  Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

  ''' <summary>
  ''' Doubles single quotes so that a value placed inside '...' stays one literal, both in SQL and
  ''' in DataTable.Select filters. Nothing becomes an empty string.
  ''' </summary>
  Private Shared Function SqlText(value As String) As String
    If value Is Nothing Then Return ""
    Return value.Replace("'", "''")
  End Function

#End Region

End Class
End Namespace
