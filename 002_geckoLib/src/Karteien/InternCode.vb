Imports gecko.runtime.DataLayer
Imports gecko.runtime

Namespace Karteien
  ''' <summary>
  ''' Gathers all work on the code table named by cTableName, whose rows are identified by the pair
  ''' GRUPPE plus ID. The nested types hold and load single rows. The shared members read single
  ''' columns, build selection lists, write values and rename an ID together with the columns in
  ''' other tables that store it. They also delete a code only after a reference check, and seed
  ''' default codes through Basiscodes. Every database call goes through the DataLayer helpers and
  ''' passes the shared provider type pt.
  ''' </summary>
  Public Class InternCode

#Region "Struct DefTbl"
    ''' <summary>
    ''' Column-name constants used to build SQL text, parameter lists and DataRow lookups, so a
    ''' column name only needs changing here. The Dummy field is there because a Visual Basic
    ''' Structure must declare at least one instance member; constants alone do not satisfy that
    ''' rule.
    ''' </summary>
    Public Structure DefTbl
      Dim Dummy As String
      Public Const GRUPPE As String = "GRUPPE"
      Public Const ID As String = "ID"
      Public Const BEZ As String = "BEZ"
      Public Const OPTION1 As String = "OPTION1"
      Public Const OPTION2 As String = "OPTION2"
      Public Const OPTION3 As String = "OPTION3"
      Public Const OPTION4 As String = "OPTION4"
      Public Const OPTION5 As String = "OPTION5"
      Public Const OPTION6 As String = "OPTION6"
      Public Const INFO As String = "INFO"
      Public Const URL_TRAILER As String = "URL_TRAILER"
      Public Const BILD_NAME As String = "BILD_NAME"
      Public Const BILD_CONTENT As String = "BILD_CONTENT"
      Public Const BILD_CONTENTSIZE As String = "BILD_CONTENTSIZE"
      Public Const SWOT_MATRIX As String = "SWOT_MATRIX"
      Public Const SWOT_PUNKTE As String = "SWOT_PUNKTE"
      ''' <summary>
      ''' Declared Shared rather than Const because arrays cannot be constants. Its Length drives
      ''' the label loops in CollectData, Save, GetSql and Beschriftungen. Item._labelInfo and the
      ''' texte array in Beschriftungen each have exactly six slots, so adding a seventh label
      ''' column means enlarging both of those arrays as well.
      ''' </summary>
      Public Shared LABEL_INFO As String() = {"LABEL_INFO1", "LABEL_INFO2", "LABEL_INFO3", "LABEL_INFO4", "LABEL_INFO5", "LABEL_INFO6"}
      ''' <summary>
      ''' The identifiers carry an umlaut, but the column strings are written without it, so every
      ''' SQL statement and DataRow lookup uses GULTIGVON and GULTIGBIS.
      ''' </summary>
      Public Const GÜLTIGVON As String = "GULTIGVON"
      Public Const GÜLTIGBIS As String = "GULTIGBIS"
      Public Const BENUTZER As String = "BENUTZER"
      Public Const MDATUM As String = "MDATUM"
    End Structure
#End Region

