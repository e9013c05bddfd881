' Reads, writes, counts, deletes and exports document records kept in per-module database tables,
' and picks the table from a module ID through GetTableName. Every entry point first maps the
' module ID to a table and returns early, with an empty value or a message, when the module has
' none. Items.Read1 builds a SELECT and wraps each returned row in an Item, and GetItems1 builds
' the filter for it. Item.Save validates, normalises and writes one record, and Registrieren
' builds an Item from file attributes before calling Save. AbfrageItemsCount needs SetItems to
' load grouped counts before its Total lookup returns anything but 0.
Imports gecko.lib.Data
Imports gecko.lib.Runtime
Imports System.IO

Namespace Fall
Public Class Dokumente

  ''' <summary>
  ''' Typed wrapper over CollectionBase that casts its stored objects back to Item. Add is Friend,
  ''' so only code in this assembly, such as Read1, can append.
  ''' </summary>
  Public Class ItemsCollection : Inherits System.Collections.CollectionBase
    Public Default Property Item(ByVal index As Integer) As Item
      Get
        Return CType(List(index), Item)
      End Get
      Set(ByVal Value As Item)
        List(index) = Value
      End Set
    End Property
    Friend Function Add(ByVal value As Item) As Integer
      Return List.Add(value)
    End Function
  End Class

  Public Class Items
    ''' <summary>
    ''' Created in the constructor, so ItemList is non-Nothing unless a caller assigns Nothing
    ''' through the setter.
    ''' </summary>
    Private _items As ItemsCollection

    Public Property ItemList() As ItemsCollection
      Get
        Return Me._items
      End Get
      Set(ByVal vData As ItemsCollection)
        Me._items = vData
      End Set
    End Property

    Public Sub New()
      MyBase.New()
      Me._items = New ItemsCollection
    End Sub

    ''' <summary>
    ''' Appends one Item per returned row to ItemList without clearing it first, so calling it twice
    ''' on the same Items holds both result sets. An unknown module leaves the list unchanged.
    ''' filterExpression and sortExpression go into the SQL verbatim, so callers must quote their
    ''' values themselves (GetItems1 uses SqlText), and neither may be Nothing because their Length
    ''' is read.
    ''' </summary>
    Public Sub Read1(ByVal modulID As String, ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String, Optional getContent As Boolean = False)
      Dim tblName As String = GetTableName(modulID)
      If tblName.Length = 0 Then
        Exit Sub
      End If

      Dim strSql As String
      strSql = "SELECT ID"
      strSql += ", TYP"
      strSql += ", BEZ"
      strSql += ", EINGANG"
      strSql += ", DATIERUNG"
      strSql += ", BEWILLIGT"
      strSql += ", DOCPATH"
      strSql += ", DOCFNAME"
      strSql += ", URL"
      strSql += ", NOTIZ"
      ' The content columns are fetched only on request; the Item constructor reads them under the
      ' same flag, so both must get the same getContent value.
      If getContent Then
        strSql += ", CONTENTTYPE"
        strSql += ", CONTENTSIZE"
        strSql += ", CONTENT"
      End If

      strSql += " FROM " & tblName
      ' Rows whose LC column holds 'J' are always excluded, and the caller's filter is ANDed after
      ' this condition.
      strSql += " WHERE LC<>'J'"
      If filterExpression.Length <> 0 Then
        strSql += " AND " & filterExpression
      End If
      If sortExpression.Length <> 0 Then
        strSql += " ORDER BY " & sortExpression
      End If

      Dim dt As DataTable = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
      If dt IsNot Nothing Then
        For Each dr As DataRow In dt.Rows
          ' Items built from a row keep an empty module ID, so calling Save on one ends with the
          ' table-not-defined message from GetTableName.
          Dim docItem As Item = New Item(dr, getContent)
          ItemList.Add(docItem)
        Next
      End If
    End Sub

  End Class

  Public Class Item
    ''' <summary>
    ''' Module, area and Bereich are fixed at construction and drive the validation, the column set
    ''' and the table chosen in Save.
    ''' </summary>
    Private mModulID As String = ""
    Private mBereichID As String = ""
    Private mAreaID As String = ""
    Public Property FallID() As String = ""
    Public Property FallZNR() As String = ""
    Public Property DocID() As String = ""
    Public Property DocGruppe() As String = ""
    Public Property DocTitel() As String = ""
    Public Property DocDatiertVom() As String = ""
    Public Property DocEingangAm() As String = ""
    Public Property DocBewilligtAm() As String = ""
    Public Property DocNotizen() As String = ""
    Public Property DocFileName() As String = ""
    Public Property DocFilePath() As String = ""
    Public Property DocUrl() As String = ""

    Public ReadOnly Property ContentType() As String = ""
    Public ReadOnly Property ContentSize() As Integer = 0
    ''' <summary>
    ''' Stays Nothing unless the item was read with getContent set to True.
    ''' </summary>
    Public ReadOnly Property Content() As Byte()

    ''' <summary>
    ''' For PROJ the given Bereich is always replaced by "PRJ", the same substitution GetItems1,
    ''' SetItems and DokumentenID apply when they query.
    ''' </summary>
    Public Sub New(ByVal strModulID As String, ByVal strBereichID As String, ByVal strAreaID As String)
      mModulID = strModulID
      If strModulID = "PROJ" Then
        mBereichID = "PRJ"
      Else
        mBereichID = strBereichID
      End If
      mAreaID = strAreaID
    End Sub

    Friend Sub New(ByVal dr As DataRow, ByVal getContent As Boolean)
      CollectData(dr, getContent)
    End Sub

    ''' <summary>
    ''' Each column goes through Check.IsVar before being stored in a String property. With
    ''' getContent False the content properties keep their defaults: "", 0 and Nothing.
    ''' </summary>
    Private Sub CollectData(ByVal dr As DataRow, ByVal getContent As Boolean)
      DocID = Check.IsVar(dr("ID"))
      DocGruppe = Check.IsVar(dr("TYP"))
      DocTitel = Check.IsVar(dr("BEZ"))
      DocEingangAm = Check.IsVar(dr("EINGANG"))
      DocDatiertVom = Check.IsVar(dr("DATIERUNG"))
      DocBewilligtAm = Check.IsVar(dr("BEWILLIGT"))
      DocFilePath = Check.IsVar(dr("DOCPATH"))
      DocFileName = Check.IsVar(dr("DOCFNAME"))
      DocUrl = Check.IsVar(dr("URL"))
      DocNotizen = Check.IsVar(dr("NOTIZ"))

      If getContent Then
        _ContentType = Check.IsVar(dr("CONTENTTYPE"))
        ' A CONTENTSIZE value that fails Check.IsInteger leaves ContentSize at 0 rather than
        ' raising.
        If Check.IsInteger(dr("CONTENTSIZE")) Then
          _ContentSize = Convert.ToInt32(dr("CONTENTSIZE"))
        End If
        _Content = CType(dr("CONTENT"), Byte())
      End If
    End Sub

    ''' <summary>
    ''' Returns "" on success, otherwise a message that is either from the checks below or handed
    ''' back from the database calls. The DocID is assigned before any check, so an item whose
    ''' validation fails keeps that new ID, and a later Save reuses it.
    ''' </summary>
    Public Function Save(ByVal insertBlob As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String
      If Me.DocID.Length = 0 Then
        Me.DocID = Db.GetNewID()
      End If

      If Me.DocGruppe.Length = 0 Then
        Return "Dokument: TYP nicht definiert"
      End If
      If Me.FallID.Length = 0 Then
        Return "Dokument: FALLID nicht definiert"
      End If

      ' Required fields depend on the module: BAKO needs ZNR; ANBU needs AREAID and ZNR; PEKO and
      ' PROJ need Bereich and ZNR. RES, RAPP and any other module pass with only TYP and FALLID.
      If mModulID = "BAKO" Then
        If Me.FallZNR.Length = 0 Then
          Return "Dokument: ZNR nicht definiert"
        End If
      ElseIf mModulID = "ANBU" Then
        If mAreaID.Length = 0 Then
          Return "Dokument: AREAID nicht definiert"
        End If
        If Me.FallZNR.Length = 0 Then
          Return "Dokument: ZNR nicht definiert"
        End If
      ElseIf (mModulID = "PEKO") Or (mModulID = "PROJ") Then
        If mBereichID.Length = 0 Then
          Return "Dokument: BEREICH nicht definiert"
        End If
        If Me.FallZNR.Length = 0 Then
          Return "Dokument: ZNR nicht definiert"
        End If
      End If

      Dim tblName As String = Dokumente.GetTableName(Me.mModulID)
      If tblName.Length = 0 Then
        Return "Dokument: Tabelle für dieses Modul nicht definiert"
      End If

      ' Field lengths are capped before writing: title at 160 characters, URL and file name at
      ' 255, path at 215.
      If Me.DocTitel.Length > 160 Then
        Me.DocTitel = Me.DocTitel.Substring(0, 160)
      End If

      ' Either the URL is built from path and name, or missing path and name are split out of the
      ' URL. For example, path "C:\Docs\" with name "a.pdf" and no URL gives DocUrl
      ' "C:\Docs\a.pdf". When URL, path and name are all empty, none of them changes.
      If Me.DocUrl.Length = 0 Then
        If (Me.DocFilePath.Length <> 0) And (Me.DocFileName.Length <> 0) Then
          gFormat.AddDirSep(Me.DocFilePath)
          Me.DocUrl = Me.DocFilePath & Me.DocFileName
        End If
      Else
        If Me.DocFilePath.Length = 0 Then
          Me.DocFilePath = Extrakt.FilePath(Me.DocUrl)
        End If
        If Me.DocFileName.Length = 0 Then
          Me.DocFileName = Extrakt.FileName(Me.DocUrl, False)
        End If
      End If

      If Me.DocUrl.Length > 255 Then
        Me.DocUrl = Me.DocUrl.Substring(0, 255)
      End If
      If Me.DocFileName.Length > 255 Then
        Me.DocFileName = Me.DocFileName.Substring(0, 255)
      End If
      If Me.DocFilePath.Length > 215 Then
        Me.DocFilePath = Me.DocFilePath.Substring(0, 215)
      End If

      Dim strKeys As String() = New String() {"ID"}
      Dim strKeyValues As String() = New String() {Me.DocID}
      ' The arrays start at 12 slots (indexes 0 to 11), the size BAKO uses. PEKO, PROJ and ANBU
      ' grow to 13 for their extra column; RES and RAPP shrink to 11 because they have no ZNR.
      ' ReDim here drops nothing, since the arrays are still empty.
      Dim strColumns As String() = New String(11) {}
      Dim strColumnValues As String() = New String(11) {}

      If (mModulID = "PEKO") Or (mModulID = "PROJ") Or (mModulID = "ANBU") Then
        ReDim strColumns(12)
        ReDim strColumnValues(12)
      ElseIf (mModulID = "RES") Or (mModulID = "RAPP") Then
        ReDim strColumns(10)
        ReDim strColumnValues(10)
      End If

      ' Slot 0 holds the owning object's key, and its column name depends on the module: ANLAGE
      ' for ANBU, ADRESSE_ID for RES and RAPP, FALLID otherwise. The FallID value is written into
      ' it in every case.
      strColumns(0) = "FALLID"
      If mModulID = "ANBU" Then
        strColumns(0) = "ANLAGE"
      ElseIf (mModulID = "RES") Or (mModulID = "RAPP") Then
        strColumns(0) = "ADRESSE_ID"
      End If
      strColumns(1) = "ID"
      strColumns(2) = "TYP"
      strColumns(3) = "BEZ"
      strColumns(4) = "EINGANG"
      strColumns(5) = "DATIERUNG"
      strColumns(6) = "BEWILLIGT"
      strColumns(7) = "DOCPATH"
      strColumns(8) = "DOCFNAME"
      strColumns(9) = "URL"
      strColumns(10) = "NOTIZ"
      If mModulID = "BAKO" Then
        strColumns(11) = "ZNR"
      ElseIf (mModulID = "PEKO") Or (mModulID = "PROJ") Then
        strColumns(11) = "ZNR"
        strColumns(12) = "BEREICH"
      ElseIf mModulID = "ANBU" Then
        strColumns(11) = "ZNR"
        strColumns(12) = "AREAID"
      End If

      strColumnValues(0) = Me.FallID
      strColumnValues(1) = Me.DocID
      strColumnValues(2) = Me.DocGruppe
      strColumnValues(3) = Me.DocTitel
      strColumnValues(4) = Me.DocEingangAm
      strColumnValues(5) = Me.DocDatiertVom
      strColumnValues(6) = Me.DocBewilligtAm
      strColumnValues(7) = Me.DocFilePath
      strColumnValues(8) = Me.DocFileName
      strColumnValues(9) = Me.DocUrl
      strColumnValues(10) = Me.DocNotizen

      ' Values must line up index for index with the column names set above, so a change to one
      ' block needs the same change to the other.
      If mModulID = "BAKO" Then
        strColumnValues(11) = Me.FallZNR
      ElseIf mModulID = "PROJ" Then
        strColumnValues(11) = Me.FallZNR
        strColumnValues(12) = Me.mBereichID
      ElseIf mModulID = "PEKO" Then
        strColumnValues(11) = Me.FallZNR
        strColumnValues(12) = mBereichID
      ElseIf mModulID = "ANBU" Then
        strColumnValues(11) = Me.FallZNR
        strColumnValues(12) = mAreaID
      End If

      Dim s As String = ""
      ' The key lookup decides between updating the existing row and adding a new one, so saving
      ' the same DocID twice edits rather than duplicates.
      If Db.RecIsAdded(tblName, strKeys, strKeyValues, connectString, Nothing) Then
        s = Db.RecEdit(tblName, strColumns, strColumnValues, strKeys, strKeyValues, benutzerID, connectString, False)
      Else
        s = Db.RecAdd(tblName, strColumns, strColumnValues, benutzerID, connectString, False)
      End If
      If s.Length <> 0 Then
        Return s
      End If
      ' The BLOB step runs only after the row write returned no message and only when a URL
      ' exists. It is given the URL as the source.
      If insertBlob And (Me.DocUrl.Length <> 0) Then
        'BLOB eintragen.
        s = Db.InsertBlob_Objekt(tblName, Me.DocID, Me.DocUrl, connectString)
        If s.Length <> 0 Then
          Return s
        End If
      End If

      Return ""
    End Function
  End Class

  ''' <summary>
  ''' Holds per-object document counts loaded once by SetItems, so repeated Total lookups filter the
  ''' in-memory table and do not query again.
  ''' </summary>
  Public Class AbfrageItemsCount
    Private mDtSourceTable As DataTable
    Private mColNameObjectID As String = ""

    ''' <summary>
    ''' Same key-column choice as slot 0 in Item.Save and the filter in GetItems1; all three must
    ''' agree.
    ''' </summary>
    Private Function GetColNameForObjectId(ByVal modulID As String) As String
      Dim colName As String = ""
      If modulID = "ANBU" Then
        colName = "ANLAGE"
      ElseIf (modulID = "RES") Or (modulID = "RAPP") Then
        colName = "ADRESSE_ID"
      Else
        colName = "FALLID"
      End If
      Return colName
    End Function

    ''' <summary>
    ''' Builds a grouped count query. For example, PEKO with Bereich "X" gives "SELECT FALLID, ZNR,
    ''' Count(LC) As TOTAL FROM PendenzDok WHERE LC&lt;&gt;'J' And BEREICH='X' GROUP BY FALLID,
    ''' ZNR". An unknown module exits before anything is loaded, so the table stays Nothing and
    ''' Total returns 0.
    ''' </summary>
    Public Sub SetItems(ByVal modulID As String, ByVal bereichID As String, ByVal areaID As String, ByVal connectString As String)
      Dim tblName As String = Dokumente.GetTableName(modulID)
      If tblName.Length = 0 Then
        Exit Sub
      End If
      If modulID = "PROJ" Then
        bereichID = "PRJ"
      End If

      mColNameObjectID = GetColNameForObjectId(modulID)

      Dim znrCol As String = ", ZNR"
      ' RES and RAPP records carry no ZNR, so neither the SELECT nor the GROUP BY includes one.
      If (modulID = "RES") Or (modulID = "RAPP") Then znrCol = ""
      Dim strSql As String
      strSql = "SELECT " & mColNameObjectID & znrCol & ", Count(LC) As TOTAL"
      strSql += " FROM " & tblName
      strSql += " WHERE LC<>'J'"
      ' An empty Bereich adds no Bereich filter, while ANBU always adds an AREAID condition, even
      ' for an empty area.
      If bereichID.Length <> 0 Then
        strSql += " And BEREICH='" & SqlText(bereichID) & "'"
      End If
      If modulID = "ANBU" Then
        strSql += " And AREAID='" & SqlText(areaID) & "'"
      End If
      strSql += " GROUP BY " & mColNameObjectID & znrCol

      mDtSourceTable = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
    End Sub

    ''' <summary>
    ''' Returns the TOTAL of the first row matching the object ID and, when strZNR is not empty, the
    ''' ZNR as well. It returns 0 when SetItems has not loaded a table, when no row matches, or when
    ''' TOTAL is not an integer. For RES and RAPP the loaded table has no ZNR column, so strZNR must
    ''' be empty there.
    ''' </summary>
    Default Public ReadOnly Property Total(strID As String, strZNR As String) As Integer
      Get
        Total = 0
        If mDtSourceTable IsNot Nothing Then
          Dim filterExpression As String = mColNameObjectID & "='" & SqlText(strID) & "'"
          If strZNR.Length <> 0 Then
            filterExpression += " And ZNR='" & SqlText(strZNR) & "'"
          End If
          Dim drCol As DataRow() = mDtSourceTable.Select(filterExpression)
          If drCol.Length <> 0 Then
            If Check.IsInteger(drCol(0)("TOTAL")) Then
              Total = Convert.ToInt32(drCol(0)("TOTAL"))
            End If
          End If
        End If
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example "a'b"
  ''' becomes "a''b". Nothing becomes "".
  ''' </summary>
  Private Shared Function SqlText(ByVal value As String) As String
    If value Is Nothing Then
      Return ""
    End If
    Return value.Replace("'", "''")
  End Function

  ''' <summary>
  ''' Prefixes the file name with the object ID and, if present, the ZNR, unless the ID already
  ''' occurs anywhere in the name. For example, ("123", "2", "plan.pdf") gives "123_2_plan.pdf",
  ''' while "123_plan.pdf" comes back unchanged.
  ''' </summary>
  Public Shared Function ConcatFallID(fallID As String, fallZNR As String, fileName As String) As String
    If fileName.IndexOf(fallID) < 0 Then
      If fallZNR.Length = 0 Then
        fileName = fallID & "_" & fileName
      Else
        fileName = fallID & "_" & fallZNR & "_" & fileName
      End If
    End If
    Return fileName
  End Function

  Public Shared ReadOnly Property FileName(ByVal modulID As String, ByVal strID As String, ByVal connectString As String) As String
    Get
      FileName = GetValue(modulID, "DOCFNAME", strID, connectString)
    End Get
  End Property

  ''' <summary>
  ''' strColumnBEZ goes into the SELECT unquoted, so it must be a column name such as DOCFNAME. The
  ''' result is the first value returned, or "" when the module is unknown or nothing is found.
  ''' </summary>
  Private Shared Function GetValue(ByVal modulID As String, ByVal strColumnBEZ As String, ByVal strID As String, ByVal connectString As String) As String
    Dim tblName As String = GetTableName(modulID)
    If tblName.Length = 0 Then
      Return ""
    End If

    GetValue = ""
    Dim strSql As String = "SELECT " & strColumnBEZ & " FROM " & tblName
    strSql += " WHERE ID='" & SqlText(strID) & "'"
    Dim DataArray As ArrayList = Db.LoadDataArray(strSql, connectString)
    If (DataArray IsNot Nothing) AndAlso (DataArray.Count <> 0) Then
      GetValue = Check.IsVar(DataArray(0))
    End If
  End Function

  ''' <summary>
  ''' The ID is checked before the module, so an empty ID reports the ID message even for an unknown
  ''' module. Otherwise the result is whatever RecDel returns.
  ''' </summary>
  Public Shared Function Delete(ByVal modulID As String, ByVal strDocID As String, ByVal pfadDokumente As String, ByVal connectString As String) As String
    If strDocID.Length = 0 Then
      Return "Dokument: ID nicht definiert"
    End If

    Dim strKeys As String() = {"ID"}
    Dim strKeyValues As String() = {strDocID}

    Dim tblName As String = GetTableName(modulID)
    If tblName.Length = 0 Then
      Return "Dokument: Tabelle für dieses Modul nicht definiert"
    End If

    Dim s As String = Db.RecDel(tblName, strKeys, strKeyValues, connectString)
    Return s
  End Function

  ''' <summary>
  ''' Column names shared by the document tables, matching the literals used in the SQL above.
  ''' </summary>
  Public Structure DefTbl
    Private Dummy As String
    Public Const ID As String = "ID"
    Public Const BEZ As String = "BEZ"
    Public Const TYP As String = "TYP"
    Public Const FALLID As String = "FALLID"
    Public Const ZNR As String = "ZNR"
    Public Const BEREICH As String = "BEREICH"
    Public Const ANLAGE As String = "ANLAGE"
    Public Const ADRESSE_ID As String = "ADRESSE_ID"
    Public Const EINGANG As String = "EINGANG"
    Public Const DATIERUNG As String = "DATIERUNG"
    Public Const BEWILLIGT As String = "BEWILLIGT"
    Public Const NOTIZ As String = "NOTIZ"
    Public Const DOCPATH As String = "DOCPATH"
    Public Const DOCFNAME As String = "DOCFNAME"
    Public Const URL As String = "URL"
    Public Const CONTENT As String = "CONTENT"
    Public Const CONTENTTYPE As String = "CONTENTTYPE"
    Public Const CONTENTSIZE As String = "CONTENTSIZE"
    Public Const AREAID As String = "AREAID"
  End Structure

  Public Structure DokFileAttributes
    Public FilePathAndNameDestination As String
    Public FileTitle As String
    Public FileDatum As String
    Public DokumentenType As String
    Public ModulID As String
    Public FallKeyID As String
    Public FallKeyZNR As String
    Public FallBereichID As String
  End Structure

  ''' <summary>
  ''' Returns "" both after a successful save and when pCheckIsExisting finds a record with the same
  ''' keys and file name, in which case nothing is written. The URL is left empty, so Save builds it
  ''' from the split path and name, and that URL is also the BLOB source.
  ''' </summary>
  Public Shared Function Registrieren(ByVal attr As DokFileAttributes, ByVal pCheckIsExisting As Boolean, ByVal pSaveDocumentAsBLOB As Boolean, ByVal benutzerID As String, ByVal areaID As String, ByVal connectString As String) As String
    Dim strFileName As String = gecko.lib.Runtime.Extrakt.FileName(attr.FilePathAndNameDestination, False)
    Dim strFilePath As String = gecko.lib.Runtime.Extrakt.FilePath(attr.FilePathAndNameDestination)

    If pCheckIsExisting Then
      Dim ID As String = DokumentenID(attr.ModulID, attr.FallKeyID, attr.FallKeyZNR, strFileName, attr.FallBereichID, areaID, connectString)
      If ID.Length <> 0 Then
        Return ""
      End If
    End If

    Dim docItem As Item = New Item(attr.ModulID, attr.FallBereichID, areaID)
    docItem.DocID = ""
    docItem.FallID = attr.FallKeyID
    docItem.FallZNR = attr.FallKeyZNR
    docItem.DocGruppe = attr.DokumentenType
    docItem.DocTitel = attr.FileTitle
    ' Dates are stored as dd.MM.yyyy text; an unparsable or empty FileDatum is replaced by today's
    ' date.
    If Check.IsDate(attr.FileDatum) Then
      docItem.DocDatiertVom = CDate(attr.FileDatum).ToString("dd.MM.yyyy")
    Else
      'Default. 
      docItem.DocDatiertVom = Date.Today.ToString("dd.MM.yyyy")
    End If
    docItem.DocFilePath = strFilePath
    docItem.DocFileName = strFileName
    Dim s As String = docItem.Save(pSaveDocumentAsBLOB, benutzerID, connectString)
    Return s
  End Function

  Public Structure Gruppe
    Dim dummy As String
    Const Pläne1 As String = "Pläne"
    Const Publikationen As String = "Publikationen"
  End Structure

  Public Structure GetDokumentResult
    Dim HasError As Boolean
    Dim Message As String
    Dim FileName As String
  End Structure

  ''' <summary>
  ''' Writes the stored content to a new temp file named after the content type and returns its path
  ''' in FileName. A missing row, missing bytes or an empty content type all return with HasError
  ''' False, an empty Message and an empty FileName, so callers must also check FileName. Exceptions
  ''' while writing set HasError and carry their message.
  ''' </summary>
  Public Shared ReadOnly Property GetDokument(ByVal modulID As String, ByVal strDokumentID As String, ByVal connectString As String, Optional ByVal destFileToSave As String = "") As GetDokumentResult
    Get
      Dim result As New GetDokumentResult
      result.HasError = False
      result.Message = ""
      result.FileName = ""

      Dim tblName As String = GetTableName(modulID)
      If tblName.Length = 0 Then
        result.Message = "Methode 'GetDokument()' für Modul '" & modulID & "' nicht registriert."
        Return result
      End If

      Dim genSql As String
      genSql = "SELECT CONTENT"
      genSql += ",CONTENTTYPE"
      genSql += " FROM " & tblName
      genSql += " WHERE ID='" & SqlText(strDokumentID) & "'"
      Dim dr As DataRow = Db.GetDataRow(genSql, connectString, Db.ConnectionType.Missing)

      If dr Is Nothing Then
        Return result
      End If

      ' An empty CONTENT value is reported as a record that exists without stored content, not as
      ' an error.
      If Check.IsVar(dr("CONTENT")).Length = 0 Then
        result.Message = "Dokument wurde registriert, aber nicht in Datenbank eingetragen."
        Return result
      End If

      Dim contentType As String = Check.IsVar(dr("CONTENTTYPE"))

      Dim bytes As Byte() = CType(dr("CONTENT"), Byte())
      If (bytes Is Nothing) Or (contentType.Length = 0) Then
        Return result
      End If

      Dim maxln = 0
      Try
        maxln = bytes.GetUpperBound(0)

        ' The optional copy is skipped when the target file already exists, so an existing file
        ' there is never overwritten.
        If (destFileToSave.Length <> 0) AndAlso (Not Umgebung.FileExists(destFileToSave)) Then
          'Reine Kopie...
          Using stream As New FileStream(destFileToSave, FileMode.OpenOrCreate, FileAccess.Write)
            stream.Write(bytes, 0, bytes.Length)
          End Using
        End If

        Dim tempFile As String = Path.GetTempFileName()
        ' The temp name's extension is swapped for the content type, for example "tmpAB12.tmp"
        ' with "pdf" becomes "tmpAB12.pdf". The empty temp file is removed only when the name
        ' changed; otherwise that same file is reused.
        Dim resultFile As String = tempFile.Replace(".tmp", "." & contentType)
        If resultFile <> tempFile Then
          File.Delete(tempFile)
        End If

        Using stream As New FileStream(resultFile, FileMode.OpenOrCreate, FileAccess.Write)
          stream.Write(bytes, 0, bytes.Length)
        End Using

        result.FileName = resultFile
      Catch ex As Exception
        result.HasError = True
        result.Message = ex.Message
      End Try

      Return result
    End Get
  End Property

  ''' <summary>
  ''' Chooses the filter by module: ANLAGE for ANBU, ADRESSE_ID for RES and RAPP, and FALLID for the
  ''' rest. BAKO adds no Bereich condition, but every other module adds one even when bereichID is
  ''' empty. An optional TYP narrows the result further. Content columns are not loaded.
  ''' </summary>
  Public Shared Function GetItems1(ByVal modulID As String, ByVal bereichID As String, ByVal fallID As String, ByVal dokumentenTyp As String, ByVal connectString As String) As Items
    'Spezielle Bereich für Modul PROJ
    If modulID = "PROJ" Then
      bereichID = "PRJ"
    End If

    Dim filterExpression As String = ""
    If modulID = "ANBU" Then
      filterExpression = "ANLAGE='" & SqlText(fallID) & "'"
    ElseIf (modulID = "RES") Or (modulID = "RAPP") Then
      filterExpression = "ADRESSE_ID='" & SqlText(fallID) & "'"
    Else
      filterExpression = "FALLID='" & SqlText(fallID) & "'"
      If (modulID = "BAKO") Then
      Else
        filterExpression += " AND BEREICH='" & SqlText(bereichID) & "'"
      End If
    End If
    If dokumentenTyp.Length <> 0 Then
      filterExpression += " AND TYP='" & SqlText(dokumentenTyp) & "'"
    End If

    Dim docItems As Items = New Items
    docItems.Read1(modulID, filterExpression, "", connectString)

    Return docItems
  End Function

  ''' <summary>
  ''' Returns the first row with content, type, size and file name (aliased FileNameUrl), or Nothing
  ''' for an unknown module or a missing ID.
  ''' </summary>
  Public Shared Function GetDocumentContent(ByVal modulID As String, ByVal itemId As String, ByVal connectString As String) As DataRow
    Dim tblName = GetTableName(modulID)
    If tblName.Length = 0 Then
      Return Nothing
    End If

    Dim strSql$ = "SELECT CONTENT"
    strSql &= ",CONTENTTYPE"
    strSql &= ",CONTENTSIZE"
    strSql &= ",DOCFNAME AS FileNameUrl"
    strSql &= " FROM " & tblName
    strSql &= " WHERE ID='" & SqlText(itemId) & "'"
    Dim dt As DataTable = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)
    If dt IsNot Nothing Then
      If dt.Rows.Count <> 0 Then
        Return dt.Rows(0)
      End If
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Returns "" for an unknown module without doing anything; otherwise it returns what
  ''' DbsExecuteNoneQuery returns. For ANBU the update is also limited to the given area.
  ''' </summary>
  Public Shared Function SetDokumentenTyp(ByVal modulID As String, ByVal dokumentenID As String, ByVal dokumentenTyp As String, ByVal strAreaID As String, ByVal connectString As String) As String
    SetDokumentenTyp = ""

    Dim tblName = GetTableName(modulID)
    If tblName.Length = 0 Then
      Return ""
    End If
    Dim strSql As String
    strSql = "UPDATE " & tblName
    strSql &= " SET TYP='" & SqlText(dokumentenTyp) & "'"
    strSql &= " WHERE ID='" & SqlText(dokumentenID) & "'"
    If modulID = "ANBU" Then strSql &= " AND AREAID='" & SqlText(strAreaID) & "'"
    Return Db.DbsExecuteNoneQuery(strSql, connectString)
  End Function

  ''' <summary>
  ''' Looks up an existing document by owner keys and file name and returns the first ID found, or
  ''' "". The keys used match those that Save writes for each module: ANBU uses ANLAGE, ZNR and
  ''' area; RES and RAPP use only ADRESSE_ID; PEKO and PROJ add Bereich to FALLID and ZNR; BAKO and
  ''' other modules use FALLID and ZNR.
  ''' </summary>
  Public Shared ReadOnly Property DokumentenID(ByVal modulID As String, ByVal strKeyID As String, ByVal strKeyZNR As String, ByVal strFileName As String, ByVal bereichID As String, ByVal strAreaID As String, ByVal connectString As String) As String
    Get
      Dim tblName As String = GetTableName(modulID)
      If tblName.Length = 0 Then
        Return ""
      End If

      If modulID = "PROJ" Then
        bereichID = "PRJ"
      End If

      Dim strSql As String
      strSql = "SELECT ID FROM " & tblName
      If modulID = "ANBU" Then
        strSql += " WHERE ANLAGE='" & SqlText(strKeyID) & "'"
        strSql += " AND ZNR='" & SqlText(strKeyZNR) & "'"
        strSql += " AND AREAID='" & SqlText(strAreaID) & "'"
      ElseIf (modulID = "RES") Or (modulID = "RAPP") Then
        strSql += " WHERE ADRESSE_ID='" & SqlText(strKeyID) & "'"
      Else
        strSql += " WHERE FALLID='" & SqlText(strKeyID) & "'"
        strSql += " AND ZNR='" & SqlText(strKeyZNR) & "'"
        If (modulID = "PEKO") Or (modulID = "PROJ") Then
          strSql += " AND BEREICH='" & SqlText(bereichID) & "'"
        End If
      End If
      strSql += " AND DOCFNAME='" & SqlText(strFileName) & "'"

      Dim DataArray As ArrayList = Db.LoadDataArray(strSql, connectString)
      If DataArray IsNot Nothing Then
        If DataArray.Count <> 0 Then
          Dim result As String = Check.IsVar(DataArray(0))
          Return result
        End If
      End If

      Return ""
    End Get
  End Property

  ''' <summary>
  ''' PEKO and PROJ share one table and are told apart by BEREICH, with PROJ fixed to "PRJ". RES and
  ''' RAPP share another. Any other ID, including "", gives "", and every caller treats that as "no
  ''' table".
  ''' </summary>
  Public Shared Function GetTableName(ByVal modulID As String) As String
    If modulID = "BAKO" Then
      Return "PenDok"
    ElseIf modulID = "ANBU" Then
      Return "InventarDok"
    ElseIf modulID = "PEKO" Then
      Return "PendenzDok"
    ElseIf modulID = "PROJ" Then
      Return "PendenzDok"
    ElseIf (modulID = "RES") Or (modulID = "RAPP") Then
      Return "AdresseDok"
    End If
    Return ""
  End Function

  Public Sub New()
    MyBase.New()
  End Sub
End Class
End Namespace
