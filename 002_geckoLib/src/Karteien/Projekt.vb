' Provides data access for projects stored as rows of type 'F' in the Stamm table, plus their
' per-resource hourly rates in ProjSatz. Shared functions build SQL text with single quotes
' doubled and run it through DataLayer, always with the provider type held in pt. Items.Read turns
' result rows into Item objects, which GetItem and Copy use; Item.Save normalises fields before
' writing them back by ID and TYP. Copy, Rename and Delete first check that the target ID exists
' or is referenced, then return a two-element message array that is empty on success. The Gruppe
' and Status structures supply the single-character codes that the lookup and list helpers
' translate into display text.
Imports gecko.runtime

Namespace Karteien
Public Class Projekt

  ''' <summary>
  ''' Database provider type passed to every DataLayer call in this class and in its nested classes.
  ''' </summary>
  Private Shared pt As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

  ''' <summary>
  ''' Column names of the Stamm table used by Item. The public dummy field exists because a VB
  ''' Structure must declare at least one instance member; the constants are the actual content.
  ''' </summary>
  Public Structure DefTbl
    Public dummy As String
    Const ID As String = "ID"
    Const TYP As String = "TYP"
    Const BEZ As String = "BEZ"
    Const STATUS As String = "STATUS"
    Const BUDGET As String = "BUDGET"
    Const GRUPPE2 As String = "GRUPPE2"
    Const GRUPPE4_UNUSED As String = "GRUPPE4"
    Const FIBUKTO As String = "FIBUKTO"
    Const VCODE As String = "VCODE"
    Const KORE As String = "KORE"
    Const KONTO As String = "KONTO"
    Const NOTIZ As String = "NOTIZ"
    Const GULTIGVON As String = "GULTIGVON"
    Const GULTIGBIS As String = "GULTIGBIS"
    Const MDATUM As String = "MDATUM"
    Const BENUTZER As String = "BENUTZER"
  End Structure

  ''' <summary>
  ''' Builds the group choices for a selection list. A leading placeholder entry is followed by four
  ''' of the Gruppe codes; Gruppe.Strategisch is not offered.
  ''' </summary>
  Public Shared Function GruppenToList() As List(Of KeyValuePair(Of String, String))
    Dim arr As New List(Of KeyValuePair(Of String, String))

    arr.Add(New KeyValuePair(Of String, String)("", "..."))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Gruppe.Verrechenbar, "Kundenaufträge"))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Gruppe.Intern, "Interne Aufträge/ER"))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Gruppe.Investition, "Investitionsrechnung"))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Gruppe.Nachbearbeitung, "Nachbearbeitung"))
    GruppenToList = arr
  End Function

  ''' <summary>
  ''' Maps a group code to display text, falling back to "Unbekannt"; Strategisch also falls back.
  ''' Intern is shown as "Erfolgsrechnung" here, unlike the label in GruppenToList.
  ''' </summary>
  Public Shared Function VerrechnungFriendly(ByVal code As String) As String
    VerrechnungFriendly = "Unbekannt"
    If (code = Projekt.Gruppe.Verrechenbar) Then VerrechnungFriendly = "Kundenaufträge"
    If (code = Projekt.Gruppe.Intern) Then VerrechnungFriendly = "Erfolgsrechnung"
    If (code = Projekt.Gruppe.Investition) Then VerrechnungFriendly = "Investitionsrechnung"
    If (code = Projekt.Gruppe.Nachbearbeitung) Then VerrechnungFriendly = "Nachbearbeitung"
  End Function

  ''' <summary>
  ''' Maps a status code to its German label. Any code not defined in Status, including an empty
  ''' one, yields an empty string.
  ''' </summary>
  Public Shared Function StatusName(ByVal codeID As String) As String
    StatusName = ""
    If (codeID = Projekt.Status.Eingeplant) Then StatusName = "Eingeplant"
    If (codeID = Projekt.Status.InBearbeitung) Then StatusName = "In Bearbeitung"
    If (codeID = Projekt.Status.Abgeschlossen) Then StatusName = "Abgeschlossen"
    If (codeID = Projekt.Status.Abgerechnet) Then StatusName = "Abgerechnet"
    If (codeID = Projekt.Status.ImAbschluss) Then StatusName = "Im Abschluss"
    If (codeID = Projekt.Status.Zurückgestellt) Then StatusName = "Zurückgestellt"
  End Function

  ''' <summary>
  ''' Lists the statuses in workflow order rather than by code: 0, 1, 8, 4, 2, 3. Labels come from
  ''' StatusName, so both stay consistent.
  ''' </summary>
  Public Shared Function StatusToList() As List(Of KeyValuePair(Of String, String))
    Dim arr As New List(Of KeyValuePair(Of String, String))

    arr.Add(New KeyValuePair(Of String, String)(Projekt.Status.Eingeplant, Projekt.StatusName(Projekt.Status.Eingeplant)))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Status.InBearbeitung, Projekt.StatusName(Projekt.Status.InBearbeitung)))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Status.Zurückgestellt, Projekt.StatusName(Projekt.Status.Zurückgestellt)))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Status.ImAbschluss, Projekt.StatusName(Projekt.Status.ImAbschluss)))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Status.Abgeschlossen, Projekt.StatusName(Projekt.Status.Abgeschlossen)))
    arr.Add(New KeyValuePair(Of String, String)(Projekt.Status.Abgerechnet, Projekt.StatusName(Projekt.Status.Abgerechnet)))
    StatusToList = arr
  End Function

  ''' <summary>
  ''' Loads one project by ID through Items.Read and returns the first row, or Nothing when none is
  ''' found.
  ''' </summary>
  Public Shared Function GetItem(ByVal pItemID As String, ByVal bOnlyAktive As Boolean, ByVal connectString As String) As Projekt.Item
    GetItem = Nothing
    Dim projects As New Projekt.Items, filter As String
    filter = "Stamm.ID='" & Replace(pItemID, "'", "''") & "'"
    projects.Read(filter, "", connectString)
    If Not projects.List Is Nothing Then
      If (projects.List.Count <> 0) Then
        GetItem = projects.List(0)
        ' With bOnlyAktive, the project is dropped if it starts after today or ended before today.
        ' For example, an Ende of yesterday gives Nothing. A blank or unparsable date never marks
        ' it as outdated.
        If bOnlyAktive Then
          Dim outdated As Boolean = False
          If Validation.IsDate(GetItem.Beginn) Then
            If CDate(GetItem.Beginn) > Today Then
              outdated = True
            End If
          End If
          If Validation.IsDate(GetItem.Ende) Then
            If CDate(GetItem.Ende) < Today Then
              outdated = True
            End If
          End If
          If outdated Then GetItem = Nothing
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' Reports whether a type 'F' project with this ID exists by reading its LC column. An empty
  ''' result counts as absent, so a matching row whose LC value is empty also returns False.
  ''' </summary>
  Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
    Get
      Dim Expression As String, value As String
      Expression = "SELECT LC FROM Stamm"
      Expression &= " WHERE ID='" & Replace(strID, "'", "''") & "'"
      Expression &= " AND TYP='F'"
      value = DataLayer.GetSingleStringValue(Expression, Nothing, connectString, pt, "", Nothing)
      If (value.Length = 0) Then
        Return False
      Else
        Return True
      End If
    End Get
  End Property

  ''' <summary>
  ''' Copies a project under a new ID. The result array holds a message in element 0 and, on a save
  ''' error, the database text in element 1. Both elements empty means success.
  ''' </summary>
  Public Shared Function Copy(ByVal strID_OLD As String, ByVal strID_New As String,
                              ByVal benutzerLogin As String, ByVal connectString As String) As String()

    Dim arr(1) As String, filter As String, projects As Projekt.Items,
    resultText As String, proj As Projekt.Item

    arr(0) = ""
    arr(1) = ""
    ' Arrays are reference types, so the later writes into arr are visible through the return
    ' value assigned here.
    Copy = arr

    If strID_OLD.Length = 0 Then
      arr(0) = "ID Projekt OLD nicht definiert"
    ElseIf strID_New.Length = 0 Then
      arr(0) = "ID Projekt NEW nicht definiert"
    ElseIf Projekt.IsExisting(strID_New, connectString) Then
      arr(0) = "Projekt '" & strID_New & "' bereits vorhanden."
    Else
      projects = New Projekt.Items
      filter = "Stamm.ID='" & Replace(strID_OLD, "'", "''") & "'"
      projects.Read(filter, "", connectString)
      If (projects.List Is Nothing) Then
        arr(0) = "iDataReader konnte nicht erstellt werden. Aktion abgebrochen."
      ElseIf (projects.List.Count <> 1) Then
        arr(0) = "Objekt nicht eindeutig. Aktion abgebrochen."
      Else
        ' The freshly created Item is replaced immediately by the loaded one. Only its ID is
        ' changed, and it is then written through Item.Save, which applies the usual field
        ' normalisation.
        proj = New Projekt.Item
        proj = projects.List(0)
        proj.ID = strID_New
        resultText = proj.Save(benutzerLogin, connectString)
        If resultText.Length <> 0 Then
          arr(0) = "Projekt konnte nicht kopiert werden."
          arr(1) = resultText
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' Deletes a project row from Stamm, but only when no hours, invoices or bookings refer to it.
  ''' Uses the same two-element message convention as Copy.
  ''' </summary>
  Public Shared Function Delete(ByVal projektID As String, ByVal connectString As String) As String()
    Dim sResult() As String
    sResult = New String(1) {"", ""}
    Delete = sResult

    If (projektID.Length = 0) Then
      sResult(0) = "ID Projekt nicht definiert"
      Exit Function
    End If

    If (HasReferenzItems(projektID, connectString)) Then
      sResult(0) = "Auf Projekt " & projektID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
    Else
      Dim dbRes As DataLayer.DbOperationResult, dColumns(1) As String, dValues(1) As String

      dColumns = New String(1) {"ID", "TYP"}
      dValues = New String(1) {projektID, "F"}
      dbRes = DataLayer.DeleteRow("Stamm", dColumns, dValues, connectString, pt)
      If dbRes.ErrorMessage.Length <> 0 Then
        sResult(0) = projektID & " konnte in der Datenbank nicht gelöscht werden."
        sResult(1) = dbRes.ErrorMessage
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns True as soon as any of the tables Stunden, Faktura or Buchung has a row whose PROJEKT
  ''' matches. Tables that DbTableExists does not report are skipped.
  ''' </summary>
  Private Shared Function HasReferenzItems(ByVal strID As String, ByVal connectString As String) As Boolean
    HasReferenzItems = False

    Dim arr(2) As String
    arr(0) = "Stunden"
    arr(1) = "Faktura"
    arr(2) = "Buchung"

    Dim asqlExpression As String, resultText As String
    For i = 0 To arr.Length - 1
      If DataLayer.DbTableExists(arr(i), connectString, pt, "LC") Then
        asqlExpression = "SELECT COUNT(LC) FROM " & arr(i)
        asqlExpression += " WHERE PROJEKT='" & (Replace(strID, "'", "''") & "'")
        resultText = DataLayer.GetSingleStringValue(asqlExpression, Nothing, connectString, pt, "", Nothing)
        ' A count that comes back empty or "0" means no references in this table, and the loop
        ' moves on to the next table.
        If (resultText.Length = 0) Or (resultText = "0") Then
          'ok1
        Else
          Return True
        End If
      End If
    Next
  End Function

  ''' <summary>
  ''' Renames a project ID everywhere it is referenced, after checking both IDs and that the new one
  ''' is not in use. Messages follow the two-element convention.
  ''' </summary>
  Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String,
                                ByVal connectString As String) As String()

    Dim arr(1) As String
    arr(0) = ""
    arr(1) = ""
    Rename = arr
    If (strID_Old.Length = 0) Then
      arr(0) = "ID Projekt ALT nicht definiert."
    ElseIf (strID_New.Length = 0) Then
      arr(0) = "ID Projekt NEU nicht definiert."
    ElseIf IsExisting(strID_New, connectString) Then
      arr(0) = "Projekt " & strID_New & " besteht bereits."
    Else
      Dim sArray(2) As String, s1 As String, i As Integer, res As DataLayer.DbOperationResult
      sArray(0) = "Stunden"
      sArray(1) = "Faktura"
      sArray(2) = "Buchung"
      ' Step 1 redirects references in each existing detail table. The first failure returns
      ' immediately, so Stamm keeps the old ID in that case.
      For i = 0 To sArray.Length - 1
        If DataLayer.DbTableExists(sArray(i), connectString, pt, "LC") Then
          '1) Projekt-Referenzen anpassen
          s1 = "UPDATE " & sArray(i)
          s1 &= " SET PROJEKT='" & Replace(strID_New, "'", "''") & "'"
          s1 &= " WHERE PROJEKT='" & Replace(strID_Old, "'", "''") & "'"
          res = DataLayer.ExecuteSqlCommand(s1, connectString, pt)
          If res.ErrorMessage.Length <> 0 Then
            arr(0) = "Rename: PROJEKT konnte in der Tabelle " & sArray(i) & " nicht aktualisiert werden."
            arr(1) = res.ErrorMessage
            Exit Function
          End If
        End If
      Next
      '2) Stamm anpassen
      s1 = "UPDATE Settings"
      s1 &= " SET WERT='" & Replace(strID_New, "'", "''") & "'"
      s1 &= " WHERE WERT='" & Replace(strID_Old, "'", "''") & "'"
      s1 &= " AND REGISTER='Favoriten'"
      s1 &= " AND EINTRAG='StammF'"
      res = DataLayer.ExecuteSqlCommand(s1, connectString, pt)

      ' The master row is renamed last, after its references already point to the new ID.
      s1 = "UPDATE Stamm"
      s1 &= " SET ID='" & Replace(strID_New, "'", "''") & "'"
      s1 &= " WHERE ID='" & Replace(strID_Old, "'", "''") & "'"
      s1 &= " AND TYP='F'"
      res = DataLayer.ExecuteSqlCommand(s1, connectString, pt)
      If res.ErrorMessage.Length <> 0 Then
        arr(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
        arr(1) = res.ErrorMessage
      End If

    End If
  End Function

  ''' <summary>
  ''' Single-character group codes stored in Stamm.VCODE. The private Dummy member satisfies VB's
  ''' requirement that a Structure has an instance member.
  ''' </summary>
  Public Structure Gruppe
    Private Dummy As String
    Const Verrechenbar As String = "V"
    Const Intern As String = "I"
    Const Strategisch As String = "S"
    Const Investition As String = "R"
    Const Nachbearbeitung As String = "X"
  End Structure

  ''' <summary>
  ''' Status codes stored in Stamm.STATUS. Item.Save defaults an empty status to "1" or "2" from
  ''' this set.
  ''' </summary>
  Public Structure Status
    Private Dummy As String
    Const Eingeplant As String = "0"
    Const InBearbeitung As String = "1"
    Const Abgeschlossen As String = "2"
    Const Abgerechnet As String = "3"
    Const ImAbschluss As String = "4"
    Const Zurückgestellt As String = "8"
  End Structure

  ''' <summary>
  ''' Returns ID, BEZ, GULTIGVON, GULTIGBIS and GRUPPE2 of projects, sorted by ID. An explicit
  ''' projStatus takes precedence over onlyAktiveProjekte.
  ''' </summary>
  Public Shared Function GetProjekte_TOCHECK(ByVal projStatus As String, ByVal projLeiter As String,
                                             ByVal onlyAktiveProjekte As Boolean, ByVal connectString As String) As DataTable
    Dim where As String, strStatus As String, tbl As DataTable

    ' The "active" set is Eingeplant, InBearbeitung and ImAbschluss (0, 1, 4). It applies only
    ' when no status is given and onlyAktiveProjekte is True.
    strStatus = "'0'"
    strStatus &= ",'1'"
    strStatus &= ",'4'"

    where = "SELECT ID"
    where &= ", BEZ"
    where &= ", GULTIGVON"
    where &= ", GULTIGBIS"
    where &= ", GRUPPE2"
    where &= " FROM Stamm"
    where &= " WHERE TYP='F'"
    If (projStatus.Length = 0) Then
      If onlyAktiveProjekte Then where &= " AND STATUS IN (" & strStatus & " )"
    Else
      where &= " AND STATUS='" & Replace(projStatus, "'", "''") & "'"
    End If
    ' projLeiter filters on GRUPPE2, the column that Item maps to Projektleiter.
    If projLeiter.Length <> 0 Then where &= " AND GRUPPE2='" & Replace(projLeiter, "'", "''") & "'"
    where &= " ORDER BY ID"

    tbl = DataLayer.GetData(where, Nothing, connectString, pt, "", Nothing)
    GetProjekte_TOCHECK = tbl
  End Function

  ''' <summary>
  ''' StatusAktuell, KoreKontierung, KoreKonto and Bezeichnung each read a single Stamm column for
  ''' one project through GetValue.
  ''' </summary>
  Public Shared ReadOnly Property StatusAktuell(ByVal strID As String, ByVal connectString As String) As String
    Get
      StatusAktuell = GetValue("STATUS", strID, connectString)
    End Get
  End Property

  Public Shared ReadOnly Property KoreKontierung(ByVal strID As String, ByVal connectString As String) As String
    Get
      KoreKontierung = GetValue("KORE", strID, connectString)
    End Get
  End Property

  Public Shared ReadOnly Property KoreKonto(ByVal strID As String, ByVal connectString As String) As String
    Get
      KoreKonto = GetValue("KONTO", strID, connectString)
    End Get
  End Property

  Public Shared ReadOnly Property Bezeichnung(ByVal strID As String, ByVal connectString As String) As String
    Get
      Bezeichnung = GetValue("BEZ", strID, connectString)
    End Get
  End Property

  ''' <summary>
  ''' Reads one column of a type 'F' Stamm row. The column name is inserted unquoted, so callers
  ''' pass only the fixed names used by the properties above.
  ''' </summary>
  Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String,
                                         ByVal connectString As String) As String
    Dim Expression As String, value As String
    Expression = "SELECT " & strColumnBEZ & " FROM Stamm"
    Expression &= " WHERE ID='" & Replace(strID, "'", "''") & "'"
    Expression &= " AND TYP='F'"

    value = DataLayer.GetSingleStringValue(Expression, Nothing, connectString, pt, "", Nothing)
    GetValue = value
  End Function

  ''' <summary>
  ''' Returns actual costs per project. Hours are valued at MENGE times ANSATZ and invoice amounts
  ''' at BETRAG, with rows where LC = 'J' excluded from both.
  ''' </summary>
  Public Shared Function GetKostenIST(ByVal connectString As String) As DataTable
    Dim tbl1 As DataTable, tbl2 As DataTable
    Dim where As String
    GetKostenIST = Nothing

    where = "SELECT PROJEKT"
    where &= ", SUM(MENGE * ANSATZ) AS KOSTEN"
    where &= " FROM Stunden"
    where &= " WHERE LC<>'J'"
    where &= " GROUP BY PROJEKT"
    where &= " ORDER BY PROJEKT"

    tbl1 = DataLayer.GetData(where, Nothing, connectString, pt, "", Nothing)
    ' If the hours query yields no table, the result is Nothing even when invoices exist.
    If (tbl1 Is Nothing) Then Exit Function
    GetKostenIST = tbl1

    where = "SELECT PROJEKT"
    where &= ", SUM(BETRAG) AS KOSTEN"
    where &= " FROM Faktura"
    where &= " WHERE LC<>'J'"
    where &= " GROUP BY PROJEKT"
    where &= " ORDER BY PROJEKT"

    tbl2 = DataLayer.GetData(where, Nothing, connectString, pt, "", Nothing)

    ' DataTable.Merge appends the invoice rows when no primary key is defined, so a project can
    ' then appear once per source table.
    If Not (tbl2 Is Nothing) Then
      GetKostenIST.Merge(tbl2)
    End If
  End Function

  ''' <summary>
  ''' Sums costs not yet booked for a project: hours priced at MENGE times ANSATZ, plus invoices
  ''' with VCODE 'V'. For example, 10 hours at 120 plus an invoice of 300 gives 1500.
  ''' </summary>
  Public Shared Function OffeneArbeiten(ByVal projektID As String,
                                        ByVal connectString As String) As Double
    Dim kosten As Double, asqlExpression As String, strResult As String

    kosten = 0

    'ausstehende Stunden
    asqlExpression = "SELECT "
    asqlExpression &= " SUM(Stunden.MENGE * Stunden.ANSATZ) AS KOSTEN"
    asqlExpression &= " FROM Stunden"
    ' An hour line counts only if its KONTO and BEREICH match a type 'K' Stamm row whose VCODE is
    ' 'V' or 'Y'.
    asqlExpression &= " INNER JOIN Stamm ON (Stunden.BEREICH=Stamm.BEREICH"
    asqlExpression &= " AND Stunden.KONTO=Stamm.ID"
    asqlExpression &= " AND Stamm.TYP='K')"
    asqlExpression &= " WHERE Stamm.VCODE IN ('V', 'Y')"
    asqlExpression &= " AND Stunden.VERBUCHT<>'J'"
    asqlExpression &= " AND Stunden.LC<>'J'"
    asqlExpression &= " AND Stunden.PROJEKT='" & Replace(projektID, "'", "''") & "'"
    strResult = DataLayer.GetSingleStringValue(asqlExpression, Nothing, connectString, pt, "", Nothing)
    kosten = Validation.ToDouble(strResult)

    'ausstehende Eingangrechnungen o.ä.
    asqlExpression = "SELECT "
    asqlExpression &= " SUM(BETRAG) AS KOSTEN"
    asqlExpression &= " FROM Faktura"
    asqlExpression &= " WHERE VCODE='V'"
    asqlExpression &= " AND VERBUCHT<>'J'"
    asqlExpression &= " AND LC<>'J'"
    asqlExpression &= " AND PROJEKT='" & Replace(projektID, "'", "''") & "'"
    strResult = DataLayer.GetSingleStringValue(asqlExpression, Nothing, connectString, pt, "", Nothing)
    kosten += Validation.ToDouble(strResult)

    OffeneArbeiten = kosten
  End Function

  ''' <summary>
  ''' In-memory form of one project row of Stamm with type 'F'. It is filled from a DataRow by
  ''' Items.Read or built by callers, and written back through Save.
  ''' </summary>
  Public Class Item

    Const _typ As String = "F"
    Private _id As String = String.Empty
    Private _bez As String = ""
    Private _beschrieb As String = ""
    Private _beginn As String = ""
    Private _ende As String = ""
    Private _gruppe As String = ""
    Private _status As String = ""
    Private _budget As Double = 0
    Private _fibukonto As String = ""
    Private _projektleiter As String = ""
    Private _koreTyp As String = ""
    Private _koreKonto As String = ""
    Private _mutiertAm As String = ""
    Private _mutiertDurch As String = ""
    Public Property ID() As String
      Get
        Return _id
      End Get
      Set(ByVal Value As String)
        _id = Value
      End Set
    End Property

    Public Property Bezeichnung() As String
      Get
        Return _bez
      End Get
      Set(ByVal Value As String)
        _bez = Value
      End Set
    End Property

    Public Property Beschrieb() As String
      Get
        Return _beschrieb
      End Get
      Set(ByVal Value As String)
        _beschrieb = Value
      End Set
    End Property

    Public Property Budget() As Double
      Get
        Return _budget
      End Get
      Set(ByVal Value As Double)
        _budget = Value
      End Set
    End Property

    ''' <summary>
    ''' The setter stores dates as dd.MM.yyyy and turns anything unparsable into an empty string.
    ''' Values loaded by CollectData bypass this setter and keep the database formatting.
    ''' </summary>
    Public Property Beginn() As String
      Get
        Return _beginn
      End Get
      Set(ByVal Value As String)
        If Validation.IsDate(Value) Then
          _beginn = CDate(Value).ToString("dd.MM.yyyy")
        Else
          _beginn = ""
        End If
      End Set
    End Property

    Public Property Ende() As String
      Get
        Return _ende
      End Get
      Set(ByVal Value As String)
        If Validation.IsDate(Value) Then
          _ende = CDate(Value).ToString("dd.MM.yyyy")
        Else
          _ende = ""
        End If
      End Set
    End Property

    Public Property Gruppe() As String
      Get
        Return _gruppe
      End Get
      Set(ByVal Value As String)
        _gruppe = Value
      End Set
    End Property

    Public Property FibuKonto() As String
      Get
        Return _fibukonto
      End Get
      Set(ByVal Value As String)
        _fibukonto = Value
      End Set
    End Property

    Public Property Projektleiter() As String
      Get
        Return _projektleiter
      End Get
      Set(ByVal Value As String)
        _projektleiter = Value
      End Set
    End Property

    Public Property Status() As String
      Get
        Return _status
      End Get
      Set(ByVal Value As String)
        _status = Value
      End Set
    End Property

    Public Property KoreTyp() As String
      Get
        Return _koreTyp
      End Get
      Set(ByVal Value As String)
        _koreTyp = Value
      End Set
    End Property

    Public Property KoreKonto() As String
      Get
        Return _koreKonto
      End Get
      Set(ByVal Value As String)
        _koreKonto = Value
      End Set
    End Property

    ''' <summary>
    ''' MutiertAm and MutiertDurch are read only from the database. Save does not write them; it
    ''' passes benutzerID to UpdateRow instead.
    ''' </summary>
    Public ReadOnly Property MutiertAm() As String
      Get
        Return _mutiertAm
      End Get
    End Property

    Public ReadOnly Property MutiertDurch() As String
      Get
        Return _mutiertDurch
      End Get
    End Property

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Friend constructor used by Items.Read to build an item from a Stamm row.
    ''' </summary>
    Friend Sub New(ByVal dr As DataRow)
      MyBase.New()
      CollectData(dr)
    End Sub

    ''' <summary>
    ''' Maps columns to fields. Note the crossings: VCODE feeds Gruppe and GRUPPE2 feeds
    ''' Projektleiter, and Save writes them back the same way.
    ''' </summary>
    Private Sub CollectData(ByVal dr As DataRow)
      _id = Format.ToString(dr(DefTbl.ID))
      _bez = Format.ToString(dr(DefTbl.BEZ))
      _beginn = Format.ToString(dr(DefTbl.GULTIGVON))
      _ende = Format.ToString(dr(DefTbl.GULTIGBIS))
      _status = Format.ToString(dr(DefTbl.STATUS))
      _beschrieb = Format.ToString(dr(DefTbl.NOTIZ))
      _fibukonto = Format.ToString(dr(DefTbl.FIBUKTO))
      _gruppe = Format.ToString(dr(DefTbl.VCODE))
      _projektleiter = Format.ToString(dr(DefTbl.GRUPPE2))
      _koreTyp = Format.ToString(dr(DefTbl.KORE))
      _koreKonto = Format.ToString(dr(DefTbl.KONTO))
      _budget = Validation.ToDouble(dr(DefTbl.BUDGET))
      _mutiertAm = Format.ToString(dr(DefTbl.MDATUM))
      _mutiertDurch = Format.ToString(dr(DefTbl.BENUTZER))
    End Sub

    ''' <summary>
    ''' Returns a message if a Stamm row with this ID and type 'F' already exists, and an empty
    ''' string otherwise.
    ''' </summary>
    Public Function IsAdded(ByVal connectString As String) As String
      If (_id.Length = 0) Then Return "ID nicht definiert"
      Dim columnName() As String = New String(1) {}, columnValue() As String = New String(1) {}
      columnName(0) = DefTbl.ID
      columnName(1) = DefTbl.TYP
      columnValue(0) = _id
      columnValue(1) = "F"

      If DataLayer.RowIsAdded("Stamm", columnName, columnValue, connectString, Projekt.pt, False) Then
        Return "Datensatz " & _id & " besteht bereits."
      Else
        Return ""
      End If
    End Function

    ''' <summary>
    ''' Normalises the fields, then writes them to the Stamm row keyed by ID and TYP 'F'. Returns
    ''' the DataLayer error text, which is empty on success.
    ''' </summary>
    Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
      If _id.Length = 0 Then
        Return "ID Projekt nicht definiert."
      End If
      If (_bez.Length = 0) Then
        _bez = _id
      End If
      ' KORE type and account must both be set or both be empty. A missing account clears the
      ' type, and a missing type clears the account.
      If (_koreKonto.Length = 0) Then
        _koreTyp = ""
      Else
        If _koreTyp.Length = 0 Then
          _koreKonto = ""
        ElseIf (_koreTyp.ToUpper <> "S") Then
          _koreTyp = "T"
        End If
      End If
      ' Only the first character of the group is kept, matching the one-character Gruppe codes;
      ' for example, "VX" becomes "V".
      If _gruppe.Length > 1 Then
        _gruppe = _gruppe.Substring(0, 1)
      End If
      ' Derives a missing status from the end date: no end gives InBearbeitung ("1"), and an end
      ' date gives Abgeschlossen ("2").
      If _status.Length = 0 Then
        If _ende.Length = 0 Then
          _status = "1"
        Else
          _status = "2"
        End If
      End If

      Dim dbRes As DataLayer.DbOperationResult, whereColumn() As String, whereValue() As String
      whereColumn = New String(1) {DefTbl.ID, DefTbl.TYP}
      whereValue = New String(1) {_id, "F"}

      Dim sColumn() As String, sValue() As String
      ' sColumn and sValue are parallel arrays of 11 entries (indices 0 to 10). Each value must
      ' sit at the same index as its column.
      sColumn = New String(10) {}
      sValue = New String(10) {}
      sColumn(0) = DefTbl.BEZ
      sColumn(1) = DefTbl.GULTIGVON
      sColumn(2) = DefTbl.GULTIGBIS
      sColumn(3) = DefTbl.BUDGET
      sColumn(4) = DefTbl.FIBUKTO
      sColumn(5) = DefTbl.GRUPPE2
      sColumn(6) = DefTbl.STATUS
      sColumn(7) = DefTbl.KORE
      sColumn(8) = DefTbl.KONTO
      sColumn(9) = DefTbl.VCODE
      sColumn(10) = DefTbl.NOTIZ

      sValue(0) = _bez
      sValue(1) = _beginn
      sValue(2) = _ende
      sValue(3) = _budget.ToString
      sValue(4) = _fibukonto
      sValue(5) = _projektleiter
      sValue(6) = _status
      sValue(7) = _koreTyp.ToUpper
      sValue(8) = _koreKonto
      sValue(9) = _gruppe
      sValue(10) = _beschrieb

      dbRes = DataLayer.UpdateRow("Stamm", whereColumn, whereValue, sColumn, sValue,
      benutzerID, connectString, Projekt.pt, False, False)

      Save = dbRes.ErrorMessage
    End Function

  End Class

  ''' <summary>
  ''' Loads project rows from Stamm into List. The filter text is joined unchanged, and the TYP 'F'
  ''' condition is always added.
  ''' </summary>
  Public Class Items
    Sub New()
      MyBase.New()
    End Sub
    Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String,
                    ByVal connectString As String)

      Dim sort As String = sortExpression
      ' Without an explicit sort, rows come back ordered by Stamm.ID.
      If sort.Length = 0 Then
        sort = "Stamm.ID"
      End If

      Dim sqlSelect As String = "SELECT * FROM Stamm"
      If (filterExpression.Length <> 0) Then
        sqlSelect &= " WHERE " & filterExpression
        sqlSelect &= " AND Stamm.TYP='F'"
      Else
        sqlSelect &= " WHERE Stamm.TYP='F'"
      End If
      sqlSelect &= " ORDER BY " & sort

      Dim tbl As DataTable
      tbl = DataLayer.GetData(sqlSelect, Nothing, connectString, Projekt.pt, "", Nothing)
      ' Rows are appended to List without clearing it first, so calling Read twice on one instance
      ' accumulates both results.
      If Not tbl Is Nothing Then
        Dim bo As Item, rows As DataRow
        For Each rows In tbl.Rows
          bo = New Item(rows)
          List.Add(bo)
        Next
      End If
    End Sub

    Private _items As ItemsCollection = New ItemsCollection
    Public Property List() As ItemsCollection
      Get
        Return _items
      End Get
      Set(ByVal Value As ItemsCollection)
        _items = Value
      End Set
    End Property

  End Class

  ''' <summary>
  ''' Typed wrapper over CollectionBase. Add is Friend, so only code in this assembly can append
  ''' items, while the indexer casts the stored objects back to Projekt.Item.
  ''' </summary>
  Public Class ItemsCollection
    Inherits CollectionBase
    Default Public Property Item(ByVal index As Integer) As Projekt.Item
      Get
        Return CType(List.Item(index), Projekt.Item)
      End Get
      Set(ByVal Value As Projekt.Item)
        List.Item(index) = Value
      End Set
    End Property

    Friend Function Add(ByVal value As Projekt.Item) As Integer
      Return (List.Add(value))
    End Function
  End Class

  ''' <summary>
  ''' Per-project hourly rates for resources, stored in ProjSatz with one row per PROJEKT and
  ''' RESSOURCE pair and the rate in VSATZ.
  ''' </summary>
  Public Class Ressourcen

    Private Const cTableName As String = "ProjSatz"

    ''' <summary>
    ''' Looks up VSATZ for the project and resource and converts it to Single with
    ''' Validation.ToSingle.
    ''' </summary>
    Public Shared Function Stundenansatz(ByVal pProjektID As String, ByVal pMitarbeiterID As String,
                                         ByVal connectString As String) As Single
      Dim s As String, strResult As String

      s = "SELECT VSATZ From ProjSatz"
      s &= " Where RESSOURCE='" & Replace(pMitarbeiterID, "'", "''") & "'"
      s &= " And PROJEKT='" & Replace(pProjektID, "'", "''") & "'"

      strResult = DataLayer.GetSingleStringValue(s, Nothing, connectString, Projekt.pt, "", Nothing)
      Stundenansatz = Validation.ToSingle(strResult)
    End Function

    ''' <summary>
    ''' Deletes the rate row keyed by project and resource after checking that both IDs are given.
    ''' Returns the DataLayer error text, which is empty on success.
    ''' </summary>
    Public Shared Function Delete(ByVal projektID As String, ByVal ressourceID As String,
                                  ByVal connectString As String) As String
      If projektID.Length = 0 Then
        Return "ID Projekt nicht definiert"
      End If
      If ressourceID.Length = 0 Then
        Return "ID Ressource nicht definiert"
      End If

      Dim dbRes As DataLayer.DbOperationResult, sColumn() As String, sValue() As String

      sColumn = New String(1) {"PROJEKT", "RESSOURCE"}
      sValue = New String(1) {projektID, ressourceID}

      dbRes = DataLayer.DeleteRow(cTableName, sColumn, sValue, connectString, Projekt.pt)
      Delete = dbRes.ErrorMessage
    End Function

    ''' <summary>
    ''' One rate row of ProjSatz. The rate is held as Double but exposed as a formatted string.
    ''' </summary>
    Public Class Item

      Private _projektID As String = ""
      Private _ressourceID As String = ""
      Private _stundensatz As Double = 0

      Public Property ProjektID() As String
        Get
          Return _projektID
        End Get
        Set(ByVal Value As String)
          _projektID = Value
        End Set
      End Property

      Public Property RessourceID() As String
        Get
          Return _ressourceID
        End Get
        Set(ByVal Value As String)
          _ressourceID = Value
        End Set
      End Property

      Public Property StdSatz() As String
        Get
          Return _stundensatz.ToString("#,##0.00")
        End Get
        Set(ByVal Value As String)
          _stundensatz = Validation.ToDouble(Value)
        End Set
      End Property

      Public Sub New()
        MyBase.New()
      End Sub

      Friend Sub New(ByVal dr As DataRow)
        MyBase.New()
        CollectData(dr)
      End Sub

      Private Sub CollectData(ByVal dr As DataRow)
        _projektID = Format.ToString(dr("PROJEKT"))
        _ressourceID = Format.ToString(dr("RESSOURCE"))
        _stundensatz = Validation.ToDouble(dr("VSATZ"))
      End Sub

      ''' <summary>
      ''' Writes only VSATZ to the row keyed by PROJEKT and RESSOURCE. Both keys must be set first.
      ''' </summary>
      Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
        If _projektID.Length = 0 Then
          Return "PROJEKT ID nicht definiert."
        End If
        If _ressourceID.Length = 0 Then
          Return "RESSOURCE nicht definiert."
        End If

        Dim dbRes As DataLayer.DbOperationResult, whereColumn() As String, whereValue() As String
        whereColumn = New String(1) {"PROJEKT", "RESSOURCE"}
        whereValue = New String(1) {_projektID, _ressourceID}

        Dim sColumn() As String, sValue() As String
        sColumn = New String(0) {"VSATZ"}
        sValue = New String(0) {_stundensatz.ToString}

        dbRes = DataLayer.UpdateRow(cTableName, whereColumn, whereValue, sColumn, sValue,
        benutzerID, connectString, Projekt.pt, False, False)

        Save = dbRes.ErrorMessage
      End Function

    End Class

    ''' <summary>
    ''' Loads ProjSatz rows into List. Unlike Projekt.Items, no type filter is added, and the
    ''' default order is by PROJEKT, then RESSOURCE.
    ''' </summary>
    Public Class Items
      Sub New()
        MyBase.New()
      End Sub
      Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String,
                      ByVal connectString As String)
        Dim sort As String = sortExpression
        If sort.Length = 0 Then
          sort = "PROJEKT, RESSOURCE"
        End If

        Dim sqlSelect As String = "Select * From ProjSatz"
        If (filterExpression.Length <> 0) Then
          sqlSelect &= " Where " & filterExpression
        End If
        sqlSelect &= " Order By " & sort

        Dim tbl As DataTable
        tbl = DataLayer.GetData(sqlSelect, Nothing, connectString, Projekt.pt, "", Nothing)
        ' Rows are appended to List without clearing it, so repeated reads accumulate.
        If Not tbl Is Nothing Then
          Dim bo As Item, rows As DataRow
          For Each rows In tbl.Rows
            bo = New Item(rows)
            List.Add(bo)
          Next
        End If
      End Sub

      Private _items As ItemsCollection = New ItemsCollection
      Public Property List() As ItemsCollection
        Get
          Return _items
        End Get
        Set(ByVal Value As ItemsCollection)
          _items = Value
        End Set
      End Property

      ''' <summary>
      ''' Typed collection of rate items. Add is Friend, so only code in this assembly can append.
      ''' </summary>
      Public Class ItemsCollection
        Inherits CollectionBase
        Default Public Property Item(ByVal index As Integer) As Projekt.Ressourcen.Item
          Get
            Return CType(List.Item(index), Projekt.Ressourcen.Item)
          End Get
          Set(ByVal Value As Projekt.Ressourcen.Item)
            List.Item(index) = Value
          End Set
        End Property

        Friend Function Add(ByVal value As Projekt.Ressourcen.Item) As Integer
          Return (List.Add(value))
        End Function
      End Class

    End Class

  End Class

End Class
End Namespace
