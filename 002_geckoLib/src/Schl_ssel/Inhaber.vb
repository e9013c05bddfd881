Imports gecko.runtime

Namespace Schlüssel
	''' <summary>
	''' Manages the records in table KeyInhaber, each of which says which key (KEYID) is held by
	''' which person. It also provides person-type codes and lists, an item class that is read and
	''' saved, a collection loader, and statements for lookups and deletes.
	''' </summary>
	Public Class Inhaber

#Region "Inner Classes"
		''' <summary>
		''' Column names of KeyInhaber used by Item.Save and Item.CollectData. Save writes only some
		''' of them: RETOUR is changed only by its own UPDATE statement, and CollectData reads KEYNR
		''' and the joined columns by literal names.
		''' </summary>
		Public Structure DefTbl
			Public Const ID As String = "ID"
			Public Const KeyID As String = "KEYID"
			Public Const PersonID As String = "PERSON"
			Public Const PersonBEZ As String = "BEZ"
			Public Const PERSONTYP As String = "PERSONTYP"
			Public Const AUSGABE As String = "AUSGABE"
			Public Const RETOUR As String = "RETOUR"
			Public Const FRIST As String = "FRIST"
      Public Const MENGE As String = "MENGE"
      Public Const DEPOT As String = "DEPOT"
      Public Const NOTIZ As String = "NOTIZ"
      Public Const KeyNr As String = "KEYNR"
			Public Const KeyName As String = "KEYNAME"
			Public Const FRISTSORT As String = "FRISTSORT"
			Public dummy As String
		End Structure

    ''' <summary>
    ''' Integer codes stored as text in the PERSONTYP column. Sonstiges is 9, not 4, so the codes
    ''' are not contiguous and cannot be treated as a range.
    ''' </summary>
    Public Enum PersonTypeCd
      Mitarbeiter = 0
      Mieter = 1
      Handwerker = 2
      Hauswartung = 3
      Sonstiges = 9
    End Enum

    ''' <summary>
    ''' Compares the text code with the enum values converted by CStr, which gives the digits (for
    ''' example "1" for Mieter). Any other text, including "9", "" or "01", falls through to
    ''' "Andere".
    ''' </summary>
    Public Shared ReadOnly Property PersonTypName(ByVal code As String) As String
      Get
        If code = CStr(PersonTypeCd.Mitarbeiter) Then
          Return "Mitarbeiter"
        ElseIf code = CStr(PersonTypeCd.Mieter) Then
          Return "Mieter"
        ElseIf code = CStr(PersonTypeCd.Handwerker) Then
          Return "Handwerker"
        ElseIf code = CStr(PersonTypeCd.Hauswartung) Then
          Return "Hauswartung"
        Else
          Return "Andere"
        End If
      End Get
    End Property
    ''' <summary>
    ''' Builds myItems value/text pairs for a selection list. The order differs from the enum
    ''' (Mieter first, Mitarbeiter fourth). When requested, an entry with value "" and text "..."
    ''' comes first at index 0. Code 9 is labelled "Andere", which matches the fallback of
    ''' PersonTypName.
    ''' </summary>
    Public Shared Function LoadPersonengruppen(ByVal includeEmptyAuswahl As Boolean) As ArrayList
      Dim ret As New ArrayList
      If includeEmptyAuswahl Then
        ret.Add(New gecko.runtime.myItems("", "..."))
      End If
      ret.Add(New gecko.runtime.myItems(CStr(PersonTypeCd.Mieter), "Mieter"))
      ret.Add(New gecko.runtime.myItems(CStr(PersonTypeCd.Handwerker), "Handwerker"))
      ret.Add(New gecko.runtime.myItems(CStr(PersonTypeCd.Hauswartung), "Hauswartung"))
      ret.Add(New gecko.runtime.myItems(CStr(PersonTypeCd.Mitarbeiter), "Mitarbeiter"))
      ret.Add(New gecko.runtime.myItems(CStr(PersonTypeCd.Sonstiges), "Andere"))
      Return ret
    End Function

    ''' <summary>
    ''' One key issue taken from a KeyInhaber row, together with key and plan data and a composed
    ''' person address. Existing items come from Items.Read through the Friend constructor; new ones
    ''' are made with the public constructor, filled through the properties and then saved.
    ''' </summary>
    Public Class Item

      Public Sub New()
      End Sub
      ''' <summary>
      ''' Returns an error text, or the empty ErrorMessage of the last database result on success.
      ''' It validates, assigns an id, normalises the date texts, writes the row, and only for a row
      ''' that already existed runs the follow-up steps below.
      ''' </summary>
      Public Overloads Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
        ' Both checks run before any database access, so a missing key or person text returns a
        ' German message and writes nothing.
        If _keyID.Length = 0 Then
          Return "KeyID nicht definiert"
        End If
        If _personBEZ.Length = 0 Then
          Return "Person nicht definiert"
        End If

        ' The generated id stays in the field, so a second Save on the same instance targets the
        ' same row.
        If _id.Length = 0 Then
          _id = gecko.runtime.FormatValue.NewGUID
        End If

        ' Dates are stored as text. Any value that Validation.IsDate accepts is rewritten as
        ' day.month.four-digit-year.
        If Validation.IsDate(_ausgabeAm) Then
          _ausgabeAm = CDate(_ausgabeAm).ToString("dd.MM.yyyy")
        End If
        ' The return date is normalised only in memory here; RETOUR is not among the written
        ' columns below.
        If Validation.IsDate(_rückgabeAm) Then
          _rückgabeAm = CDate(_rückgabeAm).ToString("dd.MM.yyyy")
        End If
        ' FRISTSORT holds the deadline as year.month.day, so a text sort orders the rows by date.
        ' It stays "-" when there is no valid deadline. The second CDate re-parses the string that
        ' was just formatted.
        Dim strFRISTSORT As String = "-"
        If Validation.IsDate(_fristBis) Then
          _fristBis = CDate(_fristBis).ToString("dd.MM.yyyy")
          strFRISTSORT = CDate(_fristBis).ToString("yyyy.MM.dd")
        End If
        If Validation.IsDate(_ausgabeAm) Then
          _ausgabeAm = CDate(_ausgabeAm).ToString("dd.MM.yyyy")
        End If
        ' Columns and values are matched by position, so both arrays must keep the same order.
        ' PERSONTYP is written as the integer's digits, for example 1 becomes "1", which is the
        ' form PersonTypName compares against.
        Dim primaryKeyColumns() As String = {DefTbl.ID}
        Dim primaryKeyValues() As String = {_id}
        Dim columns() As String = {DefTbl.KeyID, DefTbl.PERSONTYP, DefTbl.PersonID, DefTbl.PersonBEZ,
                                  DefTbl.AUSGABE, DefTbl.FRIST, DefTbl.MENGE, DefTbl.DEPOT, DefTbl.NOTIZ, DefTbl.FRISTSORT}
        Dim values() As String = {_keyID, _personType.ToString(), _personID, _personBEZ,
                                 _ausgabeAm, _fristBis, _menge.ToString(), _depot.ToString(), _notizen, strFRISTSORT}
        ' The flag is taken before UpdateRow changes the table, so it describes the state before
        ' this save. The follow-up block runs only when it is False.
        Dim rowIsAdded As Boolean = gecko.runtime.DataLayer.RowIsAdded(cTableName, primaryKeyColumns, primaryKeyValues, connectString, pt, False)
        Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.UpdateRow(cTableName, primaryKeyColumns, primaryKeyValues,
                                                                                                    columns, values, benutzerID, connectString, pt, False, False)
        ' And evaluates both operands. In this block, result is replaced by the outcome of the
        ' RETOUR reset, so that statement's error, if any, is what is returned for non-tenant
        ' types.
        If Not rowIsAdded And result.ErrorMessage.Length = 0 Then
          ' eine schon vergebene Abgabe einer anderen Person zuordnen. => RETOURANGABE löschen
          ' nicht beim Mieter selber, also sonst direkt hier
          Dim strSQL As String = "UPDATE KeyInhaber"
          strSQL &= " SET RETOUR='-'"
          ' Doubling single quotes keeps the id inside the SQL string literal.
          strSQL &= " WHERE ID='" & Replace(_id, "'", "''") & "'"
          result = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
          If result.ErrorMessage.Length = 0 Then
            Select Case _personType
              Case PersonTypeCd.Mieter
                ' By this point the row has been saved and RETOUR reset. An error from SetMieter
                ' is returned as is, and this method undoes nothing.
                Dim err As String = Karteien.GebZuweisung.SetMieter(_personID, _keyID, benutzerID, connectString)
                If Not String.IsNullOrEmpty(err) Then Return err
            End Select
          End If
        End If
        Return result.ErrorMessage
      End Function

      Public Property ID() As String
        Get
          Return _id
        End Get
        Set(ByVal Value As String)
          _id = Value
        End Set
      End Property
      Public Property KeyID() As String
        Get
          Return _keyID
        End Get
        Set(ByVal Value As String)
          _keyID = Value
        End Set
      End Property
      Public Property PersonID() As String
        Get
          Return _personID
        End Get
        Set(ByVal Value As String)
          _personID = Value
        End Set
      End Property
      Public Property PersonBEZ() As String
        Get
          Return _personBEZ
        End Get
        Set(ByVal Value As String)
          _personBEZ = Value
        End Set
      End Property
      ''' <summary>
      ''' Takes any Integer, not only PersonTypeCd values. Save compares it only with Mieter (1).
      ''' </summary>
      Public Property PersonType() As Integer
        Get
          Return _personType
        End Get
        Set(ByVal Value As Integer)
          _personType = Value
        End Set
      End Property
      Public Property Menge() As Long
        Get
          Return _menge
        End Get
        Set(ByVal Value As Long)
          _menge = Value
        End Set
      End Property
      Public Property Depot() As Double
        Get
          Return _depot
        End Get
        Set(ByVal Value As Double)
          _depot = Value
        End Set
      End Property

      Public Property AusgabeAm() As String
        Get
          Return _ausgabeAm
        End Get
        Set(ByVal Value As String)
          _ausgabeAm = Value
        End Set
      End Property
      ''' <summary>
      ''' Filled only from RETOUR in CollectData. Save never writes it, so it changes in the
      ''' database only through statements such as the reset to "-" in Save.
      ''' </summary>
      Public ReadOnly Property RückgabeAm() As String
        Get
          Return _rückgabeAm
        End Get
      End Property
      ''' <summary>
      ''' Gives the long date form from Format.ToLongDateString, or "" when the stored text is not a
      ''' date, such as "" or "-".
      ''' </summary>
      Public ReadOnly Property DatumAusgabe() As String
        Get
          If Validation.IsDate(_ausgabeAm) Then
            Return Format.ToLongDateString(CDate(_ausgabeAm))
          Else
            Return ""
          End If
        End Get
      End Property
      ''' <summary>
      ''' After the reset in Save, RETOUR holds "-", so on the next read this returns "".
      ''' </summary>
      Public ReadOnly Property DatumRückgabe() As String
        Get
          If Validation.IsDate(_rückgabeAm) Then
            Return Format.ToLongDateString(CDate(_rückgabeAm))
          Else
            Return ""
          End If
        End Get
      End Property
      Public ReadOnly Property DatumRückgabeFrist() As String
        Get
          If Validation.IsDate(_fristBis) Then
            Return Format.ToLongDateString(CDate(_fristBis))
          Else
            Return ""
          End If
        End Get
      End Property

      ''' <summary>
      ''' Raw text as set. Save normalises it and derives FRISTSORT from it.
      ''' </summary>
      Public Property FristBis() As String
        Get
          Return _fristBis
        End Get
        Set(ByVal Value As String)
          _fristBis = Value
        End Set
      End Property

      Public Property Notizen() As String
        Get
          Return _notizen
        End Get
        Set(ByVal Value As String)
          _notizen = Value
        End Set
      End Property

      Public ReadOnly Property SchliesplanNr() As String
        Get
          Return _schliessplanNr
        End Get
      End Property
      Public ReadOnly Property SchliessplanName() As String
        Get
          Return _schliessplanName
        End Get
      End Property
      Public ReadOnly Property SchlüsselNr() As String
        Get
          Return _schlüsselNr
        End Get
      End Property
      Public ReadOnly Property SchlüsselName() As String
        Get
          Return _schlüsselName
        End Get
      End Property

      ''' <summary>
      ''' Composed in CollectData. It is the PersonBEZ text when there is no person id or when no
      ''' Adresse row is found.
      ''' </summary>
      Public ReadOnly Property PersonAdresse() As String
        Get
          Return _personAdresse
        End Get
      End Property
      ''' <summary>
      ''' The NATEL number is preferred and TEL is the fallback. It stays "" when no Adresse row is
      ''' found.
      ''' </summary>
      Public ReadOnly Property PersonTelefon() As String
        Get
          Return _personTelefon
        End Get
      End Property

      ''' <summary>
      ''' Read from MDATUM and BENUTZER. Save does not set these itself; it passes benutzerID to
      ''' DataLayer.UpdateRow.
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

      ''' <summary>
      ''' The row must contain the joined columns PLANNR, PLANBEZ, KEYNR, KEYBEZ, MDATUM and
      ''' BENUTZER selected by Items.Read. DataRow.Item throws an ArgumentException for a column
      ''' that is missing.
      ''' </summary>
      Friend Sub New(ByVal dr As DataRow, ByVal connectString As String)
        CollectData(dr, connectString)
      End Sub

      ''' <summary>
      ''' Copies the columns, then runs one extra Adresse query for each row that has a person id.
      ''' Reading a list therefore costs one query per such row.
      ''' </summary>
      Private Sub CollectData(ByVal dr As DataRow, ByVal connectString As String)
        _id = gecko.runtime.Format.ToString(dr.Item(DefTbl.ID))
        _keyID = gecko.runtime.Format.ToString(dr.Item(DefTbl.KeyID))
        _personID = gecko.runtime.Format.ToString(dr.Item(DefTbl.PersonID))
        _personBEZ = gecko.runtime.Format.ToString(dr.Item(DefTbl.PersonBEZ))
        _ausgabeAm = gecko.runtime.Format.ToString(dr.Item(DefTbl.AUSGABE))
        _rückgabeAm = gecko.runtime.Format.ToString(dr.Item(DefTbl.RETOUR))
        _fristBis = gecko.runtime.Format.ToString(dr.Item(DefTbl.FRIST))
        _notizen = gecko.runtime.Format.ToString(dr.Item(DefTbl.NOTIZ))
        _depot = Validation.ToDouble(dr.Item(DefTbl.DEPOT))
        _menge = Validation.ToLong(dr.Item(DefTbl.MENGE))
        _personType = Validation.ToInteger(dr.Item(DefTbl.PERSONTYP))
        _schliessplanNr = gecko.runtime.Format.ToString(dr.Item("PLANNR"))
        _schliessplanName = gecko.runtime.Format.ToString(dr.Item("PLANBEZ"))
        _schlüsselNr = gecko.runtime.Format.ToString(dr.Item("KEYNR"))
        _schlüsselName = gecko.runtime.Format.ToString(dr.Item("KEYBEZ"))
        ' This default is kept unless an Adresse row is found below.
        _personAdresse = _personBEZ
        If _personID.Length <> 0 Then
					Dim strSQL As String = "SELECT BEZ1, INSTITUTION, "
					strSQL &= "NACHNAME, RUFNAME, "
					strSQL &= "STRASSE, PLZ, ORT, "
					strSQL &= "TEL, NATEL"
					strSQL &= " FROM Adresse"
					strSQL &= " WHERE ID='" & Replace(_personID, "'", "''") & "'"
          Dim drAdresse As DataRow = gecko.runtime.DataLayer.GetDataRow(strSQL, Nothing, connectString, pt, True, "", Nothing)
          If Not drAdresse Is Nothing Then
            _personTelefon = gecko.runtime.Format.ToString(drAdresse.Item("NATEL"))
            If _personTelefon.Length = 0 Then _personTelefon = gecko.runtime.Format.ToString(drAdresse.Item("TEL"))
            Dim strRufname As String = gecko.runtime.Format.ToString(drAdresse.Item("RUFNAME"))
            Dim strNachname As String = gecko.runtime.Format.ToString(drAdresse.Item("NACHNAME"))
            ' The first and last name are used only when both are present; otherwise BEZ1 is used.
            ' For example, RUFNAME "R", NACHNAME "N", INSTITUTION "I", STRASSE "S", PLZ "P" and
            ' ORT "O" give "R N, I, S, P O".
            If strRufname.Length = 0 Or strNachname.Length = 0 Then
              _personAdresse = gecko.runtime.Format.ToString(drAdresse.Item("BEZ1"))
            Else
              _personAdresse = strRufname & " " & strNachname
            End If
            If gecko.runtime.Format.ToString(drAdresse.Item("INSTITUTION")).Length <> 0 Then
              _personAdresse &= ", " & gecko.runtime.Format.ToString(drAdresse.Item("INSTITUTION"))
            End If
            If gecko.runtime.Format.ToString(drAdresse.Item("STRASSE")).Length <> 0 Then
              _personAdresse &= ", " & gecko.runtime.Format.ToString(drAdresse.Item("STRASSE"))
            End If
            ' PLZ is appended only when ORT is not empty. If ORT is present but PLZ is empty, the
            ' text becomes ", " followed by a space and the place, which leaves two spaces after
            ' the comma.
            If gecko.runtime.Format.ToString(drAdresse.Item("ORT")).Length <> 0 Then
              _personAdresse &= ", " & gecko.runtime.Format.ToString(drAdresse.Item("PLZ"))
              _personAdresse &= " " & gecko.runtime.Format.ToString(drAdresse.Item("ORT"))
            End If
          End If
        End If
        _mutiertAm = gecko.runtime.Format.ToString(dr.Item("MDATUM"))
        _mutiertDurch = gecko.runtime.Format.ToString(dr.Item("BENUTZER"))
      End Sub

      Private _id As String = String.Empty
      Private _keyID As String = String.Empty
      Private _personID As String = String.Empty
      Private _personBEZ As String = String.Empty
      Private _personType As Integer = 0
      Private _ausgabeAm As String = String.Empty
      Private _fristBis As String = String.Empty
      Private _rückgabeAm As String = String.Empty
      Private _menge As Long = 0
      Private _depot As Double = 0
      Private _notizen As String = ""
      Private _mutiertAm As String = String.Empty
      Private _mutiertDurch As String = String.Empty
      Private _schliessplanNr As String = ""
      Private _schliessplanName As String = ""
      Private _schlüsselNr As String = ""
      Private _schlüsselName As String = ""
      Private _personAdresse As String = ""
      Private _personTelefon As String = ""
    End Class

    ''' <summary>
    ''' Typed wrapper over CollectionBase. Add is Friend, so callers outside the assembly can
    ''' replace entries through the indexer but cannot add new ones.
    ''' </summary>
    Public Class ItemsCollection
      Inherits System.Collections.CollectionBase
      Public Sub New()
        MyBase.New()
      End Sub
      Default Public Property Item(ByVal index As Integer) As Item
        Get
          Return CType(Me.List(index), Item)
        End Get
        Set(ByVal Value As Item)
          Me.List(index) = Value
        End Set
      End Property
      Friend Function Add(ByVal value As Item) As Integer
        Return (Me.List.Add(value))
      End Function
    End Class

    ''' <summary>
    ''' Holds the collection that Read fills. The List setter can swap in another collection.
    ''' </summary>
    Public Class Items
      Private _items As New ItemsCollection
      Public Sub New()
      End Sub
      Public Property List() As ItemsCollection
        Get
          Return _items
        End Get
        Set(ByVal Value As ItemsCollection)
          _items = Value
        End Set
      End Property
      ''' <summary>
      ''' Appends to the current list without clearing it, so calling it twice gives duplicate
      ''' entries. The filter and sort texts are inserted into the SQL unchanged; because ID and BEZ
      ''' exist in more than one joined table, they must be written with the table name, for example
      ''' KeyNr.KEYNR, which is the default sort. The inner joins leave out issues whose key or plan
      ''' row is missing.
      ''' </summary>
      Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
        Dim strSort As String = sortExpression
        If strSort.Length = 0 Then strSort = "KeyNr.KEYNR"
        Dim strSQL As String = "SELECT KeyInhaber.ID, KeyInhaber.PERSON, KeyInhaber.KEYID, KeyInhaber.BEZ, "
        strSQL &= "KeyInhaber.AUSGABE, KeyInhaber.RETOUR, KeyInhaber.FRIST, KeyInhaber.MENGE, "
        strSQL &= "KeyInhaber.DEPOT, KeyInhaber.PERSONTYP, KeyInhaber.NOTIZ, "
        strSQL &= "KeyInhaber.MDATUM, KeyInhaber.BENUTZER, "
        strSQL &= "KeyNr.KEYNR, KeyNr.BEZ As KEYBEZ, KeyPlan.PLANNR, KeyPlan.BEZ As PLANBEZ"
        strSQL &= " FROM KeyInhaber"
        strSQL &= " INNER JOIN KeyNr ON (KeyInhaber.KEYID=KeyNr.ID)"
        strSQL &= " INNER JOIN KeyPlan ON (KeyNr.PLANID=KeyPlan.ID)"
        If filterExpression.Length <> 0 Then strSQL &= " WHERE " & filterExpression
        strSQL &= " Order By " & strSort
        ' When no table is returned, the list is left as it was.
        Dim dt As DataTable = gecko.runtime.DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
        If Not dt Is Nothing Then
          For Each dr As DataRow In dt.Rows
            Dim K As New Item(dr, connectString)
            Me.List.Add(K)
          Next
        End If
      End Sub
    End Class
#End Region

    ''' <summary>
    ''' Looks up the KEYID of one KeyInhaber row by its ID and returns the value that
    ''' GetSingleStringValue gives.
    ''' </summary>
    Public Shared ReadOnly Property SchlüsselID(ByVal pItemID As String, ByVal connectString As String) As String
      Get
        Dim strSQL As String = "SELECT KEYID FROM KeyInhaber"
        strSQL &= " WHERE ID='" & Replace(pItemID, "'", "''") & "'"
				Dim ret As String = gecko.runtime.DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt, "", Nothing)
				Return ret
			End Get
		End Property
    ''' <summary>
    ''' Returns two texts: index 0 is a user message and index 1 is the database error. Both are ""
    ''' when the delete succeeds.
    ''' </summary>
    Public Shared Function Delete(ByVal strItemID As String, ByVal connectString As String) As String()
      Dim ret(1) As String
      ret(0) = ""
      ret(1) = ""
      Dim result As gecko.runtime.DataLayer.DbOperationResult
      Dim strSQL As String = "DELETE FROM KeyInhaber"
      strSQL &= " WHERE ID='" & Replace(strItemID, "'", "''") & "'"
      result = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
      If result.ErrorMessage.Length <> 0 Then
        ret(0) = "Die Schlüsselabgabe konnte in der Datenbank nicht gelöscht werden."
        ret(1) = result.ErrorMessage
      End If
      Return ret
    End Function

    ''' <summary>
    ''' With an empty person id, every KeyInhaber row for the key is deleted; otherwise only that
    ''' person's rows are deleted. Returns the error text, which is "" on success.
    ''' </summary>
    Public Shared Function Delete(ByVal strKeyID As String, ByVal strPersonID As String, ByVal connectString As String) As String
      Dim result As gecko.runtime.DataLayer.DbOperationResult
      Dim strSQL As String = "DELETE FROM KeyInhaber"
      strSQL &= " WHERE KEYID='" & Replace(strKeyID, "'", "''") & "'"
      If strPersonID.Length <> 0 Then strSQL &= " And PERSON='" & Replace(strPersonID, "'", "''") & "'"
      result = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
      Return result.ErrorMessage
    End Function

    ''' <summary>
    ''' Used only by Save. The other statements spell KeyInhaber literally, so renaming the table
    ''' means changing both.
    ''' </summary>
    Private Const cTableName As String = "KeyInhaber"
    ''' <summary>
    ''' Provider type passed to every DataLayer call in this class.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

  End Class
End Namespace
