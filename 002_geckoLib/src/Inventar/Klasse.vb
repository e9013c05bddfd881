' Reads, lists, copies, deletes and saves rows of the InventarKlasse table, each scoped by an
' AREAID, and maps class codes to HRM2 categories. The shared members of Klasse are the entry
' points. Lists and lookups either query the table directly or go through Karteien.Basis. Copy and
' Delete check their arguments and report problems in a two-element string array. Item holds one
' row, and Items builds the SELECT for one area, turns each row into an Item and appends it to an
' ItemsCollection; Item.Read uses that path to fetch one class by ID, and Item.Save writes it back
' keyed by AREAID and ID.
Imports gecko.lib.Data
Imports gecko.lib.Runtime
Imports gecko.lib.Karteien

Namespace Inventar
	Public Class Klasse

		''' <summary>
		''' Delete and Item.Save use this constant, while the SELECT statements in this class spell
		''' the table name out literally, so a rename has to touch both.
		''' </summary>
		Private Const cTableName As String = "InventarKlasse"


#Region "Interface"

		''' <summary>
		''' The codes "0", "1" and "9" are the same values as the Abschreibungsverfahren constants
		''' below. Item.Save stores "9" in AART when no method is set.
		''' </summary>
		Public Shared Function GetAbschreibungsverfahren() As ArrayList
			Dim list As New ArrayList
			list.Add(New myItems("0", "Lineare Abschreibung", ""))
			list.Add(New myItems("1", "Degressive Abschreibung", ""))
			list.Add(New myItems("9", "Ohne Abschreibung", ""))
			Return list
		End Function

		''' <summary>
		''' The codes are the same as the Zinsverfahren constants. Item keeps the chosen code as an
		''' Integer and writes it to ZINSMETHODE.
		''' </summary>
		Public Shared Function GetZinsmethoden() As ArrayList
			Dim list As New ArrayList
			list.Add(New myItems("0", "Durchschnittswertmethode ", ""))
			list.Add(New myItems("1", "Restwertmethode", ""))
			list.Add(New myItems("2", "Anfangswertmethode", ""))
			Return list
		End Function

		''' <summary>
		''' Builds picker entries from ToTable. For example, a row with ID "500" and BEZ "EDV"
		''' becomes an entry with key "500" and text "500 - EDV". With addEmpySelection set, an
		''' entry with an empty key and the text "..." comes first.
		''' </summary>
		Public Shared Function ToArrayList(addEmpySelection As Boolean, strAreaID As String, connectString As String) As ArrayList
			Dim _list As New ArrayList

			If addEmpySelection Then
				_list.Add(New myItems("", "...", ""))
			End If

			' When ToTable returns Nothing, the list holds only the optional empty entry, or
			' nothing at all.
			Dim _tbl As DataTable = ToTable(strAreaID, connectString)

			If Not _tbl Is Nothing Then
				For Each dr As DataRow In _tbl.Rows
					Dim _id As String = Check.IsVar(dr("ID"))
					_list.Add(New myItems(_id, _id & " - " & Check.IsVar(dr("BEZ")), ""))
				Next
			End If

			Return _list

		End Function

		''' <summary>
		''' Returns ID and BEZ of the area's classes and skips rows whose LC is 'J'. The result is
		''' whatever Db.GetDataTable returns, which callers such as ToArrayList check for Nothing.
		''' </summary>
		Public Shared Function ToTable(strAreaID As String, connectString As String) As DataTable
			Dim strSQL As String = "SELECT ID"
			strSQL &= ", BEZ"
			strSQL &= " FROM InventarKlasse"
			' Apostrophes are doubled so that the value stays a single SQL literal. For example,
			' A'1 becomes 'A''1'.
			strSQL &= " WHERE AREAID='" & Replace(strAreaID, "'", "''") & "'"
			strSQL &= " AND LC<>'J'"

			Dim _tbl As DataTable
			_tbl = Db.GetDataTable(strSQL, connectString, Db.ConnectionType.Missing)
			Return _tbl
		End Function


		''' <summary>
		''' Delegates the lookup to Karteien.Basis with the Anlagenklasse type. Copy uses it to
		''' refuse an ID that is already taken.
		''' </summary>
		Public Shared ReadOnly Property IsExisting(ByVal strKlasseID As String, strAreaID As String, connectString As String) As Boolean
			Get
				Dim bRet As Boolean = Karteien.Basis.IsExisting(Karteien.Basis.typeOfKartei.Anlagenklasse, strKlasseID, strAreaID, connectString, "", "")
				Return bRet
			End Get
		End Property

		''' <summary>
		''' Copies an existing class to a new ID in the same area by loading it through Item.Read,
		''' changing its key fields and saving it.
		''' </summary>
		Public Shared Function Copy(strID_OLD As String, strID_New As String, benutzerLogin As String, strAreaID As String, connectString As String) As String()
			' Index 0 carries the message for the user and index 1 the database detail. Both stay
			' empty on success, so callers test index 0 for length. A Nothing argument throws on
			' .Length instead of producing a message.
			Dim retStr(1) As String
			retStr(0) = ""
			retStr(1) = ""

			'parameter check
			If strID_OLD.Length = 0 Then
				retStr(0) = "ID Anlassenklasse OLD nicht definiert."
				Return retStr
			End If
			If strID_New.Length = 0 Then
				retStr(0) = "ID Anlassenklasse NEW nicht definiert."
				Return retStr
			End If
			If strAreaID.Length = 0 Then
				retStr(0) = "ID AREA nicht definiert."
				Return retStr
			End If

			'Prüfen, ob neue ID schon besetzt ist
			If IsExisting(strID_New, strAreaID, connectString) Then
				retStr(0) = "Identifikation '" & strID_New & "' ist bereits vorhanden."
				Return retStr
			End If

			'Quellklasse laden
			Dim rComp As Item = Item.Read(strID_OLD, strAreaID, connectString)
			' Item.Read returns Nothing when no row matches the ID in this area.
			If rComp Is Nothing Then
				retStr(0) = "iDataReader konnte nicht erstellt werden oder das Objekt ist nicht eindeutig. Aktion abgebrochen."
				Return retStr
			End If

			'Kopie erstellen
			Dim rItem As New Item
			' After this assignment rItem and rComp are the same object, so the freshly created
			' Item is dropped and the loaded object is changed in place.
			rItem = rComp
			rItem.KlasseID = strID_New
			rItem.Bezeichnung = "Anklasseklasse (KOPIE)."
			rItem.Kategorie = ""
			' CollectData never fills AreaID from the row, so it must be set here. Otherwise Save
			' returns "AREAID nicht definiert".
			rItem.AreaID = strAreaID
			Dim anwender As String = benutzerLogin
			' Save chooses between update and insert by itself. A non-empty return value counts as
			' failure; the Integer length converts to True when it is non-zero.
			Dim _message As String = rItem.Save(anwender, connectString)

			'allfällige Fehlemeldungen zurück geben
			If _message.Length Then
				retStr(0) = "Anklasseklasse konnte nicht kopiert werden."
				retStr(1) = _message
			End If

			'Zurück damit
			Return retStr
		End Function


		''' <summary>
		''' Removes one class, but only if no inventory row refers to it. It uses the same
		''' two-element result array as Copy. Only the ID is checked for emptiness before the
		''' reference check runs.
		''' </summary>
		Public Shared Function Delete(strKlasseID As String, strAreaID As String, connectString As String) As String()
			Dim retStr(1) As String
			retStr(0) = ""
			retStr(1) = ""

			'Parameter Check
			If strKlasseID.Length = 0 Then
				retStr(0) = "ID Klasse nicht definiert."
				Return retStr
			End If

			'Check abhängige Sätze
			If HasReferenzItems(strKlasseID, strAreaID, connectString) Then
				retStr(0) = "Bei Klasse " & strKlasseID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
				Return retStr
			End If

			'Start löschen
			Dim _wField(1) As String
			Dim _wValue(1) As String
			' Field and value arrays are parallel, so AREAID pairs with strAreaID and ID with
			' strKlasseID. Db.RecDel receives both key parts.
			_wField(0) = "AREAID"
			_wField(1) = "ID"
			_wValue(0) = strAreaID
			_wValue(1) = strKlasseID

			Dim _message As String = Db.RecDel(cTableName, _wField, _wValue, connectString)

			'Meldungen zurück geben
			If _message.Length Then
				retStr(0) = "Anlagenklasse konnte in der Datenbank nicht gelöscht werden."
				retStr(1) = _message
			End If

			'Zurück damit
			Return retStr
		End Function

		''' <summary>
		''' Looks in the Inventar table for rows of this area whose KLASSE equals the class ID,
		''' ignoring rows with LC 'J'. Any such row blocks Delete.
		''' </summary>
		Private Shared Function HasReferenzItems(strKlasseID As String, strAreaID As String, connectString As String) As Boolean
			Dim strSQL As String = "SELECT LC FROM Inventar"
			strSQL &= " WHERE KLASSE='" & Replace(strKlasseID, "'", "''") & "'"
			strSQL &= " AND AREAID='" & Replace(strAreaID, "'", "''") & "'"
			strSQL &= " AND LC<>'J'"
			Dim alD As ArrayList
			alD = Data.Db.LoadDataArray(strSQL, connectString)
			' A Nothing result from LoadDataArray is treated as "no references", so Delete goes
			' ahead.
			If Not alD Is Nothing Then
				If (alD.Count <> 0) Then
					Return True
				End If
			End If

			Return False
		End Function

		''' <summary>
		''' Reads the BEZ column of the class through Karteien.Basis for the given area.
		''' </summary>
		Public Shared ReadOnly Property Bezeichnung(strID As String, strAreaID As String, connectString As String) As String
			Get
				Return Karteien.Basis.GetValue(Karteien.Basis.typeOfKartei.Anlagenklasse, _
									  "BEZ", _
									  strID, _
									  strAreaID, _
									  connectString, _
									  "", _
									  "")
			End Get
		End Property

		''' <summary>
		''' Reads KONTO1, the same column that Item exposes as KontoWertberichtigung.
		''' </summary>
		Public Shared ReadOnly Property Investitionskonto(strID As String, strAreaID As String, connectString As String) As String

			Get
				Return Karteien.Basis.GetValue(Karteien.Basis.typeOfKartei.Anlagenklasse, _
									  "KONTO1", _
									  strID, _
									  strAreaID, _
									  connectString, _
									  "", _
									  "")
			End Get
		End Property

		''' <summary>
		''' Reads AART, the depreciation code listed by GetAbschreibungsverfahren.
		''' </summary>
		Public Shared ReadOnly Property Abschreibungsart(strID As String, strAreaID As String, connectString As String) As String
			Get
				Return Karteien.Basis.GetValue(Karteien.Basis.typeOfKartei.Anlagenklasse, _
									  "AART", _
									  strID, _
									  strAreaID, _
									  connectString, _
									  "", _
									  "")
			End Get
		End Property

		''' <summary>
		''' Maps a class code to a category code. For example, "510" gives "1040", "515" gives "",
		''' "620" gives "1999", and any unlisted code, including "", also gives "1999". A Nothing
		''' argument fails every equality test and throws at StartsWith.
		''' </summary>
		Public Shared Function GetAnlagekategorieHRM2(ByVal klasse As String) As String
			Dim kategorie As String = ""
			If klasse = "500" Then
				kategorie = "1000"     'EDV-Anlagen 
			ElseIf klasse = "501" Or klasse = "510" Then
				kategorie = "1040"     'Büro- und Geschäftsausstattung inkl. Kommunikationsanlagen
			ElseIf klasse = "502" Or klasse = "511" Then
				kategorie = "1035"     'Mobilien
			ElseIf klasse = "503" Then
				kategorie = "1030"     'Fahrzeuge
			ElseIf klasse = "504" Then
				kategorie = "1290"     'marktfähige Wertschriften
			ElseIf klasse = "505" Or klasse = "512" Then
				kategorie = "1060"     'Nicht bebaute Grundstücke des Finanzvermögens
			ElseIf klasse = "506" Or klasse = "513" Then
				kategorie = "1061"     'Anlagen des Finanzvermögens
			ElseIf klasse = "507" Or klasse = "514" Then
				kategorie = "1065"     'Betriebseinrichtungen des Finanzvermögens
			ElseIf klasse = "515" Then
				kategorie = ""
			ElseIf klasse = "575" Then
				kategorie = "1045"     'Übrige Anlagen
			ElseIf klasse.StartsWith("6") Then
				kategorie = "1999"     'Laufendes Verwaltungsvermögen
			Else
				kategorie = "1999"     'Mobile Sachanlagen
			End If
			Return kategorie
		End Function

