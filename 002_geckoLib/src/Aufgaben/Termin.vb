Imports System.Data.SqlClient

Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Aufgaben
Public Class Termin


	''' <summary>
	''' Provider type handed to every data-layer call in Termin and its nested classes.
	''' </summary>
	Friend Shared pt As ProviderType = ProviderType.SqlServer

	Private _modulID As String = String.Empty
	''' <summary>
	''' Default that the constructor replaces through TableName.
	''' </summary>
	Private _tableName As String = "PenPos"
    ''' <summary>
    ''' Only "BAKO" maps to PenPos; every other module ID, "PEKO" included, maps to PendenzPos.
    ''' Termin, Item and Items all resolve their table here.
    ''' </summary>
    Friend Shared ReadOnly Property TableName(modulID As String) As String
        Get
			If modulID = "BAKO" Then
				Return "PenPos"
			Else
				Return "PendenzPos"
			End If
		End Get
	End Property
	Public Sub New(modulID As String)
		_modulID = modulID
		_tableName = TableName(modulID)
	End Sub
#Region "GetTermine"
	''' <summary>
	''' Returns a case's tasks joined to KPunkt, restricted to KPunkt rows of this module and
	''' ordered by KPunkt.FOLGE. Unlike TableName, only "PEKO" selects PendenzPos here. With
	''' pShowForHtml set, the ID and FOLGE columns are left out, leaving only the aliased Aufgabe,
	''' Datum and Bemerkungen columns.
	''' </summary>
	Public Shared Function GetItems(modulID As String, fallID As String, fallZNR As String, fallBereichID As String, pShowForHtml As Boolean, connectString As String) As DataTable

		Dim tablePos As String = "PenPos"
		If modulID = "PEKO" Then
			tablePos = "PendenzPos"
		End If

		Dim statement As String

		statement = "SELECT KPunkt.BEZ AS Aufgabe"
		statement &= ", " & tablePos & ".DATUM AS Datum"
		statement &= ", " & tablePos & ".NOTIZ AS Bemerkungen"
		If Not pShowForHtml Then
			statement &= ", " & tablePos & ".ID"
			statement &= ", KPunkt.FOLGE"
		End If

		statement &= " FROM " & tablePos
		' A position row's ID is the KPunkt ID it belongs to; IsExisting and Delete also match
		' kPunktID against column ID.
		statement &= " INNER JOIN KPunkt ON (" & tablePos & ".BEREICH=KPunkt.BEREICH AND " & tablePos & ".ID=KPunkt.ID)"
		statement &= " WHERE KPunkt.MODUL='" & Replace(modulID, "'", "''") & "'"
		statement &= " AND " & tablePos & ".FALLID='" & Replace(fallID, "'", "''") & "'"
		statement &= " AND " & tablePos & ".ZNR='" & Replace(fallZNR, "'", "''") & "'"

		'pro Bereich 
		If modulID = "PEKO" Then
			statement &= " AND " & tablePos & ".BEREICH='" & Replace(fallBereichID, "'", "''") & "'"
		End If

		'order
		statement &= " ORDER BY KPunkt.FOLGE"

		Dim dtb As DataTable = GetData(statement, Nothing, connectString, pt, "", Nothing)


		Return dtb

	End Function
#End Region
#Region "IsExisting"
	''' <summary>
	''' Depends on _modulID set by the constructor. "BAKO" matches FALLID, ZNR and ID; every other
	''' module also matches BEREICH.
	''' </summary>
	Public Function IsExisting(bereichID As String, fallID As String, fallZNR As String, kPunktID As String, connectString As String) As Boolean

		If _modulID = "BAKO" Then
			Dim colShadow As String() = {
			"FALLID",   'colFallID
		"ZNR",      'colZNR
		"ID"        'colID
	}
			Dim valShadow As String() = {
			fallID,     'colFallID
		fallZNR,    'colZNR
		kPunktID    'colID
	}
			Return RowIsAdded(_tableName, colShadow, valShadow, connectString, pt, True)
		Else
			Dim colShadow As String() = {
			"FALLID",   'colFallID
		 "ZNR",      'colZNR
		 "BEREICH",  'colBereich
		 "ID"         'colID
	}
			Dim valShadow As String() = {
			fallID,         'colFallID
		 fallZNR,        'colZNR
		  bereichID,     'colBereich
		 kPunktID         'colID
	}
			Return RowIsAdded(_tableName, colShadow, valShadow, connectString, pt, True)
		End If
	End Function
