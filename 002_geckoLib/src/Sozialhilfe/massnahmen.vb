Namespace Sozialhilfe
Public Class Massnahmen
  Const cTableName As String = "sh_Massnahme"

  Public Enum Fachgruppe
    Finanzen
    Gesundheit
    Soziales
  End Enum

  ''' <summary>
  ''' The member names of Fachstellen, as given by ToString, are the group keys: GetFachstellen
  ''' compares its argument against them and GetFachstelleGroup returns one of them.
  ''' </summary>
  Public Enum Fachstellen
    Finanzen
    Arbeit
    Familie
    Gesundheit
    Unterkunft
    Soziales
    Unterbringung
  End Enum

  ''' <summary>
  ''' Members are listed in the same group order as GetFachstellen, but their explicit values run
  ''' from 1 to 29 with no gaps or repeats. The declaration order therefore says nothing about a
  ''' member's number; Kinderbetreuung, for example, is 17 although it sits among the Familie
  ''' entries.
  ''' </summary>
  Public Enum Fachstelle
    Budgetberatung = 16
    Schuldenberatung = 15
    MaterielleLeistung = 14
    Berufsberatung = 19
    Weiterbildung = 20
    BeschäftigungRAV = 25
    BeschäftigungDIV = 26
    Eheberatung = 10
    Familienberatung = 11
    Kinderbetreuung = 17
    Jugendanwaltschaft = 2
    Jugendamt = 3
    Jugenderziehung = 9
    Gesundheitsberatung = 21
    Spitex = 5
    PsychoDienste = 24
    Alkoholberatung = 22
    Drogenberatung = 23
    Wohnungsvermittlung = 6
    Wohngruppe = 7
    Sozialberatung = 8
    Bewährungshilfe = 4
    Amtsvormundschaft = 1
    Opferhilfeberatung = 18
    Rechtsberatung = 13
    Ausländerberatung = 12
    UnterbringungAP = 27
    UnterbringungMitgliedUE = 28
    UnterbringungMitgliedHH = 29
  End Enum

  ''' <summary>
  ''' Reverse lookup from a measure ID to its group name. It rebuilds each group's list through
  ''' GetFachstellen and compares every item's strID with pMassnahmeID as text. It returns the first
  ''' group that contains a match, or "" when no group does. An ID taken from the Familie list
  ''' returns "Familie".
  ''' </summary>
  Public Shared Function GetFachstelleGroup(ByVal pMassnahmeID As String) As String
    Dim F As New ArrayList
    Dim A As ArrayList
    Dim I As Integer
    Dim iMassnahme As Integer
    ' Holds all seven Fachstellen names in the same order as the ElseIf chain in GetFachstellen.
    ' Each Fachstelle is added in only one branch, so the order changes only how soon a match is
    ' found.
    Dim vMassnahme As String() = New String() {Fachstellen.Finanzen.ToString, Fachstellen.Arbeit.ToString, Fachstellen.Familie.ToString, Fachstellen.Gesundheit.ToString, Fachstellen.Unterkunft.ToString, Fachstellen.Soziales.ToString, Fachstellen.Unterbringung.ToString}
    For iMassnahme = 0 To vMassnahme.Length - 1
      ' A new list is built on every pass, so one lookup creates seven lists and checks up to 29
      ' items.
      A = GetFachstellen(vMassnahme(iMassnahme))
      For I = 0 To A.Count - 1
        ' The cast holds because GetFachstellen only ever adds Runtime.myItems objects.
        If CType(A(I), Runtime.myItems).strID = pMassnahmeID Then
          Return vMassnahme(iMassnahme)
        End If
      Next
    Next
    Return ""
  End Function

  ''' <summary>
  ''' Builds a new list of Runtime.myItems, each holding a Fachstelle value, its display label and
  ''' an empty third argument. pGruppe must equal a Fachstellen member name exactly as ToString
  ''' gives it. Any other value, including "", falls through every branch and yields an empty list
  ''' rather than Nothing.
  ''' </summary>
  Public Shared Function GetFachstellen(ByVal pGruppe As String) As ArrayList
    Dim F As New ArrayList

    If pGruppe = Fachstellen.Finanzen.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.Budgetberatung, "Budgetberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Schuldenberatung, "Schuldenberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.MaterielleLeistung, "Materielle Leistungen (Fonds, etc.)", ""))
    ElseIf pGruppe = Fachstellen.Arbeit.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.Berufsberatung, "Berufsberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Weiterbildung, "Weiterbildungsmassnahme", ""))
      F.Add(New Runtime.myItems(Fachstelle.BeschäftigungRAV, "Beschäftigungsmassnahme RAV", ""))
      F.Add(New Runtime.myItems(Fachstelle.BeschäftigungDIV, "Beschäftigungsmassnahme Gemeinde/Kanton", ""))
    ElseIf pGruppe = Fachstellen.Familie.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.Eheberatung, "Eheberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Familienberatung, "Familienberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Kinderbetreuung, "Kinderbetreuung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Jugendanwaltschaft, "Jugendanwaltschaft", ""))
      F.Add(New Runtime.myItems(Fachstelle.Jugendamt, "Jugendamt/Jugendsekretariat", ""))
      F.Add(New Runtime.myItems(Fachstelle.Jugenderziehung, "Jugend-/Erziehungsberatung", ""))
    ElseIf pGruppe = Fachstellen.Gesundheit.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.Gesundheitsberatung, "Gesundheitsberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Spitex, "Spitex", ""))
      F.Add(New Runtime.myItems(Fachstelle.PsychoDienste, "Psychiatrische/psychologische Dienste", ""))
      F.Add(New Runtime.myItems(Fachstelle.Alkoholberatung, "Alkoholberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Drogenberatung, "Drogenberatung", ""))
    ElseIf pGruppe = Fachstellen.Unterkunft.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.Wohnungsvermittlung, "Wohnungsvermittlung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Wohngruppe, "Vermittlung in Wohngruppe", ""))
    ElseIf pGruppe = Fachstellen.Soziales.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.Sozialberatung, "Sozialberatung von externer Stelle", ""))
      F.Add(New Runtime.myItems(Fachstelle.Bewährungshilfe, "Bewährungshilfe, Strafentlassenenhilfe", ""))
      F.Add(New Runtime.myItems(Fachstelle.Amtsvormundschaft, "Amtsvormundschaft", ""))
      F.Add(New Runtime.myItems(Fachstelle.Opferhilfeberatung, "Opferhilfeberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Rechtsberatung, "Rechtsberatung", ""))
      F.Add(New Runtime.myItems(Fachstelle.Ausländerberatung, "Ausländerberatung", ""))
    ElseIf pGruppe = Fachstellen.Unterbringung.ToString Then
      F.Add(New Runtime.myItems(Fachstelle.UnterbringungAP, "Unterbringung der Antrag stellenden Person", ""))
      F.Add(New Runtime.myItems(Fachstelle.UnterbringungMitgliedUE, "Unterbringung eines Mitglieds der UE", ""))
      F.Add(New Runtime.myItems(Fachstelle.UnterbringungMitgliedHH, "Unterbringung eines Hauhaltsmitglieds", ""))
    End If
    Return F
  End Function

  ''' <summary>
  ''' Returns the MASSNAHME_ID rows stored for one dossier. An empty pGruppeID drops the group
  ''' condition, so every measure of the dossier is returned. The result is whatever
  ''' Data.Db.GetDataTable produces.
  ''' </summary>
  Public Shared Function GetItems(ByVal pDossierID As String, ByVal pGruppeID As String, ByVal connectString As String) As DataTable
    Dim dt As DataTable
    Dim sql As String

    sql = "SELECT MASSNAHME_ID FROM sh_Massnahme"
    ' Doubling single quotes keeps the value inside the SQL string literal, so O'Neil is written
    ' as 'O''Neil'.
    sql &= " WHERE ID='" & Replace(pDossierID, "'", "''") & "'"
    If pGruppeID.Length <> 0 Then
      sql &= " AND GRUPPE='" & Replace(pGruppeID, "'", "''") & "'"
    End If

    dt = Data.Db.GetDataTable(sql, connectString)
    Return dt
  End Function

  ''' <summary>
  ''' Returns a two-element array: index 0 holds a user-facing message and index 1 the database
  ''' message. Both stay "" on success. Unlike GetItems, both keys are required here, so one call
  ''' never removes all of a dossier's groups at once.
  ''' </summary>
  Public Shared Function Delete(ByVal pDossierID As String, ByVal pGruppeID As String, ByVal connectString As String) As String()
    Dim msg As String
    Dim ret As String() = New String() {"", ""}

    ' The function result is set to ret before any check. Because an array is a reference, the
    ' later writes to ret(0) and ret(1) are still seen by the caller after Exit Function.
    Delete = ret
    If pDossierID.Length = 0 Or pGruppeID.Length = 0 Then
      ret(0) = "Schlüsselwerte nicht bekannt."
      Exit Function
    End If

    Dim sql As String = "DELETE FROM sh_Massnahme"
    sql &= " WHERE ID='" & Replace(pDossierID, "'", "''") & "'"
    sql &= " AND GRUPPE='" & Replace(pGruppeID, "'", "''") & "'"

    ' The code treats an empty return text as success and any other text as the error to report.
    msg = Data.Db.DbsExecuteNoneQuery(sql, connectString)
    If msg.Length <> 0 Then
      ret(0) = "Massnahmen konnte nicht gelöscht werden."
      ret(1) = msg
      Exit Function
    End If
  End Function

  ''' <summary>
  ''' Column names of sh_Massnahme used by Item when reading and saving. Dummy is there because a VB
  ''' structure must declare at least one instance member, and Const members do not count.
  ''' </summary>
  Public Structure DefTbl
    Private Dummy As String
    Public Const ID As String = "ID"
    Public Const DOSSIERNR As String = "DOSSIERNR"
    Public Const VERSION As String = "VERSION"
    Public Const MASSNAHME_ID As String = "MASSNAHME_ID"
    Public Const BETRAG As String = "BETRAG"
    Public Const GRUPPE As String = "GRUPPE"
    Public Const KOMMENTAR As String = "KOMMENTAR"
  End Structure

  ''' <summary>
  ''' One measure row. Only the DataRow constructor fills MutiertAm and MutiertDurch, and the class
  ''' never writes them back.
  ''' </summary>
  Public Class Item
    Dim _dossierID As String = ""
    Dim _dossierNr As String = ""
    Dim _versionNr As String = ""
    Dim _gruppe As String = ""
    Dim _massnahmeID As String = ""
    Dim _kommentar As String = ""
    ''' <summary>
    ''' These two fields have no initial value, so on an empty instance they are Nothing while every
    ''' other field is "".
    ''' </summary>
    Dim _mutiertAm As String
    Dim _mutiertDurch As String

    Property DossierID() As String
      Get
        Return _dossierID
      End Get

      Set(ByVal Value As String)
        _dossierID = Value
      End Set
    End Property

    Property VersionNr() As String
      Get
        Return _versionNr
      End Get

      Set(ByVal Value As String)
        _versionNr = Value
      End Set
    End Property

    Property DossierNr() As String
      Get
        Return _dossierNr
      End Get

      Set(ByVal Value As String)
        _dossierNr = Value
      End Set
    End Property

    ReadOnly Property MutiertAm() As String
      Get
        Return _mutiertAm
      End Get
    End Property

    ReadOnly Property MutiertDurch() As String
      Get
        Return _mutiertDurch
      End Get
    End Property

    Property Gruppe() As String
      Get
        Return _gruppe
      End Get

      Set(ByVal Value As String)
        _gruppe = Value
      End Set
    End Property

    Property MassnahmeID() As String
      Get
        Return _massnahmeID
      End Get

      Set(ByVal Value As String)
        _massnahmeID = Value
      End Set
    End Property

    Property Kommentar() As String
      Get
        Return _kommentar
      End Get

      Set(ByVal Value As String)
        _kommentar = Value
      End Set
    End Property

    Sub New()
      ' Leere Instanz
    End Sub

    Sub New(ByVal dr As DataRow)
      CollectData(dr)
    End Sub

    ''' <summary>
    ''' Every column goes through Runtime.Check.IsVar. The row must also contain MDATUM and
    ''' BENUTZER; without them the DataRow indexer throws before the item is complete.
    ''' </summary>
    Private Sub CollectData(ByVal dr As DataRow)
      _dossierID = Runtime.Check.IsVar(dr(DefTbl.ID))
      _dossierNr = Runtime.Check.IsVar(dr(DefTbl.DOSSIERNR))
      _versionNr = Runtime.Check.IsVar(dr(DefTbl.VERSION))
      _gruppe = Runtime.Check.IsVar(dr(DefTbl.GRUPPE))
      _massnahmeID = Runtime.Check.IsVar(dr(DefTbl.MASSNAHME_ID))
      _kommentar = Runtime.Check.IsVar(dr(DefTbl.KOMMENTAR))
      _mutiertAm = Runtime.Check.IsVar(dr("MDATUM"))
      _mutiertDurch = Runtime.Check.IsVar(dr("BENUTZER"))
    End Sub

    ''' <summary>
    ''' Checks the required keys in a fixed order and returns the message for the first one that is
    ''' empty. GRUPPE and KOMMENTAR may stay empty. When the checks pass, it writes the six fields
    ''' through Data.Db.RecAdd together with benutzerID and returns RecAdd's message, which is empty
    ''' on success.
    ''' </summary>
    Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
      Dim msg As String
      Dim vKeyName As String()
      Dim vKeyValue As String()
      Dim vFldName As String()
      Dim vFldValue As String()
      Dim tblName As String = cTableName

      If _dossierID.Length = 0 Then
        Return "ID DOSSIER nicht definiert"
      ElseIf _dossierNr.Length = 0 Then
        Return "DOSSIERNR nicht definiert"
      ElseIf _versionNr.Length = 0 Then
        Return "VERSION nicht definiert"
      ElseIf _massnahmeID.Length = 0 Then
        Return "ID MASSNAHME nicht definiert"
      End If

      vKeyName = New String() {DefTbl.ID, DefTbl.MASSNAHME_ID}
      vKeyValue = New String() {_dossierID, _massnahmeID}
      ' ReDim with 5 creates six slots, 0 to 5. vFldName and vFldValue are matched index by index,
      ' so a column added to one must go into the same slot of the other.
      ReDim vFldName(5)
      ReDim vFldValue(5)
      vFldName(0) = DefTbl.ID
      vFldName(1) = DefTbl.DOSSIERNR
      vFldName(2) = DefTbl.VERSION
      vFldName(3) = DefTbl.MASSNAHME_ID
      vFldName(4) = DefTbl.GRUPPE
      vFldName(5) = DefTbl.KOMMENTAR

      vFldValue(0) = _dossierID
      vFldValue(1) = _dossierNr
      vFldValue(2) = _versionNr
      vFldValue(3) = _massnahmeID
      vFldValue(4) = _gruppe
      vFldValue(5) = _kommentar

      ' Save only ever calls RecAdd; this class has no update path.
      msg = Data.Db.RecAdd(cTableName, vFldName, vFldValue, benutzerID, connectString)
      If msg.Length <> 0 Then
        Return msg
      End If


      Return msg
    End Function

  End Class

  ''' <summary>
  ''' Holds a typed collection of Item objects that Read fills from the database.
  ''' </summary>
  Public Class Items
    Private _Items As ItemsCollection
    Property List() As ItemsCollection
      Get
        Return _Items
      End Get
      Set(ByVal Value As ItemsCollection)
        _Items = Value
      End Set
    End Property

    Sub New()
      _Items = New ItemsCollection
    End Sub

    ''' <summary>
    ''' Joins sh_Massnahme with sh_Dossier on ID, so only measures that have a dossier row are
    ''' returned. filterExpression and sortExpression are inserted verbatim, so they must be valid
    ''' SQL fragments. Because both tables have an ID column, filter and sort terms should name
    ''' their table. Read appends to the current list without clearing it, so calling it twice
    ''' duplicates items. When the result is Nothing, the list is left unchanged.
    ''' </summary>
    Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
      Dim dt As DataTable
      Dim sql As String

      sql = "Select sh_Massnahme.*,  "
      ' BEREICH, FALLID and ZNR are selected, but Item's constructor reads only its own columns,
      ' so these values are not kept.
      sql &= "sh_Dossier.BEREICH, sh_Dossier.FALLID, sh_Dossier.ZNR"
      sql &= " From sh_Massnahme, sh_Dossier"
      sql &= " WHERE (sh_Massnahme.ID=sh_Dossier.ID)"
      If filterExpression.Length <> 0 Then
        sql &= " And " & filterExpression
      End If
      If sortExpression.Length <> 0 Then
        sql &= " Order By " & sortExpression
      End If

      dt = Data.Db.GetDataTable(sql, connectString)

      If Not dt Is Nothing Then
        For Each dr As DataRow In dt.Rows
          Dim c As New Item(dr)
          List.Add(c)
        Next
      End If
    End Sub
  End Class

  ''' <summary>
  ''' A typed wrapper over CollectionBase. Add is Friend, so only code in this assembly can add
  ''' items.
  ''' </summary>
  Public Class ItemsCollection
    Inherits CollectionBase
    Default Public Property Item(ByVal index As Integer) As Massnahmen.Item
      Get
        ' An index outside the range 0 to Count - 1 raises ArgumentOutOfRangeException from the
        ' inner list.
        Return CType(List(index), Massnahmen.Item)
      End Get
      Set(ByVal Value As Massnahmen.Item)
        List(index) = Value
      End Set
    End Property

    Friend Function Add(ByVal value As Massnahmen.Item) As Integer
      Return (List.Add(value))
    End Function

  End Class

End Class
End Namespace