#End Region


		''' <summary>
		''' Just a single Item holder
		''' </summary>
		Public Class Item

#Region "Declarations"

			''' <summary>
			''' These defaults remain for an Item built with New() and for any number that
			''' CollectData cannot parse from its row.
			''' </summary>
			Private _areaID As String = ""
			Private _klasseID As String = ""
			Private _kategorie As String = ""
			Private _bezeichnung As String = ""
			Private _kontoWertberichtigung As String = String.Empty
			Private _kontoAbschreibungFiBu As String = String.Empty
			Private _kontoAbschreibungKore As String = String.Empty
			Private _kontoZinsen As String = String.Empty
			Private _abschreibungsMethode As String = ""
			Private _satzFIBU As Double = 0
			Private _satzKORE As Double = 0
			Private _zinssatz As Double = 0
			Private _nutzungsdauerHRM1 As Double = 0
			''' <summary>
			''' A value of 0 means "not set", and the NutzungsdauerHRM2 getter then falls back to
			''' the HRM1 duration.
			''' </summary>
			Private _nutzungsdauerHRM2 As Integer = 0
			Private _zinsmethode As Integer = 0
			Private _abschreibungUnterNull As Boolean = False
			Private _kontoÜberabschreibung As String = ""
			Private _mutiertAm As String = ""
			Private _mutiertDurch As String = ""


#End Region

#Region "Properties"

			Public Property AreaID() As String
				Get
					Return _areaID
				End Get
				Set(ByVal Value As String)
					_areaID = Value
				End Set
			End Property

			Public Property KlasseID() As String
				Get
					Return _klasseID
				End Get
				Set(ByVal Value As String)
					_klasseID = Value
				End Set
			End Property

			Public Property Bezeichnung() As String
				Get
					Return _bezeichnung
				End Get
				Set(ByVal Value As String)
					_bezeichnung = Value
				End Set
			End Property

			Public Property Kategorie() As String
				Get
					Return _kategorie
				End Get
				Set(ByVal Value As String)
					_kategorie = Value
				End Set
			End Property

			Public Property AbschreibungsMethode() As String
				Get
					Return _abschreibungsMethode
				End Get
				Set(ByVal Value As String)
					_abschreibungsMethode = Value
				End Set
			End Property

			Public Property KontoWertberichtigung() As String
				Get
					Return _kontoWertberichtigung
				End Get
				Set(ByVal Value As String)
					_kontoWertberichtigung = Value
				End Set
			End Property

			Public Property KontoAbschreibung() As String
				Get
					Return _kontoAbschreibungFiBu
				End Get
				Set(ByVal Value As String)
					_kontoAbschreibungFiBu = Value
				End Set
			End Property

			Public Property KontoKalkAbschreibung() As String
				Get
					Return _kontoAbschreibungKore
				End Get
				Set(ByVal Value As String)
					_kontoAbschreibungKore = Value
				End Set
			End Property

			Public Property KontoKalkZinsen() As String
				Get
					Return _kontoZinsen
				End Get
				Set(ByVal Value As String)
					_kontoZinsen = Value
				End Set
			End Property

			Public Property SatzFIBU() As Double
				Get
					Return _satzFIBU
				End Get
				Set(ByVal Value As Double)
					_satzFIBU = Value
				End Set
			End Property

			Public Property SatzKORE() As Double
				Get
					Return _satzKORE
				End Get
				Set(ByVal Value As Double)
					_satzKORE = Value
				End Set
			End Property

			Public Property Zinssatz() As Double
				Get
					Return _zinssatz
				End Get
				Set(ByVal Value As Double)
					_zinssatz = Value
				End Set
			End Property

			Public Property NutzungsdauerHRM1() As Double
				Get
					Return _nutzungsdauerHRM1
				End Get
				Set(ByVal Value As Double)
					_nutzungsdauerHRM1 = Value
				End Set
			End Property

			Public Property NutzungsdauerHRM2() As Integer
				Get
					' Convert.ToInt32 rounds half to even, so an HRM1 value of 7.5 gives 8 and 6.5
					' gives 6.
					If _nutzungsdauerHRM2 = 0 Then
						Return Convert.ToInt32(_nutzungsdauerHRM1)
					Else
						Return _nutzungsdauerHRM2
					End If
				End Get
				Set(ByVal Value As Integer)
					_nutzungsdauerHRM2 = Value
				End Set
			End Property

			Public Property Zinsmethode() As Integer
				Get
					Return _zinsmethode
				End Get
				Set(ByVal Value As Integer)
					_zinsmethode = Value
				End Set
			End Property

			Public Property AbschreibungUnterNull() As Boolean
				Get
					Return _abschreibungUnterNull
				End Get
				Set(ByVal Value As Boolean)
					_abschreibungUnterNull = Value
				End Set
			End Property

			Public Property KontoÜberabschreibung() As String
				Get
					Return _kontoÜberabschreibung
				End Get
				Set(ByVal Value As String)
					_kontoÜberabschreibung = Value
				End Set
			End Property

			''' <summary>
			''' Joins date and user. For example, "X" and "Y" give "X [Y]", and two empty values
			''' give " []".
			''' </summary>
			Public ReadOnly Property LastUpdate() As String
				Get
					Return _mutiertAm & " [" & _mutiertDurch & "]"
				End Get
			End Property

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

#End Region

#Region "New"

			Public Sub New()
				' none
			End Sub

			''' <summary>
			''' Loads one class by ID within an area through Items. Returns the first matching row,
			''' or Nothing when there is none.
			''' </summary>
			Public Shared Function Read(id As String, areaID As String, connectString As String) As Item
				Dim filter As String = "InventarKlasse.ID='" & Replace(id, "'", "''") & "'"
				Dim klasseItems As New Items(areaID)
				klasseItems.Read(filter, "", connectString)
				If Not klasseItems Is Nothing Then
					If klasseItems.List.Count Then
						Return klasseItems.List(0)
					End If
				End If
				Return Nothing
			End Function


			''' <summary>
			''' The row must contain every column that CollectData reads, because DataRow throws for
			''' an unknown column name.
			''' </summary>
			Sub New(dr As DataRow)
				CollectData(dr)
			End Sub

#End Region

#Region "Methods"

			''' <summary>
			''' Copies columns into fields. The KONTO1 to KONTO5 columns map in order to the
			''' Wertberichtigung, Abschreibung, KalkAbschreibung, KalkZinsen and Überabschreibung
			''' accounts.
			''' </summary>
			Private Sub CollectData(dr As DataRow)
				_klasseID = Check.IsVar(dr("ID"))
				_bezeichnung = Check.IsVar(dr("BEZ"))
				_kontoWertberichtigung = Check.IsVar(dr("KONTO1"))
				_kontoAbschreibungFiBu = Check.IsVar(dr("KONTO2"))
				_kontoAbschreibungKore = Check.IsVar(dr("KONTO3"))
				_kontoZinsen = Check.IsVar(dr("KONTO4"))
				_kontoÜberabschreibung = Check.IsVar(dr("KONTO5"))
				_kategorie = Check.IsVar(dr("KATEGORIE"))
				_abschreibungsMethode = Check.IsVar(dr("AART"))
				_kontoÜberabschreibung = Check.IsVar(dr("KONTO5"))
				' Numeric columns are assigned only when the check passes. Otherwise the field
				' keeps its current value, which is the default for a new Item.
				If Check.IsDouble(dr("FSATZ")) Then
					_satzFIBU = CDbl(dr("FSATZ"))
				End If
				If Check.IsDouble(dr("KSATZ")) Then
					_satzKORE = CDbl(dr("KSATZ"))
				End If
				If Check.IsDouble(dr("ZSATZ")) Then
					_zinssatz = CDbl(dr("ZSATZ"))
				End If
				If Check.IsDouble(dr("NDAUER")) Then
					_nutzungsdauerHRM1 = CDbl(dr("NDAUER"))
				End If
				If Check.IsInteger(dr("NDAUERHRM2")) Then
					_nutzungsdauerHRM2 = CInt(dr("NDAUERHRM2"))
				End If
				_abschreibungUnterNull = False
				' Only the exact text "1" turns the flag on, which matches what Save writes.
				If (Check.IsVar(dr("RWUNTERNULL")) = "1") Then
					_abschreibungUnterNull = True
				End If
				If Check.IsInteger(dr("ZINSMETHODE")) Then
					_zinsmethode = CInt(dr("ZINSMETHODE"))
				End If
				_mutiertAm = Check.IsVar(dr("MDATUM"))
				_mutiertDurch = Check.IsVar(dr("BENUTZER"))
			End Sub

			''' <summary>
			''' Validates the key, fills defaults and writes the row. It returns an empty string on
			''' success, or a message from the checks or from Db.
			''' </summary>
			Public Function Save(benutzerID As String, connectString As String) As String
				If _areaID.Length = 0 Then
					Return "AREAID nicht definiert"
				End If
				If _klasseID.Length = 0 Then
					Return "ID nicht definiert"
				End If
				' An empty description is replaced by the ID. An empty method becomes "9", which
				' is Abschreibungsverfahren.Ohne. Both changes also stay on this object.
				If _bezeichnung.Length = 0 Then
					_bezeichnung = _klasseID
				End If
				If _abschreibungsMethode.Length = 0 Then
					_abschreibungsMethode = "9"
				End If

				'Feldliste 
				Dim wFields(1) As String
				wFields(0) = "AREAID"
				wFields(1) = "ID"
				Dim wValue(1) As String
				wValue(0) = _areaID
				wValue(1) = _klasseID

				' Fields and Value are parallel arrays indexed 0 to 16. Adding a column means
				' adding it at the same index in both.
				Dim Fields(16) As String
				Dim Value(16) As String
				Fields(0) = "AREAID"
				Fields(1) = "ID"
				Fields(2) = "BEZ"
				Fields(3) = "AART"
				Fields(4) = "NDAUER"
				Fields(5) = "FSATZ"
				Fields(6) = "KSATZ"
				Fields(7) = "ZSATZ"
				Fields(8) = "KONTO1"
				Fields(9) = "KONTO2"
				Fields(10) = "KONTO3"
				Fields(11) = "KONTO4"
				Fields(12) = "KONTO5"
				Fields(13) = "RWUNTERNULL"
				Fields(14) = "ZINSMETHODE"
				Fields(15) = "NDAUERHRM2"
				Fields(16) = "KATEGORIE"

				Value(0) = _areaID
				Value(1) = _klasseID
				Value(2) = _bezeichnung
				Value(3) = _abschreibungsMethode
				Value(4) = _nutzungsdauerHRM1.ToString
				Value(5) = _satzFIBU.ToString
				Value(6) = _satzKORE.ToString
				Value(7) = _zinssatz.ToString
				Value(8) = _kontoWertberichtigung
				Value(9) = _kontoAbschreibungFiBu
				Value(10) = _kontoAbschreibungKore
				Value(11) = _kontoZinsen
				Value(12) = _kontoÜberabschreibung
				Value(13) = "0"
				If AbschreibungUnterNull Then
					Value(13) = "1"
				End If
				Value(14) = _zinsmethode.ToString
				' This writes the raw field and not the getter, so an unset value is stored as 0
				' rather than the HRM1 fallback.
				Value(15) = _nutzungsdauerHRM2.ToString
				Value(16) = _kategorie.ToString

				Dim _message As String = String.Empty
				' Updates when a row with this AREAID and ID already exists, and inserts
				' otherwise. The same Fields and Value arrays serve both paths.
				If Data.Db.RecIsAdded(cTableName, wFields, wValue, connectString, Nothing) Then
					'Change record
					_message = Data.Db.RecEdit(cTableName, Fields, Value, wFields, wValue, benutzerID, connectString, False)
				Else
					'Add record
					_message = Data.Db.RecAdd(cTableName, Fields, Value, benutzerID, connectString, False)
				End If

				Return _message
			End Function