#Region "Class Item"
    ''' <summary>
    ''' In-memory copy of one code row. It is created empty for new codes (Add, the existence check
    ''' in Rename, Basiscodes) or filled from a DataRow by the Friend constructor that Items.Read1
    ''' calls. Save writes the current field values back under the GRUPPE and ID key.
    ''' </summary>
    Public Class Item
      Private _gruppe As String = ""
      Private _id As String = ""
      Private _bez As String = ""
      Private _option1 As String = ""
      Private _option2 As String = ""
      Private _option3 As String = ""
      Private _option4 As String = ""
      Private _option5 As String = ""
      Private _option6 As String = ""
      Private _gültigVon As String = ""
      Private _gültigBis As String = ""
      Private _infoLang As String = ""
      Private _trailerURL As String = ""
      ''' <summary>
      ''' Starts with six empty strings so CollectData can index into it for THEMA rows, and Save
      ''' can write six label values even when nothing was loaded. All text fields start as "" so
      ''' the Length checks in Save and IsAdded work on a freshly constructed item.
      ''' </summary>
      Private _labelInfo As String() = {"", "", "", "", "", ""}
      Private _bildName As String = ""
      ''' <summary>
      ''' Both SWOT values are read through Validation.TryToParse and written back as text by Save,
      ''' so they travel to and from the database as strings.
      ''' </summary>
      Private _swotMatrix As Short = 0
      Private _swotPunkte As Short = 0
      Private _mutiertAm As String = ""
      Private _mutiertDurch As String = ""

#Region "Properties Item"
      Public Property Gruppe() As String
        Get
          Return _gruppe
        End Get
        Set(ByVal Value As String)
          _gruppe = Value
        End Set
      End Property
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
      Public Property Option1() As String
        Get
          Return _option1
        End Get
        Set(ByVal Value As String)
          _option1 = Value
        End Set
      End Property
      Public Property Option2() As String
        Get
          Return _option2
        End Get
        Set(ByVal Value As String)
          _option2 = Value
        End Set
      End Property
      Public Property Option3() As String
        Get
          Return _option3
        End Get
        Set(ByVal Value As String)
          _option3 = Value
        End Set
      End Property
      Public Property Option4() As String
        Get
          Return _option4
        End Get
        Set(ByVal Value As String)
          _option4 = Value
        End Set
      End Property
      Public Property Option5() As String
        Get
          Return _option5
        End Get
        Set(ByVal Value As String)
          _option5 = Value
        End Set
      End Property
      Public Property Option6() As String
        Get
          Return _option6
        End Get
        Set(ByVal Value As String)
          _option6 = Value
        End Set
      End Property
      Public Property InfoLang() As String
        Get
          Return _infoLang
        End Get
        Set(ByVal Value As String)
          _infoLang = Value
        End Set
      End Property
      Public Property TrailerUrl() As String
        Get
          Return _trailerURL
        End Get
        Set(ByVal Value As String)
          _trailerURL = Value
        End Set
      End Property
      ''' <summary>
      ''' The getter hands out the array itself, so a caller that changes an element changes the
      ''' item. A replacement array must have at least LABEL_INFO.Length elements, because Save
      ''' reads that many slots for THEMA items and would run past the end of a shorter array.
      ''' </summary>
      Public Property Beschriftung() As String()
        Get
          Return _labelInfo
        End Get
        Set(ByVal Value As String())
          _labelInfo = Value
        End Set
      End Property
      ''' <summary>
      ''' Read-only: only CollectData fills it, and only for SCHULKURS rows. Save never writes
      ''' BILD_NAME; the shared BildSave function is the path that stores the name together with the
      ''' picture bytes.
      ''' </summary>
      Public ReadOnly Property BildName() As String
        Get
          Return _bildName
        End Get
      End Property
      Public Property SwotMatrix() As Short
        Get
          Return _swotMatrix
        End Get
        Set(ByVal Value As Short)
          _swotMatrix = Value
        End Set
      End Property
      Public Property SwotPunkte() As Short
        Get
          Return _swotPunkte
        End Get
        Set(ByVal Value As Short)
          _swotPunkte = Value
        End Set
      End Property
      Public Property GültigVon() As String
        Get
          Return _gültigVon
        End Get
        Set(ByVal Value As String)
          _gültigVon = Value
        End Set
      End Property
      Public Property GültigBis() As String
        Get
          Return _gültigBis
        End Get
        Set(ByVal Value As String)
          _gültigBis = Value
        End Set
      End Property
      Public Property MutiertAm() As String
        Get
          Return _mutiertAm
        End Get
        Set(ByVal Value As String)
          _mutiertAm = Value
        End Set
      End Property
      Public Property MutiertDurch() As String
        Get
          Return _mutiertDurch
        End Get
        Set(ByVal Value As String)
          _mutiertDurch = Value
        End Set
      End Property
#End Region

      Public Sub New()
      End Sub
      ''' <summary>
      ''' Used by Items.Read1 for each row of its SELECT * query, which returns all table columns,
      ''' the ones CollectData indexes by name.
      ''' </summary>
      Friend Sub New(ByVal dr As DataRow)
        CollectData(dr)
      End Sub

      ''' <summary>
      ''' Copies a row into the fields. ID and BEZ have straight apostrophes swapped for the acute
      ''' accent ´, the same swap Save applies to BEZ and INFO, so loaded and saved values compare
      ''' alike. The optional columns are read only for the groups that use them: INFO for the five
      ''' text groups and SCHULKURS, trailer URL and picture name for SCHULKURS, the six label
      ''' columns for THEMA. For every other group those fields keep their empty defaults.
      ''' </summary>
      Private Sub CollectData(ByVal dr As DataRow)
        _gruppe = Format.ToString(dr(DefTbl.GRUPPE))
        _id = Format.ToString(dr(DefTbl.ID))
        ' Example: an ID stored as d'accord is held here as d´accord.
        _id = _id.Replace("'", "´")
        _bez = Format.ToString(dr(DefTbl.BEZ))
        _bez = _bez.Replace("'", "´")
        _option1 = Format.ToString(dr(DefTbl.OPTION1))
        _option2 = Format.ToString(dr(DefTbl.OPTION2))
        _option3 = Format.ToString(dr(DefTbl.OPTION3))
        _option4 = Format.ToString(dr(DefTbl.OPTION4))
        _option5 = Format.ToString(dr(DefTbl.OPTION5))
        _option6 = Format.ToString(dr(DefTbl.OPTION6))
        ' Both SWOT columns are parsed by Validation.TryToParse into Short fields; Save turns them
        ' back into text with ToString.
        _swotMatrix = Validation.TryToParse(dr(DefTbl.SWOT_MATRIX))
        _swotPunkte = Validation.TryToParse(dr(DefTbl.SWOT_PUNKTE))

        ' This group list must stay identical to the one in Save. If a group is added only in
        ' Save, its loaded items keep an empty INFO and Save writes that empty value over the
        ' stored text. If a group is added only here, INFO is loaded but never written back.
        If _gruppe = "BUCHTXT" Or _
           _gruppe = "BESTTXT" Or _
           _gruppe = "RESSTXT" Or _
           _gruppe = "RAUMBESTUHLUNG" Or _
           _gruppe = "RAUMART" Then
          _infoLang = Format.ToString(dr(DefTbl.INFO))
        ElseIf _gruppe = "SCHULKURS" Then
          _infoLang = Format.ToString(dr(DefTbl.INFO))
          _trailerURL = Format.ToString(dr(DefTbl.URL_TRAILER))
          _bildName = Format.ToString(dr(DefTbl.BILD_NAME))
        ElseIf _gruppe = "THEMA" Then
          ' Slot ix is filled from column LABEL_INFO(ix), so slot 0 holds LABEL_INFO1 and slot 5
          ' holds LABEL_INFO6.
          For ix As Integer = 0 To DefTbl.LABEL_INFO.Length - 1
            _labelInfo(ix) = Format.ToString(dr(DefTbl.LABEL_INFO(ix)))
          Next
        End If

        ' The two validity columns and the MDATUM and BENUTZER columns are read for every group,
        ' whichever branch ran above.
        _gültigVon = Format.ToString(dr(DefTbl.GÜLTIGVON))
        _gültigBis = Format.ToString(dr(DefTbl.GÜLTIGBIS))
        _mutiertAm = Format.ToString(dr(DefTbl.MDATUM))
        _mutiertDurch = Format.ToString(dr(DefTbl.BENUTZER))
      End Sub

#Region "Function IsAdded"
      ''' <summary>
      ''' Returns "" when the GRUPPE plus ID key is free and a German message otherwise. It checks
      ''' ID before GRUPPE, the reverse of Save, so an item missing both reports the ID. Rename
      ''' calls it with the new ID to refuse a rename onto a code that already exists.
      ''' </summary>
      Public Function IsAdded(ByVal connectString As String) As String
        If _id.Length = 0 Then
          Return "ID nicht definiert"
        End If
        If _gruppe.Length = 0 Then
          Return "GRUPPE nicht definiert"
        End If

        Dim keyColumns() As String = New String() {DefTbl.GRUPPE, DefTbl.ID}
        Dim keyValues() As String = New String() {_gruppe, _id}
        ' A True result from RowIsAdded is reported as the record already existing. The False
        ' passed last differs from the True that the shared IsExisting passes to the same helper.
        If RowIsAdded(cTableName, keyColumns, keyValues, connectString, pt, False) Then
          Return "Datensatz " & _id & " besteht bereits."
        End If
        Return ""
      End Function
#End Region

#Region "Function Save"
      ''' <summary>
      ''' Validates the key, normalises the fields in place, collects parallel column-name and value
      ''' arrays, and hands them with the GRUPPE plus ID key to UpdateRow. Returns the helper's
      ''' error text, which is "" when nothing went wrong. Because the normalising steps change the
      ''' item's own fields, after a call Bezeichnung, the options and both validity dates show
      ''' exactly what was written. Add, Basiscodes and NeuzuteilungZivilstandcodes call it for new
      ''' codes.
      ''' </summary>
      Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
        If _gruppe.Length = 0 Then
          Return "GRUPPE nicht definiert"
        End If
        If _id.Length = 0 Then
          Return "ID nicht definiert"
        End If
        ' An empty BEZ takes the ID, so a code saved with ID ABC and no text is stored with BEZ
        ' ABC; the apostrophe swap then runs on that result.
        If _bez.Length = 0 Then
          _bez = _id
        End If
        _bez = _bez.Replace("'", "´")
        ' Uppercasing is group-specific. For BUCHJ, OPTION1 is kept in capitals, so a typed j is
        ' stored as J. For KTOKLASSE and GRABART, OPTION2 is kept in capitals.
        If _gruppe = "BUCHJ" Then
          _option1 = _option1.ToUpper
        ElseIf _gruppe = "KTOKLASSE" Or _
               _gruppe = "GRABART" Then
          _option2 = _option2.ToUpper
        End If

        ' A value that Validation.IsDate accepts is parsed with CDate and rewritten as two-digit
        ' day, two-digit month and four-digit year separated by dots. Anything else, including an
        ' empty string, is stored as "". CDate parses with the current culture, so which input
        ' forms are read correctly depends on it.
        If Validation.IsDate(_gültigVon) Then
          _gültigVon = CDate(_gültigVon).ToString("dd.MM.yyyy")
        Else
          _gültigVon = ""
        End If
        If Validation.IsDate(_gültigBis) Then
          _gültigBis = CDate(_gültigBis).ToString("dd.MM.yyyy")
        Else
          _gültigBis = ""
        End If

        ' These flags repeat the group branches of CollectData and decide which optional columns
        ' are appended below; the two places must change together.
        Dim infoLangExists As Boolean = False
        Dim infoTrailerExists As Boolean = False
        Dim labelInfoExists As Boolean = False
        If _gruppe = "BUCHTXT" Or _
           _gruppe = "BESTTXT" Or _
           _gruppe = "RESSTXT" Or _
           _gruppe = "RAUMBESTUHLUNG" Or _
           _gruppe = "RAUMART" Then
          infoLangExists = True
        ElseIf _gruppe = "SCHULKURS" Then
          infoLangExists = True
          infoTrailerExists = True
        ElseIf _gruppe = "THEMA" Then
          labelInfoExists = True
        End If
        If infoLangExists Then
          ' Only groups that write INFO get the apostrophe swap on it; for every other group the
          ' field is neither changed nor saved.
          If _infoLang.Length <> 0 Then
            _infoLang = _infoLang.Replace("'", "´")
          End If
        End If

        Dim keyColumns() As String = New String() {DefTbl.GRUPPE, DefTbl.ID}
        Dim keyValues() As String = New String() {_gruppe, _id}

        ' Visual Basic array bounds are upper indexes, so colNames(10) holds eleven entries, 0 to
        ' 10, for the base columns. INFO alone raises the bound to 11, and INFO plus the trailer
        ' URL raises it to 12. ix_End records the last index used by the base and INFO columns.
        ' Adding a base column means raising all of these bounds together with the fill code
        ' below.
        Dim colNames(10) As String
        Dim colValues(10) As String
        Dim ix_End As Integer = 10
        If infoLangExists And infoTrailerExists Then
          ReDim colNames(12)
          ReDim colValues(12)
          ix_End = 12
        ElseIf infoLangExists Then
          ReDim colNames(11)
          ReDim colValues(11)
          ix_End = 11
        End If
        ' Only THEMA sets this flag, and THEMA sets neither INFO flag, so ix_End is still 10 here.
        ' The bound becomes 10 + 6 = 16, giving seventeen entries, and the loop below fills
        ' indexes 11 to 16 with the label columns. This ReDim discards contents, which is harmless
        ' only because nothing has been filled yet.
        If labelInfoExists Then
          ReDim colNames(ix_End + DefTbl.LABEL_INFO.Length)
          ReDim colValues(ix_End + DefTbl.LABEL_INFO.Length)
        End If

        colNames(0) = DefTbl.BEZ
        colNames(1) = DefTbl.OPTION1
        colNames(2) = DefTbl.OPTION2
        colNames(3) = DefTbl.OPTION3
        colNames(4) = DefTbl.OPTION4
        colNames(5) = DefTbl.OPTION5
        colNames(6) = DefTbl.OPTION6
        colNames(7) = DefTbl.GÜLTIGVON
        colNames(8) = DefTbl.GÜLTIGBIS
        colNames(9) = DefTbl.SWOT_MATRIX
        colNames(10) = DefTbl.SWOT_PUNKTE

        colValues(0) = _bez
        colValues(1) = _option1
        colValues(2) = _option2
        colValues(3) = _option3
        colValues(4) = _option4
        colValues(5) = _option5
        colValues(6) = _option6
        colValues(7) = _gültigVon
        colValues(8) = _gültigBis
        colValues(9) = _swotMatrix.ToString
        colValues(10) = _swotPunkte.ToString

        ' Indexes 11 and 12 sit directly after the base columns and match the bounds chosen above.
        ' SCHULKURS writes both, while the five text groups write only INFO at 11.
        If infoLangExists And infoTrailerExists Then
          colNames(11) = DefTbl.INFO
          colValues(11) = _infoLang
          colNames(12) = DefTbl.URL_TRAILER
          colValues(12) = _trailerURL
        ElseIf infoLangExists Then
          colNames(11) = DefTbl.INFO
          colValues(11) = _infoLang
        End If
        If labelInfoExists Then
          For ix As Integer = 0 To DefTbl.LABEL_INFO.Length - 1
            ' ix_End + (ix + 1) places the first label at index 11 when ix is 0 and the sixth at
            ' index 16 when ix is 5.
            colNames(ix_End + (ix + 1)) = DefTbl.LABEL_INFO(ix)
            colValues(ix_End + (ix + 1)) = _labelInfo(ix)
          Next
        End If

        ' The key arrays must match each other in length and order, and so must the column arrays.
        ' benutzerID is passed straight through to the helper, and only the ErrorMessage of the
        ' result is used.
        Dim result As DbOperationResult = UpdateRow(cTableName, _
                                                    keyColumns, keyValues, _
                                                    colNames, colValues, _
                                                    benutzerID, connectString, pt, False, False)
        If result.ErrorMessage.Length <> 0 Then
          Return result.ErrorMessage
        End If
        Return result.ErrorMessage
      End Function
#End Region

    End Class
#End Region

#Region "Class ItemsCollection"
    ''' <summary>
    ''' Typed wrapper over CollectionBase. The indexer casts each stored object back to Item, and
    ''' Add is Friend, so only code in this assembly, such as Items.Read1, can append. Indexing past
    ''' Count fails in the underlying list.
    ''' </summary>
    Public Class ItemsCollection
      Inherits System.Collections.CollectionBase

      ''' <summary>
      ''' Default property, so a collection can be indexed directly as List(0), as FindItem does.
      ''' </summary>
      Public Default Property Item(ByVal index As Integer) As Item
        Get
          Return CType(List(index), Item)
        End Get
        Set(ByVal Value As Item)
          List(index) = Value
        End Set
      End Property

      ''' <summary>
      ''' Returns the index at which the item was stored, as the underlying list reports it.
      ''' </summary>
      Friend Function Add(ByVal value As Item) As Integer
        Return (List.Add(value))
      End Function

    End Class
#End Region

#Region "Class Items"
    ''' <summary>
    ''' Holds the items of one group. The group given to the constructor becomes the GRUPPE
    ''' parameter of every Read1 query.
    ''' </summary>
    Public Class Items
      Private _items As ItemsCollection = New ItemsCollection
      Private _gruppe As String
      ''' <summary>
      ''' The setter replaces the whole collection, so items loaded earlier are dropped from this
      ''' object.
      ''' </summary>
      Public Property List() As ItemsCollection
        Get
          Return _items
        End Get
        Set(ByVal Value As ItemsCollection)
          _items = Value
        End Set
      End Property

      Public Sub New(ByVal Gruppe As String)
        _gruppe = Gruppe
      End Sub

      Public Sub Read1(ByVal vFilterExpression As String, ByVal kc As List(Of GetDataColumnResult), ByVal vSortExpression As String, ByVal connectString As String)
        Dim sql As String
        sql = "SELECT * FROM " & cTableName
        sql = sql & " WHERE GRUPPE=@GRUPPE"
        If vFilterExpression.Length <> 0 Then
          If vFilterExpression.TrimStart.ToUpper.StartsWith("AND") = False Then
            sql = sql & " AND "
          End If
          sql = sql & vFilterExpression
        End If
        If vSortExpression.Length <> 0 Then
          sql = sql & " ORDER BY " & vSortExpression
        End If
        Dim args As New List(Of GetDataColumnResult)
        args.Add(GetDataColumn(DefTbl.GRUPPE, _gruppe, False))
        ' The GRUPPE parameter always comes first; kc may be Nothing when the filter needs no
        ' further parameters.
        If Not kc Is Nothing Then args.AddRange(kc)
        Dim keyColumns() As DataColumn = gecko.runtime.DataLayer.CollectKeyColumns(args)
        ' When GetData returns Nothing the list is left as it was, so the caller sees no new items
        ' rather than an error.
        Dim dt As DataTable = GetData(sql, keyColumns, connectString, pt)
        If Not dt Is Nothing Then
          For Each dr As DataRow In dt.Rows
            Dim it As Item = New Item(dr)
            List.Add(it)
          Next
        End If
      End Sub
    End Class
#End Region

    ''' <summary>
    ''' Used both in SQL text and as the table name for parameter lists. Rename and HasReferenzItems
    ''' also compare table names against it to add GRUPPE conditions when a step touches this table
    ''' itself.
    ''' </summary>
    Private Const cTableName As String = "MyInternCode"
    ''' <summary>
    ''' Passed to every DataLayer call in this file. Several statements use SQL Server syntax, such
    ''' as TOP 1 and joining strings with +, which fits the SqlServer value set here.
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer

#Region "Shared Properties and Procs based on SELECT-Statements"
    ''' <summary>
    ''' Returns the single row of group pGruppe whose ID equals pItemID. It returns Nothing when no
    ''' row or more than one row matches. The condition is built with the provider's parameter
    ''' placeholder and passed to Read1, which adds the AND and the GRUPPE restriction.
    ''' </summary>
    Public Shared Function FindItem(ByVal pGruppe As String, ByVal pItemID As String, ByVal connectString As String) As Item
      Dim placeholder As String = GetParameterPlaceholder(connectString, pt)

      Dim args As New List(Of GetDataColumnResult)

      Dim sql As String = String.Empty
      Dim colName As String

      colName = DefTbl.ID
      args.Add(GetDataColumn(colName, pItemID, False))
      ' With the @ placeholder the condition names its parameter, giving MyInternCode.ID=@ID.
      ' Otherwise only the placeholder text follows the equals sign. The ID parameter is in args
      ' either way.
      If placeholder = "@" Then
        sql = cTableName & "." & colName & "=" & placeholder & colName
      Else
        sql = cTableName & "." & colName & "=" & placeholder
      End If

      Dim itemList As Items = New Items(pGruppe)
      itemList.Read1(sql, args, String.Empty, connectString)
      ' itemList is always a freshly created object here, so the Nothing test always passes; the
      ' Count test is what turns duplicates into Nothing.
      If Not itemList Is Nothing Then
        If itemList.List.Count = 1 Then
          Return itemList.List(0)
        End If
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Liefert eine Select-Anweisung.
    ''' </summary>
    ''' <param name="gruppeId"></param>
    ''' <value>Gruppen ID als String</value>
    ''' <remarks></remarks>
    Public Shared Function SqlSelect(ByVal gruppeId As String) As String
      ' Returns SQL text only; the caller runs it. The group value is placed literally between
      ' single quotes, so the text needs no parameters. Rows whose LC is J are left out, and
      ' results come ordered by ID.
      Dim sql As String

      sql = "SELECT " & DefTbl.ID
      sql = sql & ", " & DefTbl.BEZ
      sql = sql & " FROM " & cTableName
      sql = sql & " WHERE " & DefTbl.GRUPPE & "='" & gruppeId & "'"
      sql = sql & " AND LC<>'J'"
      sql = sql & " ORDER BY " & DefTbl.ID
      Return sql
    End Function
    ''' <summary>
    ''' Liefert das Modul, an das die Gruppe gebunden ist.
    ''' </summary>
    ''' <value>GruppenID als String</value>
    ''' <returns> Einen String.</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DependingModul(ByVal strGruppeID As String) As String
      Get
        ' Maps a group to the short code of the module it belongs to, and to "" for groups not
        ' listed. REGGRP_ appears once as an exact case; every longer ID beginning with REGGRP_
        ' reaches Case Else and is mapped there, so REGGRP_EF returns PEKO. Matching is
        ' case-sensitive.
        Select Case strGruppeID
          Case "ANSTOSSPLAN", "BAUAUFGABE", "BFSARBEIT", "GESTPLAN"
            Return "BAKO"

          Case "GGSTBEFREIUNG", "HSTBEFREIUNG", "HSTGRUND", "PFSTUFE", _
               "FRSEKTOR", "GRABART", "BESTATTART", "BESTTXT", "REGGRP_"
            Return "PEKO"

          Case "INVGRUPPE", "INVKATEGORIE", "STANDORT"
            Return "ANBU"

          Case "ABWCODE", "BUCHTXT", "KTOGRUPPE", "STDPLAN", "KTOKLASSE", "MITARBEITERKAT"
            Return "RAPP"

          Case "QINDIKATOR", "QKARTE", "FFOLGE", "FGRUPPE", "QMSKONTO", "FCODE", "KKATEGORIE", "ORGEINHEIT", "DOCREGISTER"
            Return "QMS"

          Case "RESSTXT"
            Return "RES"

          Case Else
            If strGruppeID.StartsWith("REGGRP_") Then
              Return "PEKO"
            Else
              Return ""
            End If
        End Select
      End Get
    End Property
    Public Shared ReadOnly Property Gesperrt(ByVal strGruppeID As String) As Boolean
      Get
        ' True only for the seven listed group IDs, compared exactly and case-sensitively. Every
        ' other group, including an empty one, gives False.
        Select Case strGruppeID
          Case "KTOBEREICH", "ADRART", "BUCHTYP", "KTOCODE", "KTOKREIS", "BFSARBEIT", "KTOZUORD"
            Gesperrt = True
          Case Else
            Gesperrt = False
        End Select
      End Get
    End Property
    ''' <summary>
    ''' Liefert eine DataRow oder Nothing.
    ''' </summary>
    ''' <param name="strGruppeID"></param>
    ''' <value>GruppenID als String</value>
    ''' <param name="strID"></param>
    ''' <value>ID als String</value>
    ''' <param name="connectString"></param>
    ''' <value>Die auszuwertende ConnectString.</value>
    ''' <returns> Eine DataRow oder Nothing.</returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property GetCode(ByVal strGruppeID As String, ByVal strID As String, ByVal connectString As String) As DataRow
      Get
        Dim sql As String

        ' Both GRUPPE and ID are parameters here. No LC condition is added, so every stored row
        ' with that key qualifies, and the result is whatever GetDataRow returns for it.
        sql = "SELECT * FROM " & cTableName
        sql = sql & " WHERE GRUPPE=@GRUPPE"
        sql = sql & " AND ID=@ID"

        Dim dr As DataRow = GetDataRow(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE, DefTbl.ID}, New String() {strGruppeID, strID}), connectString, pt)

        GetCode = dr
      End Get
    End Property
    ''' <summary>
    ''' Prüft ob ein Code existiert.
    ''' </summary>
    ''' <param name="gruppeId"></param>
    ''' <value>GruppenID als String</value>
    ''' <param name="id"></param>
    ''' <value>CodeID als String</value>
    ''' <param name="connectString"></param>
    ''' <value>Die auszuwertende ConnectString.</value>
    ''' <returns> True oder False</returns>
    ''' <remarks></remarks>
    Public Shared Function IsExisting(ByVal gruppeId As String, ByVal id As String, ByVal connectString As String) As Boolean
      ' Uses the same key pair as Item.IsAdded, but passes True as the last argument of RowIsAdded
      ' where IsAdded passes False. Basiscodes and NeuzuteilungZivilstandcodes use it to skip or
      ' locate existing codes, which lets the seeding methods run again without creating duplicate
      ' rows.
      Dim ColumnNames() As String = New String() {DefTbl.GRUPPE, DefTbl.ID}
      Dim Values() As String = New String() {gruppeId, id}
      IsExisting = RowIsAdded(cTableName, ColumnNames, Values, connectString, pt, True)
    End Function
    ''' <summary>
    ''' Liefert eine DataTable.
    ''' </summary>
    ''' <param name="gruppe"></param>
    ''' <value>Gruppe als String</value>
    ''' <param name="connectString"></param>
    ''' <value>Die auszuwertende ConnectString.</value>
    ''' <returns> Eine DataTable.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCodes(ByVal gruppe As String, ByVal connectString As String) As DataTable
      ' Empty, "-" and "--" group values return Nothing without touching the database; Or
      ' evaluates all three tests. Otherwise it shares LoadCodes' query builder, with no filter,
      ' ascending order and the long column list.
      If gruppe.Length = 0 Or gruppe = "-" Or gruppe = "--" Then
        Return Nothing
      End If

      Dim sql As String = GetSql(gruppe, "", False, False)

      Dim dt As DataTable = GetData(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE}, New String() {gruppe}), connectString, pt)
      Return dt
    End Function
    ''' <summary>
    ''' Builds the query behind ToList and Buchungsjahre. The validity columns are selected so
    ''' callers can run Validation.RecIsGültig on each row. For QMSKONTO and QINDIKATOR, a non-empty
    ''' referenzID keeps rows whose OPTION1 equals it or holds '-' or '--'. For KALENDER, OPTION1
    ''' must match exactly. BUCHJ is ordered by ID and every other group by BEZ.
    ''' </summary>
    Private Shared Function SqlSelectCommandKeyValue(ByVal gruppeID As String, ByVal referenzID As String) As String
      Dim sql As String

      sql = "SELECT " & DefTbl.ID
      sql = sql & ", " & DefTbl.BEZ
      sql = sql & ", " & DefTbl.GÜLTIGVON
      sql = sql & ", " & DefTbl.GÜLTIGBIS
      sql = sql & " FROM " & cTableName
      sql = sql & " WHERE " & DefTbl.GRUPPE & "=@GRUPPE"
      sql = sql & " AND LC<>'J'"
      If gruppeID = "QMSKONTO" Or gruppeID = "QINDIKATOR" Then
        If referenzID.Length <> 0 Then
          sql = sql & " AND OPTION1 IN (@OPTION1,'-','--')"
        End If
      ElseIf gruppeID = "KALENDER" Then
        If referenzID.Length <> 0 Then
          sql = sql & " AND OPTION1=@OPTION1"
        End If
      End If
      If gruppeID = "BUCHJ" Then
        sql = sql & " ORDER BY " & DefTbl.ID
      Else
        sql = sql & " ORDER BY " & DefTbl.BEZ
      End If
      Return sql
    End Function
    ''' <summary>
    ''' Returns ID-to-BEZ pairs of one group. It leaves out rows whose LC is J and rows that
    ''' Validation.RecIsGültig rejects. With addEmptySelection, an entry with key "" and text ... is
    ''' put in front after filtering, so it is present even when the query returned nothing.
    ''' </summary>
    Public Shared Function ToList(ByVal gruppeID As String, ByVal connectString As String, Optional ByVal addEmptySelection As Boolean = False, Optional ByVal referenzID As String = "") As List(Of KeyValuePair(Of String, String))
      Dim liste As New List(Of KeyValuePair(Of String, String))

      Dim sql As String = SqlSelectCommandKeyValue(gruppeID, referenzID)

      ' Both the GRUPPE and OPTION1 parameters are always passed. When the query has no OPTION1
      ' condition, the second parameter is simply not referenced.
      Dim dt As DataTable = GetData(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE, DefTbl.OPTION1}, New String() {gruppeID, referenzID}), connectString, pt)
      If Not dt Is Nothing Then
        For Each dr As DataRow In dt.Rows
          If Validation.RecIsGültig(dr, True) Then
            liste.Add(New KeyValuePair(Of String, String)(Format.ToString(dr(DefTbl.ID)), Format.ToString(dr(DefTbl.BEZ))))
          End If
        Next
      End If
      If addEmptySelection = True Then
        liste.Insert(0, New KeyValuePair(Of String, String)("", "..."))
      End If

      Return liste
    End Function
    ''' <summary>
    ''' Retourniert eine Liste aller Buchungsjahre.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>BUCHJ</remarks>
    Public Shared Function Buchungsjahre(ByVal connectString As String) As List(Of KeyValuePair(Of Integer, String))
      ' Lists BUCHJ codes as integer keys with their BEZ. It keeps only rows that pass
      ' Validation.RecIsGültig and whose ID Validation.IsGanzzahl accepts; other rows are skipped
      ' silently. The order follows the ID sort of the BUCHJ branch in SqlSelectCommandKeyValue.
      Dim liste As New List(Of KeyValuePair(Of Integer, String))

      Dim sql As String = SqlSelectCommandKeyValue("BUCHJ", "")

      Dim dt As DataTable = GetData(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE}, New String() {"BUCHJ"}), connectString, pt)
      If Not dt Is Nothing Then
        For Each dr As DataRow In dt.Rows
          If Validation.RecIsGültig(dr, True) Then
            If Validation.IsGanzzahl(dr(DefTbl.ID)) Then
              Dim wert As Integer = Convert.ToInt32(dr(DefTbl.ID))
              Dim text As String = Format.ToString(dr(DefTbl.BEZ))
              liste.Add(New KeyValuePair(Of Integer, String)(wert, text))
            End If
          End If
        Next
      End If

      Return liste
    End Function
#End Region

#Region "Sub LoadCodes"
    ''' <summary>
    ''' Same guard and parameters as GetCodes, but exposes the filter, sort direction and short-list
    ''' choice of GetSql. The filter is placed into the SQL as written, so the only parameter it may
    ''' refer to is the GRUPPE parameter supplied here.
    ''' </summary>
    Public Shared Function LoadCodes(ByVal gruppe As String, ByVal pShortList As Boolean, ByVal connectString As String, Optional ByVal filter As String = "", Optional ByVal pSortDescending As Boolean = False) As DataTable
      If gruppe.Length = 0 Or gruppe = "-" Or gruppe = "--" Then
        Return Nothing
      End If
      Dim sql As String = GetSql(gruppe, filter, pSortDescending, pShortList)
      Dim dt As DataTable = GetData(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE}, New String() {gruppe}), connectString, pt)
      Return dt
    End Function
    ''' <summary>
    ''' Builds the group query for LoadCodes and GetCodes. The short list stops after OPTION3. The
    ''' long list adds OPTION4 and INFO, plus OPTION5 and the trailer and picture columns for
    ''' SCHULKURS, or the six label columns for THEMA. A non-empty filter always gets a leading AND,
    ''' so callers pass a bare condition such as OPTION1='X', giving ... AND LC&lt;&gt;'J' AND
    ''' OPTION1='X' ORDER BY ID. Unlike Read1, a filter that already starts with AND is not accepted
    ''' here.
    ''' </summary>
    Private Shared Function GetSql(ByVal gruppe As String, ByVal filter As String, ByVal pSortDescending As Boolean, ByVal pShortList As Boolean) As String
      Dim sql As String

      sql = "SELECT " & DefTbl.ID
      sql = sql & ", " & DefTbl.BEZ
      sql = sql & ", " & DefTbl.BENUTZER
      sql = sql & ", " & DefTbl.MDATUM
      sql = sql & ", " & DefTbl.GÜLTIGVON
      sql = sql & ", " & DefTbl.GÜLTIGBIS
      sql = sql & ", " & DefTbl.OPTION1
      sql = sql & ", " & DefTbl.OPTION2
      sql = sql & ", " & DefTbl.OPTION3
      If pShortList = False Then
        sql = sql & ", " & DefTbl.OPTION4
        sql = sql & ", " & DefTbl.INFO
        If gruppe = "SCHULKURS" Then
          sql = sql & ", " & DefTbl.OPTION5
          sql = sql & ", " & DefTbl.URL_TRAILER
          sql = sql & ", " & DefTbl.BILD_NAME
          sql = sql & ", " & DefTbl.BILD_CONTENT
        ElseIf gruppe = "THEMA" Then
          For ix As Integer = 0 To InternCode.DefTbl.LABEL_INFO.Length - 1
            sql = sql & ", " & DefTbl.LABEL_INFO(ix)
          Next
        End If
      End If

      sql = sql & " FROM " & cTableName
      sql = sql & " WHERE " & DefTbl.GRUPPE & "=@GRUPPE"
      sql = sql & " AND LC<>'J'"

      If filter.Length <> 0 Then
        sql = sql & " AND " & filter
      End If
      If pSortDescending Then
        sql = sql & " ORDER BY " & DefTbl.ID & " DESC"
      Else
        sql = sql & " ORDER BY " & DefTbl.ID
      End If
      Return sql
    End Function
