Imports System.Data.SqlClient

Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Aufgaben
Public Class FolgeTermine

	''' <summary>
	''' Provider type handed to every data-layer call in this class and in its nested Item and Items
	''' classes.
	''' </summary>
	Friend Shared pt As ProviderType = ProviderType.SqlServer

#Region "GetFolgeTermine" 'pro Fall
	''' <summary>
	''' Returns KPUNKT, DATUM and NOTIZ of the follow-up rows for one case, identified by FALLID
	''' plus ZNR. Module "PEKO" reads PendenzPosFolge and also filters on BEREICH. Any other module
	''' ID reads PenPosFolge and ignores fallBereichID.
	''' </summary>
	Public Shared Function GetItems(modulID As String, fallID As String, fallZNR As String, fallBereichID As String, connectString As String) As DataTable

		Dim tableFolge As String = "PenPosFolge"
		If modulID = "PEKO" Then
			tableFolge = "PendenzPosFolge"
		End If

		'statement
		Dim statement As String = "SELECT KPUNKT, DATUM, NOTIZ FROM " & tableFolge


		' Each value goes between single quotes with embedded quotes doubled, so a value like
		' O'Neil becomes 'O''Neil' and stays one SQL literal.
		statement &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
		statement &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"

		'pro Bereich 
		If modulID = "PEKO" Then
			statement &= " AND BEREICH='" & Replace(fallBereichID, "'", "''") & "'"
		End If

		'order
		statement &= " ORDER BY KPUNKT, DATSORT Asc"

		Dim dtb As DataTable = GetData(statement, Nothing, connectString, pt, "", Nothing)


		Return dtb

	End Function
#End Region
	''' <summary>
	''' Narrows the GetItems case filter to one KPUNKT and joins KPunkt, so each row also carries
	''' that task's BEZ, FOLGE and VERANTW. The order is by DATSORT alone, since KPUNKT is fixed.
	''' </summary>
	Public Shared Function GetAllTermine(modulID As String, fallID As String, fallZNR As String, fallBereichID As String, kPunktID As String _
	  , connectString As String) As DataTable
		Dim statement As String, tableP As String, tableK As String

		Dim tablePosFolge As String = "PenPosFolge"
		If modulID = "PEKO" Then tablePosFolge = "PendenzPosFolge"

		tableP = tablePosFolge
		tableK = "KPunkt"

		'statement
		statement = "SELECT " & tableP & ".ID"
		statement &= ", " & tableP & ".DATUM"
		statement &= ", " & tableP & ".NOTIZ"

		'Aufgabe bezeichnung kann geändert werden
		statement &= ", " & tableK & ".BEZ"
		statement &= ", " & tableK & ".FOLGE"
		statement &= ", " & tableK & ".VERANTW"

		'Statement 
		statement &= " FROM " & tablePosFolge
		' Matching on BEREICH as well as ID keeps a KPunkt row with the same ID but another
		' BEREICH from joining and duplicating the result.
		statement &= " INNER JOIN " & tableK & " ON (" & tablePosFolge & ".BEREICH=" & tableK & ".BEREICH"
		statement &= " AND " & tablePosFolge & ".KPUNKT=" & tableK & ".ID)"

		statement &= " WHERE " & tablePosFolge & ".FALLID='" & Replace(fallID, "'", "''") & "'"
		statement &= " And " & tablePosFolge & ".ZNR='" & Replace(fallZNR, "'", "''") & "'"

		'pro Bereich
		If modulID = "PEKO" Then
			statement &= " And " & tablePosFolge & ".BEREICH='" & Replace(fallBereichID, "'", "''") & "'"
		End If

		statement &= " And " & tablePosFolge & ".KPUNKT='" & Replace(kPunktID, "'", "''") & "'"

		'order
		statement &= " Order By " & tablePosFolge & ".DATSORT Asc"
		'Read

		Dim dtb As DataTable = GetData(statement, Nothing, connectString, pt, "", Nothing)


		Return dtb

	End Function

#Region "IsExisting"
	''' <summary>
	''' Asks RowIsAdded whether a row with this case, KPUNKT and DATUM exists. Unlike GetItems, the
	''' branch tests for "BAKO": "BAKO" checks PenPosFolge without BEREICH, and every other module
	''' ID checks PendenzPosFolge with BEREICH.
	''' </summary>
	Public Shared ReadOnly Property IsExisting(modulID As String, fallID As String, fallZNR As String, fallBereichID As String, kPunktID As String _
	   , strDatum As String, connectString As String) As Boolean
		Get
			If modulID = "BAKO" Then
				' colShadow and valShadow are parallel: the value at each index is matched against
				' the column at the same index, so both arrays must keep the same order and
				' length.
				Dim colShadow As String() = {
				"FALLID",         'colFallID
			 "ZNR",            'colZNR
				"KPUNKT",
			  "DATUM"           'colDatum
		}
				Dim valShadow As String() = {
				fallID,           'colFallID
			 fallZNR,          'colZNR
			  kPunktID,
			  strDatum
		}
				Return RowIsAdded("PenPosFolge", colShadow, valShadow, connectString, pt, False)
			Else
				Dim colShadow As String() = {
				"FALLID",         'colFallID
			 "ZNR",            'colZNR
			 "BEREICH",
				"KPUNKT",
			  "DATUM"           'colDatum
		}
				Dim valShadow As String() = {
				fallID,           'colFallID
			 fallZNR,          'colZNR
			 fallBereichID,
			  kPunktID,
			  strDatum
		}
				Return RowIsAdded("PendenzPosFolge", colShadow, valShadow, connectString, pt, False)
			End If
		End Get
	End Property

