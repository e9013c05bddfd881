Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Registerkontrolle
Public Class Berichtsablage

	''' <summary>
	''' Prüft, ob in einem JAHR eine Pendenz erfasst worden ist
	''' </summary>
	''' <param name="bereichID">Mandantenkreis</param>
	''' <param name="fallID">Fall-ID</param>
	''' <param name="fallZNR">Fall-Person-Nummer</param>
	''' <param name="jahr">Jahr, z.B. 2018</param>
	''' <param name="connectString">Verbindungsstring</param>
	''' <returns>True/False</returns>
	Public Shared Function IsExisting(bereichID As String, fallID As String, fallZNR As String, jahr As String, connectString As String) As Boolean
		Dim ret As Boolean = False
		' ZNR is left-padded with zeros to two characters, e.g. "3" becomes "03", while "12" and
		' longer values stay unchanged; Save and Delete pad the same way, so the key values match.
		fallZNR = fallZNR.PadLeft(2, "0")
		Dim sql As String = "Select LC From PendenzJahr"
		' Each single quote in a value is doubled before it goes into the quoted literal, e.g.
		' O'Neil becomes 'O''Neil'.
		sql &= " Where FALLID='" & Replace(fallID, "'", "''") & "'"
		sql &= " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
		sql &= " And BEREICH='" & Replace(bereichID, "'", "''") & "'"
		sql &= " And JAHR='" & Replace(jahr, "'", "''") & "'"
		' Rows whose LC column holds 'J' are excluded, so such a row does not count as an existing
		' entry.
		sql &= " And LC<>'J'"

		Dim ar As ArrayList = Db.LoadDataArray(sql, connectString)
		' True as soon as at least one row comes back; a Nothing result counts the same as no
		' rows.
		If ar IsNot Nothing AndAlso ar.Count <> 0 Then
			ret = True
		End If
		Return ret
	End Function

	''' <summary>
	''' Löscht Pendenz eines bestimmten Jahres
	''' </summary>
	''' <param name="bereichID">Mandantenkreis</param>
	''' <param name="fallID">Fall-ID</param>
	''' <param name="fallZNR">Fall-Person-Nummer</param>
	''' <param name="jahr">Jahr, z.B. 2018</param>
	''' <param name="connectString">Verbindungsstring</param>
	''' <returns>Fehlertext oder Leerstring</returns>
	Public Shared Function Delete(bereichID As String, fallID As String, fallZNR As String, jahr As String, connectString As String) As String
		' The checks run in order and return the message for the first empty key part, with no
		' database call.
		If fallID.Length = 0 Then
			Return "ID nicht definiert"
		End If
		If fallZNR.Length = 0 Then
			Return "ZNR nicht definiert"
		End If
		If bereichID.Length = 0 Then
			Return "BEREICH nicht definiert"
		End If
		If jahr.Length = 0 Then
			Return "JAHR nicht definiert"
		End If

		fallZNR = fallZNR.PadLeft(2, "0")

		' Arrays declared with (3) have four elements, indexes 0 to 3, one per key column;
		' together these columns select the rows RecDel removes from PendenzJahr.
		Dim rNamen(3) As String, rWerte(3) As String
		rNamen(0) = "FALLID" : rWerte(0) = fallID
		rNamen(1) = "ZNR" : rWerte(1) = fallZNR
		rNamen(2) = "BEREICH" : rWerte(2) = bereichID
		rNamen(3) = "JAHR" : rWerte(3) = jahr

		Dim ret As String = Db.RecDel("PendenzJahr", rNamen, rWerte, connectString)
		Return ret
	End Function
#Region "Item"
	''' <summary>
	''' One PendenzJahr row held in fields; it is either filled from a DataRow by Items.Read or
	''' built empty and set through the properties, then written back with Save.
	''' </summary>
	Public Class Item

