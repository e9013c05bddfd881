Imports gecko.runtime

Namespace Basis
''' <summary>
''' Shared helpers read and write invoice rows in the BuchRechnung table by ID, or by MODUL plus ID.
''' Item is the in-memory row model, and Items and ItemsCollection load and hold lists of them.
''' Printing turns a header row into print columns.
''' </summary>
Public Class Rechnung

	''' <summary>
	''' Only IsExisting and Item.Save use this constant; every other statement in this class writes
	''' the table name as a literal, so a rename must touch both.
	''' </summary>
	Private Const cTableName As String = "BuchRechnung"
	''' <summary>
	''' Shared and not ReadOnly, so assigning it changes the provider for every later DataLayer call
	''' in the process.
	''' </summary>
	Private Shared pt As gecko.runtime.DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

	''' <summary>
	''' Column names of BuchRechnung. The SQL and CollectData below spell these names as literals
	''' instead of using the constants. A VB Structure needs at least one instance member, which
	''' Const fields are not, hence the Dummy field.
	''' </summary>
	Public Structure DefTbl
		Private Dummy As String
		Public Const MODUL As String = "MODUL"
		Public Const ID As String = "ID"
		Public Const BEZ As String = "BEZ"
		Public Const DEBITOR As String = "DEBITOR"
		Public Const NAME As String = "NAME"
		Public Const DATUM As String = "DATUM"
		Public Const DATSORT As String = "DATSORT"
		Public Const STATUS As String = "STATUS"
		Public Const ANLASSNR As String = "ANLASSNR"
		Public Const KUNDE As String = "KUNDE"
		Public Const BETRAG1 As String = "BETRAG1"
		Public Const BETRAG2 As String = "BETRAG2"
		Public Const BETRAG3 As String = "BETRAG3"
		Public Const MWST As String = "MWST"
		Public Const MDATUM As String = "MDATUM"
		Public Const BENUTZER As String = "BENUTZER"
	End Structure

	''' <summary>
	''' Codes stored as strings in the STATUS column. "-1" appears only in the extended LoadStatus
	''' list and has no text in Item.StatusName, which covers the other five.
	''' </summary>
	Public Structure Status
		Dim dummy As String
		Public Const Fällig As String = "-1"
		Public Const Erstellt As String = "0"
		Public Const Fakturiert As String = "5"
		Public Const Storniert As String = "8"
		Public Const Bezahlt As String = "9"
		Public Const Aufgehoben As String = "A"
	End Structure

	''' <summary>
	''' Builds code/text pairs for a selection list. An optional blank entry ("" shown as "...")
	''' always comes first. For example, (True, False) yields six entries: the blank one, then 0, 5,
	''' 8, 9 and A; (True, True) yields seven, with "-1" after the blank.
	''' </summary>
	Public Shared Function LoadStatus(setEmptySelection As Boolean, setStatusFällig As Boolean, connectString As String) As ArrayList
		Dim liste As New ArrayList

		If setEmptySelection = True Then
			liste.Add(New myItems("", "..."))
		End If

		If setStatusFällig = True Then
			liste.Add(New myItems("-1", "Fällige Rechnungen"))
			liste.Add(New myItems("0", "Rechnungen erstellt, nicht fakturiert"))
			liste.Add(New myItems("5", "Rechnungen fakturiert"))
			liste.Add(New myItems("8", "Rechnungen storniert"))
			liste.Add(New myItems("9", "Rechnungen bezahlt"))
			liste.Add(New myItems("A", "Belege aufgehoben"))
		Else
			liste.Add(New myItems("0", "Rechnung erstellt, nicht fakturiert"))
			liste.Add(New myItems("5", "Rechnung fakturiert"))
			liste.Add(New myItems("8", "Rechnung storniert"))
			liste.Add(New myItems("9", "Rechnung bezahlt"))
			liste.Add(New myItems("A", "Beleg aufgehoben"))
		End If

		Return liste
	End Function

	''' <summary>
	''' Each read of this property calls GetNewFallID with the key "RES" again, so keep the returned
	''' number in a variable rather than reading the property twice.
	''' </summary>
	Public Shared ReadOnly Property NewRechnungsNr(connectString As String) As String
		Get
			Dim rechnungsNr As String
			rechnungsNr = gecko.lib.Data.Db.GetNewFallID("RES", connectString, "", "")

			Return rechnungsNr
		End Get
	End Property

	''' <summary>
	''' Matches on the trimmed ID alone, not on MODUL, so a number present under any module counts.
	''' rechnungsNr must not be Nothing, because Trim is called on it.
	''' </summary>
	Public Shared ReadOnly Property IsExisting(rechnungsNr As String, connectString As String) As Boolean
		Get
			Dim cols() As String
			Dim vals() As String
			Dim isAdded As Boolean

			' ReDim Preserve on an unallocated array just creates it with one slot. RowIsAdded
			' pairs cols(i) with vals(i), so both arrays must have the same length.
			ReDim Preserve cols(0)
			ReDim Preserve vals(0)
			cols(0) = "ID"
			vals(0) = rechnungsNr.Trim

			isAdded = DataLayer.RowIsAdded(cTableName, cols, vals, connectString, pt, False)

			Return isAdded
		End Get
	End Property

	''' <summary>
	''' Reads the DEBITOR column through GetValue, matching on ID only, not on MODUL.
	''' </summary>
	Public Shared ReadOnly Property DebitorAdressID(rechnungsNr As String, connectString As String) As String
		Get
			Dim debitorID As String
			debitorID = GetValue(rechnungsNr, "DEBITOR", connectString)

			Return debitorID
		End Get
	End Property

	''' <summary>
	''' Reads the stored NAME column as it is. Item.Save refreshes NAME from the address whenever it
	''' writes a row.
	''' </summary>
	Public Shared ReadOnly Property DebitorName(rechnungsNr As String, connectString As String) As String
		Get
			Dim debitorNameValue As String
			debitorNameValue = GetValue(rechnungsNr, "NAME", connectString)

			Return debitorNameValue
		End Get
	End Property

	''' <summary>
	''' Returns the raw code, one of the Status constants, as stored; Item.StatusName turns a code
	''' into text.
	''' </summary>
	Public Shared ReadOnly Property CurrentStatus(rechnungsNr As String, connectString As String) As String
		Get
			Dim statusCd As String
			statusCd = GetValue(rechnungsNr, "STATUS", connectString)

			Return statusCd
		End Get
	End Property

	''' <summary>
	''' colNAME is inserted unquoted as a column name, so callers pass a fixed column literal. The
	''' value is trimmed and quote-escaped: " R'1 " becomes WHERE ID='R''1'.
	''' </summary>
	Private Shared ReadOnly Property GetValue(rechnungsNr As String, colNAME As String, connectString As String) As String
		Get
			Dim sql As String
			Dim result As String

			sql = "SELECT " & colNAME & " FROM BuchRechnung"
			sql &= " WHERE ID='" & SqlValue(rechnungsNr.Trim) & "'"

			result = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)

			Return result
		End Get
	End Property

	''' <summary>
	''' Doubles each single quote so the value can sit inside a '...' SQL literal, e.g. O'Brien
	''' becomes O''Brien. Nothing comes back unchanged and concatenates as an empty string.
	''' </summary>
	Private Shared Function SqlValue(value As String) As String
		If value Is Nothing Then
			Return value
		End If
		Return value.Replace("'", "''")
	End Function

	''' <summary>
	''' One invoice row. Items.Read builds instances from DataRows through the Friend constructor;
	''' callers can also create one empty, set its properties and call Save, which inserts or
	''' updates by MODUL and ID.
	''' </summary>
	Public Class Item
		Private _modulID As String = String.Empty
		Private _rechnungsNr As String = String.Empty
		Private _rechnungsTitel As String = String.Empty
		Private _debitorID As String = String.Empty
		Private _debitorName As String = String.Empty
		Private _datum As String = String.Empty
		Private _betragLeistung As Double = 0.0
		Private _betragSpesen As Double = 0.0
		Private _betragDiverses As Double = 0.0
		Private _mwst As Double = 0.0
		''' <summary>
		''' Defaults to "0" so a new item saved without a status gets that code; Save also resets an
		''' empty status to "0".
		''' </summary>
		Private _status As String = "0"
		Private _statusName As String = ""
		Private _anlassNr As String = ""
		Private _kunde As String = ""
		Private _mutiertAm As String = ""
		Private _mutiertDurch As String = ""

		Public Property ModulID() As String
			Get
				Return _modulID
			End Get
			Set(ByVal Value As String)
				_modulID = Value
			End Set
		End Property

		Public Property RechnungsNr() As String
			Get
				Return _rechnungsNr
			End Get
			Set(ByVal Value As String)
				_rechnungsNr = Value
			End Set
		End Property

		Public Property RechnungsTitel() As String
			Get
				Return _rechnungsTitel
			End Get
			Set(ByVal Value As String)
				_rechnungsTitel = Value
			End Set
		End Property

		Public Property StatusCd() As String
			Get
				Return _status
			End Get
			Set(ByVal Value As String)
				_status = Value
			End Set
		End Property

		''' <summary>
		''' Derived only from the status code. "-1" and any unknown code give "".
		''' </summary>
		Public ReadOnly Property StatusName() As String
			Get
				If _status = "0" Then
					Return "Rechnung erstellt"
				ElseIf _status = "5" Then
					Return "Rechnung fakturiert"
				ElseIf _status = "8" Then
					Return "Rechnung storniert"
				ElseIf _status = "9" Then
					Return "Rechnung bezahlt"
				ElseIf _status = "A" Then
					Return "Rechnung aufgehoben"
				Else
					Return ""
				End If
			End Get
		End Property

		Public Property DebitorID() As String
			Get
				Return _debitorID
			End Get
			Set(ByVal Value As String)
				_debitorID = Value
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

		Public Property BetragLeistung() As Double
			Get
				Return _betragLeistung
			End Get
			Set(ByVal Value As Double)
				_betragLeistung = Value
			End Set
		End Property

		Public Property BetragSpesen() As Double
			Get
				Return _betragSpesen
			End Get
			Set(ByVal Value As Double)
				_betragSpesen = Value
			End Set
		End Property

		Public Property BetragDiverses() As Double
			Get
				Return _betragDiverses
			End Get
			Set(ByVal Value As Double)
				_betragDiverses = Value
			End Set
		End Property

		Public Property MWST() As Double
			Get
				Return _mwst
			End Get
			Set(ByVal Value As Double)
				_mwst = Value
			End Set
		End Property

		Public Property AnlassNr() As String
			Get
				Return _anlassNr
			End Get
			Set(ByVal Value As String)
				_anlassNr = Value
			End Set
		End Property

		Public Property KundenSuchbegriff() As String
			Get
				Return _kunde
			End Get
			Set(ByVal Value As String)
				_kunde = Value
			End Set
		End Property

		''' <summary>
		''' Returns the same field as RechnungsTitel (the BEZ column); GetHeader likewise aliases
		''' BEZ as RechnungsPeriode.
		''' </summary>
		Public ReadOnly Property Periode() As String
			Get
				Return _rechnungsTitel
			End Get
		End Property

		''' <summary>
		''' No setter: filled from the row in CollectData, and recomputed from the debitor address
		''' during Save.
		''' </summary>
		Public ReadOnly Property DebitorName() As String
			Get
				Return _debitorName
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

		Public Sub New()
		End Sub

		''' <summary>
		''' Friend, so only code in this assembly, such as Items.Read, can build an item from a row.
		''' </summary>
		Friend Sub New(dr As DataRow)
			CollectData(dr)
		End Sub

		''' <summary>
		''' Reads columns by name, so any row passed here must contain all fifteen; a missing column
		''' throws ArgumentException. Items.Read meets this with SELECT *. DATSORT is not read back;
		''' Save recomputes it from the date.
		''' </summary>
		Private Sub CollectData(dr As DataRow)
			_modulID = Format.ToString(dr("MODUL"))
			_rechnungsNr = Format.ToString(dr("ID"))
			_rechnungsTitel = Format.ToString(dr("BEZ"))
			_debitorID = Format.ToString(dr("DEBITOR"))
			_debitorName = Format.ToString(dr("NAME"))
			_datum = Format.ToString(dr("DATUM"))
			_status = Format.ToString(dr("STATUS"))
			_anlassNr = Format.ToString(dr("ANLASSNR"))
			_kunde = Format.ToString(dr("KUNDE"))
			_betragLeistung = Validation.ToDouble(dr("BETRAG1"))
			_betragSpesen = Validation.ToDouble(dr("BETRAG2"))
			_betragDiverses = Validation.ToDouble(dr("BETRAG3"))
			_mwst = Validation.ToDouble(dr("MWST"))
			_mutiertAm = Format.ToString(dr("MDATUM"))
			_mutiertDurch = Format.ToString(dr("BENUTZER"))
		End Sub

		''' <summary>
		''' Checks the three key fields in order and returns a message for the first empty one
		''' before touching the database. It then fills defaults, refreshes the debitor name and
		''' writes twelve columns keyed by MODUL and ID. The caller gets UpdateRow's ErrorMessage.
		''' </summary>
		Public Function Save(benutzerID As String, connectString As String) As String
			Dim colNames() As String
			Dim colValues() As String
			Dim keyNames() As String
			Dim keyValues() As String
			Dim rc As gecko.runtime.DataLayer.DbOperationResult

			' A property set to Nothing makes .Length throw here; the fields start as
			' String.Empty, so only an explicit Nothing does this.
			If _modulID.Length = 0 Then
				Return "MODUL nicht definiert"
			End If
			If _rechnungsNr.Length = 0 Then
				Return "ID nicht definiert"
			End If
			If _debitorID.Length = 0 Then
				Return "DEBITOR nicht definiert"
			End If

			' An empty title falls back to the invoice number, so BEZ is never written empty.
			If _rechnungsTitel.Length = 0 Then
				_rechnungsTitel = _rechnungsNr
			End If
			' DATSORT uses yyyy.MM.dd so that a plain text sort, such as the default ORDER BY
			' DATSORT DESC in Items.Read, follows date order.
			Dim datSort As String = Date.Today.ToString("yyyy.MM.dd")
			' An empty or unparsable date is replaced with today in dd.MM.yyyy, and datSort stays
			' today. Otherwise datSort is derived from the same parsed date, so DATUM and DATSORT
			' always describe the same day. IsDate and CDate parse with the current culture.
			If _datum.Length = 0 Then
				_datum = Date.Today.ToString("dd.MM.yyyy")
			ElseIf IsDate(_datum) = False Then
				_datum = Date.Today.ToString("dd.MM.yyyy")
			Else
				datSort = CDate(_datum).ToString("yyyy.MM.dd")
			End If
			' The name is looked up from the debitor address on every save, overwriting any value
			' loaded from the row; this lookup needs connectString even before the update.
			_debitorName = gecko.lib.Karteien.Adresse.Fullname(_debitorID, True, connectString)
			If _status.Length = 0 Then
				_status = "0"
			End If

			' Parallel key arrays: MODUL and ID together identify the row passed to UpdateRow.
			ReDim Preserve keyNames(1)
			keyNames(0) = "MODUL"
			keyNames(1) = "ID"

			ReDim Preserve keyValues(1)
			keyValues(0) = _modulID
			keyValues(1) = _rechnungsNr

			' colNames(i) pairs with colValues(i); adding a column means raising both ReDim bounds
			' to the same value. MDATUM and BENUTZER, which CollectData reads, are not in this
			' list.
			ReDim Preserve colNames(11)
			colNames(0) = "BEZ"
			colNames(1) = "DEBITOR"
			colNames(2) = "NAME"
			colNames(3) = "DATUM"
			colNames(4) = "BETRAG1"
			colNames(5) = "BETRAG2"
			colNames(6) = "BETRAG3"
			colNames(7) = "MWST"
			colNames(8) = "STATUS"
			colNames(9) = "DATSORT"
			colNames(10) = "ANLASSNR"
			colNames(11) = "KUNDE"

			ReDim Preserve colValues(11)
			colValues(0) = _rechnungsTitel
			colValues(1) = _debitorID
			colValues(2) = _debitorName
			colValues(3) = _datum
			' Double.ToString formats with the current thread culture, so the decimal separator
			' written depends on that culture.
			colValues(4) = _betragLeistung.ToString
			colValues(5) = _betragSpesen.ToString
			colValues(6) = _betragDiverses.ToString
			colValues(7) = _mwst.ToString
			colValues(8) = _status
			colValues(9) = datSort
			colValues(10) = _anlassNr
			colValues(11) = _kunde

			rc = DataLayer.UpdateRow(cTableName, keyNames, keyValues, colNames, colValues, benutzerID, connectString, pt, False, False)

			Return rc.ErrorMessage
		End Function

	End Class

	''' <summary>
	''' Holds the loaded items. Read appends to List without clearing it, so calling Read twice on
	''' one instance accumulates rows.
	''' </summary>
	Public Class Items

		Property List() As ItemsCollection
		Sub New()
			List = New ItemsCollection
		End Sub
		''' <summary>
		''' filterExpression and sortExpression are inserted verbatim into the SQL, so callers must
		''' escape any values themselves, as GetHeaderInfo does with SqlValue. Neither may be
		''' Nothing, because .Length is read. An empty sort gives newest first by DATSORT.
		''' </summary>
		Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
			Dim dt As DataTable
			Dim sql As String
			Dim dr As DataRow
			Dim x As Item

			sql = "SELECT * FROM BuchRechnung"

			If filterExpression.Length <> 0 Then
				sql &= " WHERE " & filterExpression
			End If

			If sortExpression.Length <> 0 Then
				sql &= " ORDER BY " & sortExpression
			Else
				sql &= " ORDER BY DATSORT DESC"
			End If

			dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
			' When GetData returns Nothing, List stays as it was and no error is reported.
			If dt IsNot Nothing Then
				For Each dr In dt.Rows
					x = New Item(dr)
					List.Add(x)
				Next
			End If

		End Sub

	End Class

	''' <summary>
	''' Typed list of Rechnung.Item over CollectionBase. Add is Friend, so outside the assembly the
	''' list can be read and items replaced, but not appended.
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase

		''' <summary>
		''' On an empty list any index returns Nothing instead of throwing. On a non-empty list an
		''' out-of-range index throws from the underlying list. A nonzero Count converts to True.
		''' </summary>
		Default Public Property Item(index As Integer) As Rechnung.Item
			Get
				If List.Count Then
					Return CType(List(index), Rechnung.Item)
				Else
					Return Nothing
				End If
			End Get
			Set(value As Rechnung.Item)
				List(index) = value
			End Set
		End Property

		Friend Function Add(value As Rechnung.Item) As Integer
			Return List.Add(value)
		End Function

	End Class

	''' <summary>
	''' Returns the IDs of every row with this DEBITOR across all modules, in whatever order the
	''' database returns them. The list is empty when nothing matches or GetData returns Nothing.
	''' </summary>
	Public Shared Function GetRechnungen(debitorAdressID As String, connectString As String) As List(Of String)
		Dim dt As DataTable
		Dim sql As String
		Dim dr As DataRow
		Dim x As New List(Of String)

		sql = "SELECT ID FROM BuchRechnung"
		sql &= " WHERE DEBITOR='" & SqlValue(debitorAdressID) & "'"

		dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
		If dt IsNot Nothing Then
			For Each dr In dt.Rows
				x.Add(Format.ToString(dr("ID")))
			Next
		End If

		Return x
	End Function


	''' <summary>
	''' Printing.InsertRechnungHeader reads these alias names (RechnungsNr, RechnungsDatum,
	''' RechnungsPeriode) and the raw amount columns, so renaming an alias breaks printing. The
	''' result may be Nothing, which InsertRechnungHeader accepts.
	''' </summary>
	Public Shared Function GetHeader(modulID As String, rechnungsNr As String, connectString As String) As DataTable
		Dim dt As DataTable
		Dim sql As String

		sql = "SELECT ID As RechnungsNr"
		sql &= ", DATUM As RechnungsDatum"
		sql &= ", BEZ As RechnungsPeriode"
		sql &= ", DEBITOR, ANLASSNR, BETRAG1, BETRAG2, BETRAG3, MWST"
		sql &= " FROM BuchRechnung"
		sql &= " WHERE ID='" & SqlValue(rechnungsNr) & "'"
		sql &= " AND MODUL='" & SqlValue(modulID) & "'"

		dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)

		Return dt
	End Function

	''' <summary>
	''' Goes through Items.Read, so the item comes from a full SELECT *. The filter adds
	''' LC&lt;&gt;'J', which GetHeader does not, so the two can disagree on the same invoice.
	''' Returns the first match or Nothing.
	''' </summary>
	Public Shared Function GetHeaderInfo(modulID As String, rechnungsNr As String, connectString As String) As Item
		Dim filter As String
		Dim rechnungItems As Items

		filter = "MODUL='" & SqlValue(modulID) & "'"
		filter &= " AND LC<>'J'"
		filter &= " AND ID='" & SqlValue(rechnungsNr) & "'"
		rechnungItems = New Items()
		rechnungItems.Read(filter, "", connectString)
		If rechnungItems.List.Count Then
			Return rechnungItems.List.Item(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' The date is required and validated first; DATUM and DATSORT are always updated together.
	''' Title, status and debitor are written only when non-empty, so passing "" keeps the stored
	''' value. Each of these three must not be Nothing, because .Length is read.
	''' </summary>
	Public Shared Function UpdateHeader(modulID As String, rechnungsNr As String, rechnungsDatum As String, rechnungsTitel As String, rechnungsStatus As String, pDebitorAdressID As String, connectString As String) As String
		Dim sql As String
		Dim rc As gecko.runtime.DataLayer.DbOperationResult

		If Validation.IsDate(rechnungsDatum) = False Then
			Return "Datum ist kein gültiges Datum."
		End If

		sql = " UPDATE BuchRechnung"
		sql &= " SET DATUM='" & SqlValue(rechnungsDatum) & "'"
		' Same yyyy.MM.dd format as Item.Save, so rows updated here sort the same way in
		' Items.Read.
		sql &= ", DATSORT='" & CDate(rechnungsDatum).ToString("yyyy.MM.dd") & "'"
		If rechnungsTitel.Length Then
			sql &= ", BEZ='" & SqlValue(rechnungsTitel) & "'"
		End If
		If rechnungsStatus.Length Then
			sql &= ", STATUS='" & SqlValue(rechnungsStatus) & "'"
		End If
		If pDebitorAdressID.Length Then
			sql &= ", DEBITOR='" & SqlValue(pDebitorAdressID) & "'"
		End If
		sql &= " WHERE ID='" & SqlValue(rechnungsNr) & "'"
		sql &= " AND MODUL='" & SqlValue(modulID) & "'"

		rc = DataLayer.ExecuteSqlCommand(sql, connectString, pt)

		Return rc.ErrorMessage
	End Function

	''' <summary>
	''' Returns a two-slot log: (0) message, (1) detail, both "" on success. The row is deleted
	''' first. Only if that succeeds and storniereFibuBeleg is True is the booking looked up and
	''' reversed, and then Storniere's result replaces the log. A failed reversal does not restore
	''' the deleted row.
	''' </summary>
	Public Shared Function Delete(modulID As String, rechnungsNr As String, storniereFibuBeleg As Boolean, areaID As String, connectString As String) As String()
		Dim rc As gecko.runtime.DataLayer.DbOperationResult
		Dim log(1) As String
		Dim sql As String
		Dim buchungsID As String

		log(0) = ""
		log(1) = ""

		sql = "DELETE FROM BuchRechnung"
		sql &= " WHERE ID='" & SqlValue(rechnungsNr) & "'"
		sql &= " AND MODUL='" & SqlValue(modulID) & "'"

		rc = DataLayer.ExecuteSqlCommand(sql, connectString, pt)

		If rc.ErrorMessage.Length Then
			log(0) = rechnungsNr & " konnte in der Tabelle BuchRechnung nicht gelöscht werden."
			log(1) = rc.ErrorMessage
			Return log
		End If

		If storniereFibuBeleg = True Then
			buchungsID = gecko.lib.Finanzbuchhaltung.Buchung.BuchungsID(rechnungsNr, areaID, connectString)
			If buchungsID.Length Then
				log = gecko.lib.Finanzbuchhaltung.Buchung.Storniere(buchungsID, areaID, connectString)
			End If
		End If

		Return log
	End Function

	''' <summary>
	''' Sums BETRAG and MWST of all Buchung rows for this invoice, grouped by debitor, revenue
	''' account, tax ID and the debitor's account. Each group is saved as one booking with its own
	''' BelegNr. The inner join drops Buchung rows whose DEBITOR has no Adresse row. Processing
	''' stops at the first error, and groups saved before it remain.
	''' </summary>
	Public Shared Function CreateFibuBuchung(buchungsID As String, rechnungsNr As String, rechnungsDatum As String, buchungsText As String, areaID As String, benutzerLogin As String, connectString As String) As String()
		Dim log(1) As String
		Dim sql As String
		Dim dt As DataTable
		Dim dr As DataRow
		Dim buchungsTYP As String
		Dim belegNr As String
		Dim year As String
		Dim debitorID As String
		Dim habenKtoNr As String
		Dim sollKtoNr As String
		Dim taxID As String
		Dim buch As gecko.lib.Finanzbuchhaltung.Buchung.Item
		Dim betrag As Double
		Dim mwst As Double
		Dim msg As String

		log(0) = ""
		log(1) = ""

		sql = "Select Buchung.DEBITOR, Buchung.HKTO, Buchung.TAXID, Adresse.KONTO,"
		sql &= " Sum(Buchung.BETRAG) As BETRAG, Sum(Buchung.MWST) As MWST"
		sql &= " FROM Buchung"
		sql &= " INNER JOIN Adresse ON (Buchung.DEBITOR=Adresse.ID)"
		sql &= " WHERE Buchung.RECHNR='" & SqlValue(rechnungsNr) & "'"
		sql &= " Group By Buchung.DEBITOR, Buchung.HKTO, Buchung.TAXID, Adresse.KONTO"

		dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
		If dt IsNot Nothing Then
			' Every group is booked with type "DE"; the same value also selects the BelegNr series
			' below.
			buchungsTYP = "DE"

			For Each dr In dt.Rows
				debitorID = Format.ToString(dr("DEBITOR"))
				If debitorID.Length = 0 Then
					log(0) = "Rechnung `" & rechnungsNr & "`. DEBITOR in Tabelle `Buchung` nicht vorhanden."
					log(0) &= " Weise diesem Auftrag eine Adresse (Debitor) zu und hinterlege"
					log(0) &= " für diese Adresse die Debitoren-Nr."
					Exit For
				End If

				sollKtoNr = Format.ToString(dr("KONTO"))
				If sollKtoNr.Length = 0 Then
					log(0) = "FiBu Konto für Debitor `" & debitorID & "` in Tabelle `Adresse` nicht hinterlegt."
					Exit For
				End If

				habenKtoNr = Format.ToString(dr("HKTO"))
				If habenKtoNr.Length = 0 Then
					log(0) = "Rechnung `" & rechnungsNr & "`. HKTO in Tabelle `Buchung` nicht vorhanden."
					log(0) &= " Hinterlege auf den beteiligten Leistungsarten und"
					log(0) &= " Gebührenpositionen gemäss Soll-Stellung das Ertragskonto (FiBu-Konto)."
					Exit For
				End If
				taxID = Format.ToString(dr("TAXID"))

				' The BelegNr year is the invoice date's year when the date parses, otherwise the
				' current year.
				year = Date.Today.Year.ToString
				If IsDate(rechnungsDatum) Then
					year = CDate(rechnungsDatum).Year.ToString
				End If

				' --- Neue BelegNr generieren
				belegNr = gecko.lib.Finanzbuchhaltung.Buchung.NewBelegNr(buchungsTYP, year, areaID, connectString, "BELEG")

				If debitorID.Length > 0 And
					sollKtoNr.Length > 0 And
					habenKtoNr.Length > 0 Then

					buch = New gecko.lib.Finanzbuchhaltung.Buchung.Item

					betrag = 0
					mwst = 0
					' The stored amount is rounded through a two-decimal string, and the rounded
					' MWST is added, so Betrag is gross while MWST holds the tax part. For
					' example, sums of 200 and 16 give Betrag 216.00 and MWST 16.00. A non-numeric
					' MWST adds nothing.
					If Validation.IsDouble(dr("BETRAG")) Then
						betrag = dr("BETRAG")
						betrag = Format.RundeBetrag(betrag.ToString("#,##0.00"))
					End If
					If Validation.IsDouble(dr("MWST")) Then
						mwst = dr("MWST")
						mwst = Format.RundeBetrag(mwst.ToString("#,##0.00"))
						betrag += mwst
					End If

					buch.AreaID = areaID
					' The same buchungsID is assigned to every group's booking.
					buch.BuchungsID = buchungsID
					buch.BuchungsTYP = buchungsTYP
					buch.AdressID = debitorID
					buch.RechnungsNr = rechnungsNr
					buch.BuchungsDatum = rechnungsDatum
					buch.KontoSoll = sollKtoNr
					buch.KontoHaben = habenKtoNr
					buch.Betrag = betrag
					buch.MWST = mwst
					buch.TaxID = taxID
					buch.BuchungsText = buchungsText
					buch.BelegNr = belegNr
					buch.BelegDatum = rechnungsDatum
					buch.Verbucht = True
					' A non-empty message ends the loop; log(1) then carries the detail from
					' Buchung.Item.Save.
					msg = buch.Save(benutzerLogin, connectString, False)
					If msg.Length Then
						log(0) = "FIBU-Buchung konnte nicht erstellt werden."
						log(1) = msg
						Exit For
					End If
				End If

			Next
		End If

		Return log
	End Function

	''' <summary>
	''' An empty code is replaced by "5", the Status.Fakturiert value, so calling with "" marks the
	''' invoice as invoiced. Only STATUS of the row matching MODUL and ID changes.
	''' </summary>
	Public Shared Function SetStatus(pModulID As String, pRechnungsNr As String, pStatusCd As String, connectString As String) As String
		Dim rc As gecko.runtime.DataLayer.DbOperationResult
		Dim sql As String

		If pStatusCd.Length = 0 Then
			pStatusCd = "5" ' Fakturiert
		End If

		sql = " UPDATE BuchRechnung"
		sql &= " SET STATUS='" & SqlValue(pStatusCd) & "'"
		sql &= " WHERE ID='" & SqlValue(pRechnungsNr) & "'"
		sql &= " AND MODUL='" & SqlValue(pModulID) & "'"
		rc = DataLayer.ExecuteSqlCommand(sql, connectString, pt)

		Return rc.ErrorMessage
	End Function

	Public Enum KindOf
		Rechnung = 0
		Akonto = 1
	End Enum

	''' <summary>
	''' Prepares DataTables for printing invoices.
	''' </summary>
	Public Class Printing
		''' <summary>
		''' Mutates dtMain and returns that same object: it adds twelve string columns and exactly
		''' one row built from dtHeader.Rows(0), which is expected to carry the GetHeader aliases.
		''' Calling it twice on one table throws, because the columns already exist. A header table
		''' with no rows throws at Rows(0).
		''' </summary>
		Public Shared Function InsertRechnungHeader(values As InsertRechnungHeaderRequest, dtMain As DataTable, dtHeader As DataTable, connectString As String) As DataTable
			Dim dr As DataRow
			Dim rDr As DataRow
			Dim leistung As Double
			Dim spesen As Double
			Dim sum As Double
			Dim mwstBetrag As Double
			Dim debitorID As String
			Dim mwst As Double
			Dim titel As String

			If dtHeader Is Nothing Then
				Return dtMain
			End If

			' The title is fetched before the header row is read, using only the request fields.
			titel = Registerkontrolle.Akte.Title(
			 values.ModulID,
			 values.AuftragID,
			 values.AuftragZNR,
			 values.AuftragBereichID,
			 values.AreaID,
			 connectString)

			With dtMain
				.Columns.Add("AdrPostDEBITOR", Type.GetType("System.String"))
				.Columns.Add("NRDEBITOR", Type.GetType("System.String"))
				.Columns.Add("PROJEKTBEZ", Type.GetType("System.String"))
				.Columns.Add("RECHPERIODE", Type.GetType("System.String"))
				.Columns.Add("RECHNR", Type.GetType("System.String"))
				.Columns.Add("RECHDATUM", Type.GetType("System.String"))
				.Columns.Add("ANLASSNR", Type.GetType("System.String"))
				.Columns.Add("SUM_LEISTUNG", Type.GetType("System.String"))
				.Columns.Add("SUM_SPESEN", Type.GetType("System.String"))
				.Columns.Add("SUM_DIVERSE", Type.GetType("System.String"))
				.Columns.Add("SUM_MWST", Type.GetType("System.String"))
				.Columns.Add("SUM_TOTAL", Type.GetType("System.String"))
			End With

			dr = dtHeader.Rows(0)

			rDr = dtMain.NewRow

			leistung = 0.0
			spesen = 0.0
			sum = 0.0

			debitorID = Format.ToString(dr("DEBITOR"))

			' Debitor number and postal address both come from the Adresse helpers, keyed by the
			' DEBITOR value of the header row.
			rDr("NRDEBITOR") = gecko.lib.Karteien.Adresse.DebitorNr(debitorID, connectString)
			rDr("AdrPostDEBITOR") = gecko.lib.Karteien.Adresse.GetAdresse(debitorID, gecko.lib.Karteien.Adresse.FormatAdresse.Postadresse, connectString, True, True)
			rDr("RECHPERIODE") = Format.ToString(dr("RechnungsPeriode"))
			rDr("RECHNR") = Format.ToString(dr("RechnungsNr"))
			rDr("RECHDATUM") = Format.ToString(dr("RechnungsDatum"))
			rDr("PROJEKTBEZ") = titel
			rDr("ANLASSNR") = Format.ToString(dr("ANLASSNR"))

			' Each amount that passes IsDouble is formatted and added to the running sum; any
			' other amount prints as "0.00" and adds nothing.
			If Validation.IsDouble(dr("BETRAG1")) Then
				leistung = dr("BETRAG1")
				sum += leistung
				rDr("SUM_LEISTUNG") = leistung.ToString("#,##0.00")
			Else
				rDr("SUM_LEISTUNG") = "0.00"
			End If
			If Validation.IsDouble(dr("BETRAG2")) Then
				spesen = dr("BETRAG2")
				sum += spesen
				rDr("SUM_SPESEN") = spesen.ToString("#,##0.00")
			Else
				rDr("SUM_SPESEN") = "0.00"
			End If
			If Validation.IsDouble(dr("BETRAG3")) Then
				sum += CDbl(dr("BETRAG3"))
				rDr("SUM_DIVERSE") = CDbl(dr("BETRAG3")).ToString("#,##0.00")
			Else
				rDr("SUM_DIVERSE") = "0.00"
			End If
			' A stored nonzero MWST is used as is. A stored zero is replaced by (leistung +
			' spesen) / 100 * 7.6, rounded, which leaves BETRAG3 out of the base: leistung 1000
			' and spesen 0 give 76.00. A non-numeric MWST prints "0.00" and adds no tax.
			If Validation.IsDouble(dr("MWST")) Then
				mwst = dr("MWST")
				mwstBetrag = (leistung + spesen) / 100.0 * 7.6
				If mwst = 0 Then
					mwst = Format.RundeBetrag(mwstBetrag)
				End If
				sum += mwst
				rDr("SUM_MWST") = mwst.ToString("#,##0.00")
			Else
				rDr("SUM_MWST") = "0.00"
			End If
			' The total is leistung + spesen + BETRAG3 + the tax used above, each counted only
			' when it was numeric.
			rDr("SUM_TOTAL") = sum.ToString("#,##0.00")

			dtMain.Rows.Add(rDr)
			' AcceptChanges applies to the whole of dtMain, so it also commits pending changes on
			' rows the caller added earlier.
			dtMain.AcceptChanges()

			Return dtMain
		End Function

		''' <summary>
		''' Fields passed to Registerkontrolle.Akte.Title to build PROJEKTBEZ; each defaults to "".
		''' </summary>
		Public Class InsertRechnungHeaderRequest
			Public ModulID As String = ""
			Public AuftragID As String = ""
			Public AuftragZNR As String = ""
			Public AuftragBereichID As String = ""
			Public AreaID As String = ""
		End Class

		''' <summary>
		''' A Structure, so assigning it copies the references to its tables, list and array, not
		''' their contents.
		''' </summary>
		Public Structure CreateListeResult
			Public NameOfBookmark As String
			Public TabelleMaster As DataTable
			Public TabelleDetail As DataTable
			Public Liste As ArrayList
			Public Personen() As gecko.lib.Registerkontrolle.Adressen.Items
			Public PrintRechnungAkonto As Boolean
			Public RechnungsNr As String
		End Structure
	End Class

End Class
End Namespace