#End Region
	''' <summary>
	''' One follow-up date row. _table decides which table Save and Delete write to.
	''' </summary>
	Public Class Item
		''' <summary>
		''' Filled by the modulID constructor and the Friend constructor; the public DataRow
		''' constructor leaves it empty.
		''' </summary>
		Private _table As String = String.Empty
		Private _id As String = String.Empty
		Private _fallid As String = String.Empty
		Private _znr As String = String.Empty
		Private _kPunkt As String = String.Empty
		Private _bereich As String = String.Empty
		Private _datum As String = String.Empty
		Private _notiz As String = String.Empty
		Private _mutiertAm As String
		Private _mutiertDurch As String

		Public Property ID() As String
			Get
				Return _id
			End Get
			Set(ByVal Value As String)
				_id = Value
			End Set
		End Property
		Public Property FALLID() As String
			Get
				Return _fallid
			End Get
			Set(ByVal Value As String)
				_fallid = Value
			End Set
		End Property
		Public Property ZNR() As String
			Get
				Return _znr
			End Get
			Set(ByVal Value As String)
				_znr = Value
			End Set
		End Property

		Public Property KPUNKT() As String
			Get
				Return _kPunkt
			End Get
			Set(ByVal value As String)
				_kPunkt = value
			End Set
		End Property

		Public Property BEREICH() As String
			Get
				Return _bereich
			End Get
			Set(ByVal Value As String)
				_bereich = Value
			End Set
		End Property
		Public Property DATUM() As String
			Get
				Return _datum
			End Get
			Set(ByVal Value As String)
				' Any value Validation.IsDate accepts is stored reformatted as dd.MM.yyyy, and
				' anything else is stored as "-". Save later treats "-" as not a date and replaces
				' it with today.
				If Validation.IsDate(Value) Then
					_datum = Convert.ToDateTime(Value).ToString("dd.MM.yyyy")
				Else
					_datum = "-"
				End If
			End Set
		End Property
		Public Property NOTIZ() As String
			Get
				Return _notiz
			End Get
			Set(ByVal Value As String)
				_notiz = Value
			End Set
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
		Public Sub New(modulID As String)
			_table = If(modulID = "PEKO", "PendenzPosFolge", "PenPosFolge")
		End Sub
		Public Sub New(dr As DataRow)
			CollectData(dr)
		End Sub
		Friend Sub New(table As String, dr As DataRow)
			_table = table
			CollectData(dr)
		End Sub
		''' <summary>
		''' Reads every column by name, so the row must contain all nine of them. Items.Read uses
		''' SELECT *; the narrower selects of GetItems and GetAllTermine lack ID and FALLID, so
		''' their rows cannot be passed here.
		''' </summary>
		Private Sub CollectData(dr As DataRow)
			_id = Format.ToString(dr("ID"))
			_fallid = Format.ToString(dr("FALLID"))
			_znr = Format.ToString(dr("ZNR"))
			_bereich = Format.ToString(dr("BEREICH"))
			_kPunkt = Format.ToString(dr("KPUNKT"))
			_datum = Format.ToString(dr("DATUM"))
			_notiz = Format.ToString(dr("NOTIZ"))
			_mutiertAm = Format.ToString(dr("MDATUM"))
			_mutiertDurch = Format.ToString(dr("BENUTZER"))
		End Sub
		''' <summary>
		''' Returns a German message if FALLID or KPUNKT is empty. Otherwise it returns the
		''' ErrorMessage of the row update keyed on ID.
		''' </summary>
		Public Function Save(benutzerID As String, connectString As String) As String

			If _fallid.Length = 0 Then
				Return "FALLID nicht definiert"
			End If
			If _kPunkt.Length = 0 Then
				Return "KPUNKT nicht definiert"
			End If
			' DATUM and DATSORT are kept in step. An empty or unparsable DATUM becomes today, and
			' DATSORT keeps today. A valid DATUM such as 07.01.yyyy yields DATSORT yyyy.01.07.
			Dim datSort As String = Date.Today.ToString("yyyy.MM.dd")
			If _datum.Length = 0 Then
				_datum = Date.Today.ToString("dd.MM.yyyy")
			ElseIf Not Validation.IsDate(_datum) Then
				_datum = Date.Today.ToString("dd.MM.yyyy")
			Else
				datSort = CDate(_datum).ToString("yyyy.MM.dd")
			End If

			' The row is located by ID alone. cols and vals are parallel and must stay aligned
			' index by index.
			Dim colShadow As String() = {"ID"}
			Dim valShadow As String() = {_id}

			Dim cols As String() = {
		"FALLID",
		"ZNR",
		"KPUNKT",
		"BEREICH",
		"NOTIZ",
		"DATUM",
		"DATSORT"
	}
			Dim vals As String() = {
		_fallid,
		_znr,
		_kPunkt,
		_bereich,
		_notiz,
		_datum,
		datSort
	}

			Dim result As DbOperationResult = UpdateRow(_table, colShadow, valShadow, cols, vals, benutzerID, connectString, pt, False, False)
			Return result.ErrorMessage

		End Function
		''' <summary>
		''' ID must be set, by the DataRow constructors or the ID property, before the row can be
		''' removed from _table.
		''' </summary>
		Public Function Delete(connectString As String) As String

			If _id.Length = 0 Then
				Return "ID nicht definiert"
			End If

			Dim colShadow As String() = {"ID"}
			Dim valShadow As String() = {_id}

			Dim result As DbOperationResult = DeleteRow(_table, colShadow, valShadow, connectString, pt)
			Return result.ErrorMessage

		End Function
	End Class
	''' <summary>
	''' Loads rows of the module's follow-up table into List as Item objects.
	''' </summary>
	Public Class Items
		Private _table As String
		Private _items As New ItemsCollection

		Public Property List() As ItemsCollection
			Get
				Return _items
			End Get
			Set(ByVal Value As ItemsCollection)
				_items = Value
			End Set
		End Property
		Public Sub New(modulID As String)
			_table = If(modulID = "PEKO", "PendenzPosFolge", "PenPosFolge")
		End Sub
		''' <summary>
		''' filterExpression is appended verbatim after WHERE, so the caller supplies valid SQL with
		''' its own quoting. An empty filter reads every row. Neither argument may be Nothing, since
		''' Length is read on both. An empty sort falls back to KPUNKT, DATSORT.
		''' </summary>
		Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)

			Dim strSort As String = sortExpression
			If strSort.Length = 0 Then
				strSort = "KPUNKT, DATSORT"
			End If
			Dim statement As String = "SELECT * FROM " & _table

			If filterExpression.Length <> 0 Then
				statement &= " WHERE " & filterExpression
			End If

			statement &= " ORDER BY " & strSort
			Dim dtb As DataTable = GetData(statement, Nothing, connectString, pt, "", Nothing)

			' Rows are appended to the existing List, so calling Read twice accumulates entries. A
			' Nothing result leaves List as it was.
			If dtb Is Nothing Then Exit Sub

			For Each dr As DataRow In dtb.Rows
				' Passing _table makes each loaded Item write back to the same table it came from.
				Dim Item As New Item(_table, dr)
				List.Add(Item)
			Next

		End Sub
	End Class
	''' <summary>
	''' Typed wrapper over CollectionBase. Because Add is Friend, callers outside the assembly can
	''' fill it only through Read or the indexer setter.
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase
		Default Public Property Item(ByVal index As Integer) As Item
			Get
				Return CType(Me.List(index), Item)
			End Get
			Set(ByVal Value As Item)
				Me.List(index) = Value
			End Set
		End Property

		Friend Function Add(ByVal value As Item) As Integer
			Return (List.Add(value))
		End Function 'Add
	End Class
End Class
End Namespace
