Imports gecko.runtime

Public Class EventMembersDB
	''' <summary>
	''' Name of the members table; every write here targets it, and the SQL in Read and IstVerfügbar
	''' spells the same name out literally, so a rename must touch both.
	''' </summary>
	Private Const cTableName As String = "Portal_EventMembers"
	''' <summary>
	''' Database provider passed to every DataLayer call in this class; being Shared, changing it
	''' affects all instances at once.
	''' </summary>
	Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

	''' <summary>
	''' Values written into the STATUS column by SetStatus and Storniere; the enum is converted to
	''' its underlying number there, so Storniert is stored as -1.
	''' </summary>
	Public Enum StatusCd
		Erfasst = 0
		Bestätigt = 1
		Provisorisch = 9
		Storniert = -1
	End Enum

	''' <summary>
	''' Column names of the members table, used as keys for both reading DataRows and building
	''' update arrays, so they must match the database exactly.
	''' </summary>
	Public Structure DefTbl
		Private Dummy As String

		Public Const ItemID As String = "ItemID"
		Public Const EVENT_ID As String = "EVENT_ID"
		Public Const AdressID As String = "AdressID"
		Public Const Teilnehmer1 As String = "Teilnehmer1"
		Public Const Teilnehmer2 As String = "Teilnehmer2"
		Public Const NOTIZ As String = "NOTIZ"
		Public Const HINWEIS As String = "HINWEIS"
		Public Const STATUS As String = "STATUS"
		Public Const STATUS_CD As String = "STATUS_CD"
		Public Const CreatedDate As String = "CreatedDate"
		Public Const CreatedByUser As String = "CreatedByUser"
	End Structure

	''' <summary>
	''' One member row together with the event date and title and the contact address fields that
	''' Read joins in; the address fields feed a new address record when Save runs without an
	''' AdressID.
	''' </summary>
	Public Class Item
		Private _itemID As String = String.Empty
		Private _eventID As String = String.Empty
		Private _kontaktAdressID As String = ""
		Private _teilnehmer1 As Integer = 0
		Private _teilnehmer2 As Integer = 0
		Private _notizen As String = ""
		Private _hinweis As String = ""
		''' <summary>
		''' Numeric STATUS column, kept separate from the textual status code in _statusCodeID.
		''' </summary>
		Private _status As Integer = 0
		Private _statusCodeID As String = ""
		''' <summary>
		''' Display text for the status code, filled only by CollectData; falls back to the raw code
		''' when no lookup row matches.
		''' </summary>
		Private _statusCodeBEZ As String = ""
		Private _mutiertAm As String
		Private _mutiertDurch As String
		Private _eventTitle As String = String.Empty
		Private _eventDate As String = String.Empty
		Private _kontaktName As String = String.Empty
		Private _kontaktInstitution As String = ""
		Private _kontaktGeschlecht As String = ""
		Private _kontaktVorname As String = ""
		Private _kontaktNachname As String = ""
		Private _kontaktTel As String = String.Empty
		Private _kontaktEmail As String = String.Empty
		Private _kontaktStrasse As String = ""
		Private _kontaktPLZ As String = ""
		Private _kontaktOrt As String = ""

		Public Property ID() As String
			Get
				Return Me._itemID
			End Get
			Set(ByVal Value As String)
				Me._itemID = Value
			End Set
		End Property

		Public Property EventID() As String
			Get
				Return Me._eventID
			End Get
			Set(ByVal Value As String)
				Me._eventID = Value
			End Set
		End Property

		Public Property KontaktAdressID() As String
			Get
				Return Me._kontaktAdressID
			End Get
			Set(ByVal Value As String)
				Me._kontaktAdressID = Value
			End Set
		End Property

		Public Property Status() As Integer
			Get
				Return Me._status
			End Get
			Set(ByVal Value As Integer)
				Me._status = Value
			End Set
		End Property

		Public Property StatusCodeID() As String
			Get
				Return Me._statusCodeID
			End Get
			Set(ByVal Value As String)
				Me._statusCodeID = Value
			End Set
		End Property

		Public ReadOnly Property StatusCodeName() As String
			Get
				Return Me._statusCodeBEZ
			End Get
		End Property

		Public Property TeilnehmerErwachsene() As Integer
			Get
				Return Me._teilnehmer1
			End Get
			Set(ByVal Value As Integer)
				Me._teilnehmer1 = Value
			End Set
		End Property

		Public Property TeilnehmerKinder() As Integer
			Get
				Return Me._teilnehmer2
			End Get
			Set(ByVal Value As Integer)
				Me._teilnehmer2 = Value
			End Set
		End Property

		Public Property Notizen() As String
			Get
				Return Me._notizen
			End Get
			Set(ByVal Value As String)
				Me._notizen = Value
			End Set
		End Property

		Public Property Hinweis() As String
			Get
				Return Me._hinweis
			End Get
			Set(ByVal Value As String)
				Me._hinweis = Value
			End Set
		End Property

		''' <summary>
		''' Returns the stored text converted to Date when it parses, otherwise 1 January 1900 as a
		''' fixed placeholder, so callers never get an exception for an empty or malformed date.
		''' </summary>
		Public ReadOnly Property EventDate() As Date
			Get
				If Validation.IsDate(Me._eventDate) Then
					Return _eventDate
				Else
					Return New Date(1900, 1, 1)
				End If
			End Get
		End Property

		Public ReadOnly Property EventTitle() As String
			Get
				Return Me._eventTitle
			End Get
		End Property

		Public Property KontaktName() As String
			Get
				Return Me._kontaktName
			End Get
			Set(ByVal Value As String)
				Me._kontaktName = Value
			End Set
		End Property

		Public Property KontaktInstitution() As String
			Get
				Return Me._kontaktInstitution
			End Get
			Set(ByVal Value As String)
				Me._kontaktInstitution = Value
			End Set
		End Property

		Public Property KontaktGeschlecht() As String
			Get
				Return Me._kontaktGeschlecht
			End Get
			Set(ByVal Value As String)
				Me._kontaktGeschlecht = Value
			End Set
		End Property

		''' <summary>
		''' Maps the stored gender code to a salutation: "1" gives "Herr", "2" gives "Frau",
		''' anything else, including empty, gives an empty string.
		''' </summary>
		Public ReadOnly Property KontaktGeschlechtName() As String
			Get
				If Me._kontaktGeschlecht = "1" Then
					Return "Herr"
				ElseIf Me._kontaktGeschlecht = "2" Then
					Return "Frau"
				Else
					Return ""
				End If
			End Get
		End Property

		Public Property KontaktVorname() As String
			Get
				Return Me._kontaktVorname
			End Get
			Set(ByVal Value As String)
				Me._kontaktVorname = Value
			End Set
		End Property

		Public Property KontaktNachname() As String
			Get
				Return Me._kontaktNachname
			End Get
			Set(ByVal Value As String)
				Me._kontaktNachname = Value
			End Set
		End Property

		Public Property KontaktTel() As String
			Get
				Return Me._kontaktTel
			End Get
			Set(ByVal Value As String)
				Me._kontaktTel = Value
			End Set
		End Property

		Public Property KontaktEmail() As String
			Get
				Return Me._kontaktEmail
			End Get
			Set(ByVal Value As String)
				Me._kontaktEmail = Value
			End Set
		End Property

		Public Property KontaktStrasse() As String
			Get
				Return Me._kontaktStrasse
			End Get
			Set(ByVal Value As String)
				Me._kontaktStrasse = Value
			End Set
		End Property

		Public Property KontaktPLZ() As String
			Get
				Return Me._kontaktPLZ
			End Get
			Set(ByVal Value As String)
				Me._kontaktPLZ = Value
			End Set
		End Property

		Public Property KontaktOrt() As String
			Get
				Return Me._kontaktOrt
			End Get
			Set(ByVal Value As String)
				Me._kontaktOrt = Value
			End Set
		End Property

		Public Property MutiertAm() As String
			Get
				Return Me._mutiertAm
			End Get
			Set(ByVal Value As String)
				Me._mutiertAm = Value
			End Set
		End Property

		Public Property MutiertDurch() As String
			Get
				Return Me._mutiertDurch
			End Get
			Set(ByVal Value As String)
				Me._mutiertDurch = Value
			End Set
		End Property

		Public Sub New()
		End Sub

		''' <summary>
		''' Friend because it expects a row shaped by the query in Items.Read, which supplies the
		''' joined columns DATUM, Title and the Adresse fields besides the table's own columns.
		''' </summary>
		Friend Sub New(ByVal dr As DataRow, ByVal dtCodes As DataTable)
			Me.CollectData(dr, dtCodes)
		End Sub

		Private Sub CollectData(ByVal dr As DataRow, ByVal dtCodes As DataTable)
			Me._itemID = Format.ToString(dr(DefTbl.ItemID))
			Me._eventID = Format.ToString(dr(DefTbl.EVENT_ID))
			Me._kontaktAdressID = Format.ToString(dr(DefTbl.AdressID))
			Me._notizen = Format.ToString(dr(DefTbl.NOTIZ))
			Me._hinweis = Format.ToString(dr(DefTbl.HINWEIS))
			Me._statusCodeID = Format.ToString(dr(DefTbl.STATUS_CD))
			Me._statusCodeBEZ = _statusCodeID
			' The status name lookup runs only with a code table and a non-empty code; e.g. code
			' "B" with a row whose ID is "B" takes that row's BEZ, while no match leaves the name
			' as "B".
			If dtCodes IsNot Nothing And Me._statusCodeID.Length <> 0 Then
				Dim filterExpression As String = "ID='" & StatusCodeID & "'"
				Dim drCodes() As DataRow = dtCodes.Select(filterExpression)
				' Any non-zero match count counts as true; only the first matching row is used.
				If drCodes.Length Then
					Me._statusCodeBEZ = Format.ToString(drCodes(0)("BEZ"))
				End If
			End If
			' Numeric fields are only assigned when the text is a whole number, so a null or
			' non-numeric value leaves the field at its default of 0.
			Dim value As String = Format.ToString(dr(DefTbl.STATUS))
			If Validation.IsGanzzahl(value) Then Me._status = CInt(value)
			value = Format.ToString(dr(DefTbl.Teilnehmer1))
			If Validation.IsGanzzahl(value) Then Me._teilnehmer1 = CInt(value)
			value = Format.ToString(dr(DefTbl.Teilnehmer2))
			If Validation.IsGanzzahl(value) Then Me._teilnehmer2 = CInt(value)
			Me._mutiertAm = Format.ToString(dr(DefTbl.CreatedDate))
			Me._mutiertDurch = Format.ToString(dr(DefTbl.CreatedByUser))
			Me._eventDate = Format.ToString(dr("DATUM"))
			Me._eventTitle = Format.ToString(dr("Title"))
			Me._kontaktName = Format.ToString(dr("BEZ1"))
			Me._kontaktInstitution = Format.ToString(dr("INSTITUTION"))
			Me._kontaktGeschlecht = Format.ToString(dr("GESCHLECHT"))
			Me._kontaktVorname = Format.ToString(dr("RUFNAME"))
			Me._kontaktNachname = Format.ToString(dr("NACHNAME"))
			Me._kontaktTel = Format.ToString(dr("TEL"))
			Me._kontaktEmail = Format.ToString(dr("EMAIL"))
			Me._kontaktStrasse = Format.ToString(dr("STRASSE"))
			Me._kontaktPLZ = Format.ToString(dr("PLZ"))
			Me._kontaktOrt = Format.ToString(dr("ORT"))
		End Sub

		''' <summary>
		''' Writes the member and returns an empty string on success or an error text; it assigns a
		''' new GUID as ItemID when none is set, creates an address first when no AdressID is set,
		''' then adds or updates the row and finally asks EventsDB to recount the booked persons for
		''' the event.
		''' </summary>
		Public Function Save(ByVal isNewRecord As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String
			' The GUID is assigned before the EventID check, so even a call rejected for a missing
			' EventID leaves the item with an ID.
			If Me._itemID.Length = 0 Then
				Me._itemID = FormatValue.NewGUID
			End If
			If Me._eventID.Length = 0 Then Return "EventID darf nicht Null sein."

			Dim errMsg As String = ""
			' Without an AdressID a new address of type "R" is saved first under a fresh GUID, and
			' that GUID is then stored in the member row; an error from the address save returns
			' before the member row is touched.
			If Me._kontaktAdressID.Length = 0 Then
				Me._kontaktAdressID = FormatValue.NewGUID
				' An empty contact name is built from first and last name, falling back to
				' "UNBEKANNT" when both are empty.
				If Me._kontaktName.Length = 0 Then
					Me._kontaktName = Me.GetFullName
				End If
				With New Karteien.Adresse.Item
					.ID = Me._kontaktAdressID
					.TYP = "R"
					.FullName = Me._kontaktName
					.Suchbegriff = Me.GetSuchbegriff
					.Institution = Me._kontaktInstitution
					.Geschlecht = Me._kontaktGeschlecht
					.Rufname = Me._kontaktVorname
					.Nachname = Me._kontaktNachname
					.Telefon = Me._kontaktTel
					.Email = Me._kontaktEmail
					.Strasse = Me._kontaktStrasse
					.PLZ = Me._kontaktPLZ
					.Ort = Me._kontaktOrt
					errMsg = .Save(benutzerID, connectString)
					If errMsg.Length Then Return errMsg
				End With
			End If

			' Notes longer than 255 characters are cut to the first 255 before writing; the notes
			' field itself is changed, not just the written value.
			If Me._notizen.Length > 255 Then Me._notizen = Me._notizen.Substring(0, 255)

			Dim keyColumns As String() = {DefTbl.ItemID}
			Dim keyValues As String() = {Me._itemID}
			Dim updateColumns As String() = {DefTbl.EVENT_ID, DefTbl.AdressID, DefTbl.Teilnehmer1, DefTbl.Teilnehmer2, DefTbl.NOTIZ, DefTbl.HINWEIS, DefTbl.STATUS_CD, DefTbl.STATUS}
			Dim updateValues As String() = {Me._eventID, Me._kontaktAdressID, Me._teilnehmer1.ToString, Me._teilnehmer2.ToString, Me._notizen, Me._hinweis, Me._statusCodeID, Me._status.ToString}
			Dim result As DataLayer.DbOperationResult = Nothing
			' A new row needs its key among the inserted columns, so both arrays grow from eight
			' to nine entries and ItemID is put in the last slot; an update instead passes the key
			' separately through keyColumns and keyValues.
			If isNewRecord Then
				ReDim Preserve updateColumns(8)
				ReDim Preserve updateValues(8)
				updateColumns(8) = DefTbl.ItemID
				updateValues(8) = Me._itemID
				result = DataLayer.AddRow(cTableName, updateColumns, updateValues, benutzerID, connectString, pt, False)
			Else
				result = DataLayer.UpdateRow(cTableName, keyColumns, keyValues, updateColumns, updateValues, benutzerID, connectString, pt, False, False)
			End If
			If result.ErrorMessage.Length Then Return result.ErrorMessage

			' After a successful write the booked-person total of the event is recalculated, and
			' its error text, or an empty string, becomes the result.
			errMsg = EventsDB.UpdatePersonenGebucht(Me._eventID, connectString)

			Return errMsg
		End Function

		''' <summary>
		''' E.g. first name "X" and last name "Y" give "X Y"; only one of them gives that one;
		''' neither gives "UNBEKANNT".
		''' </summary>
		Private Function GetFullName() As String
			Dim _result As String = ""
			If Me._kontaktNachname.Length Then
				If Me._kontaktVorname.Length Then
					_result = Me._kontaktVorname & " " & Me._kontaktNachname
				Else
					_result = Me._kontaktNachname
				End If
			Else
				If Me._kontaktVorname.Length Then
					_result = Me._kontaktVorname
				Else
					_result = "UNBEKANNT"
				End If
			End If
			Return _result
		End Function

		''' <summary>
		''' Search term puts the last name first, e.g. "Y X" for first name "X" and last name "Y";
		''' without a last name it is the contact name, which Save has already filled by then.
		''' </summary>
		Private Function GetSuchbegriff() As String
			If Me._kontaktNachname.Length = 0 Then Return Me._kontaktName
			Dim _result As String = Me._kontaktNachname
			If Me._kontaktVorname.Length Then _result &= " " & Me._kontaktVorname
			Return _result
		End Function

	End Class

	''' <summary>
	''' Typed list of Item; Add is Friend so only this assembly fills it, as Items.Read does.
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase
		Public Default Property Item(ByVal index As Integer) As Item
			Get
				Return CType(Me.List(index), Item)
			End Get
			Set(ByVal Value As Item)
				Me.List(index) = Value
			End Set
		End Property

		Friend Function Add(ByVal value As Item) As Integer
			Return List.Add(value)
		End Function
	End Class

	Public Class Items
		Private _items As ItemsCollection

		Public Property Liste() As ItemsCollection
			Get
				Return _items
			End Get
			Set(ByVal Value As ItemsCollection)
				_items = value
			End Set
		End Property

		Public Sub New()
			_items = New ItemsCollection
		End Sub

		''' <summary>
		''' Loads members joined with their event and address into Liste, appending to whatever the
		''' list already holds; rows whose event or address is missing drop out because the joins
		''' are inner joins in the WHERE clause.
		''' </summary>
		Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
			Dim sort As String = sortExpression
			' Sorting defaults to the address name column; a supplied sort is inserted after
			' "Order By" unchanged.
			If sort.Length = 0 Then sort = "Adresse.BEZ"
			' Status code table used by each Item to resolve its code to display text.
			Dim dtCodes As DataTable = Karteien.InternCode.LoadCodes("EVENTMEMBERSTATUS", True, connectString, "", False)
			Dim query As String = "SELECT Portal_EventMembers.*"
			query &= ", Portal_Events.DATUM"
			query &= ", Portal_Events.Title"
			query &= ", Adresse.BEZ1"
			query &= ", Adresse.INSTITUTION"
			query &= ", Adresse.STRASSE"
			query &= ", Adresse.PLZ"
			query &= ", Adresse.ORT"
			query &= ", Adresse.TEL"
			query &= ", Adresse.EMAIL"
			query &= ", Adresse.GESCHLECHT"
			query &= ", Adresse.RUFNAME"
			query &= ", Adresse.NACHNAME"
			query &= " FROM Portal_EventMembers, Portal_Events, Adresse"
			query &= " WHERE (Portal_EventMembers.EVENT_ID=Portal_Events.ItemID)"
			query &= " And (Portal_EventMembers.AdressID=Adresse.ID)"
			' Rows marked LC='J' are cancelled (see Storniere) and never loaded.
			query &= " And Portal_EventMembers.LC<>'J'"
			' The filter is appended unchanged after "And", so it must be valid SQL with
			' table-qualified column names, as KontaktForEventIsExisting builds it.
			If filterExpression.Length Then query &= " And " & filterExpression
			query &= " Order By " & sort
			Dim dt As DataTable = DataLayer.GetData(query, Nothing, connectString, pt, "", Nothing)
			If dt IsNot Nothing Then
				For Each dr As DataRow In dt.Rows
					Dim memberItem As New Item(dr, dtCodes)
					Me.Liste.Add(memberItem)
				Next
			End If
		End Sub

	End Class

	''' <summary>
	''' True when a non-cancelled member row links this event and address; apostrophes in both IDs
	''' are doubled so each value stays inside its quoted SQL literal.
	''' </summary>
	Public Shared Function KontaktForEventIsExisting(ByVal eventID As String, ByVal adressID As String, ByVal connectString As String) As Boolean
		Dim selectExpression As String = "Portal_EventMembers.EVENT_ID='" & Replace(eventID, "'", "''") & "'"
		selectExpression &= " AND Portal_EventMembers.AdressID='" & Replace(adressID, "'", "''") & "'"
		Dim memberItems As New Items
		memberItems.Read(selectExpression, "", connectString)
		If memberItems IsNot Nothing Then
			If memberItems.Liste.Count Then Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Writes only the numeric STATUS column of one member and returns the DataLayer error text,
	''' which is empty on success.
	''' </summary>
	Public Shared Function SetStatus(ByVal pItemID As String, ByVal pStatus As StatusCd, ByVal userLogin As String, ByVal connectString As String) As String
		Dim keyColumns As String() = {DefTbl.ItemID}
		Dim keyValues As String() = {pItemID}
		Dim updateColumns As String() = {DefTbl.STATUS}
		Dim updateValues As String() = {pStatus}
		Dim result As DataLayer.DbOperationResult = DataLayer.UpdateRow(cTableName, keyColumns, keyValues, updateColumns, updateValues, userLogin, connectString, pt, True, False)
		Return result.ErrorMessage
	End Function

	''' <summary>
	''' Cancels by setting STATUS to Storniert and LC to "J", which hides the row from Read and from
	''' the sums in IstVerfügbar; the event's booked total is recalculated only when an event ID is
	''' given.
	''' </summary>
	Public Shared Function Storniere(ByVal itemID As String, ByVal pEventID As String, ByVal userLogin As String, ByVal connectString As String) As String
		Dim keyColumns As String() = {DefTbl.ItemID}
		Dim keyValues As String() = {itemID}
		Dim updateColumns As String() = {DefTbl.STATUS, "LC"}
		Dim updateValues As String() = {StatusCd.Storniert, "J"}
		Dim result As DataLayer.DbOperationResult = DataLayer.UpdateRow(cTableName, keyColumns, keyValues, updateColumns, updateValues, userLogin, connectString, pt, True, False)
		If result.ErrorMessage.Length Then Return result.ErrorMessage
		If pEventID.Length Then
			Dim errMsg As String = EventsDB.UpdatePersonenGebucht(pEventID, connectString)
			If errMsg.Length Then Return errMsg
		End If
		Return String.Empty
	End Function

	''' <summary>
	''' Result of Verfügbar2: capacity, booked persons split into adults and children, remaining
	''' places, a message and whether the event is closed.
	''' </summary>
	Public Structure Teilnehmer
		Dim Maximal As Integer
		Dim Gebucht As Integer
		Dim Verfügbar As Integer
		Dim Message As String
		Dim Gesperrt As Boolean
		Dim Erwachsene As Integer
		Dim Kinder As Integer
	End Structure
	''' <summary>
	''' Checks whether pTeilnehmerNeu more persons fit into the event; a value of 0 skips loading
	''' the event limits, so Maximal stays 0 and no capacity message is produced, while the booked
	''' counts are still read.
	''' </summary>
	Public Shared Function Verfügbar2(ByVal pEventID As String, ByVal pCurrentItemID As String, ByVal pTeilnehmerNeu As Integer, ByVal connectString As String) As Teilnehmer
		Dim isExistingItem As Boolean = False
		If pTeilnehmerNeu = 0 Then
			isExistingItem = True
		End If
		Dim x As New Teilnehmer
		x.Maximal = 0
		x.Gebucht = 0
		x.Verfügbar = 0
		x.Message = ""
		x.Gesperrt = False
		x.Erwachsene = 0
		x.Kinder = 0
		Dim maxiamlPersonen As Integer
		Dim gebuchtErwachsene As Integer
		Dim gebuchtKinder As Integer
		Dim gebuchtTotal As Integer
		Dim tnVerfügbar As Integer
		Dim errorText As String
		Dim _gesperrt As String = ""

		Dim event2 As New EventsDB.PersonenResult

		' With limits skipped the closed-event check is skipped too, since _gesperrt is only
		' filled from event2.Name1 when the event is loaded.
		If isExistingItem Then
			event2.Maximum = 0
			event2.Erwachsene = 0
			event2.Jugendliche = 0
		Else
			event2 = EventsDB.Personen(pEventID, connectString)
			_gesperrt = event2.Name1
		End If

		' Booked counts come back as an array: index 0 adults, index 1 children; the current
		' item's ID is passed along with the event.
		Dim gebuchtInfo() As Integer = EventsDB.TeilnehmerGebucht(pEventID, connectString, pCurrentItemID)
		gebuchtErwachsene = gebuchtInfo(0)
		gebuchtKinder = gebuchtInfo(1)

		gebuchtTotal = gebuchtErwachsene + gebuchtKinder

		' When nothing is booked and no new persons are requested, the counts are taken from the
		' event values, which are the zeros set above since this case always skips loading the
		' event.
		If gebuchtTotal = 0 And pTeilnehmerNeu = 0 Then
			' erste Buchung
			gebuchtErwachsene = event2.Erwachsene
			gebuchtKinder = event2.Jugendliche
			gebuchtTotal = gebuchtErwachsene + gebuchtKinder
		End If

		errorText = ""
		tnVerfügbar = 0
		maxiamlPersonen = event2.Maximum
		' A maximum of 0 means no limit, so no places are computed and no message is set.
		If maxiamlPersonen > 0 Then
			tnVerfügbar = maxiamlPersonen - gebuchtTotal
			' E.g. maximum 20 with 18 booked leaves 2; requesting 3 gives "Nur noch 2 Plätze
			' verfügbar.", exactly 1 left gives the singular text, and 0 or an overbooked negative
			' count keeps "Keine Plätze mehr verfügbar."
			If tnVerfügbar - pTeilnehmerNeu < 0 Then
				errorText = "Keine Plätze mehr verfügbar."
				If tnVerfügbar = 1 Then
					errorText = "Nur noch 1 Platz verfügbar."
				ElseIf tnVerfügbar > 1 Then
					errorText = "Nur noch " & tnVerfügbar.ToString & " Plätze verfügbar."
				End If
			End If
		End If

		x.Maximal = maxiamlPersonen
		x.Gebucht = gebuchtTotal
		x.Erwachsene = gebuchtErwachsene
		x.Kinder = gebuchtKinder
		x.Verfügbar = tnVerfügbar
		x.Message = errorText
		' A non-empty event Name1 marks the event as closed and replaces any capacity message.
		If _gesperrt.Length Then
			x.Gesperrt = True
			x.Message = "Geschlossene Veranstaltung"
		End If

		Return x

	End Function
	''' <summary>
	''' Returns True only for an event with no NAME and no K_INSTITUTION whose limit is 0 or not yet
	''' reached by the summed adults and children; a missing event or one with either name returns
	''' False.
	''' </summary>
	Public Shared Function IstVerfügbar(ByVal eventID As String, ByVal connectString As String) As Boolean
		' Prüft ob für eine PortalEvent immer noch Teilnehmer freie Plätze hat
		Dim paramPlaceholder As String = DataLayer.GetParameterPlaceholder(connectString, pt)
		Dim dataColumns As New List(Of DataLayer.GetDataColumnResult)
		Dim selectExpression As String = "SELECT Portal_Events.TEILNEHMER"
		selectExpression &= ", Portal_Events.NAME"
		selectExpression &= ", Portal_Events.K_INSTITUTION"
		selectExpression &= ", SUM(Portal_EventMembers.Teilnehmer1) As TOTAL1"
		selectExpression &= ", SUM(Portal_EventMembers.Teilnehmer2) As TOTAL2"
		selectExpression &= " FROM Portal_Events"
		' The LC filter sits in the join condition rather than the WHERE clause, so cancelled
		' members are left out of the sums while an event without members still yields one row.
		selectExpression &= " LEFT JOIN Portal_EventMembers ON Portal_EventMembers.EVENT_ID=Portal_Events.ItemID"
		selectExpression &= " AND Portal_EventMembers.LC<>'J'"

		Dim name As String = "EVENT_ID"
		dataColumns.Add(DataLayer.GetDataColumn(name, eventID, False))
		' An "@" placeholder takes the parameter name appended, any other placeholder is used on
		' its own as a positional marker.
		If paramPlaceholder = "@" Then
			selectExpression &= " WHERE Portal_Events.ItemID=" & paramPlaceholder & name
		Else
			selectExpression &= " WHERE Portal_Events.ItemID=" & paramPlaceholder
		End If
		selectExpression &= " GROUP BY Portal_Events.TEILNEHMER"
		selectExpression &= ", Portal_Events.NAME"
		selectExpression &= ", Portal_Events.K_INSTITUTION"

		Dim keyColumns() As DataColumn = DataLayer.CollectKeyColumns(dataColumns)
		Dim dr As DataRow = DataLayer.GetDataRow(selectExpression, keyColumns, connectString, pt, True, "", Nothing)
		If dr IsNot Nothing Then
			Dim eventName As String = Format.ToString(dr("NAME"))
			If eventName.Length = 0 Then
				eventName = Format.ToString(dr("K_INSTITUTION"))
			End If
			If eventName.Length = 0 Then
				Dim maxTeilnehmer As Integer = Validation.ToInteger(dr("TEILNEHMER"))
				Dim total1 As Integer = Validation.ToInteger(dr("TOTAL1"))
				Dim total2 As Integer = Validation.ToInteger(dr("TOTAL2"))
				' max Teilnehmer nicht definiert
				If maxTeilnehmer = 0 Then Return True
				' noch genügend Plätze verfügbar
				If total1 + total2 < maxTeilnehmer Then Return True
			End If
		End If
		Return False
	End Function
End Class