#End Region

		End Class


		''' <summary>
		''' Loads all classes of one area. Read appends rows to List and does not clear it, so calling
		''' it twice gives duplicates.
		''' </summary>
		Public Class Items

#Region "Declarations"
			''' <summary>
			''' Every query made by Read is restricted to this area.
			''' </summary>
			Private _areaID As String
#End Region

#Region "Properties"
			Private _items As New ItemsCollection
			Public Property List() As ItemsCollection
				Get
					Return _items
				End Get
				Set(ByVal Value As ItemsCollection)
					_items = Value
				End Set
			End Property
#End Region

#Region "New"
			Public Sub New(areaID As String)
				_areaID = areaID
			End Sub
#End Region

#Region "Methods"
			''' <summary>
			''' Selects all columns so that Item can read every column it needs.
			''' </summary>
			Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)

				' Create SQL
				Dim _strSQL As String = "SELECT * FROM InventarKlasse"
				_strSQL &= " WHERE AREAID='" & Replace(_areaID, "'", "''") & "'"
				' The filter is inserted unchanged after AND, so callers must qualify and quote it
				' themselves, as Item.Read does.
				If filterExpression.Length Then
					_strSQL &= " AND " & filterExpression
				End If
				If sortExpression.Length Then
					_strSQL &= " ORDER BY " & sortExpression
				End If

				Dim _tbl As DataTable
				_tbl = Db.GetDataTable(_strSQL, connectString, Db.ConnectionType.Missing)

				If Not _tbl Is Nothing Then

					For Each dr As DataRow In _tbl.Rows
						Dim _item As New Item(dr)
						List.Add(_item)
					Next

				End If

			End Sub