#End Region

#Region "Function GetCodesInfo1"
    Public Shared Function GetCodesInfo1(ByVal includeBezeichnung As Boolean, ByVal connectString As String) As DataTable
      Dim sql As String

      ' Builds the IN list for the seven groups BAKOINFO0 to BAKOINFO6. The loop leaves a trailing
      ' comma, Substring drops it, and the parentheses are added around the result, giving
      ' ('BAKOINFO0','BAKOINFO1',...,'BAKOINFO6').
      Dim gruppenListe As String = ""
      For ix As Integer = 0 To 6
        gruppenListe = gruppenListe & "'BAKOINFO" & ix.ToString & "',"
      Next
      gruppenListe = "(" & gruppenListe.Substring(0, gruppenListe.Length - 1) & ")"

      ' GRUPPE is selected so GetInfoAuswahl can later split the single result table back into the
      ' rows of each group.
      sql = "SELECT " & DefTbl.GRUPPE & ", " & DefTbl.ID
      If includeBezeichnung Then
        sql = sql & ", " & DefTbl.BEZ
      End If
      sql = sql & " FROM " & cTableName
      sql = sql & " WHERE " & DefTbl.GRUPPE & " IN " & gruppenListe
      sql = sql & " And LC<>'J'"
      sql = sql & " ORDER BY " & DefTbl.ID

      ' All values are literals in the text, so no parameters are passed.
      Dim dt As DataTable = GetData(sql, Nothing, connectString, pt)
      Return dt
    End Function
#End Region

#Region "Function GetInfoAuswahl and GetInfoValue"
    ''' <summary>
    ''' Picks the rows of one group out of a table that is already loaded, such as the one
    ''' GetCodesInfo1 returns, using DataTable.Select without database access. It returns Nothing
    ''' when the table is Nothing and an empty array when no row matches.
    ''' </summary>
    Public Shared Function GetInfoAuswahl(ByVal strGruppeID As String, ByVal dt As DataTable) As DataRow()
      If Not dt Is Nothing Then
        Dim strFilter As String = DefTbl.GRUPPE & "='" & strGruppeID & "'"
        Dim dr() As DataRow = dt.Select(strFilter)
        Return dr
      End If
      Return Nothing
    End Function
#End Region

#Region "Function LoadVerteilerliste[WithEmail]"
    ''' <summary>
    ''' Returns the VERTEILER rows with their own IDs, minus the rows that Validation.RecIsGültig
    ''' rejects. Delete only marks an already accepted row as Deleted instead of removing it, so the
    ''' For Each can keep walking the collection. AcceptChanges afterwards removes the marked rows,
    ''' leaving only valid ones for the caller.
    ''' </summary>
    Public Shared Function LoadVerteilerliste(ByVal connectString As String) As DataTable
      Dim dt As DataTable
      Dim sql As String
      sql = GetSqlVerteiler(False)
      dt = GetData(sql, Nothing, connectString, pt)
      If Not dt Is Nothing Then
        For Each dr As DataRow In dt.Rows
          If Validation.RecIsGültig(dr, True) = False Then
            dr.Delete()
          End If
        Next
        dt.AcceptChanges()
      End If
      Return dt
    End Function
    ''' <summary>
    ''' Same as LoadVerteilerliste, except that the ID column carries the OPTION3 value. Rows whose
    ''' OPTION3 is '-' or '--' are already excluded by the query.
    ''' </summary>
    Public Shared Function LoadVerteilerlisteWithEmail(ByVal connectString As String) As DataTable
      Dim dt As DataTable
      Dim sql As String
      sql = GetSqlVerteiler(True)
      dt = GetData(sql, Nothing, connectString, pt)
      If Not dt Is Nothing Then
        For Each dr As DataRow In dt.Rows
          If Validation.RecIsGültig(dr, True) = False Then
            dr.Delete()
          End If
        Next
        dt.AcceptChanges()
      End If
      Return dt
    End Function
    ''' <summary>
    ''' Both variants select the validity columns for RecIsGültig, exclude rows whose LC is J and
    ''' sort by BEZ. With setEMailAsID, OPTION3 is aliased as ID, so callers find the same column
    ''' names either way. VerteilerEmail reads that same OPTION3 column for a single entry.
    ''' </summary>
    Private Shared Function GetSqlVerteiler(ByVal setEMailAsID As Boolean) As String
      Dim sql As String

      sql = "SELECT "
      If setEMailAsID Then
        sql = sql & DefTbl.OPTION3 & " As " & DefTbl.ID
      Else
        sql = sql & DefTbl.ID
      End If

      sql = sql & ", " & DefTbl.BEZ
      sql = sql & ", " & DefTbl.GÜLTIGVON
      sql = sql & ", " & DefTbl.GÜLTIGBIS
      sql = sql & " FROM " & cTableName
      sql = sql & " WHERE " & DefTbl.GRUPPE & "='VERTEILER'"
      If setEMailAsID Then
        sql = sql & " AND " & DefTbl.OPTION3 & " NOT IN ('-','--')"
      End If
      sql = sql & " AND LC<>'J'"
      sql = sql & " ORDER BY " & DefTbl.BEZ
      Return sql
    End Function
#End Region

#Region "Shared Function Get[LongValue]"
    ''' <summary>
    ''' The single-value lookups from here on all go through GetValue with a fixed group and column.
    ''' The pair each one chooses, such as TAXID with OPTION1 or VERTEILER with OPTION3, is what
    ''' distinguishes them.
    ''' </summary>
    Public Shared ReadOnly Property Bezeichnung(ByVal gruppeID As String, ByVal strID As String, ByVal connectString As String) As String
      Get
        Bezeichnung = GetValue(gruppeID, strID, DefTbl.BEZ, connectString)
      End Get
    End Property
    Public Shared ReadOnly Property BezeichnungLang(ByVal gruppeID As String, ByVal strID As String, ByVal connectString As String) As String
      Get
        BezeichnungLang = GetValue(gruppeID, strID, DefTbl.INFO, connectString)
      End Get
    End Property
    ''' <summary>
    ''' OPTION1 of the TAXID row is read as a Single. An empty value, or any text
    ''' Validation.IsSingle rejects, gives 0; CSng parses with the current culture.
    ''' </summary>
    Public Shared ReadOnly Property MwstSatz(ByVal strTaxID As String, ByVal connectString As String) As Single
      Get
        Dim wert As Single = 0.0
        Dim strWert As String
        strWert = CStr(GetValue("TAXID", strTaxID, DefTbl.OPTION1, connectString))
        If Validation.IsSingle(strWert) Then
          wert = CSng(strWert)
        End If

        MwstSatz = wert
      End Get
    End Property
    Public Shared ReadOnly Property PräfixGeschäftsbereich(ByVal strGemeindeID As String, ByVal connectString As String) As String
      Get
        PräfixGeschäftsbereich = GetValue("REGGDE", strGemeindeID, DefTbl.OPTION1, connectString)
      End Get
    End Property
    Public Shared ReadOnly Property CockpitKarteZ1S1(ByVal strKarteID As String, ByVal connectString As String) As String
      Get
        CockpitKarteZ1S1 = GetValue("QKARTE", strKarteID, DefTbl.OPTION1, connectString)
      End Get
    End Property
    ''' <summary>
    ''' The apostrophe swap returns the text in the same form that CollectData and Save give BEZ
    ''' values.
    ''' </summary>
    Public Shared ReadOnly Property BuchungstextRapportierung(ByVal strTextID As String, ByVal connectString As String) As String
      Get
        BuchungstextRapportierung = GetValue("BUCHTXT", strTextID, DefTbl.BEZ, connectString)
        BuchungstextRapportierung = BuchungstextRapportierung.Replace("'", "´")
      End Get
    End Property
    Public Shared ReadOnly Property VerteilerEmail(ByVal itemID As String, ByVal connectString As String) As String
      Get
        VerteilerEmail = GetValue("VERTEILER", itemID, DefTbl.OPTION3, connectString)
      End Get
    End Property
    Public Shared ReadOnly Property VerteilerUserLogin(ByVal itemID As String, ByVal connectString As String) As String
      Get
        VerteilerUserLogin = GetValue("VERTEILER", itemID, DefTbl.OPTION5, connectString)
      End Get
    End Property
    Public Shared ReadOnly Property Friedhofplan(ByVal strID As String, ByVal connectString As String) As String
      Get
        Friedhofplan = GetValue("FRSEKTOR", strID, DefTbl.OPTION5, connectString)
      End Get
    End Property
    ''' <summary>
    ''' An empty number or "0" skips the lookup and returns defaultValue. A lookup that yields ""
    ''' also falls back to defaultValue, so the caller's default comes back whenever no name is
    ''' stored.
    ''' </summary>
    Public Shared ReadOnly Property GrundbuchKreisName(ByVal grundBuchKreisNr As String, ByVal defaultValue As String, _
                                                       ByVal connectString As String) As String
      Get
        Dim txt As String = defaultValue
        If grundBuchKreisNr.Length = 0 Or _
           grundBuchKreisNr = "0" Then
          'Nichts
        Else
          Dim val As String = CStr(GetValue("GRDBUCHNR", grundBuchKreisNr, DefTbl.BEZ, connectString))
          If val.Length <> 0 Then
            txt = val
          End If
        End If
        GrundbuchKreisName = txt
      End Get
    End Property
    ''' <summary>
    ''' Same pattern as MwstSatz, applied to group PFSTUFE: OPTION1 is read as a Single, and the
    ''' result is 0 when it is not a valid number.
    ''' </summary>
    Public Shared ReadOnly Property Pflegeansatz(ByVal strPflegeStufe As String, ByVal connectString As String) As Single
      Get
        Dim wert As Single = 0.0
        Dim strWert As String
        strWert = CStr(GetValue("PFSTUFE", strPflegeStufe, DefTbl.OPTION1, connectString))
        If Validation.IsSingle(strWert) Then
          wert = CSng(strWert)
        End If

        Pflegeansatz = wert
      End Get
    End Property
    ''' <summary>
    ''' Liefert die DMS-ID.
    ''' </summary>
    ''' <value>DokumentTyp-Kennung als String</value>
    ''' <returns> Einen Ganzzahl.</returns>
    ''' <remarks>DOCGRUPPE</remarks>
    Public Shared ReadOnly Property DokumentDmsID(ByVal dokType As String, ByVal connectString As String) As Integer
      Get
        ' -1 stands for an OPTION1 in the DOCGRUPPE row that is missing or is not an integer.
        Dim wert As Integer = -1
        Dim strWert As String

        strWert = CStr(GetValue("DOCGRUPPE", dokType, DefTbl.OPTION1, connectString))
        If Validation.IsGanzzahl(strWert) Then
          wert = CInt(strWert)
        End If

        DokumentDmsID = wert
      End Get
    End Property
    ''' <summary>
    ''' Liefert die Raumbedingungen.
    ''' </summary>
    ''' <value>Raumart als String</value>
    ''' <returns> Einen String.</returns>
    ''' <remarks>RAUMART</remarks>
    Public Shared ReadOnly Property Bedingungen(ByVal pRaumart As String, ByVal connectString As String) As String
      Get
        Bedingungen = GetValue("RAUMART", pRaumart, DefTbl.OPTION5, connectString)
      End Get
    End Property
    ''' <summary>
    ''' Liefert True wenn das Buchungsjahr abgeschlossen ist.
    ''' </summary>
    ''' <value>Buchungsjahr als Integer</value>
    ''' <param name="connectString"></param>
    ''' <value>Die auszuwertende ConnectString.</value>
    ''' <returns> Einen Boolean.</returns>
    ''' <remarks>BUCHJ</remarks>
    Public Shared ReadOnly Property BuchungsJahrIstGesperrt(ByVal jahr As Integer, ByVal connectString As String) As Boolean
      Get
        ' The year is looked up as text in group BUCHJ, and an OPTION1 equal to J in any case
        ' means the year is locked. Add and Basiscodes create new BUCHJ codes with OPTION1 J, so
        ' this property reports a newly created year as locked until that value changes.
        Dim istGesperrt As Boolean = False
        Dim strWert As String

        strWert = CStr(GetValue("BUCHJ", jahr.ToString, DefTbl.OPTION1, connectString))
        If strWert.ToUpper = "J" Then
          istGesperrt = True
        End If

        Return istGesperrt
      End Get
    End Property
    ''' <summary>
    ''' The group name is composed from the area: bereichID EF reads group REGGRP_EF. OPTION3 of the
    ''' matching row is returned as an integer, or 0 when it is empty or not a whole number.
    ''' </summary>
    Public Shared ReadOnly Property Solltage(ByVal bereichID As String, ByVal gruppeID As String, ByVal connectString As String) As Integer
      Get
        Dim wert As Integer = 0
        Dim strWert As String

        strWert = CStr(GetValue("REGGRP_" & bereichID, gruppeID, DefTbl.OPTION3, connectString))
        If (Validation.IsGanzzahl(strWert)) Then
          wert = CInt(strWert)
        End If

        Return wert
      End Get
    End Property
    Public Shared ReadOnly Property AnlassUrl(ByVal id As String, ByVal connectString As String) As String
      Get
        AnlassUrl = GetValue("SCHULKURS", id, DefTbl.OPTION5, connectString)
      End Get
    End Property
    ''' <summary>
    ''' Shared lookup for all the properties above. An empty column name falls back to BEZ.
    ''' Basis.GetValue is then asked for that column of the InternCode entry with the given group
    ''' and ID, with "" as the default value.
    ''' </summary>
    Private Shared ReadOnly Property GetValue(ByVal gruppeID As String, ByVal strID As String, ByVal strColumnBEZ As String, ByVal connectString As String) As String
      Get
        Dim defaultValue As String = ""
        If strColumnBEZ.Length = 0 Then
          strColumnBEZ = DefTbl.BEZ
        End If
        Dim wert As String = Basis.GetValue(Basis.typeOfKartei.InternCode, _
                                            strColumnBEZ, _
                                            strID, _
                                            defaultValue, _
                                            connectString, _
                                            gruppeID, "")
        Return wert
      End Get
    End Property
#End Region

#Region "Shared Sub Get[Items]"
    Public Shared ReadOnly Property Beschriftungen(ByVal pGruppe As String, ByVal id As String, ByVal connectString As String) As String()
      Get
        ' Six slots, matching LABEL_INFO. When no row matches, six empty strings are returned
        ' rather than Nothing.
        Dim texte(5) As String
        texte(0) = ""
        texte(1) = ""
        texte(2) = ""
        texte(3) = ""
        texte(4) = ""
        texte(5) = ""

        Dim sql As String

        sql = "Select " & DefTbl.LABEL_INFO(0) & "," & DefTbl.LABEL_INFO(1) & "," & _
                          DefTbl.LABEL_INFO(2) & "," & DefTbl.LABEL_INFO(3) & "," & _
                          DefTbl.LABEL_INFO(4) & "," & DefTbl.LABEL_INFO(5)
        sql = sql & " From " & cTableName
        sql = sql & " Where " & DefTbl.GRUPPE & "=@GRUPPE"
        sql = sql & " And " & DefTbl.ID & "=@ID"
        Dim dt As DataTable = gecko.runtime.DataLayer.GetData(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE, DefTbl.ID}, New String() {pGruppe, id}), connectString, pt)
        If Not dt Is Nothing Then
          ' Only the first row is used: Exit For leaves the outer loop once its six labels have
          ' been copied.
          For Each dr As DataRow In dt.Rows
            For ix As Integer = 0 To DefTbl.LABEL_INFO.Length - 1
              texte(ix) = Format.ToString(dr(DefTbl.LABEL_INFO(ix)))
            Next
            Exit For
          Next
        End If
        Return texte
      End Get
    End Property
#End Region

#Region "Shared Function Get..."
    ''' <summary>
    ''' Liefert das erste Buchungsjahr.
    ''' </summary>
    ''' <param name="connectString"></param>
    ''' <value>Die auszuwertende ConnectString.</value>
    ''' <returns> Einen String.</returns>
    ''' <remarks>BUCHJ</remarks>
    Public Shared ReadOnly Property FirstBuchungsjahr(ByVal connectString As String) As String
      Get
        ' Reads the lowest ID of group BUCHJ: the ascending order puts it first, and
        ' GetSingleStringValue supplies the value. Unlike ToList and Buchungsjahre, rows whose LC
        ' is J are not excluded here.
        Dim sql As String
        sql = "SELECT " & DefTbl.ID
        sql = sql & " FROM " & cTableName
        sql = sql & " WHERE " & DefTbl.GRUPPE & "='BUCHJ'"
        sql = sql & " ORDER BY " & DefTbl.ID & " ASC"
        Dim strJahr As String = GetSingleStringValue(sql, Nothing, connectString, pt)
        FirstBuchungsjahr = strJahr
      End Get
    End Property
    Public Shared ReadOnly Property RolleEmail(ByVal benutzerLogin As String, ByVal connectString As String) As String
      Get
        Dim strEMail As String
        Dim sql As String
        ' Finds the VERTEILER row whose OPTION5 equals the login, the column VerteilerUserLogin
        ' reads. It returns that row's OPTION3, the column VerteilerEmail reads. The login travels
        ' as a parameter.
        sql = "SELECT MyInternCode.OPTION3"
        sql = sql & " FROM " & cTableName
        sql = sql & " WHERE MyInternCode.GRUPPE='VERTEILER'"
        sql = sql & " AND MyInternCode.OPTION5=@OPTION5"
        strEMail = GetSingleStringValue(sql, CollectDataColumns(cTableName, New String() {DefTbl.OPTION5}, New String() {benutzerLogin}), connectString, pt)
        RolleEmail = strEMail
      End Get
    End Property
    Public Shared ReadOnly Property RolleID(ByVal benutzerLogin As String, ByVal connectString As String) As String
      Get
        Dim strEMail As String
        Dim sql As String
        ' Same lookup as RolleEmail but returns the row's ID; the local variable keeps the name
        ' strEMail although it holds that ID.
        sql = "SELECT MyInternCode.ID"
        sql = sql & " FROM " & cTableName
        sql = sql & " WHERE MyInternCode.GRUPPE='VERTEILER'"
        sql = sql & " AND MyInternCode.OPTION5=@OPTION5"
        strEMail = GetSingleStringValue(sql, CollectDataColumns(cTableName, New String() {DefTbl.OPTION5}, New String() {benutzerLogin}), connectString, pt)
        RolleID = strEMail
      End Get
    End Property