#Region "Variablen"

		Private _bereich As String = String.Empty
		Private _id As String = String.Empty
		Private _znr As String = String.Empty
		Private _jahr As String = String.Empty

		''' <summary>
		''' _datum backs both Datum and DatumVerfall.
		''' </summary>
		Private _datum As String = ""
		Private _notiz As String = String.Empty
		''' <summary>
		''' These two fields have no initializer, so they are Nothing on an Item made with New() and
		''' get values only when loaded from a row.
		''' </summary>
		Private _mutiertAm As String
		Private _mutiertDurch As String
		Private _info6 As String = ""
		Private _info7 As String = ""
		Private _datum1 As String = ""
		Private _datum2 As String = ""
		Private _datum3 As String = ""
		Private _datum4 As String = ""

		Private _info1 As Double = 0
		Private _info2 As Double = 0
#End Region

#Region "Eigenschaften"
		Public Property FallBereich() As String
			Get
				Return _bereich
			End Get
			Set(value As String)
				_bereich = value
			End Set
		End Property
		Public Property FallID() As String
			Get
				Return _id
			End Get
			Set(value As String)
				_id = value
			End Set
		End Property
		Public Property FallZNR() As String
			Get
				Return _znr
			End Get
			Set(value As String)
				_znr = value
			End Set
		End Property
		''' <summary>
		''' Read-only; it comes from the row or is recomputed from Datum in Save.
		''' </summary>
		Public ReadOnly Property Jahr() As String
			Get
				Return _jahr
			End Get
		End Property

		Public Property Datum() As String
			Get
				Return _datum
			End Get
			Set(value As String)
				_datum = value
			End Set
		End Property
		''' <summary>
		''' Reads and writes the same field as Datum, so setting either one changes both.
		''' </summary>
		Public Property DatumVerfall() As String
			Get
				Return _datum
			End Get
			Set(value As String)
				_datum = value
			End Set
		End Property
		Public Property DatumAbschluss() As String
			Get
				Return _datum1
			End Get
			Set(value As String)
				_datum1 = value
			End Set
		End Property
		Public Property DatumGenehmigung() As String
			Get
				Return _datum2
			End Get
			Set(value As String)
				_datum2 = value
			End Set
		End Property
		Public Property DatumGebührenrechnung() As String
			Get
				Return _datum3
			End Get
			Set(value As String)
				_datum3 = value
			End Set
		End Property
		Public Property DatumEingang() As String
			Get
				Return _datum4
			End Get
			Set(value As String)
				_datum4 = value
			End Set
		End Property
		Public Property Notizen() As String
			Get
				Return _notiz
			End Get
			Set(value As String)
				_notiz = value
			End Set
		End Property
		Public Property Vermögensstand() As Double
			Get
				Return _info1
			End Get
			Set(value As Double)
				_info1 = value
			End Set
		End Property
		Public Property Gebühren() As Double
			Get
				Return _info2
			End Get
			Set(value As Double)
				_info2 = value
			End Set
		End Property
		Public Property Monatskontrollen() As String
			Get
				Return _info6
			End Get
			Set(value As String)
				_info6 = value
			End Set
		End Property
		Public Property Zwischenverdienste() As String
			Get
				Return _info7
			End Get
			Set(value As String)
				_info7 = value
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


#End Region


#Region "Konstrukor"
		Public Sub New()
			' do nothing
		End Sub

		''' <summary>
		''' Used by Items.Read to turn each fetched row into an Item.
		''' </summary>
		Friend Sub New(dr As DataRow)
			CollectData(dr)
		End Sub
#End Region

#Region "Private Methoden"

		Private Sub CollectData(dr As DataRow)

			_bereich = Check.IsVar(dr("BEREICH"))
			_id = Check.IsVar(dr("FALLID"))
			_znr = Check.IsVar(dr("ZNR"))
			_jahr = Check.IsVar(dr("JAHR"))

			_datum = Check.IsVar(dr("DATUM"))
			_datum1 = Check.IsVar(dr("DATUM1"))
			_datum2 = Check.IsVar(dr("DATUM2"))
			_datum3 = Check.IsVar(dr("DATUM3"))
			_datum4 = Check.IsVar(dr("DATUM4"))

			' The INFO5 column feeds Notizen, while INFO6 and INFO7 feed Monatskontrollen and
			' Zwischenverdienste.
			_notiz = Check.IsVar(dr("INFO5"))
			_info6 = Check.IsVar(dr("INFO6"))
			_info7 = Check.IsVar(dr("INFO7"))

			' INFO1 and INFO2 are converted only when Check.IsNumeric accepts the text; otherwise
			' the field keeps its default of 0.
			Dim s As String = Check.IsVar(dr("INFO1"))
			If Check.IsNumeric(s) Then
				_info1 = CDbl(s)
			End If
			s = Check.IsVar(dr("INFO2"))
			If Check.IsNumeric(s) Then
				_info2 = CDbl(s)
			End If

			' These columns are read here but are not part of the values Save writes; Save instead
			' passes benutzerID to RecAdd or RecEdit.
			_mutiertAm = Check.IsVar(dr("MDATUM"))
			_mutiertDurch = Check.IsVar(dr("BENUTZER"))
		End Sub
#End Region