#End Region

		End Class

		''' <summary>
		''' A typed wrapper over CollectionBase. The indexer casts each stored object back to Item.
		''' </summary>
		Public Class ItemsCollection
			Inherits CollectionBase

			Default Public Property Item(ByVal index As Integer) As Item
				Get
					Return CType(List(index), Item)
				End Get
				Set(ByVal Value As Item)
					List(index) = Value
				End Set
			End Property

			''' <summary>
			''' Friend limits adding to this assembly, such as Items.Read.
			''' </summary>
			Friend Function Add(value As Item) As Integer
				Return (List.Add(value))
			End Function

		End Class

#Region "Constants"
		''' <summary>
		''' The Visual Basic language requires a Structure to declare at least one instance member,
		''' which is why the dummy field exists beside the shared constants.
		''' </summary>
		Public Structure Zinsverfahren
			Dim dummy As String
			Public Const Durchschnittswertmethode As String = "0"
			Public Const Restwertmethode As String = "1"
			Public Const Anfangswertmethode As String = "2"
		End Structure

		Public Structure Abschreibungsverfahren
			Dim dummy As String
			Public Const Linear As String = "0"
			Public Const Degressiv As String = "1"
			Public Const Ohne As String = "9"
		End Structure

		''' <summary>
		''' Names of the InventarKlasse columns. NDAUER1 holds "NDAUER", the column that Item reads
		''' as NutzungsdauerHRM1.
		''' </summary>
		Public Structure DefTbl
			Private Dummy As String
			Public Const AREAID As String = "AREAID"
			Public Const ID As String = "ID"
			Public Const KATEGORIE As String = "KATEGORIE"
			Public Const BEZ As String = "BEZ"
			Public Const NDAUER1 As String = "NDAUER"
			Public Const NDAUERHRM2 As String = "NDAUERHRM2"
			Public Const KONTO1 As String = "KONTO1"
			Public Const KONTO2 As String = "KONTO2"
			Public Const KONTO3 As String = "KONTO3"
			Public Const KONTO4 As String = "KONTO4"
			Public Const KONTO5 As String = "KONTO5"
			Public Const AART As String = "AART"
			Public Const FSATZ As String = "FSATZ"
			Public Const KSATZ As String = "KSATZ"
			Public Const ZSATZ As String = "ZSATZ"
			Public Const RWUNTERNULL As String = "RWUNTERNULL"
			Public Const ZINSMETHODE As String = "ZINSMETHODE"
			Public Const BENUTZER As String = "BENUTZER"
			Public Const MDATUM As String = "MDATUM"
		End Structure
#End Region

	End Class
End Namespace