#End Region

#Region "Shared Function SetAbteilungGemeinde"
    ''' <summary>
    ''' Writes value into OPTION2 of code itemID in group REGGRP_ plus bereichID; bereichID EF, for
    ''' example, targets group REGGRP_EF. Returns SetValue's error text.
    ''' </summary>
    Public Shared Function SetReferenzIndikator(ByVal bereichID As String, ByVal itemID As String, ByVal value As String, _
                                                ByVal connectString As String) As String
      Dim strResult As String
      strResult = SetValue("REGGRP_" & bereichID, itemID, DefTbl.OPTION2, value, connectString)
      SetReferenzIndikator = strResult
    End Function
#End Region

#Region "Shared Sub SetX..."
    ''' <summary>
    ''' Updates one column of one code. The column name is joined into the SQL text, so feldName
    ''' must be an existing column name. The value, group and ID travel as the parameters WERT,
    ''' GRUPPE and ID. Returns the helper's error text.
    ''' </summary>
    Private Shared Function SetValue(ByVal gruppeID As String, ByVal strID As String, ByVal feldName As String, ByVal feldWert As String, _
                                     ByVal connectString As String) As String
      Dim result As DbOperationResult
      Dim sql As String
      sql = "UPDATE " & cTableName
      sql = sql & " SET " & feldName & "=@WERT"
      sql = sql & " WHERE GRUPPE=@GRUPPE"
      sql = sql & " AND ID=@ID"
      result = ExecuteSqlCommand(sql, connectString, pt, CollectDataColumns(cTableName, New String() {"WERT", DefTbl.GRUPPE, DefTbl.ID}, New String() {feldWert, gruppeID, strID}))
      SetValue = result.ErrorMessage
    End Function
#End Region

#Region "Sub Rename/Löschen/Entfernen"

    ''' <summary>
    ''' Reverse lookup: returns the ID whose column feldName holds feldValue within group gruppe.
    ''' Any empty argument returns "" before the database is asked. feldName becomes part of the SQL
    ''' text, while the value is a parameter. When several rows match, the result is whatever
    ''' GetSingleStringValue yields for them.
    ''' </summary>
    Public Shared Function ID(ByVal gruppe As String, ByVal feldName As String, ByVal feldValue As String, ByVal connectString As String) As String
      Dim idWert As String = ""
      If gruppe.Length = 0 Or feldName.Length = 0 Or feldValue.Length = 0 Then
        Return idWert
      End If

      Dim sql As String
      sql = "SELECT ID"
      sql = sql & " FROM " & cTableName
      sql = sql & " WHERE GRUPPE=@GRUPPE"
      sql = sql & " AND " & feldName & "=@WERT"

      idWert = GetSingleStringValue(sql, CollectDataColumns(cTableName, New String() {DefTbl.GRUPPE, "WERT"}, New String() {gruppe, feldValue}), connectString, pt)
      Return idWert
    End Function

    ''' <summary>
    ''' Works on an already loaded table with ID and OPTION1 columns. Exactly one row with that ID
    ''' must match, otherwise the result is 0; the row's OPTION1 is converted with
    ''' Validation.ToSingle.
    ''' </summary>
    Public Shared ReadOnly Property SatzMST(ByVal recordID As String, ByVal dt As DataTable) As Single
      Get
        Dim wert As Single = 0
        If Not dt Is Nothing Then
          Dim strFilter As String = "ID='" & recordID & "'"
          Dim dr() As DataRow = dt.Select(strFilter)
          If dr.Length = 1 Then
            wert = Validation.ToSingle(dr(0)(DefTbl.OPTION1))
          End If
        End If
        Return wert
      End Get
    End Property

    ''' <summary>
    ''' Renames a code and carries the new ID into the columns of other tables that store it. The
    ''' steps run in order: check the three arguments, refuse a new ID already used in the group,
    ''' change the code row itself, then run the group's cascade. The result has two slots, a German
    ''' message in slot 0 and the database error in slot 1, both "" on success. The first failing
    ''' statement stops the sequence, and its table is named in the message.
    ''' </summary>
    Public Shared Function Rename(ByVal vGruppe As String, ByVal ID_Old As String, ByVal ID_New As String, ByVal connectString As String) As String()
      Dim message(1) As String
      message(0) = ""
      message(1) = ""
      If vGruppe.Length = 0 Then
        message(0) = "GRUPPE nicht definiert"
        Return message
      End If
      If ID_Old.Length = 0 Then
        message(0) = "ID ALT nicht definiert"
        Return message
      End If
      If ID_New.Length = 0 Then
        message(0) = "ID NEU nicht definiert"
        Return message
      End If

      ' A temporary Item is built only to reuse IsAdded's key check for the new ID within the same
      ' group.
      Dim internItem As Item = New Item
      internItem.ID = ID_New
      internItem.Gruppe = vGruppe
      Dim fehlerTxt As String = internItem.IsAdded(connectString)
      If fehlerTxt.Length <> 0 Then
        message(0) = fehlerTxt
        Return message
      End If

      Dim sql As String
      ' One parameter set, ID_NEW, ID_OLD and GRUPPE, is built against the code table and reused
      ' by almost every cascade statement, including those on other tables. Statements that do not
      ' mention @GRUPPE leave that parameter unused.
      Dim keyColumns() As DataColumn = CollectDataColumns(cTableName, New String() {"ID_NEW", "ID_OLD", DefTbl.GRUPPE}, New String() {ID_New, ID_Old, vGruppe})

      sql = "UPDATE " & cTableName
      sql = sql & " SET ID=@ID_NEW"
      sql = sql & " WHERE ID=@ID_OLD"
      sql = sql & " And GRUPPE=@GRUPPE"
      Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
      If result.ErrorMessage.Length <> 0 Then
        message(0) = "Rename: ID konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
        message(1) = result.ErrorMessage
        Return message
      End If

      ' tbl starts with six slots. The branches either replace it with an array literal or fill
      ' only tbl(0).
      Dim tbl(5) As String
      Dim ix As Integer
      Dim columnName As String
      ' REGGRP_ groups exist per area. Substring(7) removes the seven characters of REGGRP_, so
      ' renaming in group REGGRP_EF changes Pendenz rows whose BEREICH is EF. This statement needs
      ' its own parameter set because it adds BEREICH.
      If vGruppe.StartsWith("REGGRP_") Then
        ' Most cascade steps run only when DbTableExists reports the table, so installations
        ' without that table skip the step instead of failing. A few branches below update their
        ' tables without this test.
        If DbTableExists("Pendenz", connectString, pt, "LC") Then
          sql = "Update Pendenz"
          sql = sql & " Set GRUPPE=@ID_NEW"
          sql = sql & " Where GRUPPE=@ID_OLD"
          sql = sql & " And BEREICH=@BEREICH"
          result = ExecuteSqlCommand(sql, connectString, pt, CollectDataColumns("Pendenz", New String() {"ID_NEW", "ID_OLD", "BEREICH"}, New String() {ID_New, ID_Old, vGruppe.Substring(7)}))
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GRUPPE konnte in der Tabelle Pendenz nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "TAXID" Then
        ' The six tables are updated in turn, and the loop stops at the first failure.
        tbl = {"Stamm", "Faktura", "Buchung", "InventarBuch", "ProjBuchung", "FibuBuchung"}
        For ix = 0 To tbl.Length - 1
          If DbTableExists(tbl(ix), connectString, pt, "LC") Then
            sql = "Update " & tbl(ix)
            sql = sql & " Set TAXID=@ID_NEW"
            sql = sql & " Where TAXID=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: TAXID konnte in der Tabelle " & tbl(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "GEBBEREICH" OrElse vGruppe = "GEBKLASSE" Then
        ' One table serves both groups: GEBBEREICH values sit in GRUPPE1 of GebKlasse and
        ' GEBKLASSE values in HRMKLASSE.
        tbl(0) = "GebKlasse"
        If DbTableExists(tbl(0), connectString, pt, "LC") Then
          columnName = "GRUPPE1"
          If vGruppe = "GEBKLASSE" Then
            columnName = "HRMKLASSE"
          End If
          sql = "UPDATE " & tbl(0)
          sql = sql & " SET " & columnName & "=@ID_NEW"
          sql = sql & " WHERE " & columnName & "=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: " & columnName & " konnte in der Tabelle " & tbl(0) & " nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "STDPLAN" Then
        ' STDPLAN is renamed in three tables without existence checks. In StammJahr, only rows
        ' with TYP M are touched.
        sql = "Update SollStd"
        sql = sql & " Set ID=@ID_NEW"
        sql = sql & " Where ID=@ID_OLD"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: ID konnte in der Tabelle SollStd nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        sql = "Update StdZuschlag"
        sql = sql & " Set STDPLAN=@ID_NEW"
        sql = sql & " Where STDPLAN=@ID_OLD"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: STDPLAN konnte in der Tabelle StdZuschlag nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        sql = "Update StammJahr"
        sql = sql & " Set STDPLAN=@ID_NEW"
        sql = sql & " Where STDPLAN=@ID_OLD"
        sql = sql & " And TYP='M'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: STDPLAN konnte in der Tabelle StammJahr nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "ORGANKLASSE" Then
        If DbTableExists("Org_Organe", connectString, pt, "LC") Then
          sql = "Update Org_Organe"
          sql = sql & " Set GRUPPE=@ID_NEW"
          sql = sql & " Where GRUPPE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GRUPPE konnte in der Tabelle Org_Organe nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "KALENDER" Then
        ' tbl and fldName are parallel arrays: index ix pairs SollStdDt with ID, SollStd with
        ' KALENDER and KPunkt with KALENDER_ID. Both arrays must be changed together.
        tbl = {"SollStdDt", "SollStd", "KPunkt"}
        Dim fldName() As String = {"ID", "KALENDER", "KALENDER_ID"}
        For ix = 0 To tbl.Length - 1
          If DbTableExists(tbl(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tbl(ix)
            sql = sql & " SET " & fldName(ix) & "=@ID_NEW"
            sql = sql & " Where " & fldName(ix) & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & fldName(ix) & " konnte in der Tabelle " & tbl(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "THEMA" Then
        tbl = {"RaumBelegt", "Portal_Events"}
        Dim fldName() As String = {"THEMA", "THEMA"}
        For ix = 0 To tbl.Length - 1
          If DbTableExists(tbl(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tbl(ix)
            sql = sql & " SET " & fldName(ix) & "=@ID_NEW"
            sql = sql & " Where " & fldName(ix) & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & fldName(ix) & " konnte in der Tabelle " & tbl(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "KFARBE" Then
        tbl = {"Jumbo"}
        Dim fldName() As String = {"GRUPPE_ID"}
        For ix = 0 To tbl.Length - 1
          If DbTableExists(tbl(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tbl(ix)
            sql = sql & " SET " & fldName(ix) & "=@ID_NEW"
            sql = sql & " Where " & fldName(ix) & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & fldName(ix) & " konnte in der Tabelle " & tbl(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "KTOKLASSE" Then
        ' Stamm stores different codes in the same GRUPPE columns and tells them apart by TYP. The
        ' TYP condition in this and the following Stamm updates limits each rename to the rows of
        ' its own group. Without it, a KTOGRUPPE rename (GRUPPE1, TYP K) would also change
        ' KTOKREIS rows (GRUPPE1, TYP Y) or BFSARBEIT rows (GRUPPE1, TYP C) holding the same
        ' value.
        sql = "UPDATE Stamm"
        sql = sql & " SET GRUPPE2=@ID_NEW"
        sql = sql & " Where GRUPPE2=@ID_OLD"
        sql = sql & " And TYP='K'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE2 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        sql = "UPDATE Sollzeit"
        sql = sql & " SET ZEITGRUPPE=@ID_NEW"
        sql = sql & " Where ZEITGRUPPE=@ID_OLD"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: ZEITGRUPPE konnte in der Tabelle Sollzeit nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "ROLLE" Then
        ' ROLLE IDs are stored in Portal_Users.GRUPPE and Zugriff.UserID; neither update checks
        ' that its table exists.
        sql = "Update Portal_Users"
        sql = sql & " Set GRUPPE=@ID_NEW"
        sql = sql & " Where GRUPPE=@ID_OLD"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE konnte in der Tabelle Portal_Users nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        sql = "Update Zugriff"
        sql = sql & " Set UserID=@ID_NEW"
        sql = sql & " Where UserID=@ID_OLD"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: UserID konnte in der Tabelle Zugriff nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "KTOGRUPPE" Then
        sql = "Update Stamm"
        sql = sql & " Set GRUPPE1=@ID_NEW"
        sql = sql & " Where GRUPPE1=@ID_OLD"
        sql = sql & " And TYP='K'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE1 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "WE" Then
        sql = "Update Stamm"
        sql = sql & " Set ME=@ID_NEW"
        sql = sql & " Where ME=@ID_OLD"
        sql = sql & " And TYP='Y'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: ME konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "KTOKREIS" Then
        sql = "Update Stamm"
        sql = sql & " Set GRUPPE1=@ID_NEW"
        sql = sql & " Where GRUPPE1=@ID_OLD"
        sql = sql & " And TYP='Y'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE1 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "KTOBEREICH" Then
        sql = "Update Stamm"
        sql = sql & " Set GRUPPE3=@ID_NEW"
        sql = sql & " Where GRUPPE3=@ID_OLD"
        sql = sql & " And TYP='Y'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE3 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "KTOZUORD" Then
        sql = "Update Stamm"
        sql = sql & " Set GRUPPE4=@ID_NEW"
        sql = sql & " Where GRUPPE4=@ID_OLD"
        sql = sql & " And TYP='Y'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE4 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "KTOCODE" Then
        sql = "Update Stamm"
        sql = sql & " Set VCODE=@ID_NEW"
        sql = sql & " Where VCODE=@ID_OLD"
        sql = sql & " And TYP='Y'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: VCODE konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "BFSARBEIT" Then
        sql = "Update Stamm"
        sql = sql & " Set GRUPPE1=@ID_NEW"
        sql = sql & " Where GRUPPE1=@ID_OLD"
        sql = sql & " And TYP='C'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE1 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "BUCHTYP" Then
        sql = "Update Buchung"
        sql = sql & " Set TYP=@ID_NEW"
        sql = sql & " Where TYP=@ID_OLD"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: TYP konnte in der Tabelle Buchung nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If

      ElseIf vGruppe = "ME" Then
        ' ME codes are stored in Stamm for TYP E, N, G and D, in Faktura and Buchung, and in the
        ' two PREIS_EINHEIT columns of Portal_Events. Each of those later tables is updated only
        ' when it exists.
        columnName = "ME"
        sql = "UPDATE Stamm"
        sql = sql & " SET " & columnName & "=@ID_NEW"
        sql = sql & " WHERE " & columnName & "=@ID_OLD"
        sql = sql & " And TYP In ('E','N','G','D')"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: " & columnName & " konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        If DbTableExists("Faktura", connectString, pt, "LC") Then
          sql = "UPDATE Faktura"
          sql = sql & " SET " & columnName & "=@ID_NEW"
          sql = sql & " WHERE " & columnName & "=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: " & columnName & " konnte in der Tabelle Faktura nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

        If vGruppe = "ME" Then
          If DbTableExists("Buchung", connectString, pt, "LC") Then
            sql = "UPDATE Buchung"
            sql = sql & " SET " & columnName & "=@ID_NEW"
            sql = sql & " WHERE " & columnName & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & columnName & " konnte in der Tabelle Buchung nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If

          If DbTableExists("Portal_Events", connectString, pt, "LC") Then
            ' loopcount builds the column names PREIS_EINHEIT1 and PREIS_EINHEIT2, with one update
            ' each.
            For loopcount As Integer = 1 To 2
              sql = "UPDATE Portal_Events"
              sql = sql & " SET PREIS_EINHEIT" & loopcount.ToString & "=@ID_NEW"
              sql = sql & " WHERE PREIS_EINHEIT" & loopcount.ToString & "=@ID_OLD"
              result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
              If result.ErrorMessage.Length <> 0 Then
                message(0) = "Rename: PREIS_EINHEIT" & loopcount.ToString & " konnte in der Tabelle Portal_Events nicht aktualisiert werden."
                message(1) = result.ErrorMessage
                Return message
              End If
            Next
          End If
        End If

      ElseIf vGruppe = "ADRART" Then
        ' Address type codes are stored as TYP in three address tables, and each table is updated
        ' only when it exists.
        Dim tblNames(2) As String
        tblNames(0) = "Adresse"
        tblNames(1) = "PenAdr"
        tblNames(2) = "PendenzAdr"

        For ix = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tblNames(ix)
            sql = sql & " Set TYP=@ID_NEW"
            sql = sql & " Where TYP=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: TYP konnte in der Tabelle " & tblNames(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "REFERENZ" Then
        If DbTableExists("Adresse", connectString, pt, "LC") Then
          sql = "UPDATE Adresse"
          sql = sql & " Set REFERENZ=@ID_NEW"
          sql = sql & " Where REFERENZ=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: REFERENZ konnte in der Tabelle Adresse nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "KONZERN" Then
        If DbTableExists("Adresse", connectString, pt, "LC") Then
          sql = "UPDATE Adresse"
          sql = sql & " Set KONZERN=@ID_NEW"
          sql = sql & " Where KONZERN=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: KONZERN konnte in der Tabelle Adresse nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "ABRANCHE" Then
        tbl = {"Adresse"}
        For ix = 0 To tbl.Length - 1
          If DbTableExists(tbl(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tbl(ix)
            sql = sql & " SET BRANCHE=@ID_NEW"
            sql = sql & " WHERE BRANCHE=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: BRANCHE konnte in der Tabelle " & tbl(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next

      ElseIf vGruppe = "ZIVILSTAND" Then
        If DbTableExists("Adresse", connectString, pt, "LC") Then
          sql = "UPDATE Adresse"
          sql = sql & " SET ZIVILSTAND=@ID_NEW"
          sql = sql & " WHERE ZIVILSTAND=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: ZIVILSTAND konnte in der Tabelle Adresse nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "KONFESSION" Then
        If DbTableExists("Adresse", connectString, pt, "LC") Then
          columnName = "KONFESSION"
          sql = "UPDATE Adresse"
          sql = sql & " SET " & columnName & "=@ID_NEW"
          sql = sql & " WHERE " & columnName & "=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: " & columnName & " konnte in der Tabelle Adresse nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "QBETREFF" Then
        If DbTableExists("QmsPendenz", connectString, pt, "LC") Then
          columnName = "BETREFF"
          sql = "UPDATE QmsPendenz"
          sql = sql & " SET " & columnName & "=@ID_NEW"
          sql = sql & " WHERE " & columnName & "=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: " & columnName & " konnte in der Tabelle QmsPendenz nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("Stamm", connectString, pt, "LC") Then
          columnName = "GRUPPE4"
          sql = "UPDATE Stamm"
          sql = sql & " SET " & columnName & "=@ID_NEW"
          sql = sql & " WHERE " & columnName & "=@ID_OLD"
          sql = sql & " AND TYP='F'"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: " & columnName & " konnte in der Tabelle Stamm nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "VERTEILER" Then
        ' tblNames and fldNames are parallel arrays of 18 entries. Index ix names a table and the
        ' column in it that holds a VERTEILER ID. A table may appear twice with different columns:
        ' QmsPendenz with EMPFANG and INFOAN, and Objekt with VERANTW and HAUSWARTUNG. Bereich
        ' rows are limited to MODUL PEKO, and the code table's own entry is limited to QBETREFF
        ' rows, whose OPTION3 holds the ID.
        Dim tblNames() As String = {"Bereich", "Pendenz", "PendenzPos", "PenKopf", _
                                    "PenPos", "Portal_Handbuch", "Prozess", "QmsPendenz", _
                                    "QmsPendenz", cTableName, "KPunkt", "KeyPlan", _
                                    "Inventar", "Raum", "Objekt", "Objekt", _
                                    "Vertrag", "ProjTermin"}
        Dim fldNames() As String = {"KONTO2", "REGORT", "VERANTW", "REGORT", _
                                    "VERANTW", "REGORT", "VERANTW", "EMPFANG", _
                                    "INFOAN", "OPTION3", "VERANTW", "VERANTW", _
                                    "VERANTW", "ADRESSID_HW", "VERANTW", "HAUSWARTUNG", _
                                    "VERANTW", "VERANTW"}
        For ix = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tblNames(ix)
            sql = sql & " SET " & fldNames(ix) & "=@ID_NEW"
            sql = sql & " WHERE " & fldNames(ix) & "=@ID_OLD"
            If tblNames(ix) = "Bereich" Then
              sql = sql & " And MODUL='PEKO'"
            ElseIf tblNames(ix) = cTableName Then
              sql = sql & " And GRUPPE='QBETREFF'"
            End If
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & fldNames(ix) & " konnte in der Tabelle " & tblNames(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix
        ' Other VERTEILER rows may name this one in OPTION2, which the error message calls the
        ' Stellvertretung; those references are renamed too.
        sql = "UPDATE " & cTableName
        sql = sql & " SET " & DefTbl.OPTION2 & "=@ID_NEW"
        sql = sql & " WHERE " & DefTbl.OPTION2 & "=@ID_OLD"
        sql = sql & " And GRUPPE='VERTEILER'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: Stellvertretung (OPTION2) konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        ' The workflow table has two recipient columns, and each is updated by its own statement.
        Dim tblName As String = "VertragWorkflow"
        If DbTableExists(tblName, connectString, pt, "LC") Then
          Dim colNames() As String = {"Recipient", "Recipient2"}
          For ixx As Integer = 0 To colNames.Length - 1
            sql = "UPDATE " & tblName
            sql = sql & " SET " & colNames(ixx) & "=@ID_NEW"
            sql = sql & " WHERE " & colNames(ixx) & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & colNames(ixx) & " konnte in der Tabelle " & tblName & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          Next
        End If
        ' A second pass handles columns that hold several IDs separated by semicolons:
        ' KPunkt.VERTEILER, Portal_Events.VERANTW, Raum.VERTEILER, Raum.VERANTW and OPTION2 of
        ' RAUMART codes. LIKE finds candidate rows; each value is then split, and only whole
        ' tokens equal to ID_Old are replaced. Each row is written back by its own key: MODUL,
        ' BEREICH and ID for KPunkt, ItemID for Portal_Events, and ID elsewhere.
        tblNames = {"KPunkt", "Portal_Events", "Raum", "Raum", cTableName}
        fldNames = {"VERTEILER", "VERANTW", "VERTEILER", "VERANTW", "OPTION2"}
        For ix = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sql = "SELECT " & fldNames(ix)
            If tblNames(ix) = "KPunkt" Then
              sql = sql & ", ID, MODUL, BEREICH"
            ElseIf tblNames(ix) = "Portal_Events" Then
              sql = sql & ", ItemID"
            Else
              sql = sql & ", ID"
            End If
            sql = sql & " FROM " & tblNames(ix)
            sql = sql & " WHERE " & fldNames(ix) & " Like '%' + @ID_OLD + '%'"
            If tblNames(ix) = cTableName And fldNames(ix) = "OPTION2" Then
              sql = sql & " AND GRUPPE='RAUMART'"
            End If
            Dim dt As DataTable = GetData(sql, keyColumns, connectString, pt)
            If Not dt Is Nothing Then
              ' Cleared so that the check after the row loop reflects only the updates made to
              ' this table.
              result.ErrorMessage = ""
              For Each dr As DataRow In dt.Rows
                Dim strWert As String = Format.ToString(dr(fldNames(ix)))
                If strWert.Length <> 0 Then
                  ' Example: renaming AB to NEU splits AB;ABC;X into the tokens AB, ABC and X,
                  ' which are rebuilt as NEU;ABC;X. A row that LIKE matched only through ABC is
                  ' written back with its value unchanged.
                  Dim arr() As String = strWert.Split(";"c)
                  Dim val_New As String = ""
                  For iy As Integer = 0 To arr.Length - 1
                    If arr(iy) = ID_Old Then
                      val_New = val_New & ID_New & ";"
                    Else
                      val_New = val_New & arr(iy) & ";"
                    End If
                  Next iy
                  ' Every token was followed by a semicolon, so the last one is removed. strWert
                  ' is non-empty here, so val_New always has at least one character to drop.
                  val_New = val_New.Substring(0, val_New.Length - 1)
                  Dim rowArgs As New List(Of GetDataColumnResult)
                  rowArgs.Add(GetDataColumn("WERT", val_New, False))
                  sql = "UPDATE " & tblNames(ix)
                  sql = sql & " SET " & fldNames(ix) & "=@WERT"
                  If tblNames(ix) = "KPunkt" Then
                    sql = sql & " WHERE MODUL=@MODUL"
                    sql = sql & " And BEREICH=@BEREICH"
                    sql = sql & " And ID=@ID"
                    rowArgs.Add(GetDataColumn("MODUL", Format.ToString(dr("MODUL")), False))
                    rowArgs.Add(GetDataColumn("BEREICH", Format.ToString(dr("BEREICH")), False))
                    rowArgs.Add(GetDataColumn("ID", Format.ToString(dr("ID")), False))
                  ElseIf tblNames(ix) = "Portal_Events" Then
                    sql = sql & " WHERE ItemID=@ItemID"
                    rowArgs.Add(GetDataColumn("ItemID", Format.ToString(dr("ItemID")), False))
                  Else
                    sql = sql & " WHERE ID=@ID"
                    rowArgs.Add(GetDataColumn("ID", Format.ToString(dr("ID")), False))
                    If tblNames(ix) = cTableName And fldNames(ix) = "OPTION2" Then
                      sql = sql & " AND GRUPPE='RAUMART'"
                    End If
                  End If
                  ' Each row update gets its own parameter list built from rowArgs, because the
                  ' key columns differ per table. The first failing row ends the row loop.
                  result = ExecuteSqlCommand(sql, connectString, pt, CollectKeyColumns(rowArgs))
                  If result.ErrorMessage.Length <> 0 Then
                    Exit For
                  End If
                End If
              Next
              If result.ErrorMessage.Length <> 0 Then
                message(0) = "Rename: Personenrolle konnte in der Tabelle " & tblNames(ix) & " nicht aktualisiert werden."
                message(1) = result.ErrorMessage
                Return message
              End If
            End If
          End If
        Next ix

      ElseIf vGruppe = "PROPAGANDIST" Then
        ' Again parallel arrays: PROPAGANDIST values are kept in Portal_Events.PROPAGANDIST and
        ' Jumbo.USER_ID.
        Dim tblNames() As String = {"Portal_Events", "Jumbo"}
        Dim fldNames() As String = {"PROPAGANDIST", "USER_ID"}
        For ix = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tblNames(ix)
            sql = sql & " SET " & fldNames(ix) & "=@ID_NEW"
            sql = sql & " WHERE " & fldNames(ix) & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & fldNames(ix) & " konnte in der Tabelle " & tblNames(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "EVENTMEMBERSTATUS" Then
        If DbTableExists("Portal_EventMembers", connectString, pt, "LC") Then
          sql = "UPDATE Portal_EventMembers"
          sql = sql & " SET STATUS_CD=@ID_NEW"
          sql = sql & " WHERE STATUS_CD=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: STATUS_CD konnte in der Tabelle Portal_EventMembers nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "GESTPLAN" Then
        ' Each GESTPLAN table is checked and updated separately, so an installation with only one
        ' of them still has the rename applied there.
        If DbTableExists("PenKopf", connectString, pt, "LC") Then
          sql = "Update PenKopf"
          sql = sql & " Set GESTPLAN=@ID_NEW"
          sql = sql & " Where GESTPLAN=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GESTPLAN konnte in der Tabelle PenKopf nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("Parzelle", connectString, pt, "LC") Then
          sql = "Update Parzelle"
          sql = sql & " Set GESTPLAN=@ID_NEW"
          sql = sql & " Where GESTPLAN=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GESTPLAN konnte in der Tabelle Parzelle nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "BAUAUFGABE" Then
        sql = "Update Stamm"
        sql = sql & " Set GRUPPE2=@ID_NEW"
        sql = sql & " Where GRUPPE2=@ID_OLD"
        sql = sql & " And TYP='N'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: GRUPPE2 konnte in der Tabelle Stamm nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        If DbTableExists("KPunkt", connectString, pt, "LC") Then
          sql = "Update KPunkt"
          sql = sql & " SET AUFGABE=@ID_NEW"
          sql = sql & " WHERE AUFGABE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: AUFGABE konnte in der Tabelle KPunkt nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("PenAufgabe", connectString, pt, "LC") Then
          sql = "Update PenAufgabe"
          sql = sql & " Set ID=@ID_NEW"
          sql = sql & " Where ID=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: ID konnte in der Tabelle PenAufgabe nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "REGGDE" Then
        If DbTableExists("Adresse", connectString, pt, "LC") Then
          sql = "Update Adresse"
          sql = sql & " Set AREAID=@ID_NEW"
          sql = sql & " Where AREAID=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: AREAID konnte in der Tabelle Adresse nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("Pendenz", connectString, pt, "LC") Then
          sql = "Update Pendenz"
          sql = sql & " Set GEMEINDE=@ID_NEW"
          sql = sql & " Where GEMEINDE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GEMEINDE konnte in der Tabelle Pendenz nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "REGPLAN" Then
        If DbTableExists("Pendenz", connectString, pt, "LC") Then
          sql = "Update Pendenz"
          sql = sql & " Set REGNRHRM=@ID_NEW"
          sql = sql & " Where REGNRHRM=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: REGNRHRM konnte in der Tabelle Pendenz nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("PenKopf", connectString, pt, "LC") Then
          sql = "Update PenKopf"
          sql = sql & " Set REGNRHRM=@ID_NEW"
          sql = sql & " Where REGNRHRM=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: REGNRHRM konnte in der Tabelle PenKopf nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "ANSTOSSPLAN" Then
        If DbTableExists("Anstoss", connectString, pt, "LC") Then
          sql = "Update Anstoss"
          sql = sql & " Set ANSTOSSPLAN=@ID_NEW"
          sql = sql & " Where ANSTOSSPLAN=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: ANSTOSSPLAN konnte in der Tabelle Anstoss nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("PenKopf", connectString, pt, "LC") Then
          sql = "Update PenKopf"
          sql = sql & " Set ANSTOSSPLAN=@ID_NEW"
          sql = sql & " Where ANSTOSSPLAN=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: ANSTOSSPLAN konnte in der Tabelle PenKopf nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "STANDORT" Then
        Dim tblNames() As String = {"Raum", "Inventar"}
        Dim fldNames() As String = {"STANDORT", "STANDORT"}
        For ix = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sql = "UPDATE " & tblNames(ix)
            sql = sql & " SET " & fldNames(ix) & "=@ID_NEW"
            sql = sql & " WHERE " & fldNames(ix) & "=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: " & fldNames(ix) & " konnte in der Tabelle " & tblNames(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "INVGRUPPE" Then
        If DbTableExists("Inventar", connectString, pt, "LC") Then
          sql = "Update Inventar"
          sql = sql & " Set GRUPPE=@ID_NEW"
          sql = sql & " Where GRUPPE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GRUPPE konnte in der Tabelle Inventar nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "INVKATEGORIE" Then
        If DbTableExists("Inventar", connectString, pt, "LC") Then
          sql = "Update Inventar"
          sql = sql & " Set HAUPTGRUPPE=@ID_NEW"
          sql = sql & " Where HAUPTGRUPPE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: HAUPTGRUPPE konnte in der Tabelle Inventar nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "GRABART" OrElse vGruppe = "FRSEKTOR" Then
        ' GRABART and FRSEKTOR codes are both stored in the Grab table, in the columns GRABART and
        ' SEKTOR.
        columnName = "GRABART"
        If vGruppe = "FRSEKTOR" Then
          columnName = "SEKTOR"
        End If
        tbl(0) = "Grab"
        If DbTableExists(tbl(0), connectString, pt, "LC") Then
          sql = "UPDATE " & tbl(0)
          sql = sql & " SET " & columnName & "=@ID_NEW"
          sql = sql & " WHERE " & columnName & "=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: " & columnName & " konnte in der Tabelle " & tbl(0) & " nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "VERWANDT" Then
        If DbTableExists("PendenzAdr", connectString, pt, "LC") Then
          sql = "UPDATE PendenzAdr"
          sql = sql & " SET GRUPPE=@ID_NEW"
          sql = sql & " WHERE GRUPPE=@ID_OLD"
          sql = sql & " And BEREICH='TO'"
          sql = sql & " And TYP In ('E','V')"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename GRUPPE konnte in der Tabelle PendenzAdr nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("AdrGruppe", connectString, pt, "LC") Then
          sql = "UPDATE AdrGruppe"
          sql = sql & " SET GRUPPE=@ID_NEW"
          sql = sql & " WHERE GRUPPE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename GRUPPE konnte in der Tabelle AdrGruppe nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "ORGEINHEIT" Then
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sql = "Update Meldung"
          sql = sql & " Set BEREICH=@ID_NEW"
          sql = sql & " Where BEREICH=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: BEREICH konnte in der Tabelle Meldung nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "QMSKONTO" Then
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sql = "Update Meldung"
          sql = sql & " Set KONTO=@ID_NEW"
          sql = sql & " Where KONTO=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: KONTO konnte in der Tabelle Meldung nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "QKARTE" Then
        ' QINDIKATOR codes store their card ID in OPTION1, the column ToList filters on for
        ' QINDIKATOR when given a referenzID. Renaming a QKARTE code therefore updates those rows
        ' first, followed by the Meldung and cockpit references.
        sql = "Update " & cTableName
        sql = sql & " Set " & DefTbl.OPTION1 & "=@ID_NEW"
        sql = sql & " Where " & DefTbl.OPTION1 & "=@ID_OLD"
        sql = sql & " And GRUPPE='QINDIKATOR'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: OPTION1 konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sql = "Update Meldung"
          sql = sql & " Set KARTE=@ID_NEW"
          sql = sql & " Where KARTE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: KARTE konnte in der Tabelle Meldung nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("cfCockpitZeile", connectString, pt, "LC") Then
          sql = "Update cfCockpitZeile"
          sql = sql & " Set CKARTE=@ID_NEW"
          sql = sql & " Where CKARTE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: CKARTE konnte in der Tabelle cfCockpitZeile nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If
        If DbTableExists("cfCockpitData", connectString, pt, "LC") Then
          sql = "Update cfCockpitData"
          sql = sql & " Set CKARTE=@ID_NEW"
          sql = sql & " Where CKARTE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: CKARTE konnte in der Tabelle cfCockpitData nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "QINDIKATOR" Then
        ' QMSKONTO codes hold their indicator ID in OPTION1 in the same way. Renaming a QINDIKATOR
        ' code updates them first, then Meldung.INDIKATOR.
        sql = "Update " & cTableName
        sql = sql & " Set " & DefTbl.OPTION1 & "=@ID_NEW"
        sql = sql & " Where " & DefTbl.OPTION1 & "=@ID_OLD"
        sql = sql & " And GRUPPE='QMSKONTO'"
        result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
        If result.ErrorMessage.Length <> 0 Then
          message(0) = "Rename: OPTION1 konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
          message(1) = result.ErrorMessage
          Return message
        End If
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sql = "Update Meldung"
          sql = sql & " Set INDIKATOR=@ID_NEW"
          sql = sql & " Where INDIKATOR=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: INDIKATOR konnte in der Tabelle Meldung nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "HSTGRUND" Then
        If DbTableExists("PendenzTagebuch", connectString, pt, "LC") Then
          sql = "Update PendenzTagebuch"
          sql = sql & " Set ART=@ID_NEW"
          sql = sql & " Where ART=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: ART konnte in der Tabelle PendenzTagebuch nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "HSTBEFREIUNG" OrElse vGruppe = "GGSTBEFREIUNG" Then
        If DbTableExists("PendenzTagebuch", connectString, pt, "LC") Then
          sql = "Update PendenzTagebuch"
          sql = sql & " Set BEFREIUNG=@ID_NEW"
          sql = sql & " Where BEFREIUNG=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: BEFREIUNG konnte in der Tabelle PendenzTagebuch nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "DOCREGISTER" Then
        If DbTableExists("Portal_Handbuch", connectString, pt, "LC") Then
          sql = "UPDATE Portal_Handbuch"
          sql = sql & " SET GRUPPE=@ID_NEW"
          sql = sql & " WHERE + GRUPPE=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: GRUPPE konnte in der Tabelle Portal_Handbuch nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      ElseIf vGruppe = "DOCGRUPPE" Then
        ' Document type codes are stored as TYP in four document tables, and each missing table is
        ' skipped.
        Dim tblNames() As String = {"PenDok", "PendenzDok", "InventarDok", "AdresseDok"}
        For ix = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sql = "Update " & tblNames(ix)
            sql = sql & " Set TYP=@ID_NEW"
            sql = sql & " Where TYP=@ID_OLD"
            result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
            If result.ErrorMessage.Length <> 0 Then
              message(0) = "Rename: TYP konnte in der Tabelle " & tblNames(ix) & " nicht aktualisiert werden."
              message(1) = result.ErrorMessage
              Return message
            End If
          End If
        Next ix

      ElseIf vGruppe = "HEIZENERGIE" Then
        If DbTableExists("GebTeile", connectString, pt, "LC") Then
          sql = "Update GebTeile"
          sql = sql & " SET CODE1=@ID_NEW"
          sql = sql & " WHERE CODE1=@ID_OLD"
          result = ExecuteSqlCommand(sql, connectString, pt, keyColumns)
          If result.ErrorMessage.Length <> 0 Then
            message(0) = "Rename: CODE1 konnte in der Tabelle GebTeile nicht aktualisiert werden."
            message(1) = result.ErrorMessage
            Return message
          End If
        End If

      End If

      ' Also reached for groups without a cascade branch; then only the code row itself is renamed
      ' and both message slots are "".
      Return message
    End Function

    ''' <summary>
    ''' Creates a code with default values and returns Save's error text. For BUCHJ, the text
    ''' becomes Buchungsjahr followed by the ID, and OPTION1 is set to J, which
    ''' BuchungsJahrIstGesperrt reads as locked. No existence check is made here; Basiscodes makes
    ''' its own through IsExisting.
    ''' </summary>
    Public Shared Function Add(ByVal strGruppe As String, ByVal strID As String, ByVal benutzerID As String, ByVal connectString As String) As String
      If strGruppe.Length = 0 Then
        Return "GRUPPE nicht definiert."
      End If
      If strID.Length = 0 Then
        Return "ID nicht definiert"
      End If
      Dim oNew As Item = New Item
      oNew.Gruppe = strGruppe
      oNew.ID = strID
      If strGruppe = "BUCHJ" Then
        oNew.Bezeichnung = "Buchungsjahr " & strID
        oNew.Option1 = "J"
      End If
      Add = oNew.Save(benutzerID, connectString)
    End Function
    ''' <summary>
    ''' Löscht einen Code.
    ''' </summary>
    ''' <param name="strGruppe"></param>
    ''' <value>GruppenID als String</value>
    ''' <param name="strID"></param>
    ''' <value>CodeID als String</value>
    ''' <param name="connectString"></param>
    ''' <value>Die auszuwertende ConnectString.</value>
    ''' <returns> Ein String-Array mit Meldung und Fehlertext.</returns>
    ''' <remarks></remarks>
    Public Shared Function Delete(ByVal strGruppe As String, ByVal strID As String, ByVal connectString As String) As String()
      ' Deletes a code unless another table still refers to it. Returns the same two-slot layout
      ' as Rename: message in slot 0, database error in slot 1, both "" on success. Groups that
      ' HasReferenzItems does not handle are deleted without any check.
      Dim message(1) As String
      message(0) = ""
      message(1) = ""
      If strGruppe.Length = 0 Then
        message(0) = "GRUPPE nicht definiert"
        Return message
      End If
      If strID.Length = 0 Then
        message(0) = "ID nicht definiert"
        Return message
      End If

      If HasReferenzItems(strGruppe, strID, connectString) Then
        message(0) = "Bei Code " & strID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
        Return message
      End If

      Dim Columns() As String = New String() {DefTbl.GRUPPE, DefTbl.ID}
      Dim Values() As String = New String() {strGruppe, strID}

      Dim iResult As DbOperationResult = DeleteRow(cTableName, Columns, Values, connectString, pt)
      If iResult.ErrorMessage.Length <> 0 Then
        message(0) = strID & " konnte nicht gelöscht werden."
        message(1) = iResult.ErrorMessage
      End If

      Return message
    End Function