#End Region
#Region "Properties"
	''' <summary>
	''' Default property that returns the DATUM of the position for this case and KPunkt ID, read
	''' through GetSingleStringValue. bereichID narrows the query only for "PEKO".
	''' </summary>
	Default Public ReadOnly Property DatumErledigt(bereichID As String, fallID As String, fallZNR As String, kPunktID As String, connectString As String) As String
		Get
			Dim statement As String = "SELECT DATUM FROM " & _tableName
			statement &= " WHERE FALLID='" & Replace(fallID, "'", "''") & "'"
			statement &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"
			statement &= " AND ID='" & Replace(kPunktID, "'", "''") & "'"

			If _modulID = "PEKO" Then
				statement &= " And BEREICH='" & Replace(bereichID, "'", "''") & "'"
			End If

			Dim strDatum As String = GetSingleStringValue(statement, Nothing, connectString, pt, "", Nothing)

			Return strDatum
		End Get
	End Property

#End Region
#Region "Delete"
	''' <summary>
	''' Validates the inputs, deletes the position row, clears the execution date, and for some
	''' "PEKO" areas deletes the linked step. It returns the first error met, or "" when every step
	''' passes.
	''' </summary>
	Public Shared Function Delete(modulID As String, fallID As String, fallZNR As String, fallBEREICH As String, kpunktID As String, connectString As String) As String

		If fallID.Length = 0 Then
			Return "FALLID nicht definiert"
		End If

		If fallZNR.Length = 0 Then
			Return "FALLZNR nicht definiert"
		End If
		'pad
		fallZNR = fallZNR.PadLeft(2, Convert.ToChar("0"))

		' Only kpunktID is normalized from Nothing; a Nothing fallID or fallZNR would throw on
		' Length above.
		If kpunktID Is Nothing Then
			kpunktID = ""
		End If

		If kpunktID.Length = 0 Then
			Return "ID nicht definiert"
		End If

		Dim strError As String
		Dim tablePos As String = "PenPos"

		' Only "PEKO" and "BAKO" delete a row; any other module ID skips deletion and goes
		' straight to the execution update.
		If modulID = "PEKO" Then
			tablePos = "PendenzPos"

			' BEREICH is required only in the "PEKO" branch, where it is part of the row key.
			If fallBEREICH.Length = 0 Then
				Return "BEREICH nicht definiert"
			End If

			Dim colShadow As String() = {
			"BEREICH",      'colBereich
		 "FALLID",      'colFallID
		 "ZNR",         'colZNR
		 "ID"           'colID
	}
			Dim valShadow As String() = {
			fallBEREICH,    'colBereich
		 fallID,        'colFallID
		 fallZNR,       'colZNR
		 kpunktID       'colID
	}
			Dim result As DbOperationResult = DeleteRow(tablePos, colShadow, valShadow, connectString, pt)
			If result.ErrorMessage.Length <> 0 Then Return result.ErrorMessage

		ElseIf modulID = "BAKO" Then
			Dim colShadow As String() = {
			"FALLID",       'colFallID
		 "ZNR",         'colZNR
		 "ID"           'colID
	}
			Dim valShadow As String() = {
			fallID,         'colFallID
		 fallZNR,       'colZNR
		 kpunktID       'colID
	}
			Dim result As DbOperationResult = DeleteRow(tablePos, colShadow, valShadow, connectString, pt)
			If result.ErrorMessage.Length <> 0 Then Return result.ErrorMessage
		End If

		'ausführung updaten
		strError = UpdateDataAusführung(modulID, fallID, fallZNR, fallBEREICH, kpunktID, "", connectString)
		If strError.Length <> 0 Then Return strError

		' For "PEKO" in BEREICH IB or ALIK, looks up the Aufgabe number of this KPunkt. The step
		' is deleted only when that lookup returns a whole number; an empty or non-numeric lookup
		' skips it without error.
		If modulID = "PEKO" AndAlso (fallBEREICH = "IB" Or fallBEREICH = "ALIK") Then
			' Schritte

			Dim strAufgabe As String = [lib].Karteien.Verfahrensschritt.Aufgabe("PEKO", fallBEREICH, kpunktID, connectString)
			If strAufgabe.Length <> 0 AndAlso Validation.IsGanzzahl(strAufgabe) Then

				strError = [lib].Registerkontrolle.Inkasso.Basis.DeleteSchritt(fallID, fallZNR, fallBEREICH, CInt(strAufgabe), connectString)

				If strError.Length <> 0 Then Return strError

			End If
		End If

		Return ""

	End Function
#End Region
	''' <summary>
	''' One task position. Save locates it by BEREICH, FALLID, ZNR and FOLGE.
	''' </summary>
	Public Class Item
		Private _table As String = String.Empty
		Private _modulID As String = ""
		Private _id As String = String.Empty
		Private _bez As String = String.Empty
		Private _bereich As String = String.Empty
		Private _fallid As String = String.Empty
		Private _znr As String = String.Empty
		Private _folge As String = String.Empty
		Private _datum As String = String.Empty
		Private _verantwortlich As String = String.Empty

		Private _notiz As String = String.Empty

		Private _betragAkonto As Double = 0
		Private _betragEffektiv As Double = 0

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
		Public Property Bereich() As String
			Get
				Return _bereich
			End Get
			Set(ByVal Value As String)
				_bereich = Value
			End Set
		End Property
		Public Property FolgeNr() As String
			Get
				Return _folge
			End Get
			Set(ByVal Value As String)
				_folge = Value
			End Set
		End Property
		Public Property Datum() As String
			Get
				Return _datum
			End Get
			Set(ByVal Value As String)
				_datum = Value
			End Set
		End Property
		Public Property Verantwortlich() As String
			Get
				Return _verantwortlich
			End Get
			Set(ByVal Value As String)
				_verantwortlich = Value
			End Set
		End Property
		Public Property Notizen() As String
			Get
				Return _notiz
			End Get
			Set(ByVal Value As String)
				_notiz = Value
			End Set
		End Property
		Public Property BetragAkonto() As Double
			Get
				Return _betragAkonto
			End Get
			Set(ByVal Value As Double)
				_betragAkonto = Value
			End Set
		End Property
		Public Property BetragEffektiv() As Double
			Get
				Return _betragEffektiv
			End Get
			Set(ByVal Value As Double)
				_betragEffektiv = Value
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
		Public Sub New(modulID As String)
			_modulID = modulID
			' The table comes from TableName, so only "BAKO" writes to PenPos.
			_table = TableName(modulID)
		End Sub
		Friend Sub New(modulID As String, dr As DataRow)
			_modulID = modulID
			_table = TableName(modulID)
			CollectData(modulID, dr)
		End Sub

		''' <summary>
		''' Every column named here must be present in the row, or the DataRow indexer throws;
		''' Items.Read supplies rows from SELECT *.
		''' </summary>
		Private Sub CollectData(modulID As String, dr As DataRow)

			Dim colFallID As String = "FALLID"
			Dim colDatum As String = "DATUM"

			_id = Format.ToString(dr("ID"))
			_bez = Format.ToString(dr("BEZ"))
			_fallid = Format.ToString(dr(colFallID))
			_bereich = Format.ToString(dr("BEREICH"))
			_znr = Format.ToString(dr("ZNR"))
			_folge = Format.ToString(dr("FOLGE"))
			_datum = Format.ToString(dr(colDatum))
			_verantwortlich = Format.ToString(dr("VERANTW"))

			_notiz = Format.ToString(dr("NOTIZ"))

			_betragAkonto = Validation.ToDouble(dr("AKONTO"))
			_betragEffektiv = Validation.ToDouble(dr("BETRAG"))

			_mutiertAm = Format.ToString(dr("MDATUM"))
			_mutiertDurch = Format.ToString(dr("BENUTZER"))

		End Sub
		''' <summary>
		''' Validates and normalizes the fields, updates the row, then mirrors the date into the
		''' execution table and, for some "PEKO" areas, into the linked step. It returns the first
		''' error met, or "".
		''' </summary>
		Public Function Save(benutzerID As String, connectString As String) As String

			If _fallid.Length = 0 Then
				Return "FALLID nicht definiert"
			End If

			If _folge.Length = 0 Then
				Return "FOLGE nicht definiert"
			End If
			'pad
			_folge = _folge.PadLeft(2, Convert.ToChar("0"))

			' NOTIZ is cut to its first 255 characters before it is written.
			If _notiz.Length > 255 Then
				_notiz = _notiz.Substring(0, 255)
			End If

			' Normalizing to dd.MM.yyyy here is required, because the ParseExact call building
			' DATSORT accepts only that exact format and would throw on anything else.
			If Not Validation.IsDate(_datum) Then
				_datum = Date.Today.ToString("dd.MM.yyyy")
			Else
				_datum = Convert.ToDateTime(_datum).ToString("dd.MM.yyyy")
			End If

			Dim strError As String

			' The row is located by position (FOLGE) rather than by ID, and ID is among the
			' written columns, so Save can change which KPunkt a position holds.
			Dim colShadow As String() = {
			"BEREICH",      'colBereich
		 "FALLID",      'colFallID
		 "ZNR",         'colZNR
		 "FOLGE"        'colPosition
		}
			Dim valShadow As String() = {
			_bereich,      'colBereich
		 _fallid,       'colFallID
		 _znr,          'colZNR
		 _folge        'colPosition
	}

			Dim cols As String() = {
		"ID",
		"BEZ",
		"DATUM",
		"VERANTW",
		"NOTIZ",
		"AKONTO",
		"BETRAG",
		"DATSORT"
	}
			Dim vals As String() = {
			_id,            'colID
		 _bez,          'colBez
		 _datum,          'colDatum
		 _verantwortlich, 'colVerantwortlich
		 _notiz,		    'colNotiz
		 _betragAkonto.ToString(),    'colBetragAkonto
		 _betragEffektiv.ToString(),    'colBetragEffektiv
		Date.ParseExact(_datum, "dd.MM.yyyy", Nothing).ToString("yyyy.MM.dd")
		}

			Dim result As DbOperationResult = UpdateRow(_table, colShadow, valShadow, cols, vals, benutzerID, connectString, pt, False, False)
			If result.ErrorMessage.Length <> 0 Then Return result.ErrorMessage

			'ausführung updaten
			strError = Termin.UpdateDataAusführung(_modulID, _fallid, _znr, _bereich, _id, _datum, connectString)
			If strError.Length <> 0 Then Return strError

			If _modulID = "PEKO" AndAlso (_bereich = "IB" Or _bereich = "ALIK") Then
				' Schritte

				Dim strAufgabe As String = [lib].Karteien.Verfahrensschritt.Aufgabe("PEKO", _bereich, _id, connectString)
				If strAufgabe.Length <> 0 AndAlso Validation.IsGanzzahl(strAufgabe) Then

					' Same Aufgabe lookup as in Delete, but here the step is updated with the
					' saved date and user.
					strError = [lib].Registerkontrolle.Inkasso.Basis.UpdateSchritt(_fallid, _znr, _bereich, CInt(strAufgabe), _datum, benutzerID, connectString)

					If strError.Length <> 0 Then Return strError

				End If
			End If

			' At this point strError holds the empty result of the last call, because a non-empty
			' one has already been returned.
			Return strError

		End Function
	End Class
	''' <summary>
	''' Writes DATUMIST in PenAufgabe for the case and KPunkt, but only when
	''' Ausführung.IsExistingByKpunkt reports a matching row; otherwise it returns "". An empty
	''' datumErledigt stores '-'. For "PEKO" it returns "" at once, before any check.
	''' </summary>
	Private Shared Function UpdateDataAusführung(modulID As String, fallID As String, fallZNR As String, fallBEREICH As String, kpunktID As String, datumErledigt As String _
	, connectString As String) As String

		Dim tableAufgabe As String = "PenAufgabe"
		Dim colFallID As String = "FALLID"
		Dim colDatumIst As String = "DATUMIST"

		If modulID = "PEKO" Then Return ""

		If Ausführung.IsExistingByKpunkt(modulID, kpunktID, fallID, fallZNR, fallBEREICH, connectString) Then

			Dim statement As String = "UPDATE " & tableAufgabe
			If datumErledigt.Length = 0 Then
				statement &= " SET " & colDatumIst & "='-'"
			Else
				statement &= " SET " & colDatumIst & "='" & Replace(datumErledigt, "'", "''") & "'"
			End If

			statement &= " WHERE KPUNKT='" & Replace(kpunktID, "'", "''") & "'"
			statement &= " AND " & colFallID & "='" & Replace(fallID, "'", "''") & "'"
			statement &= " AND ZNR='" & Replace(fallZNR, "'", "''") & "'"

			If modulID = "PEKO" Then
				statement &= " AND BEREICH='" & Replace(fallBEREICH, "'", "''") & "'"
			End If

			Dim result As DbOperationResult = ExecuteSqlCommand(statement, connectString, pt)
			Return result.ErrorMessage

		End If
		Return ""
	End Function
	''' <summary>
	''' Loads position rows of the module's table into List as Termin.Item objects.
	''' </summary>
	Public Class Items

		Private _modulID As String = ""
		Private _table As String = ""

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
			_modulID = modulID
			_table = Termin.TableName(modulID)
		End Sub
		''' <summary>
		''' filterExpression is appended verbatim after WHERE, so the caller must supply valid SQL.
		''' Neither argument may be Nothing. An empty sort falls back to FALLID, ZNR, FOLGE.
		''' </summary>
		Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)

			Dim strSort As String = sortExpression
			If strSort.Length = 0 Then
				strSort = "FALLID, ZNR, FOLGE"
			End If
			Dim statement As String = "SELECT * FROM " & _table

			If filterExpression.Length <> 0 Then
				statement &= " WHERE " & filterExpression
			End If

			statement &= " ORDER BY " & strSort
			Dim dtb As DataTable = GetData(statement, Nothing, connectString, pt, "", Nothing)


			' Rows are appended to the existing List, so repeated reads accumulate entries. A
			' Nothing result leaves List unchanged.
			If dtb Is Nothing Then Exit Sub

			For Each dr As DataRow In dtb.Rows
				' Passing _modulID lets each Item resolve the same table and apply the
				' module-specific follow-up steps in Save.
				Dim Item As New Item(_modulID, dr)
				List.Add(Item)
			Next

		End Sub


	End Class
	''' <summary>
	''' Typed wrapper over CollectionBase. Add is Friend, so outside the assembly the list is filled
	''' through Read or the indexer setter.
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