#Region "Public Methoden"

		Public Function Save(benutzerID As String, connectString As String) As String
			If _bereich.Length = 0 Then
				Return "BEREICH nicht definiert"
			End If
			If _id.Length = 0 Then
				Return "ID nicht definiert"
			End If
			If _znr.Length = 0 Then
				Return "ZNR nicht definiert"
			End If
			' Datum must pass Check.IsDate because the year key is derived from it in the next
			' step.
			If Not Check.IsDate(_datum) Then
				Return "DATUM nicht korrekt"
			End If

			' A Datum that CDate reads as 15 March 2018 gives Jahr "2018". If Datum is moved into
			' another year, the key changes, and Save then targets a different row than the one
			' loaded.
			_jahr = CDate(_datum).ToString("yyyy")
			_znr = _znr.PadLeft(2, "0")

			' These are the same four key columns used by IsExisting and Delete.
			Dim kNamen(3) As String, kWerte(3) As String
			kNamen(0) = "BEREICH" : kWerte(0) = _bereich
			kNamen(1) = "FALLID" : kWerte(1) = _id
			kNamen(2) = "ZNR" : kWerte(2) = _znr
			kNamen(3) = "JAHR" : kWerte(3) = _jahr

			' Declaring (14) gives 15 slots, indexes 0 to 14: the four key columns, five dates,
			' five INFO columns and DATSORT.
			Dim rNamen(14) As String, rWerte(14) As String

			rNamen(0) = "BEREICH" : rWerte(0) = _bereich
			rNamen(1) = "FALLID" : rWerte(1) = _id
			rNamen(2) = "ZNR" : rWerte(2) = _znr
			rNamen(3) = "JAHR" : rWerte(3) = _jahr

			rNamen(4) = "DATUM" : rWerte(4) = _datum
			rNamen(5) = "DATUM1" : rWerte(5) = _datum1
			rNamen(6) = "DATUM2" : rWerte(6) = _datum2
			rNamen(7) = "DATUM3" : rWerte(7) = _datum3
			rNamen(8) = "DATUM4" : rWerte(8) = _datum4

			' Double.ToString formats with the current culture, so the decimal separator in the
			' stored text follows the culture, e.g. "1234.5" or "1234,5".
			rNamen(9) = "INFO1" : rWerte(9) = _info1.ToString
			rNamen(10) = "INFO2" : rWerte(10) = _info2.ToString
			rNamen(11) = "INFO5" : rWerte(11) = _notiz
			rNamen(12) = "INFO6" : rWerte(12) = _info6
			rNamen(13) = "INFO7" : rWerte(13) = _info7

			' DATSORT is filled from the same Datum value through gFormat.ConvDatum.
			rNamen(14) = "DATSORT" : rWerte(14) = gFormat.ConvDatum(_datum, True)

			Dim s As String
			' If a row with the key already exists, it is edited by that key; otherwise a new row
			' is added, so Save both inserts and updates.
			If Db.RecIsAdded("PendenzJahr", kNamen, kWerte, connectString, Nothing) Then
				s = Db.RecEdit("PendenzJahr", rNamen, rWerte, kNamen, kWerte, benutzerID, connectString, False)
			Else
				s = Db.RecAdd("PendenzJahr", rNamen, rWerte, benutzerID, connectString, False)
			End If
			Return s
		End Function

#End Region

	End Class
#End Region


#Region "Items"
	''' <summary>
	''' Loads PendenzJahr rows into an ItemsCollection exposed as List.
	''' </summary>
	Public Class Items
#Region "Variablen"
#End Region

#Region "Eigenschaften"
		Private _items As New ItemsCollection

		Public Property List() As ItemsCollection
			Get
				Return _items
			End Get
			Set(value As ItemsCollection)
				_items = value
			End Set
		End Property

#End Region

#Region "Konstrukor"

#End Region

#Region "Public Methoden"
		''' <summary>
		''' Read appends to the current List without clearing it, so calling it twice gives each row
		''' twice unless List is replaced in between.
		''' </summary>
		Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
			Dim sort As String = sortExpression
			If sort.Length = 0 Then
				' With no sort given, the newest year comes first.
				sort = "JAHR Desc"
			End If

			Dim sql As String = "Select * From PendenzJahr"
			If filterExpression.Length <> 0 Then
				' filterExpression is inserted unchanged after WHERE, so it must already be a
				' valid SQL condition; an empty filter loads all rows.
				sql &= " Where " & filterExpression
			End If
			sql &= " Order By " & sort

			Dim dt As DataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
			' A Nothing result leaves List unchanged.
			If dt IsNot Nothing Then
				For Each dr As DataRow In dt.Rows
					Dim it As New Item(dr)
					List.Add(it)
				Next
			End If
		End Sub

#End Region
	End Class

	''' <summary>
	''' A CollectionBase wrapper typed to Item, with Add declared Friend so that only code in this
	''' assembly can append entries.
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase
		Default Public Property Item(index As Integer) As Item
			Get
				' DirectCast casts the stored element back to Item; only Items enter the list
				' through Add or this setter.
				Return DirectCast(List(index), Item)
			End Get
			Set(value As Item)
				List(index) = value
			End Set
		End Property
		Friend Function Add(value As Item) As Integer
			Return (List.Add(value))
		End Function
	End Class
#End Region

End Class
End Namespace