#Region "Function HasReferenzItems (Deletion CheckTable)"
    ''' <summary>
    ''' Builds a list of SELECT statements for the group, each looking for a row that stores the ID.
    ''' It runs the non-empty ones in order and returns True at the first that yields a non-empty
    ''' value. Checks for missing tables are left empty or unset and are skipped. Groups without a
    ''' branch return False, meaning no references. The lists largely mirror the cascades in Rename,
    ''' so a new referencing column usually belongs in both places.
    ''' </summary>
    Private Shared Function HasReferenzItems(ByVal strGruppe As String, ByVal strID As String, ByVal connectString As String) As Boolean
      Dim sCheckSQls(0) As String
      sCheckSQls(0) = String.Empty
      ' All statements share this single ID parameter. Only the REGGRP_ branch replaces it,
      ' because its query also needs BEREICH.
      Dim keyColumns() As DataColumn = CollectDataColumns(cTableName, New String() {DefTbl.ID}, New String() {strID})

      If strGruppe = "TAXID" Then
        ReDim sCheckSQls(2)
        sCheckSQls(0) = "Select LC From Stamm Where TAXID=@ID"
        sCheckSQls(1) = "Select LC From Faktura Where TAXID=@ID"
        sCheckSQls(2) = "Select LC From Buchung Where TAXID=@ID"
        If DbTableExists("FibuBuchung", connectString, pt, "LC") Then
          ' Grows the array by one slot: with three statements the new bound is 3, and the
          ' FibuBuchung check goes into that fourth slot.
          ReDim Preserve sCheckSQls(sCheckSQls.Length)
          sCheckSQls(sCheckSQls.Length - 1) = "Select LC From FibuBuchung Where TAXID=@ID"
        End If

      ElseIf strGruppe = "ROLLE" Then
        sCheckSQls(0) = "Select LC From Portal_Users Where GRUPPE=@ID"

      ElseIf strGruppe = "ORGANKLASSE" Then
        If DbTableExists("Org_Organe", connectString, pt, "LC") Then
          sCheckSQls(0) = "Select LC From Org_Organe Where GRUPPE=@ID"
        End If

      ElseIf strGruppe = "KTOGRUPPE" Then
        ' The Stamm checks use the same column and TYP pairs as the matching Rename branches, so a
        ' check finds exactly the rows a rename would change.
        sCheckSQls(0) = "Select LC From Stamm Where GRUPPE1=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='K'"

      ElseIf strGruppe = "BFSARBEIT" Then
        sCheckSQls(0) = "Select LC From Stamm Where GRUPPE1=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='C'"

      ElseIf strGruppe = "BAUAUFGABE" Then
        sCheckSQls(0) = "Select LC From Stamm Where GRUPPE2=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='N'"
        If DbTableExists("PenAufgabe", connectString, pt, "LC") Then
          ReDim Preserve sCheckSQls(1)
          sCheckSQls(1) = "Select LC From PenAufgabe Where ID=@ID"
        End If

      ElseIf strGruppe = "ME" Then
        sCheckSQls(0) = "Select LC From Stamm Where ME=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP In ('E','N','G','D')"

      ElseIf strGruppe = "WE" Then
        sCheckSQls(0) = "Select LC From Stamm Where ME=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='Y'"

      ElseIf strGruppe = "KTOCODE" Then
        sCheckSQls(0) = "Select LC From Stamm Where VCODE=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='Y'"

      ElseIf strGruppe = "KTOKREIS" Then
        sCheckSQls(0) = "Select LC From Stamm Where GRUPPE1=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='Y'"

      ElseIf strGruppe = "KTOBEREICH" Then
        sCheckSQls(0) = "Select LC From Stamm Where GRUPPE3=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='Y'"

      ElseIf strGruppe = "KTOZUORD" Then
        sCheckSQls(0) = "Select LC From Stamm Where GRUPPE4=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP='Y'"

      ElseIf strGruppe = "BUCHTYP" Then
        sCheckSQls(0) = "Select LC From Buchung Where TYP=@ID"

      ElseIf strGruppe = "ADRART" Then
        sCheckSQls(0) = "Select LC From Adresse WHERE TYP=@ID"

      ElseIf strGruppe = "REFERENZ" Then
        sCheckSQls(0) = "Select LC From Adresse WHERE REFERENZ=@ID"

      ElseIf strGruppe = "KONZERN" Then
        sCheckSQls(0) = "Select LC From Adresse WHERE KONZERN=@ID"

      ElseIf strGruppe = "ABRANCHE" Then
        sCheckSQls(0) = "SELECT LC FROM Adresse WHERE BRANCHE=@ID"

      ElseIf strGruppe = "ASTATUS" Then
        sCheckSQls(0) = "SELECT LC FROM Adresse WHERE AUFENTHALTSSTATUS=@ID"

      ElseIf strGruppe = "ZIVILSTAND" Then
        sCheckSQls(0) = "SELECT LC FROM Adresse WHERE ZIVILSTAND=@ID"

      ElseIf strGruppe = "KONFESSION" Then
        sCheckSQls(0) = "SELECT LC FROM Adresse WHERE KONFESSION=@ID"

      ElseIf strGruppe = "VERTEILER" Then
        Dim tblNames() As String = {"Bereich", "Pendenz", "PendenzPos", "PenKopf", _
                                    "PenPos", "Portal_Handbuch", "Prozess", "QmsPendenz", _
                                    "QmsPendenz", "KPunkt", "KeyPlan", "Inventar", _
                                    "Raum", "Objekt", "Objekt", "Vertrag"}
        Dim fldNames() As String = {"KONTO2", "REGORT", "VERANTW", "REGORT", _
                                    "VERANTW", "REGORT", "VERANTW", "EMPFANG", _
                                    "INFOAN", "VERANTW", "VERANTW", "VERANTW", _
                                    "ADRESSID_HW", "VERANTW", "HAUSWARTUNG", "VERANTW"}
        ' The array grows to tblNames.Length + 1 = 17 slots, while the loop fills at most slots 0
        ' to 15. The last slot, and the slots of missing tables, stay Nothing and are turned into
        ' "" by the final loop. This list has 16 pairs: it lacks the code table's own OPTION3
        ' entry and ProjTermin, which Rename updates.
        ReDim Preserve sCheckSQls(tblNames.Length)
        For ix As Integer = 0 To tblNames.Length - 1
          If DbTableExists(tblNames(ix), connectString, pt, "LC") Then
            sCheckSQls(ix) = "SELECT TOP 1 LC FROM " & tblNames(ix)
            sCheckSQls(ix) = sCheckSQls(ix) & " WHERE " & fldNames(ix) & "=@ID"
            If tblNames(ix) = "Bereich" Then
              sCheckSQls(ix) = sCheckSQls(ix) & " And MODUL='PEKO'"
            End If
          End If
        Next

      ElseIf strGruppe = "STDPLAN" Then
        ReDim sCheckSQls(2)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM SollStd WHERE ID=@ID"
        sCheckSQls(1) = "SELECT TOP 1 LC From StdZuschlag WHERE STDPLAN=@ID"
        sCheckSQls(2) = "SELECT TOP 1 LC From StammJahr WHERE STDPLAN=@ID"
        sCheckSQls(2) = sCheckSQls(2) & " AND TYP='M'"

      ElseIf strGruppe = "KALENDER" Then
        ReDim sCheckSQls(2)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM SollStdDt WHERE ID=@ID"
        sCheckSQls(1) = "SELECT TOP 1 LC FROM SollStd WHERE KALENDER=@ID"
        sCheckSQls(2) = "SELECT TOP 1 LC FROM KPunkt WHERE KALENDER_ID=@ID"

      ElseIf strGruppe = "KTOKLASSE" Then
        ReDim sCheckSQls(1)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM Sollzeit WHERE ZEITGRUPPE=@ID"
        sCheckSQls(1) = "SELECT TOP 1 LC FROM Stamm WHERE GRUPPE2=@ID"
        sCheckSQls(1) = sCheckSQls(1) & " AND TYP='K'"

      ElseIf strGruppe = "GESTPLAN" Then
        If DbTableExists("PenKopf", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM PenKopf WHERE GESTPLAN=@ID"
        End If
        If DbTableExists("Parzelle", connectString, pt, "LC") Then
          ReDim Preserve sCheckSQls(1)
          sCheckSQls(1) = "SELECT TOP 1 LC FROM Parzelle WHERE GESTPLAN=@ID"
        End If

      ElseIf strGruppe = "ANSTOSSPLAN" Then
        If DbTableExists("Anstoss", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Anstoss WHERE ANSTOSSPLAN=@ID"
        Else
          Return False
        End If

      ElseIf strGruppe = "REGGDE" Then
        If DbTableExists("Adresse", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Adresse WHERE AREAID=@ID"
          If DbTableExists("Pendenz", connectString, pt, "LC") Then
            ReDim Preserve sCheckSQls(1)
            sCheckSQls(1) = "SELECT TOP 1 LC FROM Pendenz WHERE GEMEINDE=@ID"
          End If
        ElseIf DbTableExists("Pendenz", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Pendenz WHERE GEMEINDE=@ID"
        Else
          Return False
        End If

      ElseIf strGruppe = "REGPLAN" Then
        ' Each table is checked once. When both exist, Pendenz goes into slot 0 and the array
        ' grows so PenKopf takes slot 1; otherwise PenKopf uses slot 0.
        Dim tblPendenz As Boolean = DbTableExists("Pendenz", connectString, pt, "LC")
        Dim tblPenKopf As Boolean = DbTableExists("PenKopf", connectString, pt, "LC")
        If tblPendenz Or tblPenKopf Then
          If tblPendenz Then
            sCheckSQls(0) = "SELECT TOP 1 LC FROM Pendenz Where REGNRHRM=@ID"
          End If
          If tblPenKopf Then
            Dim ix As Integer = 0
            If tblPendenz Then
              ix = 1
              ReDim Preserve sCheckSQls(1)
            End If
            sCheckSQls(ix) = "SELECT TOP 1 LC FROM PenKopf Where REGNRHRM=@ID"
          End If
        Else
          Return False
        End If

      ElseIf strGruppe.StartsWith("REGGRP_") Then
        If DbTableExists("Pendenz", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Pendenz Where GRUPPE=@ID"
          sCheckSQls(0) = sCheckSQls(0) & " And BEREICH=@BEREICH"
          ' Substring(7) strips REGGRP_, so group REGGRP_KR checks Pendenz rows with BEREICH KR.
          ' The ID parameter keeps its name and is joined by a BEREICH parameter.
          keyColumns = CollectDataColumns("Pendenz", New String() {DefTbl.ID, "BEREICH"}, New String() {strID, strGruppe.Substring(7)})
        Else
          Return False
        End If

      ElseIf strGruppe = "STANDORT" Then
        If DbTableExists("Inventar", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Inventar Where STANDORT=@ID"
        Else
          Return False
        End If

      ElseIf strGruppe = "INVKATEGORIE" Then
        If DbTableExists("Inventar", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Inventar Where HAUPTGRUPPE=@ID"
        Else
          Return False
        End If

      ElseIf strGruppe = "INVGRUPPE" Then
        If DbTableExists("Inventar", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Inventar Where GRUPPE=@ID"
        Else
          Return False
        End If

      ElseIf strGruppe = "GEBBEREICH" Or strGruppe = "GEBKLASSE" Then
        If DbTableExists("GebKlasse", connectString, pt, "LC") Then
          Dim colName As String = "GRUPPE1"
          If strGruppe = "GEBKLASSE" Then
            colName = "HRMKLASSE"
          End If
          sCheckSQls(0) = "SELECT TOP 1 LC FROM GebKlasse WHERE " & colName & "=@ID"
        Else
          Return False
        End If

      ElseIf strGruppe = "HEIZENERGIE" Then
        sCheckSQls(0) = "SELECT TOP 1 LC FROM GebTeile Where CODE1=@ID"

      ElseIf strGruppe = "QBETREFF" Then
        ' Two slots are reserved up front; slot 1 is set to "" explicitly when QmsPendenz is
        ' missing.
        ReDim sCheckSQls(1)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM Stamm WHERE GRUPPE4=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " AND TYP='F'"
        If DbTableExists("QmsPendenz", connectString, pt, "LC") Then
          sCheckSQls(1) = "SELECT TOP 1 LC FROM QmsPendenz WHERE BETREFF=@ID"
        Else
          sCheckSQls(1) = String.Empty
        End If

      ElseIf strGruppe = "QKTRLBLATT" Then
        If DbTableExists("QmsPendenz", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM QmsPendenz Where RESSOURCE=@ID"
        Else
          sCheckSQls(0) = String.Empty
        End If

      ElseIf strGruppe = "QEMPFANG" Then
        If DbTableExists("QmsPendenz", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM QmsPendenz Where EMPFANG=@ID"
        Else
          sCheckSQls(0) = String.Empty
        End If

      ElseIf strGruppe = "ORGEINHEIT" Then
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Meldung Where BEREICH=@ID"
        Else
          sCheckSQls(0) = String.Empty
        End If

      ElseIf strGruppe = "QMSKONTO" Then
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Meldung Where KONTO=@ID"
        Else
          sCheckSQls(0) = String.Empty
        End If

      ElseIf strGruppe = "QINDIKATOR" Then
        ' QMSKONTO rows store an indicator ID in OPTION1, so a QINDIKATOR code is also referenced
        ' from within the code table itself.
        ReDim sCheckSQls(1)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM " & cTableName & " Where GRUPPE='QMSKONTO'"
        sCheckSQls(0) = sCheckSQls(0) & " And OPTION1=@ID"
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sCheckSQls(1) = "SELECT TOP 1 LC FROM Meldung Where INDIKATOR=@ID"
        Else
          sCheckSQls(1) = String.Empty
        End If

      ElseIf strGruppe = "QKARTE" Then
        ReDim sCheckSQls(3)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM " & cTableName & " Where GRUPPE='QINDIKATOR'"
        sCheckSQls(0) = sCheckSQls(0) & " And OPTION1=@ID"
        If DbTableExists("Meldung", connectString, pt, "LC") Then
          sCheckSQls(1) = "SELECT TOP 1 LC FROM Meldung Where KARTE=@ID"
        Else
          sCheckSQls(1) = String.Empty
        End If
        If DbTableExists("cfCockpitZeile", connectString, pt, "LC") Then
          sCheckSQls(2) = "SELECT TOP 1 LC FROM cfCockpitZeile Where CKARTE=@ID"
        Else
          sCheckSQls(2) = String.Empty
        End If
        If DbTableExists("cfCockpitData", connectString, pt, "LC") Then
          sCheckSQls(3) = "SELECT TOP 1 LC FROM cfCockpitData Where CKARTE=@ID"
        Else
          sCheckSQls(3) = String.Empty
        End If

      ElseIf strGruppe = "GRABART" Then
        sCheckSQls(0) = "SELECT TOP 1 LC FROM Grab Where GRABART=@ID"

      ElseIf strGruppe = "VERWANDT" Then
        ReDim sCheckSQls(1)
        sCheckSQls(0) = "SELECT TOP 1 LC FROM PendenzAdr Where GRUPPE=@ID"
        sCheckSQls(0) = sCheckSQls(0) & " And BEREICH='TO'"
        sCheckSQls(0) = sCheckSQls(0) & " And TYP In ('E','V')"
        sCheckSQls(1) = "SELECT TOP 1 LC FROM AdrGruppe Where GRUPPE=@ID"

      ElseIf strGruppe = "FRSEKTOR" Then
        sCheckSQls(0) = "SELECT TOP 1 LC FROM Grab Where SEKTOR=@ID"

      ElseIf strGruppe = "HSTGRUND" Then
        sCheckSQls(0) = "SELECT TOP 1 LC FROM PendenzTagebuch Where ART=@ID"

      ElseIf strGruppe = "HSTBEFREIUNG" Or strGruppe = "GGSTBEFREIUNG" Then
        sCheckSQls(0) = "SELECT TOP 1 LC FROM PendenzTagebuch Where BEFREIUNG=@ID"

      ElseIf strGruppe = "PROPAGANDIST" Then
        ReDim sCheckSQls(1)
        If DbTableExists("Portal_Events", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Portal_Events WHERE PROPAGANDIST=@ID"
        End If
        If DbTableExists("Jumbo", connectString, pt, "LC") Then
          sCheckSQls(1) = "SELECT TOP 1 LC FROM Jumbo WHERE USER_ID=@ID"
        End If

      ElseIf strGruppe = "EVENTMEMBERSTATUS" Then
        If DbTableExists("Portal_EventMembers", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Portal_EventMembers WHERE STATUS_CD =@ID"
        End If

      ElseIf strGruppe = "THEMA" Then
        ReDim sCheckSQls(1)
        If DbTableExists("Portal_Events", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Portal_Events WHERE THEMA =@ID"
        End If
        If DbTableExists("RaumBelegt", connectString, pt, "LC") Then
          sCheckSQls(1) = "SELECT TOP 1 LC FROM RaumBelegt WHERE THEMA =@ID"
        End If

      ElseIf strGruppe = "KFARBE" Then
        If DbTableExists("Jumbo", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Jumbo WHERE GRUPPE_ID =@ID"
        End If

      ElseIf strGruppe = "DOCREGISTER" Then
        If DbTableExists("Portal_Handbuch", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM Portal_Handbuch Where GRUPPE=@ID"
        End If

      ElseIf strGruppe = "DOCGRUPPE" Then
        ReDim sCheckSQls(3)
        If DbTableExists("PenDok", connectString, pt, "LC") Then
          sCheckSQls(0) = "SELECT TOP 1 LC FROM PenDok Where TYP=@ID"
        End If
        If DbTableExists("PendenzDok", connectString, pt, "LC") Then
          sCheckSQls(1) = "SELECT TOP 1 LC FROM PendenzDok Where TYP=@ID"
        End If
        If DbTableExists("InventarDok", connectString, pt, "LC") Then
          sCheckSQls(2) = "SELECT TOP 1 LC FROM InventarDok Where TYP=@ID"
        End If
        If DbTableExists("AdresseDok", connectString, pt, "LC") Then
          sCheckSQls(3) = "SELECT TOP 1 LC FROM AdresseDok Where TYP=@ID"
        End If

      Else
        Return False

      End If

      ' Slots that a branch never set are Nothing; they become "" so the Length test can skip
      ' them. An empty result counts as no reference.
      For ix As Integer = 0 To sCheckSQls.Length - 1
        If sCheckSQls(ix) = Nothing Then
          sCheckSQls(ix) = ""
        End If
        If sCheckSQls(ix).Length <> 0 Then
          Dim result As String = GetSingleStringValue(sCheckSQls(ix), keyColumns, connectString, pt)
          If result.Length <> 0 Then
            Return True
          End If
        End If
      Next ix

      Return False
    End Function
#End Region

#End Region

#Region "Function CleanUp"
    ''' <summary>
    ''' Deletes every row of three fixed groups, with one statement each. The first error is
    ''' returned at once and the remaining groups are left untouched; the result is "" when all
    ''' three succeed.
    ''' </summary>
    Public Shared Function CleanUp(ByVal connectString As String) As String
      Dim sql As String

      Dim arrLegacyGroups() As String = {"LANDCD", "PlzNamen", "BKVERANTW"}

      For ix As Integer = 0 To arrLegacyGroups.Length - 1
        sql = "DELETE FROM " & cTableName
        sql = sql & " WHERE " & DefTbl.GRUPPE & "='" & arrLegacyGroups(ix) & "'"

        Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
          Return result.ErrorMessage
        End If
      Next
      Return String.Empty
    End Function
#End Region

#Region "Schulkurs Bild"
    Public Shared Function BildSave(ByVal id As String, ByVal name As String, ByVal content As Byte(), ByVal size As Long, _
                                    ByVal userLogin As String, ByVal connectString As String) As String
      Dim result As DbOperationResult
      Dim keyColumns() As String = New String() {"GRUPPE", "ID"}
      Dim keyValues() As String = New String() {"SCHULKURS", id}
      Dim infoColumns() As String = New String() {"BILD_NAME"}
      Dim infoValues() As String = New String() {name}
      result = UpdateRow(cTableName, keyColumns, keyValues, infoColumns, infoValues, _
                         userLogin, connectString, pt, False, False)
      If result.ErrorMessage.Length = 0 Then
        Dim sqlStmt As String
        sqlStmt = "UPDATE " & cTableName
        sqlStmt = sqlStmt & " SET " & DefTbl.BILD_CONTENT & "=@CONTENT"
        sqlStmt = sqlStmt & ", " & DefTbl.BILD_CONTENTSIZE & "=" & size.ToString
        sqlStmt = sqlStmt & " WHERE " & DefTbl.ID & "=@ID"
        sqlStmt = sqlStmt & " AND " & DefTbl.GRUPPE & "='SCHULKURS'"
        result = InsertBlobObject(sqlStmt, content, connectString, pt, CollectDataColumns(cTableName, New String() {DefTbl.ID}, New String() {id}))
      End If
      Return result.ErrorMessage
    End Function
    Public Shared Function BildDelete() As String
      Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Fixed IDs used as the KTOZUORD default codes in GetDefaultCodes. The dummy field satisfies
    ''' the rule that a Structure needs an instance member.
    ''' </summary>
    Public Structure KontoDefinition
      Public dummy As String
      Public Const SH_Zahlung As String = "sh_zahlung"
      Public Const SH_Einnahme As String = "sh_einnahme"
    End Structure
    ''' <summary>
    ''' Fixed IDs for the KTOBEREICH default codes. PEKO, ANBU and RAPP are the same strings that
    ''' DependingModul returns as module codes.
    ''' </summary>
    Public Structure Kontobereich
      Public dummy As String
      Public Const Finanzen As String = "FIBU"
      Public Const Anlagen As String = "ANBU"
      Public Const Soziales As String = "PEKO"
      Public Const Projekte As String = "PROJ"
      Public Const Leistungsverrechnung As String = "RAPP"
    End Structure

#Region "Class Basiscodes"
    ''' <summary>
    ''' Seeds groups with predefined codes. The login and connection string given to the constructor
    ''' are used for every IsExisting and Save call. Each seeding method skips IDs that already
    ''' exist and stops at the first failed save, returning its message.
    ''' </summary>
    Public Class Basiscodes
      Private _connectString As String = ""
      Private _benutzerLogin As String = ""

      Public Sub New(ByVal benutzerLogin As String, ByVal connectString As String)
        _connectString = connectString
        _benutzerLogin = benutzerLogin
      End Sub

      ''' <summary>
      ''' Liefert eine Nachricht, leer bei Erfolg.
      ''' </summary>
      ''' <param name="gruppeID"></param>
      ''' <value>Empfängergruppe als String</value>
      ''' <returns> Einen String oder String.Empty.</returns>
      ''' <remarks>ZIVILSTAND, ASTATUS, KONFESSION, VERWANDT, HEIZENERGIE und REGGRP_</remarks>
      Public Function Create(ByVal gruppeID As String, Optional ByVal bereichID As String = "") As String
        ' Dispatches by group. Five groups have their own methods, REGGRP_ groups get
        ' area-specific lists, and every other group is read from GetDefaultCodes. Returns "" on
        ' success and also when nothing was created.
        Dim message As String = ""

        If gruppeID = "ZIVILSTAND" Then
          message = CreateZivilstandcodes()
        ElseIf gruppeID = "ASTATUS" Then
          message = CreateAufenthaltsstatus()
        ElseIf gruppeID = "KONFESSION" Then
          message = CreateKonfessionscodes()
        ElseIf gruppeID = "VERWANDT" Then
          message = CreateVerwandtschaftsgrade()
        ElseIf gruppeID = "HEIZENERGIE" Then
          message = CreateHeizungenergie()

        Else
          If gruppeID.StartsWith("REGGRP_") Then
            Dim arr1() As String
            ' Only the areas EF, GGS, KR and VM have lists; any other bereichID creates nothing
            ' and still returns "".
            If bereichID = "EF" Then
              arr1 = New String() {"Privat", "Amtlich"}
              message = CreateGruppenRegisterkontrolle(gruppeID, arr1)
            ElseIf bereichID = "GGS" Then
              arr1 = New String() {"GGST-Pflichtig", "Steuerfrei", "Aufschub", "EST-Pflichtig"}
              message = CreateGruppenRegisterkontrolle(gruppeID, arr1)
            ElseIf bereichID = "KR" Then
              arr1 = New String() {"Neuschatzung", "Revision"}
              message = CreateGruppenRegisterkontrolle(gruppeID, arr1)
            ElseIf bereichID = "VM" Then
              arr1 = New String() {"Erwachsene", "Kinder"}
              message = CreateGruppenRegisterkontrolle(gruppeID, arr1)
            End If

          Else
            ' GetDefaultCodes answers an unknown group with its unfilled 2 by 1 array, so a
            ' Nothing in the first ID slot means the group has no defaults.
            Dim codes(,) As String = GetDefaultCodes(gruppeID)
            If codes(0, 0) Is Nothing Then
              message = "Für Gruppe '" & gruppeID & "' keine Definitionen vorhanden."
              Return message
            End If

            Dim it As Item
            ' Dimension 0 holds the ID row and the text row, and dimension 1 counts the codes;
            ' BUCHTYP, for example, gives three.
            For ix As Integer = 0 To codes.GetLength(1) - 1
              it = New Item
              it.Gruppe = gruppeID
              it.ID = codes(0, ix).ToString
              ' A missing or empty text falls back to the ID. BUCHJ defaults have no texts, so
              ' each year is stored with its own number as BEZ.
              If codes(1, ix) Is Nothing Then
                it.Bezeichnung = it.ID
              ElseIf codes(1, ix).ToString = "" Then
                it.Bezeichnung = it.ID
              Else
                it.Bezeichnung = codes(1, ix).ToString
              End If
              ' BUCHJ codes start with OPTION1 J, which BuchungsJahrIstGesperrt reads as locked.
              ' WE codes start with OPTION1 0 and OPTION2 100.
              If gruppeID = "BUCHJ" Then
                it.Option1 = "J"
              ElseIf gruppeID = "WE" Then
                it.Option1 = "0"
              End If
              If gruppeID = "WE" Then
                it.Option2 = "100"
              End If
              ' Skipping existing IDs lets Create run repeatedly. A code whose stored values
              ' differ from the defaults keeps its own values.
              If IsExisting(gruppeID, it.ID, _connectString) Then
                Continue For
              End If
              message = it.Save(_benutzerLogin, _connectString)
              If message.Length <> 0 Then
                Return message
              End If
            Next
          End If
        End If
        Return message
      End Function

      Private Function CreateZivilstandcodes() As String
        ' The three arrays are read by the same index and must keep the same length; the third
        ' code has an empty OPTION1.
        Dim arrID As String() = {"1", "2", "3", "4", "5", "6", "7", "8"}
        Dim arrBez As String() = {"Ledig", "Verheiratet", "Getrennt", "Verwitwet", _
                                  "Geschieden", "In eingetragener Partnerschaft", "Aufgelöste Partnerschaft", "Unverheiratet"}
        Dim arrOption1 As String() = {"1", "2", "", "3", "4", "5", "7", "8"}
        Dim it As Item
        For ix As Integer = 0 To arrID.Length - 1
          it = New Item
          it.Gruppe = "ZIVILSTAND"
          it.ID = arrID(ix)
          it.Bezeichnung = arrBez(ix)
          it.Option1 = arrOption1(ix)
          If IsExisting(it.Gruppe, it.ID, _connectString) Then
            Continue For
          End If
          Dim message As String = it.Save(_benutzerLogin, _connectString)
          If message.Length <> 0 Then
            Return message
          End If
        Next
        Return String.Empty
      End Function

      Private Function CreateAufenthaltsstatus() As String
        ' The IDs are digit strings with leading zeros and are stored as written; ToUpper leaves
        ' them unchanged.
        Dim arrID As String() = {"01", "02", "03", "04", "05", "06", "07", "14", "15", "16", "17"}
        Dim arrBez As String() = {"Jahresaufenthalt (B) (ohne Flüchtlinge B)", "Niederlassung (C) (inkl. Flüchtlinge C)", "Kurzaufenthalter L", "Vorläufig aufgenommener Flüchtling (F)", _
                                  "Anerkannter Flüchtling", "Keine Bewilligung", "Anderes", "Anerkannter Flüchtling (B)", _
                                  "Vorläufig aufgenommener Flüchtling 7- (F)", "Vorläufig aufgenommener Flüchtling 7+ (F)", "Vorläufig Aufgenommener 7+ (F) / (VA 7+)"}
        Dim it As Item
        For ix As Integer = 0 To arrID.Length - 1
          it = New Item
          it.Gruppe = "ASTATUS"
          it.ID = arrID(ix).ToUpper
          it.Bezeichnung = arrBez(ix)
          If IsExisting(it.Gruppe, it.ID, _connectString) Then
            Continue For
          End If
          Dim message As String = it.Save(_benutzerLogin, _connectString)
          If message.Length <> 0 Then
            Return message
          End If
        Next
        Return String.Empty
      End Function
      Private Function CreateKonfessionscodes() As String
        ' Here ID and text mostly coincide, and only the first four codes receive an OPTION1
        ' value.
        Dim arrID As String() = {"Römisch Kath.", "Evang Refomiert", "Christkatholisch", "Konfessionslos", "Buddhistisch", "Muslimisch", "Orthodox", "Andere"}
        Dim arrBez As String() = {"Römisch Kath.", "Evang Refomiert", "Christkatholisch", "Konfessionslos", _
                                  "Buddhistische Vereinigungen", "Muslimische Vereinigungen", _
                                  "Ostkirchlich-orthodoxe Kirchen", "Andere"}
        Dim arrOption1 As String() = {"1", "2", "3", "4", _
                                      "", "", "", ""}
        Dim it As Item
        For ix As Integer = 0 To arrID.Length - 1
          it = New Item
          it.Gruppe = "KONFESSION"
          it.ID = arrID(ix)
          it.Bezeichnung = arrBez(ix)
          it.Option1 = arrOption1(ix)
          If IsExisting(it.Gruppe, it.ID, _connectString) Then
            Continue For
          End If
          Dim message As String = it.Save(_benutzerLogin, _connectString)
          If message.Length <> 0 Then
            Return message
          End If
        Next
        Return String.Empty
      End Function
      Private Function CreateVerwandtschaftsgrade() As String
        ' One list serves as both ID and text, so each text is its own key.
        Dim arr As String() = {"Familienmitglied", "Lebenspartner", "Ehefrau", "Ehemann", "Schwester", "Bruder", "Tochter", "Sohn", "Kind", _
                               "Mutter", "Vater", "Eltern", "Grossmutter", "Grossvater", _
                               "Enkelin", "Enkel", "Beistand"}
        Dim it As Item
        For ix As Integer = 0 To arr.Length - 1
          it = New Item
          it.Gruppe = "VERWANDT"
          it.ID = arr(ix)
          it.Bezeichnung = arr(ix)
          If IsExisting(it.Gruppe, it.ID, _connectString) Then
            Continue For
          End If
          Dim message As String = it.Save(_benutzerLogin, _connectString)
          If message.Length <> 0 Then
            Return message
          End If
        Next
        Return String.Empty
      End Function
      ''' <summary>
      ''' The ID is the upper-case form of the given text, while the text keeps its case:
      ''' GGST-Pflichtig is stored under ID GGST-PFLICHTIG.
      ''' </summary>
      Private Function CreateGruppenRegisterkontrolle(ByVal gruppeID As String, ByVal codes() As String) As String
        For ix As Integer = 0 To codes.Length - 1
          Dim it As Item = New Item
          it.Gruppe = gruppeID
          it.ID = codes(ix).ToUpper
          it.Bezeichnung = codes(ix)
          If IsExisting(it.Gruppe, it.ID, _connectString) Then
            Continue For
          End If
          Dim message As String = it.Save(_benutzerLogin, _connectString)
          If message.Length <> 0 Then
            Return message
          End If
        Next
        Return String.Empty
      End Function

      ''' <summary>
      ''' This group is keyed by its text, and the numbers in arrID go to OPTION1, not into the ID.
      ''' Renaming one of these codes updates GebTeile.CODE1 through Rename.
      ''' </summary>
      Private Function CreateHeizungenergie() As String
        Dim arrBez As String() = {"Heizöl", "Kohle", "Gas", "Elektrizität", "Holz", "Wärmepumpe", "Sonnenkollektor"}
        Dim arrID As String() = {"7201", "7202", "7203", "7204", "7205", "7206", "7207"}
        Dim it As Item
        For ix As Integer = 0 To arrBez.Length - 1
          it = New Item
          it.Gruppe = "HEIZENERGIE"
          it.ID = arrBez(ix)
          it.Bezeichnung = arrBez(ix)
          it.Option1 = arrID(ix)
          If IsExisting(it.Gruppe, it.ID, _connectString) Then
            Continue For
          End If
          Dim message As String = it.Save(_benutzerLogin, _connectString)
          If message.Length <> 0 Then
            Return message
          End If
        Next
        Return String.Empty
      End Function

      ''' <summary>
      ''' Returns a 2 by n array, with the IDs in row 0 and the texts in row 1. ReDim codes(1, n)
      ''' makes n + 1 codes, so the upper bound in each Case is one less than the count. Unknown
      ''' groups get the initial unfilled array, which Create detects through a Nothing first ID.
      ''' </summary>
      Friend Shared Function GetDefaultCodes(ByVal vCodeGruppe As String) As String(,)
        Dim codes(1, 0) As String
        Select Case vCodeGruppe
          Case "BUCHTYP"
            ReDim codes(1, 2)
            codes(0, 0) = "F" : codes(1, 0) = "Finanzbuchung"
            codes(0, 1) = "L" : codes(1, 1) = "Stundenleistung"
            codes(0, 2) = "G" : codes(1, 2) = "Spesen"

          Case "KALENDER"
            ReDim codes(1, 0)
            codes(0, 0) = "ALLGEMEIN" : codes(1, 0) = "Allgemeiner Betriebskalender"

          Case "KTOKREIS"
            ReDim codes(1, 1)
            codes(0, 0) = "B" : codes(1, 0) = "Bilanz"
            codes(0, 1) = "ER" : codes(1, 1) = "Erfolgsrechnung"

          Case "KTOBEREICH"
            ReDim codes(1, 4)
            codes(0, 0) = Kontobereich.Finanzen : codes(1, 0) = "Einzelkonten Finanzbuchhaltung"
            codes(0, 1) = Kontobereich.Anlagen : codes(1, 1) = "Bestandes- und Abschreibungskonten"
            codes(0, 2) = Kontobereich.Soziales : codes(1, 2) = "Konten für Sozialhilfe, Vormundschaften"
            codes(0, 3) = Kontobereich.Projekte : codes(1, 3) = "Einnahme- und Ausgabekonten Projektmanagement"
            codes(0, 4) = Kontobereich.Leistungsverrechnung : codes(1, 4) = "Zuweisung Leistungen, Spesen, Gebühren, Aufträge"

          Case "KTOZUORD"
            ReDim codes(1, 1)
            codes(0, 0) = KontoDefinition.SH_Zahlung : codes(1, 0) = "Auszahlungskonto WSH, ALBV"
            codes(0, 1) = KontoDefinition.SH_Einnahme : codes(1, 1) = "Rückerstattungskonto WSH, ALBV"

          Case "KTOCODE"
            ReDim codes(1, 1)
            codes(0, 0) = "S" : codes(1, 0) = "Soll"
            codes(0, 1) = "H" : codes(1, 1) = "Haben"

          Case "WE"
            ReDim codes(1, 2)
            codes(0, 0) = "CHF" : codes(1, 0) = "Schweizer Franken"
            codes(0, 1) = "EUR" : codes(1, 1) = "Euro"
            codes(0, 2) = "USD" : codes(1, 2) = "US-Dollar"

          Case "ME"
            ReDim codes(1, 2)
            codes(0, 0) = "Km" : codes(1, 0) = "Kilometer"
            codes(0, 1) = "Stk" : codes(1, 1) = "Stück"
            codes(0, 2) = "Std" : codes(1, 2) = "Stunden"

          Case "ROLLE"
            ReDim codes(1, 1)
            codes(0, 0) = "Administrator" : codes(1, 0) = "Administratoren"
            codes(0, 1) = "User" : codes(1, 1) = "User"

          Case "ADRART"
            ReDim codes(1, 7)
            codes(0, 0) = "R" : codes(1, 0) = "Debitoren"
            codes(0, 1) = "S" : codes(1, 1) = "Subjekte"
            codes(0, 2) = "H" : codes(1, 2) = "Bauherrschaft"
            codes(0, 3) = "V" : codes(1, 3) = "Planverfasser"
            codes(0, 4) = "U" : codes(1, 4) = "Grundeigentümer"
            codes(0, 5) = "E" : codes(1, 5) = "Amtsstellen"
            codes(0, 6) = "K" : codes(1, 6) = "Kunden"
            codes(0, 7) = "I" : codes(1, 7) = "Intern (MitarbeiterIn usw.)"

          Case "BFSARBEIT"
            ReDim codes(1, 5)
            ' Each of the first three IDs is 600 followed by the first character of its text: 4 -
            ' Neubau ohne Abbruch gives 6004, and the next two give 6003 and 6005.
            codes(0, 0) = "600" & "4 - Neubau ohne Abbruch".Substring(0, 1) : codes(1, 0) = "4 - Neubau ohne Abbruch"
            codes(0, 1) = "600" & "3 - Neubau mit Abbruch".Substring(0, 1) : codes(1, 1) = "3 - Neubau mit Abbruch"
            codes(0, 2) = "600" & "5 - Umbau, Erweiterung usw.".Substring(0, 1) : codes(1, 2) = "5 - Umbau, Erweiterung usw."
            codes(0, 3) = "6001" : codes(1, 3) = "Neubau"
            codes(0, 4) = "6002" : codes(1, 4) = "Umbau"
            codes(0, 5) = "6007" : codes(1, 5) = "Abbruch"

          Case "BAUAUFGABE"
            ReDim codes(1, 8)
            codes(0, 0) = "KANALISATION" : codes(1, 0) = "Anschluss Wasser + Kanalisation"
            codes(0, 1) = "GAS" : codes(1, 1) = "Anschluss Gas"
            codes(0, 2) = "ANTENNE" : codes(1, 2) = "Anschluss Gemeinschaftsantenne"
            codes(0, 3) = "NVST" : codes(1, 3) = "Veranlagung Nachträgliche Vermögenssteuern"
            codes(0, 4) = "BEWILLIGUNG" : codes(1, 4) = "Baubewilligung (Entscheid)"
            codes(0, 5) = "BAUKONTROLLE" : codes(1, 5) = "Baukontrollen"
            codes(0, 6) = "GEOMETER" : codes(1, 6) = "Geometer"
            codes(0, 7) = "ZIVILSCHUTZ" : codes(1, 7) = "Zivilschutz"
            codes(0, 8) = "KANALISATIONSPLAN" : codes(1, 8) = "Nachführung Kanalisationsplan"

          Case "ORGANKLASSE"
            ReDim codes(1, 3)
            codes(0, 0) = "ständige Komm dB" : codes(1, 0) = "Ständige Kommission (durch Stimmberechtigte)"
            codes(0, 1) = "ständige Komm dE" : codes(1, 1) = "Ständige Kommission (durch Exekutive)"
            codes(0, 2) = "n ständige Komm" : codes(1, 2) = "Nicht ständige Kommission"
            codes(0, 3) = "Behörde dB" : codes(1, 3) = "Behörde (durch Stimmberechtigte)"

          Case "ABWCODE"
            ReDim codes(1, 10)
            codes(0, 0) = "F" : codes(1, 0) = "Ferienbezug"
            codes(0, 1) = "BU" : codes(1, 1) = "Bezahlter Urlaub"
            codes(0, 2) = "K" : codes(1, 2) = "Krankheit"
            codes(0, 3) = "U" : codes(1, 3) = "Unfall"
            codes(0, 4) = "G" : codes(1, 4) = "Geburtsurlaub"
            codes(0, 5) = "M" : codes(1, 5) = "Militär"
            codes(0, 6) = "W" : codes(1, 6) = "Weiterbildung"
            codes(0, 7) = "S" : codes(1, 7) = "Schulabsenz"
            codes(0, 8) = "DA" : codes(1, 8) = "Dienstliche Abwesenheit"
            codes(0, 9) = "OE" : codes(1, 9) = "Öffentliches Amt"
            codes(0, 10) = "UU" : codes(1, 10) = "Unbezahlter Urlaub"

          Case "BUCHJ"
            ReDim codes(1, 3)
            ' The current year and the three following years, as text. No texts are set, so Create
            ' uses each year as its BEZ.
            codes(0, 0) = Convert.ToString(Date.Today.Year)
            codes(0, 1) = Convert.ToString(Date.Today.Year + 1)
            codes(0, 2) = Convert.ToString(Date.Today.Year + 2)
            codes(0, 3) = Convert.ToString(Date.Today.Year + 3)

          Case "HSTGRUND"
            ReDim codes(1, 24)
            codes(0, 0) = "Kauf" : codes(1, 0) = "Kauf"
            codes(0, 1) = "Abtretung" : codes(1, 1) = "Abtretung"
            codes(0, 2) = "Austritt" : codes(1, 2) = "Austritt"
            codes(0, 3) = "Baurecht" : codes(1, 3) = "Baurecht"
            codes(0, 4) = "Ehevertrag" : codes(1, 4) = "Ehevertrag"
            codes(0, 5) = "Enteignung" : codes(1, 5) = "Enteignung"
            codes(0, 6) = "Erbgang" : codes(1, 6) = "Erbgang"
            codes(0, 7) = "Erbteilung" : codes(1, 7) = "Erbteilung"
            codes(0, 8) = "Erbvorbezug" : codes(1, 8) = "Erbvorbezug"
            codes(0, 9) = "Flächenberichtigung" : codes(1, 9) = "Flächenberichtigung"
            codes(0, 10) = "Fusion" : codes(1, 10) = "Fusion"
            codes(0, 11) = "Gesellschaftsvertrag" : codes(1, 11) = "Gesellschaftsvertrag"
            codes(0, 12) = "Kaufsrecht" : codes(1, 12) = "Kaufsrecht"
            codes(0, 13) = "Namensänderung" : codes(1, 13) = "Namensänderung"
            codes(0, 14) = "Parzellierung" : codes(1, 14) = "Parzellierung"
            codes(0, 15) = "Persondienstbarkeit" : codes(1, 15) = "Personaldienstbarkeit"
            codes(0, 16) = "Realteilung" : codes(1, 16) = "Realteilung"
            codes(0, 17) = "Sacheinlage" : codes(1, 17) = "Sacheinlage, Sachübernahme"
            codes(0, 18) = "Schatzungsänderung" : codes(1, 18) = "Schatzungsänderung"
            codes(0, 19) = "Schenkung" : codes(1, 19) = "Schenkung"
            codes(0, 20) = "Steigerung" : codes(1, 20) = "Steigerung"
            codes(0, 21) = "Stockwerkbegründung" : codes(1, 21) = "Stockwerkbegründung"
            codes(0, 22) = "Tausch" : codes(1, 22) = "Tausch"
            codes(0, 23) = "Umwandlung" : codes(1, 23) = "Umwandlung"
            codes(0, 24) = "Urteil" : codes(1, 24) = "Urteil"

          Case "HSTBEFREIUNG"
            ReDim codes(1, 10)
            codes(0, 0) = "§ 5 Ziff. 1" : codes(1, 0) = "Eidgenossenschaft"
            codes(0, 1) = "§ 3 Ziff. 6" : codes(1, 1) = "Handänderungswert < 20´000"
            codes(0, 2) = "§ 3 Ziff. 5" : codes(1, 2) = "Umstrukturierung"
            codes(0, 3) = "§ 3 Ziff. 4" : codes(1, 3) = "Umwandlung GE/ME, Realteilung"
            codes(0, 4) = "§ 3 Ziff. 3" : codes(1, 4) = "Erbgang"
            codes(0, 5) = "§ 3 Ziff. 1" : codes(1, 5) = "Landumlegung / Güterzusammenlegung"
            codes(0, 6) = "§ 5 Ziff. 2" : codes(1, 6) = "Staat Luzern"
            codes(0, 7) = "§ 5 Ziff. 3" : codes(1, 7) = "Luzernische EG u. KG"
            codes(0, 8) = "§ 5 Ziff. 4" : codes(1, 8) = "Kirchliche u. gemeinnützige Institutionen"
            codes(0, 9) = "§ 5 Ziff. 5" : codes(1, 9) = "Gemeinnütziger Wohnungsbau"
            codes(0, 10) = "§ 3 Ziff. 2" : codes(1, 10) = "Ehegatten / Verwandte gerade Linie"

          Case "GGSTBEFREIUNG"
            ReDim codes(1, 7)
            codes(0, 0) = "§ 5 Abs. 1 Ziff. 1" : codes(1, 0) = "Bund und seine Anstalten"
            codes(0, 1) = "§ 4 Abs. 1 Ziff. 4" : codes(1, 1) = "Verkauf durch steuerbefreite Institution"
            codes(0, 2) = "§ 4 Abs. 1 Ziff. 2" : codes(1, 2) = "Ehegatten mit Einverständnis"
            codes(0, 3) = "§ 4 Abs. 1 Ziff. 3" : codes(1, 3) = "Landumlegungen"
            codes(0, 4) = "§ 4 Abs. 1 Ziff. 6" : codes(1, 4) = "Land- u. forstwirtschaftl. Grundstücke"
            codes(0, 5) = "§ 4 Abs. 1 Ziff. 5" : codes(1, 5) = "Umstrukturierungen"
            codes(0, 6) = "§ 4 Abs. 1 Ziff. 7" : codes(1, 6) = "Selbstgenutzte Liegenschaft"
            codes(0, 7) = "§ 5 Abs. 1 Ziff. 2" : codes(1, 7) = "Staat Luzern / Luzernische EG u. KG"

          Case "GRABART"
            ReDim codes(1, 11)
            codes(0, 0) = "EF" : codes(1, 0) = "Erdbestattung Familiengrab"
            codes(0, 1) = "ER" : codes(1, 1) = "Erdbestattung Reihengrab"
            codes(0, 2) = "GG" : codes(1, 2) = "Gemeinschaftsgrab"
            codes(0, 3) = "HG" : codes(1, 3) = "Hallengrab"
            codes(0, 4) = "KG" : codes(1, 4) = "Kindergrab"
            codes(0, 5) = "PL" : codes(1, 5) = "Plattengrab"
            codes(0, 6) = "PR" : codes(1, 6) = "Priestergrab"
            codes(0, 7) = "UF" : codes(1, 7) = "Urnen-Familiengrab"
            codes(0, 8) = "UR" : codes(1, 8) = "Urnen-Reihengrab"
            codes(0, 9) = "UE" : codes(1, 9) = "Urnen-Einzelgrab"
            codes(0, 10) = "E" : codes(1, 10) = "Einzelgrab"
            codes(0, 11) = "F" : codes(1, 11) = "Familiengrab"

          Case "DOCGRUPPE"
            ReDim codes(1, 9)
            codes(0, 0) = "Rechnungen" : codes(1, 0) = "Rechnungen, Fakturen, Abrechnungen"
            codes(0, 1) = "Korrespondenzen" : codes(1, 1) = "Korrespondenzen"
            codes(0, 2) = "Verträge" : codes(1, 2) = "Verträge, Urkunden"
            codes(0, 3) = "Mails" : codes(1, 3) = "E-Mails"
            codes(0, 4) = "Pläne" : codes(1, 4) = "Pläne"
            codes(0, 5) = "Bilder" : codes(1, 5) = "Fotos, Bilder"
            codes(0, 6) = "Entscheide" : codes(1, 6) = "Entscheide, Bewilligungen, Verfügungen"
            codes(0, 7) = "Notizen" : codes(1, 7) = "Aktennotizen"
            codes(0, 8) = "Protokoll" : codes(1, 8) = "Protokolle"
            codes(0, 9) = "Sonstiges" : codes(1, 9) = "Sonstiges, Belege"

          Case "PARZART"
            Dim arrID As String() = {"10", "11", "12", "13", "14", "15", "16", "19"}
            Dim arrBez As String() = {"Liegenschaft, Stammparzelle", "subjektiv-dinglich mit Fläche", "subjektiv-dinglich ohne Fläche", "selbständiges Baurecht", _
                                      "unselbständiges Baurecht", "Stockwerkeigentum", "Miteigentum", "technische Parzelle"}
            ' The bound comes from the array length, so the eight IDs and texts fill codes without
            ' a hand-counted ReDim.
            ReDim codes(1, arrID.Length - 1)
            For ix As Integer = 0 To arrID.Length - 1
              codes(0, ix) = arrID(ix)
              codes(1, ix) = arrBez(ix)
            Next

        End Select
        Return codes
      End Function
      ''' <summary>
      ''' Only ZIVILSTAND has a reassignment; every other group returns "" without doing any work.
      ''' </summary>
      Public Function Neuzuteilung(ByVal gruppeID As String, ByVal bereichID As String) As String
        Dim message As String = ""
        If gruppeID = "ZIVILSTAND" Then
          message = NeuzuteilungZivilstandcodes()
        End If
        Return message
      End Function
      ''' <summary>
      ''' Moves ZIVILSTAND codes from text IDs to the numeric IDs 1 to 6. When a row with the old ID
      ''' exists, it is renamed through Rename, which also updates Adresse.ZIVILSTAND but keeps the
      ''' row's existing BEZ. Otherwise a new row with the new ID and text is saved. The first error
      ''' ends the run.
      ''' </summary>
      Private Function NeuzuteilungZivilstandcodes() As String
        Dim arrNewID As String() = {"1", "2", "3", "4", "5", "6"}
        Dim arrNewBez As String() = {"Ledig", "Verheiratet", "Getrennt", "Verwitwet", _
                                     "Geschieden", "In eingetragener Partnerschaft"}
        Dim arrOldID As String() = {"Ledig", "Verheiratet", "", "Verwitwet", "Geschieden", "Unverheiratet"}
        Dim it As Item
        For ix As Integer = 0 To arrNewID.Length - 1
          it = New Item
          it.Gruppe = "ZIVILSTAND"
          it.ID = arrNewID(ix)
          it.Bezeichnung = arrNewBez(ix)
          ' And evaluates both sides, so IsExisting is also called for the empty old ID at index
          ' 2. The Length test still makes the condition False, so Getrennt is always saved as
          ' code 3.
          If arrOldID(ix).Length <> 0 And _
             IsExisting(it.Gruppe, arrOldID(ix), _connectString) Then
            Dim arr() As String = Rename(it.Gruppe, arrOldID(ix), arrNewID(ix), _connectString)
            If arr(0).Length <> 0 Then
              Return arr(0)
            End If

          Else
            Dim message As String = it.Save(_benutzerLogin, _connectString)
            If message.Length <> 0 Then
              Return message
            End If
          End If
        Next
        Return String.Empty
      End Function
    End Class
#End Region


  End Class

End Namespace
