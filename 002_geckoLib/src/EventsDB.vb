' Reads, lists, renders and deletes event rows of the Portal_Events table together with the room,
' material and member rows keyed to them by EVENT_ID. Each list method builds a SQL WHERE fragment
' and a matching parameter list, passes both to Items.Read, and gets back Item objects built from
' the joined rows. ToTable1 and the GetEvents overloads turn those Items into rows of the
' CreateTableOutput schema through AddRow, and GetAgendaItemsWeb uses the CreateTableForView
' schema. Spielplan renders ToTable1's rows as HTML and CreateICS writes the same kind of rows to
' a vCalendar. Item.Save normalises dates and times before it writes, because every date query
' compares the yyyy.MM.dd strings it stores.
Imports System.Globalization
Imports System.Net

Imports gecko.runtime
Imports gecko.runtime.DataLayer
Imports gecko.runtime.FormatValue


Public Class EventsDB


	''' <summary>
	''' ModuleID value that marks an event row. Most queries below use the literal (-1) instead of
	''' this constant. ToTable1 adds its status and publish filters only for this value, and
	''' SaveKundenKontakt falls back to it when an Item's module is still 0.
	''' </summary>
	Public Const DefModuleIdEvent As Integer = -1

	''' <summary>
	''' Passed to every DatePart week calculation in the private GetEvents, so the "w" view counts
	''' weeks that begin on Monday, both for the reference date and for each event day.
	''' </summary>
	Private Const mFirstDayOfWeek As FirstDayOfWeek = FirstDayOfWeek.Monday
	''' <summary>
	''' Target table for the DeleteRow and UpdateRow calls in this class and in Item. Import
	''' declares its own constant of the same name, which hides this one inside Import.
	''' </summary>
	Private Const cTableName As String = "Portal_Events"

	''' <summary>
	''' Ready-made SQL IN lists. Status '2' is in both lists, so a provisional entry counts as
	''' occupied or as free depending on which list the caller appends.
	''' </summary>
	Public Const inRangeStatusBesetzt As String = "('0','2')"			'0=gebucht, 2=provisorisch
	Public Const inRangeStatusFrei As String = "('1','2','8')"			'1=Storniert, 2=provisorisch, 8=information

	''' <summary>
	''' Provider type shared by almost every query in the class. It decides the placeholder style
	''' returned by GetParameterPlaceholder. Personen alone derives its provider from the connection
	''' string.
	''' </summary>
	Private Shared pt As ProviderType = ProviderType.SQLSERVER

#Region "Structures"

	''' <summary>
	''' Column names of Portal_Events. INFO is a shared array rather than a constant because VB
	''' arrays cannot be Const. Item.CollectData and Item.Save both walk it in order.
	''' </summary>
	Structure DefTbl
		''' <summary>
		''' A VB structure needs at least one instance member, and every other member here is a
		''' constant, so this private field lets the structure compile.
		''' </summary>
		Private Dummy As String
		Public Const ItemID As String = "ItemID"
		Public Const ModuleID As String = "ModuleID"
		Public Const Title As String = "Title"
		Public Const Description As String = "Description"
		Public Const MOREINFO As String = "MOREINFO"
		Public Const RAUM_ID As String = "RAUM_ID"
		Public Const KUNDE As String = "KUNDE"
		Public Const THEMA As String = "THEMA"
		Public Const URL As String = "URL"
		Public Const FILENAME1 As String = "FILENAME1"
		Public Const FILENAME2 As String = "FILENAME2"
		Public Const SerieID As String = "SerieID"
		Public Const WHEREPLACE As String = "WHEREPLACE"
		Public Const LOKALNAME As String = "LOKALNAME"
		Public Const VERANTW As String = "VERANTW"
		Public Const PROPAGANDIST As String = "PROPAGANDIST"
		Public Const PROGNAMMNR As String = "PROGNAMMNR"
		Public Const DATUM As String = "DATUM"					'Datum Start
		Public Const DATUMBIS As String = "DATUMBIS"			'Datum Ende
		Public Const VON As String = "VON"
		Public Const BIS As String = "BIS"
		Public Const TEILNEHMER As String = "TEILNEHMER"
		Public Const PERSONEN1_GEBUCHT As String = "PERSONEN1_GEBUCHT"
		Public Const PERSONEN2_GEBUCHT As String = "PERSONEN2_GEBUCHT"
		Public Const URL_TRAILER As String = "URL_TRAILER"
		Public Const BILD_NAME As String = "BILD_NAME"
		Public Const BILD_COPYRIGHT As String = "BILD_COPYRIGHT"
		Public Const ANSATZ As String = "ANSATZ"
		Public Const ANSATZ_GRP As String = "ANSATZ_GRP"
		Public Const PREIS1 As String = "PREIS1"
		Public Const PREIS_EINHEIT1 As String = "PREIS_EINHEIT1"
		Public Const PREIS2 As String = "PREIS2"
		Public Const PREIS_EINHEIT2 As String = "PREIS_EINHEIT2"
		Public Const STATUS As String = "STATUS"
		Public Const ANLASSNR As String = "ANLASSNR"
		Public Const RECHNR As String = "RECHNR"
		Public Const NOTIZ As String = "NOTIZ"
		Public Const FREIGABE As String = "FREIGABE"
		Public Const PUBLISH As String = "PUBLISH"
		Public Const ANMELDESCHLUSS As String = "ANMELDESCHLUSS"
		Public Const ExpireDate As String = "ExpireDate"
		Public Const DATSORT As String = "DATSORT"
		Public Const CreatedDate As String = "CreatedDate"
		Public Const CreatedByUser As String = "CreatedByUser"

		Public Const ADRESSID As String = "ADRESSID"
		Public Const NAME As String = "NAME"
		Public Const K_INSTITUTION As String = "K_INSTITUTION"
		Public Const TEL As String = "TEL"
		Public Const EMAIL As String = "EMAIL"
		Public Const PWD As String = "PWD"
		Public Const K_STRASSE As String = "K_STRASSE"
		Public Const K_PLZ As String = "K_PLZ"
		Public Const K_ORT As String = "K_ORT"
		''' <summary>
		''' Item._variableInfo is created with exactly six slots and indexed in parallel with this
		''' array. Item.Save places these names at cols(49) onward, so the number of names here sets
		''' the size of Save's arrays.
		''' </summary>
		Public Shared INFO() As String = New String() {"INFO1", "INFO2", "INFO3", "INFO4", "INFO5", "INFO6"}
	End Structure

#End Region

	''' <summary>
	''' Builds the empty result schema for ToTable1 and both GetEvents overloads. AddRow fills the
	''' columns by name, and Spielplan reads "Date", "Datum", "StartZeit", "BIS", "Title",
	''' "ThemaName", "Kunde", "Propagandist", "Url" and "ItemID". A renamed column must therefore be
	''' renamed in all of those places.
	''' </summary>
	Private Function CreateTableOutput() As DataTable
		Dim result As New DataTable

		'Zwar werden auch die Felder "ADRESSID", NAME", "TEL" und "EMAIL" abgefüllt, doch ausgewertet nur in der Klasse EventTermin

		With result.Columns
			' Int16 matches the type of Item.ModuleID, so AddRow's assignment needs no conversion.
			.Add("ModuleID", Type.GetType("System.Int16"))			 'wichtig für den Typ der Veranstaltung (Anlass, Termin, Reservation)
			.Add("ItemID", Type.GetType("System.String"))

			'datum ist die Grundinformation, datumtext das abgefüllte "Datum", d.h. übereinanderliegende Werte sind zusammengefasst
			.Add("Title", Type.GetType("System.String"))
			.Add("Description", Type.GetType("System.String"))
			' "Date" holds the typed day that RemoveItemsElapsed combines with "StartZeit".
			' "Datum" holds the display string of the same day.
			.Add("Date", Type.GetType("System.DateTime"))
			.Add("Datum", Type.GetType("System.String"))
			.Add("StartZeit", Type.GetType("System.String"))
			.Add("VON", Type.GetType("System.String"))
			.Add("BIS", Type.GetType("System.String"))
			.Add("ZeitOrt", Type.GetType("System.String"))
			.Add("ZeitOrtPlace", Type.GetType("System.String"))
			.Add("WhereWhen", Type.GetType("System.String"))
			.Add("LocalPlace", Type.GetType("System.String"))
			.Add("Url", Type.GetType("System.String"))
			.Add("Kunde", Type.GetType("System.String"))		'Name, Institution, etc...

			.Add("Kontakt", Type.GetType("System.String"))

			.Add("eMail", Type.GetType("System.String"))
			.Add("Pwd", Type.GetType("System.String"))

			.Add("Freigegeben", Type.GetType("System.Boolean"))		 'wichtig, um Terminvorschläge von den Anlässen zu unterscheiden
			.Add("ThemaName", Type.GetType("System.String"))
			.Add("Notizen", Type.GetType("System.String"))
			.Add("Propagandist", Type.GetType("System.String"))
		End With

		Return result
	End Function
	''' <summary>
	''' Schema for the agenda view. Every column is typed as String, so flags such as FREIGABE and
	''' SERIE are stored as "0" or "1" text. GetAgendaItemsWeb adds two more columns before it fills
	''' the table.
	''' </summary>
	Private Shared Function CreateTableForView() As DataTable
		Dim result As New DataTable

		' dt and result point to the same DataTable, so the columns added through dt end up in the
		' returned table.
		Dim dt As DataTable = result
		With dt
			.Columns.Add("ID", Type.GetType("System.String")) 'Veranstaltungsnr
			.Columns.Add("RESSOURCE", Type.GetType("System.String")) 'Raum
			.Columns.Add("RESSBEZ", Type.GetType("System.String"))
			.Columns.Add("WOTAG", Type.GetType("System.String"))
			.Columns.Add("DATUM", Type.GetType("System.String"))
			.Columns.Add("VON", Type.GetType("System.String"))
			.Columns.Add("BIS", Type.GetType("System.String"))
			.Columns.Add("KUNDE", Type.GetType("System.String"))
			.Columns.Add("THEMA", Type.GetType("System.String"))
			.Columns.Add("NOTIZ", Type.GetType("System.String"))
			.Columns.Add("FREIGABE", Type.GetType("System.String"))
			.Columns.Add("INTERN", Type.GetType("System.String"))
			.Columns.Add("STATUS", Type.GetType("System.String"))
			.Columns.Add("TEILNEHMER", Type.GetType("System.String"))
			.Columns.Add("RECHNR", Type.GetType("System.String"))
			.Columns.Add("KEY", Type.GetType("System.String")) '(mapedit)
			.Columns.Add("EMAIL", Type.GetType("System.String"))
			.Columns.Add("SERIE", Type.GetType("System.String"))
			.Columns.Add("ADRESSID", Type.GetType("System.String"))
			.Columns.Add("BLOCK_ID", Type.GetType("System.String"))
			.Columns.Add("VERSAND_CD", Type.GetType("System.String"))
			.Columns.Add("ANLASSNR", Type.GetType("System.String"))
			.Columns.Add("GRUPPENID", Type.GetType("System.String"))
			.Columns.Add("SerieID", Type.GetType("System.String"))
		End With

		Return result
	End Function

#Region "TourenWeb"
	''' <summary>
	''' Lists events of one module. It always filters on moduleID, filters optionally on theme and
	''' tour number, and applies a date window: today onward when pJahr and pMonat are both empty,
	''' the whole year when only pJahr is given, and a single month when both are given. For the
	''' event module it also requires the reserved status, plus PUBLISH and FREIGABE for the public
	''' view. The loop then uses pAnzahl and pAnzahlIsTage to pick rows. Other modules get one row
	''' for each remaining day of a multi-day entry.
	''' </summary>
	Public Overloads Function ToTable1(ByVal moduleID As Integer, ByVal connectString As String, ByVal istÖffentlicheSicht As Boolean, Optional ByVal pAnzahl As Integer = 0, Optional ByVal pAnzahlIsTage As Boolean = False, Optional ByVal pJahr As String = "", Optional ByVal pMonat As String = "", Optional ByVal pThemaID As String = "", Optional ByVal pAnlassNr As String = "") As DataTable
		Dim result As DataTable = CreateTableOutput()

		Dim theDate As Date = Date.Today
		Dim dateTo As Date
		Dim sqlstring As String
		' When the placeholder is "@", each parameter is named after its column (for example
		' @THEMA). Otherwise the SQL contains only bare placeholders, so kc must be filled in the
		' same order in which the placeholders appear in the string.
		Dim ap As String = GetParameterPlaceholder(connectString, pt)

		Dim kc As New List(Of GetDataColumnResult)
		' moduleID is a number and is written into the SQL directly. Only free-text values go
		' through kc.
		sqlstring = "Portal_Events.ModuleID=" & moduleID.ToString

		'##
		'## Filter
		'##
		'reduziert (für TourenShop)
		If pThemaID.Length <> 0 Then
			Dim k As String = "THEMA"
			' GetDataColumn pairs the value with column k. CollectKeyColumns inside Items.Read
			' turns these pairs into the command's parameters.
			kc.Add(GetDataColumn(k, pThemaID, False))
			If ap = "@" Then
				sqlstring += " AND Portal_Events." & k & "=" & ap & k
			Else
				sqlstring += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		If pAnlassNr.Length <> 0 Then
			Dim k As String = "ANLASSNR"
			kc.Add(GetDataColumn(k, pAnlassNr, False))
			If ap = "@" Then
				sqlstring += " AND Portal_Events." & k & "=" & ap & k
			Else
				sqlstring += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		' ExpireDate is stored as yyyy.MM.dd text, so comparing it as a string with a value in the
		' same format sorts correctly by date. The "." in the format pattern is a literal, not a
		' culture-dependent separator.
		If pJahr.Length = 0 And pMonat.Length = 0 Then
			sqlstring += " AND Portal_Events.ExpireDate>='" & theDate.ToString("yyyy.MM.dd") & "'"
		Else
			Dim d As Date
			d = theDate
			If pMonat.Length = 0 Then
				'Wir nehmen das ganze Jahr
				theDate = New Date(CInt(pJahr), 1, 1)
				d = New Date(CInt(pJahr), 12, 31)
			Else
				'Es kann auch Tage im nächsten Monat geben, und vom Vormonat
				theDate = New Date(CInt(pJahr), CInt(pMonat), 1)
				' Last day of the month. For pMonat "2", the first of the month plus one month
				' minus one day gives the 28th, or the 29th in a leap year.
				d = theDate.AddMonths(1).AddDays(-1)
			End If

			sqlstring += " AND Portal_Events.ExpireDate>='" & theDate.ToString("yyyy.MM.dd") & "'"
			sqlstring += " AND Portal_Events.ExpireDate<='" & d.ToString("yyyy.MM.dd") & "'"
		End If

		' Only event rows are restricted to the reserved status. Rows of other modules keep every
		' status.
		If moduleID = EventsDB.DefModuleIdEvent Then
			sqlstring += " AND Portal_Events.STATUS='" & EventsDB.Status.Reserviert & "'"
			If istÖffentlicheSicht Then
				sqlstring += " AND Portal_Events.PUBLISH=1"
				sqlstring += " AND Portal_Events.FREIGABE=1"
			End If
		End If

		Dim oList As New Items

		Dim sortKey As String = "Portal_Events.ExpireDate,Portal_Events.VON"
		oList.Read(sqlstring, kc, sortKey, connectString)

		If oList Is Nothing Then Return result

		'##
		'## Table aufbauen
		'##
		Dim dtAnlässe As DataTable = Karteien.InternCode.LoadCodes("SCHULKURS", False, connectString, "", False)
		Dim i As Integer
		i = 0
		For Each li As Item In oList.List
			' Three modes for events. With pAnzahl 0, only rows whose ExpireDate equals theDate
			' are kept. With pAnzahlIsTage, rows from theDate up to theDate plus pAnzahl days are
			' kept. Otherwise at most pAnzahl list entries are examined. ExpireDate is text and is
			' compared with a Date through VB's implicit conversion.
			If moduleID = EventsDB.DefModuleIdEvent Then
				If pAnzahl = 0 Then
					If li.ExpireDate = theDate Then
						AddRow(result, dtAnlässe, li)
					End If

				ElseIf pAnzahlIsTage Then
					'wenn pAnzahlIsTage=TRUE, dann die Termine von heute bis und mit heute + pAnzahl Tage
					If li.ExpireDate >= theDate And li.ExpireDate <= theDate.AddDays(pAnzahl) Then
						AddRow(result, dtAnlässe, li)
					End If

				ElseIf i >= pAnzahl Then
					Exit For
				Else
					If li.ExpireDate >= theDate Then AddRow(result, dtAnlässe, li)
				End If
			Else
				' Non-event modules get one row per day from DatumVon to ExpireDate, skipping days
				' before today. For DatumVon three days before ExpireDate, tsDiff.Days is 3 and I1
				' runs from 0 to 3, so up to four rows.
				If li.ExpireDate >= theDate Then
					dateTo = Format.ToDate(li.DatumVon)
					Dim tsDiff As TimeSpan = CDate(li.ExpireDate).Subtract(dateTo)
					Dim currentDate As Date

					For I1 As Integer = 0 To tsDiff.Days
						currentDate = dateTo.AddDays(I1)
						' currentDate.ToString() uses the current culture's default format, time
						' part included. AddRow stores that string as "Datum" and parses it back
						' for "Date".
						If currentDate >= Date.Today Then AddRow(result, dtAnlässe, li, currentDate.ToString)
					Next
				End If
			End If

			i += 1
		Next

		Return result

	End Function

	''' <summary>
	''' Public event list from today to today plus pAnzahl days, or today only when pAnzahl is 0.
	''' Events must be reserved, published and approved. The loop applies the same window again to
	''' the returned rows.
	''' </summary>
	Public Overloads Function GetEvents(ByVal connectString As String, ByVal pAnzahl As Integer, ByVal pThemaID As String) As DataTable
		Dim result As DataTable = CreateTableOutput()

		Dim dateTo As Date
		Dim dateFrom As Date
		Dim sqlstring As String
		Dim kc As New List(Of GetDataColumnResult)
		Dim ap As String = GetParameterPlaceholder(connectString, pt)

		' (-1) is the same value as DefModuleIdEvent.
		sqlstring = "Portal_Events.ModuleID=" & (-1).ToString

		If pThemaID.Length <> 0 Then
			Dim k As String = "THEMA"
			kc.Add(GetDataColumn(k, pThemaID, False))
			If ap = "@" Then
				sqlstring += " AND Portal_Events." & k & "=" & ap & k
			Else
				sqlstring += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		dateFrom = Date.Today
		dateTo = dateFrom
		If pAnzahl <> 0 Then dateTo = dateFrom.AddDays(pAnzahl)

		sqlstring += " AND Portal_Events.ExpireDate>='" & dateFrom.ToString("yyyy.MM.dd") & "'"
		sqlstring += " AND Portal_Events.ExpireDate<='" & dateTo.ToString("yyyy.MM.dd") & "'"
		sqlstring += " AND Portal_Events.STATUS='" & EventsDB.Status.Reserviert & "'"
		sqlstring += " AND Portal_Events.PUBLISH=1"
		sqlstring += " AND Portal_Events.FREIGABE=1"

		Dim sortKey As String = "Portal_Events.ExpireDate,Portal_Events.VON"
		Dim oList As New Items
		oList.Read(sqlstring, kc, sortKey, connectString)

		If oList Is Nothing Then Return result

		Dim dtAnlässe As DataTable = Karteien.InternCode.LoadCodes("SCHULKURS", False, connectString, "", False)
		Dim i As Integer
		i = 0
		For Each li As Item In oList.List
			If pAnzahl = 0 Then
				' ExpireDate is converted with CDate. Equality with the midnight value dateFrom
				' holds only when the stored value has no time other than midnight.
				If CDate(li.ExpireDate) = dateFrom Then
					AddRow(result, dtAnlässe, li)
				End If
			ElseIf CDate(li.ExpireDate) >= dateFrom And CDate(li.ExpireDate) <= dateFrom.AddDays(pAnzahl) Then
				AddRow(result, dtAnlässe, li)
			End If

			i += 1
		Next

		Return result
	End Function

	''' <summary>
	''' Works in three modes. When both login values are set, every event row with that EMAIL and
	''' PWD is returned without a date limit. When searchFor is set, Title or Description is
	''' matched, and only approved rows that have not expired are kept. Otherwise strAnsicht picks
	''' the view: empty returns all rows from January 1st of the year, "d" one day, "m" one month,
	''' and "w" the week of dateFrom. The multi-day views add one row per matching day.
	''' </summary>
	Private Overloads Function GetEvents(ByVal strAnsicht As String, ByVal vJahr As String, ByVal vMonat As String, ByVal vDatum As String, ByVal searchFor As String, ByVal connectString As String, Optional ByVal approvedItems As Boolean = False, _
	  Optional ByVal LoginName As String = "", Optional ByVal LoginPWD As String = "") As DataTable
		Dim oTable As DataTable = CreateTableOutput()
		Dim sortKey As String
		' Parses the dd.MM.yyyy strings that Item.Save writes into DATUM and DATUMBIS.
		Dim oDateFormatInfo As New CultureInfo("de-CH")
		Dim dateToday As String = Date.Today.ToString("dd.MM.yyyy")
		Dim vTodayNorm As String = Date.Today.ToString("yyyy.MM.dd")
		' Today at midnight, obtained by formatting and parsing back with the same culture. The
		' search mode tests ExpireDate against it.
		Dim theDate As Date = Convert.ToDateTime(dateToday, oDateFormatInfo)

		Dim theJahr As String = vJahr
		If theJahr.Length = 0 Then theJahr = Date.Today.Year.ToString
		' Compared with a month padded to two digits in the "m" view, so vMonat must be given as
		' "03" and not "3", or no day matches.
		Dim theMonat As String = vMonat

		Dim dateFrom As Date = theDate
		' vDatum is parsed with the current culture. It is the reference day for the "d" view and
		' the reference week for the "w" view.
		If vDatum.Length <> 0 Then dateFrom = Convert.ToDateTime(vDatum)
		Dim vFirstOfJahr As String

		' January 1st of theJahr. It is the lower ExpireDate bound in every mode except login, so
		' the year filter also applies to the search.
		Dim dateDay As New Date(CInt(theJahr), 1, 1)
		vFirstOfJahr = dateDay.ToString("yyyy.MM.dd")

		Dim ap As String = GetParameterPlaceholder(connectString, pt)
		Dim kc As New List(Of GetDataColumnResult)

		sortKey = "Portal_Events.ExpireDate,Portal_Events.VON"

		'##
		'## Filter
		'##
		Dim qFilterString As String
		qFilterString = "Portal_Events.ModuleID=" & (-1).ToString
		If approvedItems Then
			qFilterString += " AND Portal_Events.FREIGABE=1"
			qFilterString += " AND Portal_Events.PUBLISH=1"
		End If
		' Login takes precedence over search. The search is applied only when at least one of the
		' login values is empty.
		If LoginName.Length <> 0 And LoginPWD.Length <> 0 Then
			Dim k As String = "EMAIL"
			kc.Add(GetDataColumn(k, LoginName, False))
			If ap = "@" Then
				qFilterString += " AND Portal_Events." & k & "=" & ap & k
			Else
				qFilterString += " AND Portal_Events." & k & "=" & ap
			End If
			k = "PWD"
			kc.Add(GetDataColumn(k, LoginPWD, False))
			If ap = "@" Then
				qFilterString += " AND Portal_Events." & k & "=" & ap & k
			Else
				qFilterString += " AND Portal_Events." & k & "=" & ap
			End If
		Else
			If searchFor.Length <> 0 Then
				Dim k As String = "Description"
				' Both parameters get % wrappers, so "jazz" becomes '%jazz%' and matches anywhere
				' in the text.
				kc.Add(GetDataColumn(k, "%" & searchFor & "%", False))
				If ap = "@" Then
					' The opening parenthesis here is closed in the Title fragment below, so the
					' OR stays grouped and does not escape the AND chain of the other conditions.
					qFilterString += " AND (Portal_Events." & k & " LIKE " & ap & k
				Else
					qFilterString += " AND (Portal_Events." & k & " LIKE " & ap
				End If

				k = "Title"
				kc.Add(GetDataColumn(k, "%" & searchFor & "%", False))
				If ap = "@" Then
					qFilterString += " OR Portal_Events." & k & " LIKE " & ap & k & ")"
				Else
					qFilterString += " OR Portal_Events." & k & " LIKE " & ap & ")"
				End If
			End If
			qFilterString += " AND Portal_Events.ExpireDate>='" & vFirstOfJahr & "'"
		End If

		Dim oList As New Items
		oList.Read(qFilterString, kc, sortKey, connectString)

		If oList Is Nothing Then Return oTable

		' Week number of the reference day, computed once. The "w" branch compares each event
		' day's week number against it, and only the number is compared, not the year.
		Dim currentWeekOfYear As Integer = DatePart(DateInterval.WeekOfYear, dateFrom, mFirstDayOfWeek)
		Dim itemWeekOfYear As Integer

		Dim dateNext As Date

		For Each li As Item In oList.List
			' ExpireDate parsed with de-CH. In the search branch this is the value that must not
			' lie before today. The view branches reuse dateNext as their loop variable.
			dateNext = Convert.ToDateTime(li.ExpireDate, oDateFormatInfo)

			If LoginName.Length <> 0 And LoginPWD.Length <> 0 Then
				AddRow(oTable, Nothing, li)
			ElseIf searchFor.Length <> 0 Then
				If li.Freigegeben = True Then
					If dateNext >= theDate Then AddRow(oTable, Nothing, li)
				End If
			Else
				If strAnsicht.Length = 0 Then
					AddRow(oTable, Nothing, li)
				Else
					Dim weekOfYear As Integer
					Dim vMonth As String
					Dim vYear As String
					Dim theFromDate As Date
					' A missing DatumBis makes the event a single day. Both dates are parsed with
					' de-CH, matching the format Save writes.
					theFromDate = Convert.ToDateTime(li.DatumVon, oDateFormatInfo)
					Dim theToDate As Date = theFromDate
					If li.DatumBis.Length <> 0 Then
						theToDate = Convert.ToDateTime(li.DatumBis, oDateFormatInfo)
					End If

					Dim iCountDauer As Integer = 1
					Dim tsDiff As TimeSpan = theToDate.Subtract(theFromDate)
					' Inclusive day count. From the 10th to the 12th, tsDiff.Days is 2, so
					' iCountDauer is 3.
					iCountDauer = tsDiff.Days + 1

					If strAnsicht = "d" Then
						For I As Integer = 0 To iCountDauer - 1
							dateNext = theFromDate.AddDays(I)
							If dateNext = dateFrom Then
								AddRow(oTable, Nothing, li, dateNext.ToString("dd.MM.yyyy"))
								'Nach dem 1. Datum abbrechen (nur für interne Ausgabe)
								Exit For
							End If
						Next
					ElseIf strAnsicht = "m" Then
						For I As Integer = 0 To iCountDauer - 1
							dateNext = theFromDate.AddDays(I)
							vYear = dateNext.Year.ToString
							vMonth = dateNext.Month.ToString.PadLeft(2, "0"c)
							' theJahr is always set because it defaults to the current year.
							' theMonat has no default, so with an empty vMonat the "m" view adds
							' nothing.
							If vYear = theJahr And vMonth = theMonat Then
								AddRow(oTable, Nothing, li, dateNext.ToString("dd.MM.yyyy"))
							End If
						Next
					ElseIf strAnsicht = "w" Then
						For I As Integer = 0 To iCountDauer - 1
							dateNext = theFromDate.AddDays(I)
							weekOfYear = DatePart(DateInterval.WeekOfYear, dateNext, mFirstDayOfWeek)
							' strAnsicht values other than "d", "m" and "w" add no rows for the
							' item.
							If currentWeekOfYear = weekOfYear Then
								AddRow(oTable, Nothing, li, dateNext.ToString("dd.MM.yyyy"))
							End If
						Next
					End If
				End If
			End If
		Next

		Return oTable
	End Function

	''' <summary>
	''' Maps one Item to one output row. thisDatum replaces the date when a multi-day entry is
	''' expanded per day. dtAnlässe may be Nothing, as the private GetEvents passes it, and then the
	''' URL lookup is skipped. Empty fields get fallbacks: Kunde falls back to the propagandist,
	''' both place texts fall back to a fixed sentence, and LocalPlace falls back from the room name
	''' to Lokalität to Place.
	''' </summary>
	Private Sub AddRow(ByVal dt As DataTable, ByVal dtAnlässe As DataTable, ByVal eItem As Item, Optional ByVal thisDatum As String = "")
		Dim oDr As DataRow = dt.NewRow

		Dim einleitungstext As String

		oDr("ModuleID") = eItem.ModuleID
		oDr("ItemID") = eItem.ID1

		If thisDatum.Length = 0 Then
			oDr("Datum") = eItem.DatumVon
			oDr("Date") = Format.ToDate(eItem.DatumVon)
		Else
			oDr("Datum") = thisDatum
			oDr("Date") = Format.ToDate(thisDatum)
		End If
		' StartZeit repeats VON. Spielplan parses StartZeit as HH:mm by fixed character positions.
		oDr("StartZeit") = eItem.ZeitVon

		oDr("VON") = eItem.ZeitVon
		oDr("BIS") = eItem.ZeitBis
		oDr("Title") = eItem.Title
		oDr("Url") = eItem.URL

		'die Liste der Anlässe enthält pro Anlass OPTION5=Url des Vorschauvideo
		If eItem.URL.Length = 0 And eItem.AnlassNr.Length <> 0 And dtAnlässe Is Nothing = False Then
			Dim q As String = "ID='" & eItem.AnlassNr & "'"
			Dim xRows As DataRow() = dtAnlässe.Select(q)
			If xRows.Length <> 0 Then
				oDr("Url") = xRows(0)("OPTION5")
			End If
		End If
		oDr("Freigegeben") = eItem.Freigegeben
		oDr("ThemaName") = eItem.ThemaName

		Dim veranstalterName As String
		veranstalterName = eItem.PropagandistName
		oDr("Propagandist") = veranstalterName

		Dim kundeName As String = eItem.Kunde
		' Without a customer name, the propagandist's name is shown as the customer. CreateHtml
		' reads only Kunde and so gets this fallback.
		If kundeName.Length = 0 And veranstalterName.Length <> 0 Then
			kundeName = veranstalterName
		End If
		oDr("Kunde") = kundeName

		oDr("Description") = eItem.Description

		If eItem.ZeitOrt.Length = 0 Then
			oDr("ZeitOrt") = "Zeit und Ort noch nicht bekannt."
		Else
			oDr("ZeitOrt") = eItem.ZeitOrt
		End If

		If eItem.ZeitOrtPlace.Length = 0 Then
			oDr("ZeitOrtPlace") = "Zeit und Ort noch nicht bekannt."
		Else
			oDr("ZeitOrtPlace") = eItem.ZeitOrtPlace
		End If

		oDr("WhereWhen") = eItem.WhereWhen

		' With a room set, the joined room name wins. Otherwise Lokalität is used, and when that
		' is empty too, WHEREPLACE is used.
		If eItem.RaumID.Length = 0 Then
			If eItem.Lokalität.Length = 0 Then
				oDr("LocalPlace") = eItem.Place
			Else
				oDr("LocalPlace") = eItem.Lokalität
			End If
		Else
			oDr("LocalPlace") = eItem.RaumName
		End If

		einleitungstext = ""
		' The phone is appended only when there is a name. Name "N" with phone "T" gives "Kontakt:
		' N, Telefon T". A phone alone gives an empty string.
		If eItem.KontaktName.Length <> 0 Then
			einleitungstext = "Kontakt: " & eItem.KontaktName
			If eItem.KontaktTel.Length <> 0 Then einleitungstext += ", Telefon " & eItem.KontaktTel
		End If
		oDr("Kontakt") = einleitungstext

		' The schema column is "eMail". DataRow lookup by name falls back to a case-insensitive
		' match when there is no exact one, so "Email" resolves to that column.
		oDr("Email") = eItem.KontaktEmail
		oDr("Pwd") = eItem.KontaktPWD

		oDr("Notizen") = eItem.Notizen

		dt.Rows.Add(oDr)
	End Sub

#End Region

#Region "TerminBelegungen und Ressourcen"


	''' <summary>
	''' Agenda list in the view schema. It starts at pDatumVon, or today when pDatumVon is not a
	''' date, and excludes statuses 8 and 9. pStatus "pub" keeps only published rows, "pro" keeps
	''' only rows not yet approved, and any other value adds no condition. Text filters use LIKE
	''' with % on both sides, and number filters require an exact match. The result is sorted by
	''' DATSORT and start time.
	''' </summary>
	Public Shared Function GetAgendaItemsWeb(ByVal pDatumVon As String, ByVal pStatus As String, ByVal connectString As String, Optional ByVal pName As String = "", Optional ByVal pTitle As String = "", Optional ByVal pDatumBis As String = "", Optional ByVal pThema As String = "", Optional ByVal pAnlassNr As String = "", Optional ByVal pRechNr As String = "", Optional ByVal pProgrammNr As String = "", Optional ByVal pVerantwortlich As String = "") As DataTable

		Dim dthisDateVon As Date
		Dim table As DataTable = CreateTableForView()
		Dim sortString As String
		Dim filterString As String
		Dim oList As Items
		Dim k As String

		With table
			.Columns.Add("Description", Type.GetType("System.String"))
			.Columns.Add("LOKALNAME", Type.GetType("System.String"))
		End With

		Dim ap As String = GetParameterPlaceholder(connectString, pt)
		Dim kc As New List(Of GetDataColumnResult)

		dthisDateVon = Date.Today
		If Validation.IsDate(pDatumVon) Then dthisDateVon = Convert.ToDateTime(pDatumVon)

		filterString = "Portal_Events.ModuleID=" & (-1).ToString
		' DATSORT is the start day that Save writes as yyyy.MM.dd, so this list filters on the
		' first day. ToTable1 filters on ExpireDate instead.
		filterString += " AND Portal_Events.DATSORT>='" & dthisDateVon.ToString("yyyy.MM.dd") & "'"
		filterString += " AND Portal_Events.STATUS NOT IN ('9','8')"

		If pStatus = "pub" Then
			filterString += " And Portal_Events.PUBLISH=1"
		ElseIf pStatus = "pro" Then
			filterString += " AND Portal_Events.FREIGABE=0"
		End If

		If pName.Length <> 0 Then
			k = "KUNDE"
			kc.Add(GetDataColumn(k, "%" & pName & "%", False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & " LIKE " & ap & k
			Else
				filterString += " AND Portal_Events." & k & " LIKE " & ap
			End If
		End If
		If pTitle.Length <> 0 Then
			k = "Title"
			kc.Add(GetDataColumn(k, "%" & pTitle & "%", False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & " LIKE " & ap & k
			Else
				filterString += " AND Portal_Events." & k & " LIKE " & ap
			End If
		End If
		' An upper bound that is not a valid date is ignored, so the list stays open-ended.
		If pDatumBis.Length <> 0 Then
			If Validation.IsDate(pDatumBis) Then
				filterString += " AND Portal_Events.DATSORT<='" & CDate(pDatumBis).ToString("yyyy.MM.dd") & "'"
			End If
		End If

		If pThema.Length <> 0 Then
			k = "THEMA"
			kc.Add(GetDataColumn(k, pThema, False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & "=" & ap & k
			Else
				filterString += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		If pAnlassNr.Length <> 0 Then
			k = "ANLASSNR"
			kc.Add(GetDataColumn(k, pAnlassNr, False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & "=" & ap & k
			Else
				filterString += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		If pRechNr.Length <> 0 Then
			k = "RECHNR"
			kc.Add(GetDataColumn(k, pRechNr, False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & "=" & ap & k
			Else
				filterString += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		If pProgrammNr.Length <> 0 Then
			k = "PROGNAMMNR"
			kc.Add(GetDataColumn(k, pProgrammNr, False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & "=" & ap & k
			Else
				filterString += " AND Portal_Events." & k & "=" & ap
			End If
		End If

		If pVerantwortlich.Length <> 0 Then
			k = "VERANTW"
			kc.Add(GetDataColumn(k, "%" & pVerantwortlich & "%", False))
			If ap = "@" Then
				filterString += " AND Portal_Events." & k & " LIKE " & ap & k
			Else
				filterString += " AND Portal_Events." & k & " LIKE " & ap
			End If
		End If

		sortString = "Portal_Events.DATSORT, Portal_Events.VON"
		oList = New Items
		oList.Read(filterString, kc, sortString, connectString)
		If Not oList Is Nothing Then

			For Each anItem As Item In oList.List
				Dim dr As DataRow = table.NewRow
				dr("ID") = anItem.ID1
				dr("RESSOURCE") = anItem.RaumID

				'Muss nicht identisch mit Anlass-Name sein
				If anItem.RaumID.Length = 0 Then
					dr("RESSBEZ") = anItem.Place
				Else
					dr("RESSBEZ") = anItem.RaumName
				End If
				' NOTIZ receives the title and TEILNEHMER the responsible person, not a note or a
				' participant count. Readers of this table see those values under those column
				' names.
				dr("DATUM") = anItem.DatumVon
				dr("WOTAG") = ""
				' Abbreviated weekday name in the current culture. It stays empty when DatumVon is
				' not a date.
				If Validation.IsDate(anItem.DatumVon) Then dr("WOTAG") = CDate(anItem.DatumVon).ToString("ddd")

				dr("VON") = anItem.ZeitVon
				dr("BIS") = anItem.ZeitBis
				dr("KUNDE") = anItem.Kunde
				dr("NOTIZ") = anItem.Title
				dr("RECHNR") = anItem.RechnungsNr
				dr("EMAIL") = anItem.KontaktEmail

				dr("STATUS") = anItem.StatusCd
				dr("ADRESSID") = anItem.KontaktAdressID
				dr("ANLASSNR") = anItem.AnlassNr
				dr("TEILNEHMER") = anItem.Verantwortlich
				' "1" marks a member of a series. INTERN and KEY are always "0" in this list.
				dr("SERIE") = "0"
				If anItem.SerieID.Length <> 0 Then dr("SERIE") = "1"

				dr("INTERN") = "0"

				dr("KEY") = "0"

				dr("FREIGABE") = "0"
				If anItem.Freigegeben Then dr("FREIGABE") = "1"

				dr("THEMA") = anItem.ThemaId
				dr("Description") = anItem.Description
				dr("LOKALNAME") = anItem.Lokalität

				table.Rows.Add(dr)
			Next
		End If

		Return table
	End Function

	''' <summary>
	''' Distinct room IDs booked for one event. ORDER BY RAUM_ID places duplicates next to each
	''' other, so comparing with the previous ID (z) is enough. Rows A, A, B give [A, B]. Because z
	''' starts as "", an empty RAUM_ID in the first row is skipped.
	''' </summary>
	Public Function GetRessourcenBelegt(ByVal eventID As String, ByVal connectString As String) As List(Of String)
		Dim result As New List(Of String)
		Dim sb As String = "SELECT RAUM_ID FROM RaumBelegt"
		' Doubling each single quote keeps the value inside the SQL string literal.
		sb += " WHERE EVENT_ID='" & Replace(eventID, "'", "''") & "'"
		' Rows whose LC is 'J' are left out here and in most queries of this class.
		sb += " AND LC<>'J'"
		sb += " ORDER BY RAUM_ID"

		Dim dt As DataTable = GetData(sb, Nothing, connectString, pt, "", Nothing)
		If dt Is Nothing = False Then
			Dim dr As DataRow
			Dim theRessID As String
			Dim z As String = ""
			For Each dr In dt.Rows
				theRessID = Format.ToString(dr("RAUM_ID"))
				If theRessID <> z Then
					result.Add(theRessID)
				End If
				z = theRessID
			Next
		End If

		Return result
	End Function

	''' <summary>
	''' Material bookings of one event. Returns Nothing when the query yields no table, otherwise a
	''' copy with the same schema. Only a row with the same MATERIAL_ID as the row directly before
	''' it is dropped, and its MENGE is not added to the kept row. Because the sort is by room
	''' first, (R1,M1), (R1,M2), (R2,M1) keeps all three rows.
	''' </summary>
	Public Function GetMaterialBelegt(ByVal eventID As String, ByVal connectString As String) As DataTable

		Dim sb As String = "SELECT MATERIAL_ID, MENGE FROM RaumMaterialBelegt"
		sb += " WHERE EVENT_ID='" & Replace(eventID, "'", "''") & "'"
		sb += " AND LC<>'J'"
		sb += " ORDER BY RAUM_ID, MATERIAL_ID"

		Dim dt As DataTable = GetData(sb, Nothing, connectString, pt, "", Nothing)
		If dt Is Nothing Then Return Nothing

		Dim result As DataTable = dt.Clone
		Dim dr As DataRow
		Dim theMaterialID As String
		Dim z As String = ""
		For Each dr In dt.Rows
			theMaterialID = Format.ToString(dr("MATERIAL_ID"))
			If theMaterialID <> z Then
				result.ImportRow(dr)
			End If
			z = theMaterialID
		Next

		Return result
	End Function

	''' <summary>
	''' Two lists for one event. With boolRetrieveZubehör, it returns material bookings with
	''' material names, and APPOINT_ID is aliased to ID. Otherwise it returns room bookings with
	''' room names, ordered by LAUFNR from the LEFT JOINed group table, so rooms without a group row
	''' sort by a NULL LAUFNR. The table from GetData is returned unchanged.
	''' </summary>
	Public Overloads Shared Function GetAnlagen(ByVal eventID As String, ByVal boolRetrieveZubehör As Boolean, ByVal connectString As String) As DataTable

		Dim dt As DataTable
		Dim sb As String

		If boolRetrieveZubehör Then
			sb = "SELECT RaumMaterialBelegt.APPOINT_ID As ID, RaumMaterialBelegt.MATERIAL_ID, RaumMaterial.BEZ"
			sb += " FROM RaumMaterialBelegt, RaumMaterial"
			sb += " WHERE (RaumMaterialBelegt.MATERIAL_ID=RaumMaterial.ID)"
			sb += " And RaumMaterialBelegt.EVENT_ID='" & Replace(eventID, "'", "''") & "'"
			sb += " And RaumMaterialBelegt.LC<>'J'"
			sb += " Order By RaumMaterialBelegt.RAUM_ID, RaumMaterialBelegt.MATERIAL_ID"
		Else
			'Die Anlagen, resp. Räume
			sb = "SELECT RaumBelegt.ID, RaumBelegt.RAUM_ID, Raum.BEZ"
			sb += " FROM RaumBelegt"
			sb += " INNER JOIN Raum ON (RaumBelegt.RAUM_ID=Raum.ID)"
			sb += " LEFT JOIN RaumBelegtGruppen ON (RaumBelegt.RAUM_ID=RaumBelegtGruppen.RAUM_ID"
			sb += " AND RaumBelegt.EVENT_ID=RaumBelegtGruppen.EVENT_ID)"
			sb += " WHERE RaumBelegt.EVENT_ID='" & Replace(eventID, "'", "''") & "'"
			sb += " And RaumBelegt.LC<>'J'"
			sb += " Order By RaumBelegtGruppen.LAUFNR"
		End If

		dt = GetData(sb, Nothing, connectString, pt, "", Nothing)
		Return dt
	End Function
#End Region

#Region "Commands"

	''' <summary>
	''' Deletes one event. With pDeleteDependingungRessources it first removes member and contact
	''' rows, room, material, service and group bookings, and Jumbo rows with ID = itemID, checking
	''' each table's existence first. It then removes Journal entries with MODUL EVENT and the
	''' Portal_Events row. Only the error message of the final DeleteRow is returned, and failures
	''' of earlier statements do not stop the sequence.
	''' </summary>
	Public Shared Function Delete(ByVal itemID As String, ByVal pDeleteDependingungRessources As Boolean, ByVal connectString As String) As String
		Dim aResult As DbOperationResult
		Dim sql As String
		If pDeleteDependingungRessources Then
			Dim theTables() As String = New String() {"Portal_EventMembers", "Portal_EventContacts"}
			For i As Integer = 0 To theTables.Length - 1
				If DbTableExists(theTables(i), connectString, pt, "LC") Then
					sql = "DELETE FROM " & theTables(i)
					sql += " Where EVENT_ID='" & Replace(itemID, "'", "''") & "'"
					aResult = ExecuteSqlCommand(sql, connectString, pt)
				End If
			Next

			If DbTableExists("RaumBelegt", connectString, pt, "LC") Then

				' The existence of RaumBelegt gates all four tables. RaumBelegt comes last, after
				' the three tables whose rows share the same EVENT_ID.
				theTables = New String() {"RaumMaterialBelegt", "RaumLeistungGebucht", "RaumBelegtGruppen", "RaumBelegt"}
				For i As Integer = 0 To theTables.Length - 1
					sql = "DELETE FROM " & theTables(i)
					sql += " Where EVENT_ID='" & Replace(itemID, "'", "''") & "'"
					aResult = ExecuteSqlCommand(sql, connectString, pt)
				Next
			End If

			If DbTableExists("Jumbo", connectString, pt, "LC") Then
				sql = "DELETE FROM Jumbo"
				sql += " WHERE ID='" & Replace(itemID, "'", "''") & "'"
				aResult = ExecuteSqlCommand(sql, connectString, pt)
			End If
		End If

		If DbTableExists("Journal", connectString, pt, "LC") Then
			Dim keys1() As String = New String() {"MODUL", "ID"}
			Dim values1() As String = New String() {"EVENT", itemID}
			Dim rowsAffected As DbOperationResult = DeleteRow("Journal", keys1, values1, connectString, pt)
		End If
		Dim references() As String = New String() {"ItemID"}
		Dim values() As String = New String() {itemID}
		Dim result As DbOperationResult = DeleteRow(cTableName, references, values, connectString, pt)
		Return result.ErrorMessage
	End Function

	''' <summary>
	''' Deletes all events of a series, with the same cleanup as Delete repeated for every ItemID
	''' that DependingEventsToList returns. Jumbo rows are matched by SERIEID instead of ID. The
	''' final DeleteRow removes the Portal_Events rows by SerieID. An empty pSerieID returns a
	''' message before anything is deleted. When the ID query yields Nothing, aList is Nothing and
	''' the For Each loops raise a NullReferenceException.
	''' </summary>
	Public Shared Function DeleteSerie(ByVal pSerieID As String, ByVal pDeleteDependingungRessources As Boolean, ByVal connectString As String) As String
		If pSerieID.Length = 0 Then Return "SERIEID nicht definiert"
		Dim aList As List(Of String) = EventsDB.DependingEventsToList(pSerieID, connectString)

		Dim aResult As DbOperationResult
		Dim sql As String
		If pDeleteDependingungRessources Then
			Dim theTables() As String = New String() {"Portal_EventMembers", "Portal_EventContacts"}
			For i As Integer = 0 To theTables.Length - 1
				If DbTableExists(theTables(i), connectString, pt, "LC") Then
					For Each itemID As String In aList
						sql = "DELETE FROM " & theTables(i)
						sql += " Where EVENT_ID='" & Replace(itemID, "'", "''") & "'"
						aResult = ExecuteSqlCommand(sql, connectString, pt)
					Next
				End If
			Next

			If DbTableExists("RaumBelegt", connectString, pt, "LC") Then
				For Each itemID As String In aList
					theTables = New String() {"RaumMaterialBelegt", "RaumLeistungGebucht", "RaumBelegtGruppen", "RaumBelegt"}
					For i As Integer = 0 To theTables.Length - 1
						sql = "DELETE FROM " & theTables(i)
						sql += " Where EVENT_ID='" & Replace(itemID, "'", "''") & "'"
						aResult = ExecuteSqlCommand(sql, connectString, pt)
					Next
				Next
			End If

			If DbTableExists("Jumbo", connectString, pt, "LC") Then
				sql = "DELETE FROM Jumbo"
				sql += " WHERE SERIEID='" & Replace(pSerieID, "'", "''") & "'"
				aResult = ExecuteSqlCommand(sql, connectString, pt)
			End If
		End If

		If DbTableExists("Journal", connectString, pt, "LC") Then
			For Each itemID As String In aList
				If itemID.Length <> 0 Then
					Dim keys1() As String = New String() {"MODUL", "ID"}
					Dim values1() As String = New String() {"EVENT", itemID}
					Dim rowsAffected As DbOperationResult = DeleteRow("Journal", keys1, values1, connectString, pt)
				End If
			Next
		End If
		Dim references() As String = New String() {"SerieID"}
		Dim values() As String = New String() {pSerieID}
		Dim result As DbOperationResult = DeleteRow(cTableName, references, values, connectString, pt)
		Return result.ErrorMessage
	End Function

	''' <summary>
	''' Approves an event, or all events of its series when includeSerie is set and the item has a
	''' SerieID. It sets FREIGABE=1 on the event and on its room bookings, stops at the first
	''' failing update and returns that message, and keeps the updates already done. When the series
	''' query yields Nothing, it returns "" without changing anything.
	''' </summary>
	Public Function SetFreigabe(ByVal itemID As String, ByVal includeSerie As Boolean, ByVal connectString As String) As String
		Dim aList As List(Of String) = Nothing
		Dim theSerieID As String = ""

		If includeSerie Then theSerieID = EventsDB.SerieID(itemID, connectString)

		If theSerieID.Length <> 0 Then
			aList = EventsDB.DependingEventsToList(theSerieID, connectString)
		Else
			aList = New List(Of String)
			aList.Add(itemID)
		End If
		If aList Is Nothing Then Return ""

		For Each anID As String In aList
			Dim aResult As DbOperationResult
			Dim sql As String = "UPDATE Portal_Events"
			sql += " SET FREIGABE=1"
			sql += " WHERE ItemID='" & Replace(anID, "'", "''") & "'"
			aResult = ExecuteSqlCommand(sql, connectString, pt)
			If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage

			sql = "UPDATE RaumBelegt"
			sql += " SET FREIGABE=1"
			sql += " WHERE EVENT_ID='" & Replace(anID, "'", "''") & "'"
			sql += " AND LC<>'J'"
			aResult = ExecuteSqlCommand(sql, connectString, pt)
			If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage
		Next

		Return ""
	End Function

	''' <summary>
	''' ItemIDs of the active events of a series. Returns Nothing when the query yields no table,
	''' and an empty list when nothing matches, so callers can tell the two cases apart.
	''' </summary>
	Public Shared Function DependingEventsToList(ByVal serieID As String, ByVal connectString As String) As List(Of String)
		Dim sql As String = "SELECT ItemID FROM Portal_Events"
		sql += " WHERE SerieID='" & Replace(serieID, "'", "''") & "'"
		sql += " And LC<>'J'"
		Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
		If dt Is Nothing = False Then
			Dim aList As New List(Of String)
			Dim dr As DataRow
			Dim theItemID As String
			For Each dr In dt.Rows
				theItemID = Format.ToString(dr("ItemID"))
				aList.Add(theItemID)
			Next
			Return aList
		End If

		Return Nothing
	End Function

	''' <summary>
	''' True when a non-empty LC value comes back. A matching row whose LC is empty therefore counts
	''' as not existing.
	''' </summary>
	Public Shared Function IsExisting(ByVal pItemID As String, ByVal connectString As String) As Boolean
		Dim k As String = "SELECT LC FROM Portal_Events"
		k += " WHERE ItemID='" & Replace(pItemID, "'", "''") & "'"
		k += " And LC<>'J'"

		Dim aID As String = GetSingleStringValue(k, Nothing, connectString, pt, "", Nothing)
		If aID.Length <> 0 Then Return True
		Return False
	End Function

	''' <summary>
	''' Duplicate check for a tour date. DATUM and VON are compared as exact strings, so pDatum must
	''' be formatted dd.MM.yyyy and pZeitVon as Format.Zeit formats it, which is how Save stores
	''' them.
	''' </summary>
	Public Shared Function IsExisting(ByVal pDatum As String, ByVal pZeitVon As String, ByVal pTourenID As String, ByVal connectString As String) As Boolean
		Dim k As String = "SELECT LC FROM Portal_Events"
		k += " WHERE ModuleID=" & (-1).ToString
		k += " And DATUM='" & Replace(pDatum, "'", "''") & "'"
		k += " And VON='" & Replace(pZeitVon, "'", "''") & "'"
		k += " And ANLASSNR='" & Replace(pTourenID, "'", "''") & "'"
		k += " And LC<>'J'"

		Dim aID As String = GetSingleStringValue(k, Nothing, connectString, pt, "", Nothing)
		If aID.Length <> 0 Then Return True
		Return False
	End Function
#End Region

#Region "Properties"
	''' <summary>
	''' ItemID of the series event on a given day, or "" when either argument is empty. DATUM is
	''' matched exactly, so the date must be in the stored dd.MM.yyyy format.
	''' </summary>
	Public Shared ReadOnly Property GetItemID(ByVal pSerieID As String, ByVal pDatum As String, ByVal connectString As String) As String
		Get
			If pSerieID.Length = 0 Or pDatum.Length = 0 Then Return ""

			Dim k As String
			Dim ap As String = GetParameterPlaceholder(connectString, pt)
			Dim kc As New List(Of GetDataColumnResult)

			Dim sql As String = "SELECT ItemID FROM Portal_Events"

			k = "SerieID"
			kc.Add(GetDataColumn(k, pSerieID, False))
			If ap = "@" Then
				sql += " WHERE " & k & "=" & ap & k
			Else
				sql += " WHERE " & k & "=" & ap
			End If

			k = "DATUM"
			kc.Add(GetDataColumn(k, pDatum, False))
			If ap = "@" Then
				sql += " AND " & k & "=" & ap & k
			Else
				sql += " AND " & k & "=" & ap
			End If

			sql += " AND LC<>'J'"
			' Turns the pairs from GetDataColumn into the parameter columns for the command. Their
			' order follows kc, which matches the order of the placeholders.
			Dim cc() As DataColumn = CollectKeyColumns(kc)
			Dim theItemID As String = GetSingleStringValue(sql, cc, connectString, pt, "", Nothing)
			Return theItemID
		End Get
	End Property

	''' <summary>
	''' Dates of a series in start order. Returns Nothing for an empty serieID, and an empty list
	''' when the query yields no table. nurFixierteTermine excludes cancelled, provisional and
	''' information entries. Two events of the series on the same day give one entry, because
	''' DATSORT ordering places them next to each other.
	''' </summary>
	Public Shared Function SerieDatesToList(ByVal serieID As String, ByVal nurFixierteTermine As Boolean, ByVal connectString As String) As List(Of String)
		If serieID.Length = 0 Then Return Nothing

		Dim aList As New List(Of String)
		Dim sql As String = "SELECT DATUM FROM Portal_Events"
		sql += " WHERE SerieID='" & Replace(serieID, "'", "''") & "'"
		sql += " AND LC<>'J'"
		If nurFixierteTermine = True Then
			sql += " AND STATUS NOT IN ('1','2','8')"
		End If
		sql += " ORDER BY DATSORT ASC"
		Dim dt As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
		If dt Is Nothing = False Then
			Dim dr As DataRow
			Dim theDate As String
			Dim z As String = ""
			For Each dr In dt.Rows
				theDate = Format.ToString(dr("DATUM"))
				If theDate <> z Then
					aList.Add(theDate)
				End If
				z = theDate
			Next
		End If

		Return aList
	End Function

	Public Shared ReadOnly Property Title(ByVal eventID As String, ByVal connectString As String) As String
		Get
			Dim s As String = GetValue(eventID, "Title", connectString)
			Return s
		End Get
	End Property

	''' <summary>
	''' Long date followed by ", &lt;VON&gt; Uhr", for example "&lt;long date&gt;, 14:00 Uhr".
	''' Returns "" when DATUM is not a date. It runs two separate queries.
	''' </summary>
	Public Shared ReadOnly Property DatumUndZeit(ByVal eventID As String, ByVal connectString As String) As String
		Get
			Dim result As String = ""
			Dim s As String = GetValue(eventID, "DATUM", connectString)
			If Validation.IsDate(s) Then
				result = Format.ToDateString(s, Format.FormatProvider.DatumLang)
				result += ", " & GetValue(eventID, "VON", connectString) & " Uhr"
			End If

			Return result
		End Get
	End Property

	Public Shared ReadOnly Property SerieID(ByVal eventID As String, ByVal connectString As String) As String
		Get
			Dim s As String = GetValue(eventID, "SerieID", connectString)
			Return s
		End Get
	End Property

	Public Shared ReadOnly Property Reservationsdatum(ByVal eventID As String, ByVal connectString As String) As String
		Get
			Dim s As String = GetValue(eventID, "DATUM", connectString)
			Return s
		End Get
	End Property
	''' <summary>
	''' True as soon as WHEREPLACE holds any text.
	''' </summary>
	Public Shared ReadOnly Property IsHinweisForAppointment(ByVal eventID As String, ByVal connectString As String) As Boolean
		Get
			Dim theWhereplace As String = GetValue(eventID, "WHEREPLACE", connectString)
			If theWhereplace.Length = 0 Then Return False
			Return True
		End Get
	End Property
	''' <summary>
	''' Reads one column of one active event by ItemID. columnName is placed into the SQL as it
	''' stands, and the callers in this class pass only fixed column names. Each call is a separate
	''' query.
	''' </summary>
	Private Shared ReadOnly Property GetValue(ByVal eventID As String, ByVal columnName As String, ByVal connectString As String) As String
		Get
			Dim k As String
			Dim ap As String = GetParameterPlaceholder(connectString, pt)
			Dim kc As New List(Of GetDataColumnResult)

			Dim sql As String = "SELECT " & columnName & " FROM Portal_Events"

			k = "ItemID"
			kc.Add(GetDataColumn(k, eventID, False))
			If ap = "@" Then
				sql += " WHERE " & k & "=" & ap & k
			Else
				sql += " WHERE " & k & "=" & ap
			End If

			sql += " AND LC<>'J'"
			Dim cc() As DataColumn = CollectKeyColumns(kc)
			Dim s As String = GetSingleStringValue(sql, cc, connectString, pt, "", Nothing)
			Return s
		End Get
	End Property

	Public Class PersonenResult
		Public Maximum As Integer
		Public Erwachsene As Integer
		Public Jugendliche As Integer
		Public Name1 As String
	End Class

	''' <summary>
	''' Capacity and booked counts of one event. Name1 takes NAME, or K_INSTITUTION when NAME is
	''' empty. When TEILNEHMER is 0 or less and the event has a tour number, the capacity comes from
	''' OPTION1 of that SCHULKURS code, provided it is a whole number. For example, TEILNEHMER 0 and
	''' OPTION1 "25" give Maximum 25. The booked counts are the cached columns, not a live sum.
	''' </summary>
	Public Shared ReadOnly Property Personen(ByVal eventID As String, ByVal connectString As String) As EventsDB.PersonenResult
		Get
			Dim aResult As New EventsDB.PersonenResult
			aResult.Maximum = 0
			aResult.Erwachsene = 0
			aResult.Jugendliche = 0
			aResult.Name1 = ""

			Dim k As String
			' Uses the provider found from this connection string instead of the shared pt, and
			' both queries use it for placeholders and execution.
			Dim lastPt As ProviderType = GetProviderType(connectString)
			Dim ap As String = GetParameterPlaceholder(connectString, lastPt)
			Dim kc As New List(Of GetDataColumnResult)
			Dim cc() As DataColumn

			Dim sql As String = "SELECT TEILNEHMER, ANLASSNR"
			sql += ", NAME, K_INSTITUTION"
			sql += ", PERSONEN1_GEBUCHT, PERSONEN2_GEBUCHT"
			sql += " FROM Portal_Events"
			sql += " WHERE LC<>'J'"

			k = "ItemID"
			kc.Add(GetDataColumn(k, eventID, False))
			If ap = "@" Then
				sql += " AND " & k & "=" & ap & k
			Else
				sql += " AND " & k & "=" & ap
			End If

			cc = CollectKeyColumns(kc)
			Dim dr As DataRow = GetDataRow(sql, cc, connectString, lastPt, True, "", Nothing)
			If dr Is Nothing = False Then
				aResult.Name1 = Format.ToString(dr("NAME"))
				If aResult.Name1.Length = 0 Then aResult.Name1 = Format.ToString(dr("K_INSTITUTION"))

				aResult.Maximum = Validation.ToInteger(dr("TEILNEHMER"))
				aResult.Erwachsene = Validation.ToInteger(dr("PERSONEN1_GEBUCHT"))
				aResult.Jugendliche = Validation.ToInteger(dr("PERSONEN2_GEBUCHT"))

				If aResult.Maximum <= 0 Then
					Dim anlassNr As String = Format.ToString(dr("ANLASSNR"))
					If anlassNr.Length <> 0 Then
						' A fresh list, so the second query binds only its own ID parameter and
						' not the ItemID of the first query.
						kc = New List(Of GetDataColumnResult)
						sql = "SELECT OPTION1 FROM MyInternCode"
						sql += " WHERE GRUPPE='SCHULKURS'"
						k = "ID"
						kc.Add(GetDataColumn(k, anlassNr, False))
						If ap = "@" Then
							sql += " AND " & k & "=" & ap & k
						Else
							sql += " AND " & k & "=" & ap
						End If

						cc = CollectKeyColumns(kc)
						Dim s As String = GetSingleStringValue(sql, cc, connectString, lastPt, "", Nothing)
						If Validation.IsGanzzahl(s) Then
							aResult.Maximum = CInt(s)
						End If
					End If
				End If
			End If
			Return aResult
		End Get
	End Property

	''' <summary>
	''' Live sums of Teilnehmer1 and Teilnehmer2 over the active member rows of an event, returned
	''' as {first, second}. pCurrentItemID excludes one member row, so the result counts only the
	''' others. Members with (2,1) and (3,0) give {5,1}. The loop adds across all returned rows.
	''' </summary>
	Public Shared ReadOnly Property TeilnehmerGebucht(ByVal pEventID As String, ByVal connectString As String, Optional ByVal pCurrentItemID As String = "") As Integer()
		Get
			Dim aResult As Integer() = New Integer() {0, 0}

			Dim k As String
			Dim ap As String = GetParameterPlaceholder(connectString, pt)
			Dim kc As New List(Of GetDataColumnResult)

			Dim sql As String = "SELECT SUM(Teilnehmer1) AS TOTAL1"
			sql += ", SUM(Teilnehmer2) AS TOTAL2"
			sql += " FROM Portal_EventMembers"
			sql += " WHERE LC<>'J'"
			k = "EVENT_ID"
			kc.Add(GetDataColumn(k, pEventID, False))
			If ap = "@" Then
				sql += " AND " & k & "=" & ap & k
			Else
				sql += " AND " & k & "=" & ap
			End If

			If pCurrentItemID.Length <> 0 Then
				k = "ItemID"
				kc.Add(GetDataColumn(k, pCurrentItemID, False))
				If ap = "@" Then
					sql += " AND " & k & "<>" & ap & k
				Else
					sql += " AND " & k & "<>" & ap
				End If
			End If

			Dim cc() As DataColumn = CollectKeyColumns(kc)

			Dim dt As DataTable = GetData(sql, cc, connectString, pt, "", Nothing)
			If dt Is Nothing = False Then
				For Each dr As DataRow In dt.Rows
					aResult(0) += Validation.ToInteger(dr("TOTAL1"))
					aResult(1) += Validation.ToInteger(dr("TOTAL2"))
				Next
			End If

			Return aResult
		End Get
	End Property

	''' <summary>
	''' Copies the live member sums into the cached columns PERSONEN1_GEBUCHT and PERSONEN2_GEBUCHT,
	''' which Personen, Item and Import.Delete read.
	''' </summary>
	Public Shared Function UpdatePersonenGebucht(ByVal pEventID As String, ByVal connectString As String) As String
		Dim personenGebucht As Integer() = TeilnehmerGebucht(pEventID, connectString)

		Dim refA As String() = New String() {"ItemID"}
		Dim refV As String() = New String() {pEventID}
		Dim colA As String() = New String() {"PERSONEN1_GEBUCHT", "PERSONEN2_GEBUCHT"}
		Dim colV As String() = New String() {personenGebucht(0).ToString, personenGebucht(1).ToString}

		Dim aResult As DbOperationResult = UpdateRow(cTableName, refA, refV, colA, colV, "SYSTEM", connectString, pt, True, False)
		Return aResult.ErrorMessage
	End Function

	''' <summary>
	''' Writes the given counts only when no member rows have been booked yet, or when the event is
	''' new, in which case member rows are not checked. Both strings must parse as integers of 0 or
	''' more. "4" with "" leaves p2 at -1, so nothing is written and "" is still returned.
	''' </summary>
	Public Shared Function UpdatePersonenGebucht(ByVal pEventID As String, ByVal pIsNewEvent As Boolean, ByVal pAnzahlErwachsene As String, ByVal pAnzahlKinder As String, ByVal connectString As String) As String
		Dim pGebucht As Integer() = New Integer() {0, 0}
		If pIsNewEvent = False Then
			pGebucht = TeilnehmerGebucht(pEventID, connectString)
		End If

		If pGebucht(0) = 0 And pGebucht(1) = 0 Then
			Dim p1 As Integer = -1
			Dim p2 As Integer = -1
			If Validation.IsInteger(pAnzahlErwachsene) Then p1 = Convert.ToInt32(pAnzahlErwachsene)
			If Validation.IsInteger(pAnzahlKinder) Then p2 = Convert.ToInt32(pAnzahlKinder)
			If p1 >= 0 And p2 >= 0 Then
				Dim sql As String = "UPDATE Portal_Events"
				sql += " SET PERSONEN1_GEBUCHT=" & p1.ToString
				sql += ", PERSONEN2_GEBUCHT=" & p2.ToString
				sql += " WHERE ItemID='" & Replace(pEventID, "'", "''") & "'"
				Dim aResult As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
				If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage
			End If
		End If
		Return ""
	End Function

	''' <summary>
	''' Writes two calendar files for the window from three months ago to twelve months ahead, by
	''' DATSORT. The "intern" pass includes unapproved entries and excludes statuses 1 and 9. The ""
	''' pass takes only approved, published entries with status 0 or 2. An empty or missing result
	''' returns a message, so an empty first pass returns before the second file is written.
	''' </summary>
	Public Shared Function CreateICS(ByVal vcal As vCalendar, ByVal connectString As String) As String
		Dim dateVon As Date = Date.Today.AddMonths(-3)
		Dim dateBis As Date = Date.Today.AddMonths(12)
		Dim sVon As String = dateVon.ToString("yyyy.MM.dd")
		Dim sBis As String = dateBis.ToString("yyyy.MM.dd")
		Dim sqlstring As String
		Dim aResult As String
		Dim lists() As String = {"intern", ""}			 '"intern" heisst: inkl. nicht freigegebene Termine
		For i As Integer = 0 To lists.Length - 1
			Dim list As String = lists(i)
			sqlstring = "Portal_Events.DATSORT>='" & sVon & "'"
			sqlstring += " AND Portal_Events.DATSORT<='" & sBis & "'"
			If lists(i).Length = 0 Then
				sqlstring += " AND Portal_Events.FREIGABE=1"
				sqlstring += " AND Portal_Events.PUBLISH=1"
				sqlstring += " AND Portal_Events.STATUS IN ('0','2')"
			Else
				sqlstring += " AND Portal_Events.STATUS NOT IN ('1','9')"
			End If

			Dim oList As New Items
			Dim sortKey As String = "Portal_Events.DATSORT, Portal_Events.VON"
			oList.Read(sqlstring, Nothing, sortKey, connectString)
			If oList Is Nothing Then
				Return "Abfrage enthält keine Resultate (Nothing)."
			ElseIf oList.List.Count = 0 Then
				Return "Abfrage enthält keine Resultate."
			End If

			aResult = vcal.OpenFile(vCalendar.FileContent.Veranstaltungen, dateVon, dateBis, list)
			If aResult.Length <> 0 Then Return aResult

			Dim summary As String
			Dim location As String
			Dim strDescription As String
			Dim strMail As String
			Dim eventName As String
			Dim personenGebucht As Integer()
			For Each li As Item In oList.List
				eventName = li.ThemaName
				summary = li.Title
				If eventName.Length <> 0 Then
					summary = eventName & ": " & li.Title
				End If
				' The capacity suffix appears only in the internal file and only when a maximum is
				' set. Three adults and two youths with a maximum of 20 give " [5/20]". This costs
				' one member query per entry.
				If (li.TeilnehmerMax <> 0 And list.Length <> 0) Then
					personenGebucht = EventsDB.TeilnehmerGebucht(li.ID1, connectString)
					summary = summary & " [" & (personenGebucht(0) + personenGebucht(1)).ToString & "/" & (li.TeilnehmerMax).ToString & "]"
				End If

				location = li.Place
				If li.Lokalität.Length <> 0 Then location = location & ", " & li.Lokalität

				strDescription = ""
				' "\n" is written as the two characters backslash and n, the escaped line break of
				' iCalendar text values. Real line breaks in the texts are converted to it.
				If li.Description.Length <> 0 Then strDescription += "\n " & li.Description.Replace(Environment.NewLine, "\n")
				If li.MoreInfo.Length <> 0 Then strDescription += "\n " & li.MoreInfo.Replace(Environment.NewLine, "\n")
				If li.Verantwortlich.Length <> 0 Then strDescription += "\n\n Verantwortlich/e: " & li.Verantwortlich
				If li.PropagandistName.Length <> 0 Then strDescription += "\n\n Propagandist/in: " & li.PropagandistName

				strMail = " " & li.KontaktName
				If li.KontaktInstitution.Length <> 0 Then strMail += "\n  " & li.KontaktInstitution
				If li.KontaktStrasse.Length <> 0 Then strMail += "\n  " & li.KontaktStrasse
				If li.KontaktOrt.Length <> 0 Then strMail += "\n  " & li.KontaktPLZ & " " & li.KontaktOrt
				If li.KontaktTel.Length <> 0 Then strMail += "\n  " & li.KontaktTel
				If li.KontaktEmail.Length <> 0 Then strMail += "\n  " & li.KontaktEmail
				' strMail always starts with a space, so Trim decides whether any contact detail
				' exists before the customer block is added.
				If strMail.Trim.Length <> 0 Then strDescription += "\n\n Kunde:\n " & strMail

				vcal.WriteElement(li.ID1, summary, location, strDescription, CDate(li.DatumVon), li.ZeitVon, li.ZeitBis)
			Next

			aResult = vcal.SaveVCALENDAR()
			If vcal Is Nothing = False Then vcal.Dispose()
			If aResult.Length <> 0 Then Return aResult
		Next

		Return ""
	End Function
#End Region

#Region "EVENT_IMPORT"
	''' <summary>
	''' Holds the result of one or more Read calls in List.
	''' </summary>
	Public Class Items
		Private _items As ItemsCollection

		Public Property List() As ItemsCollection
			Get
				' Read appends to this collection. Assigning a new collection is the way to start
				' over.
				Return (Me._items)
			End Get
			Set(ByVal Value As ItemsCollection)
				Me._items = Value
			End Set
		End Property

		Public Sub New()
			Me._items = New ItemsCollection
		End Sub

		''' <summary>
		''' Loads Portal_Events rows plus the room name and the names of the theme, propagandist and
		''' price unit codes through LEFT JOINs, so rows without a matching code still appear. The
		''' filter and sort text is appended as given. Raum and MyInternCode also have ID and BEZ
		''' columns, so callers qualify columns with Portal_Events to keep names unambiguous. The
		''' aliases RAUM_BEZ, THEMA_BEZ and so on are required by Item.CollectData.
		''' </summary>
		Public Sub Read(ByVal filterExpression As String, ByVal kc As List(Of GetDataColumnResult), ByVal sortExpression As String, ByVal connectString As String)
			Dim sV As String = sortExpression

			' Read adds no LC condition of its own and never clears List. Calling Read twice on the
			' same Items appends the second result to the first.
			Dim sb As String = "SELECT Portal_Events.*"
			sb += ", Raum.BEZ AS RAUM_BEZ"
			sb += ", ic1.BEZ AS THEMA_BEZ"
			sb += ", ic2.BEZ AS PROPAGANDIST_BEZ"
			sb += ", ic3.BEZ AS PREISEINHEIT_1_BEZ"
			sb += ", ic4.BEZ AS PREISEINHEIT_2_BEZ"
			sb += " FROM Portal_Events"
			sb += " LEFT JOIN Raum ON (Portal_Events.RAUM_ID=Raum.ID)"
			sb += " LEFT JOIN MyInternCode ic1 ON (Portal_Events.THEMA=ic1.ID"
			sb += " AND ic1.GRUPPE='THEMA')"
			sb += " LEFT JOIN MyInternCode ic2 ON (Portal_Events.PROPAGANDIST=ic2.ID"
			sb += " AND ic2.GRUPPE='PROPAGANDIST')"
			sb += " LEFT JOIN MyInternCode ic3 ON (Portal_Events.PREIS_EINHEIT1=ic3.ID"
			sb += " AND ic3.GRUPPE='ME')"
			sb += " LEFT JOIN MyInternCode ic4 ON (Portal_Events.PREIS_EINHEIT2=ic4.ID"
			sb += " AND ic4.GRUPPE='ME')"

			If filterExpression.Length <> 0 Then sb += " WHERE " & filterExpression
			If sV.Length <> 0 Then sb += " ORDER BY " & sV

			Dim cc() As DataColumn = CollectKeyColumns(kc)
			Dim dt As DataTable = GetData(sb, cc, connectString, pt, "", Nothing)
			If dt Is Nothing = False Then
				For Each dr As DataRow In dt.Rows
					Dim i As New Item(dr)
					Me.List.Add(i)
				Next
			End If
		End Sub
	End Class

	''' <summary>
	''' Typed list over CollectionBase. Add is Friend, so only this assembly, for example
	''' Items.Read, adds entries.
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase

		Default Public Property Item(ByVal index As Integer) As EventsDB.Item
			Get
				Return CType(List(index), EventsDB.Item)
			End Get
			Set(ByVal Value As EventsDB.Item)
				List(index) = Value
			End Set
		End Property

		Friend Function Add(ByVal value As EventsDB.Item) As Integer
			Return List.Add(value)
		End Function
	End Class

	''' <summary>
	''' One Portal_Events row with joined display names. Both constructors set every string field to
	''' empty, so getters and Save never meet Nothing. FREIGABE defaults to approved and PUBLISH to
	''' not published.
	''' </summary>
	Public Class Item
		Private _itemID As String
		Private _moduleID As Int16
		Private _serieID As String				'inkl. einzelne Anlässe
		Private _userName As String

		Private _datumVon As String
		Private _datumBis As String
		Private _title As String
		Private _place As String
		Private _von As String
		Private _bis As String
		Private _expireDate As String

		Private _publish As Boolean
		Private _freigegeben As Boolean

		Private _description As String
		Private _moreInfo As String
		Private _kunde As String
		Private _url As String
		Private _raumID As String
		Private _raumBEZ As String
		Private _lokalität As String
		Private _verantwortlich As String
		Private _propagandistId As String
		Private _propagandistName As String
		Private _programmnr As String
		Private _themaId As String
		Private _themaName As String
		Private _status As String
		Private _anlassNr As String
		Private _rechnungsNr As String
		Private _teilnehmerMax As Integer
		Private _teilnehmerGebuchtErwachsene As Integer
		Private _teilnehmerGebuchtKinder As Integer

		Private _preisProPerson As Single
		Private _gruppenPreis As Single
		Private _preis1 As Single
		Private _preisEinheit_1 As String
		Private _preisEinheit_1_Name As String

		Private _preis2 As Single
		Private _preisEinheit_2 As String
		Private _preisEinheit_2_Name As String

		Private _notizen As String
		Private _anmeldeschluss As String
		Private _trailerURL As String
		Private _filename1 As String
		Private _filename2 As String

		Private _bildName As String
		Private _bildCopyright As String
		Private _variableInfo As String()

		Private _bildContent As Byte()
		Private _bildSize As Long
		Private _kontaktAdressID As String
		Private _kontaktName As String
		Private _kontaktTel As String
		Private _kontaktEmail As String
		Private _kontaktPwd As String
		Private _kontaktStrasse As String
		Private _kontaktPLZ As String
		Private _kontaktOrt As String
		Private _kontaktInstitution As String
		Private _mutiertAm As String
		Private _mutiertDurch As String

		Public Property ID1() As String
			Get
				Return Me._itemID
			End Get
			Set(ByVal Value As String)
				Me._itemID = Value
			End Set
		End Property
		''' <summary>
		''' True when any of address ID, contact name or institution is set.
		''' </summary>
		Public ReadOnly Property IstGeschlosseneVeranstaltung() As Boolean
			Get
				If _kontaktAdressID.Length <> 0 Or _kontaktName.Length <> 0 Or _kontaktInstitution.Length <> 0 Then
					Return True
				Else
					Return False
				End If
			End Get
		End Property
		Public Property ModuleID() As Int16
			Get
				Return Me._moduleID
			End Get
			Set(ByVal Value As Int16)
				Me._moduleID = Value
			End Set
		End Property
		Public Property SerieID() As String
			Get
				Return _serieID
			End Get
			Set(ByVal Value As String)
				_serieID = Value
			End Set
		End Property
		Public Property DatumVon() As String
			Get
				Return _datumVon
			End Get
			Set(ByVal Value As String)
				_datumVon = Value
			End Set
		End Property
		Public Property DatumBis() As String
			Get
				Return _datumBis
			End Get
			Set(ByVal Value As String)
				_datumBis = Value
			End Set
		End Property
		Public Property ZeitVon() As String
			Get
				Return _von
			End Get
			Set(ByVal Value As String)
				_von = Value
			End Set
		End Property
		Public Property ZeitBis() As String
			Get
				Return _bis
			End Get
			Set(ByVal Value As String)
				_bis = Value
			End Set
		End Property

		Public Property Title() As String
			Get
				Return Me._title
			End Get
			Set(ByVal Value As String)
				Me._title = Value
			End Set
		End Property
		Public Property Description() As String
			Get
				Return Me._description
			End Get
			Set(ByVal Value As String)
				Me._description = Value
			End Set
		End Property
		Public Property MoreInfo() As String
			Get
				Return Me._moreInfo
			End Get
			Set(ByVal Value As String)
				Me._moreInfo = Value
			End Set
		End Property
		Public Property Place() As String
			Get
				Return Me._place
			End Get
			Set(ByVal Value As String)
				Me._place = Value
			End Set
		End Property
		Public Property Lokalität() As String
			Get
				Return Me._lokalität
			End Get
			Set(ByVal Value As String)
				Me._lokalität = Value
			End Set
		End Property
		Public Property Verantwortlich() As String
			Get
				Return Me._verantwortlich
			End Get
			Set(ByVal Value As String)
				Me._verantwortlich = Value
			End Set
		End Property
		Public Property Propagandist() As String
			Get
				Return Me._propagandistId
			End Get
			Set(ByVal Value As String)
				Me._propagandistId = Value
			End Set
		End Property
		Public ReadOnly Property PropagandistName() As String
			Get
				Return Me._propagandistName
			End Get
		End Property
		Public Property ProgrammNr() As String
			Get
				Return Me._programmnr
			End Get
			Set(ByVal Value As String)
				Me._programmnr = Value
			End Set
		End Property
		Public Property ExpireDate() As String
			Get
				Return Me._expireDate
			End Get
			Set(ByVal Value As String)
				Me._expireDate = Value
			End Set
		End Property
		Public Property Kunde() As String
			Get
				Return Me._kunde
			End Get
			Set(ByVal Value As String)
				Me._kunde = Value
			End Set
		End Property
		Public Property URL() As String
			Get
				Return _url
			End Get
			Set(ByVal Value As String)
				_url = Value
			End Set
		End Property
		Public Property RaumID() As String
			Get
				Return _raumID
			End Get
			Set(ByVal Value As String)
				_raumID = Value
			End Set
		End Property
		Public ReadOnly Property RaumName() As String
			Get
				Return _raumBEZ
			End Get
		End Property

		''' <summary>
		''' The getter writes "00:00" into _von and _bis when they are empty, and that value stays
		''' for Save. "00:00" means "no time". Start 14:00 with no end gives "14:00", no start with
		''' end 16:00 gives "bis 16:00", and both give "14:00-16:00". A different DatumBis adds a
		''' leading "bis &lt;DatumBis&gt;", and WHEREPLACE is appended after a comma.
		''' </summary>
		Public ReadOnly Property ZeitOrt() As String
			Get
				Dim s As String = ""
				If _von = String.Empty Then _von = "00:00"
				If _bis = String.Empty Then _bis = "00:00"
				If _von = "00:00" And _bis = "00:00" Then
				ElseIf _bis = "00:00" Then
					s = _von
				ElseIf _von = "00:00" Then
					s = "bis " & _bis
				Else
					s = _von & "-" & _bis
				End If

				Dim theResult As String = ""
				If _datumBis.Length <> 0 And _datumBis <> _datumVon Then
					theResult = "bis " & _datumBis
					If s.Length <> 0 Then
						theResult = theResult & ", " & s
					End If
				Else
					theResult = s
				End If

				If _place.Length <> 0 Then
					If theResult.Length <> 0 Then
						theResult += ", "
					End If
					theResult += _place
				End If

				Return theResult
			End Get
		End Property

		''' <summary>
		''' Appends Lokalität unless it is empty or equals WHEREPLACE when case is ignored. It
		''' returns "" when ZeitOrt is empty, even with a Lokalität set. The EndsWith test avoids a
		''' double comma.
		''' </summary>
		Public ReadOnly Property ZeitOrtPlace() As String
			Get
				Dim s As String = ZeitOrt.Trim
				If s.Length = 0 Or _lokalität.Length = 0 Then Return s
				If _lokalität.ToLower = _place.ToLower Then Return s

				If s.EndsWith(",") Then
					s += " " & _lokalität
				Else
					s += ", " & _lokalität
				End If

				Return s
			End Get
		End Property

		''' <summary>
		''' Always starts with DatumVon. Unlike ZeitOrt, it appends " - DatumBis" whenever DatumBis
		''' has text, even when both dates are equal. The same "00:00" rules and side effect as in
		''' ZeitOrt apply to the time part.
		''' </summary>
		Public ReadOnly Property WhereWhen() As String
			Get
				Dim result As String
				If _von = String.Empty Then _von = "00:00"
				If _bis = String.Empty Then _bis = "00:00"

				Dim result1 As String
				result1 = _datumVon
				If _datumBis.Length <> 0 Then
					result1 += " - " & _datumBis
				End If

				If _von = "00:00" And _bis = "00:00" Then
					result = result1
					If _place.Length <> 0 Then
						result += ", " & _place
					End If
					Return result
				ElseIf _bis = "00:00" Then
					result = result1 & ", " & _von
					If _place.Length <> 0 Then
						result += ", " & _place
					End If
					Return result
				ElseIf _von = "00:00" Then
					result = result1 & ", bis " & _bis
					If _place.Length <> 0 Then
						result += ", " & _place
					End If
					Return result
				Else
					result = result1 & ", " & _von & "-" & _bis
					If _place.Length <> 0 Then
						result += ", " & _place
					End If
					Return result

				End If
			End Get
		End Property
		Public Property Publish() As Boolean
			Get
				Return _publish
			End Get
			Set(ByVal Value As Boolean)
				_publish = Value
			End Set
		End Property
		Public Property Freigegeben() As Boolean
			Get
				Return _freigegeben
			End Get
			Set(ByVal Value As Boolean)
				_freigegeben = Value
			End Set
		End Property

		Public Property ThemaId() As String
			Get
				Return _themaId
			End Get
			Set(ByVal Value As String)
				_themaId = Value
			End Set
		End Property
		Public ReadOnly Property ThemaName() As String
			Get
				Return _themaName
			End Get
		End Property
		Public Property Anmeldeschluss() As String
			Get
				Return _anmeldeschluss
			End Get
			Set(ByVal Value As String)
				_anmeldeschluss = Value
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

		Public Property TeilnehmerMax() As Integer
			Get
				Return _teilnehmerMax
			End Get
			Set(ByVal Value As Integer)
				_teilnehmerMax = Value
			End Set
		End Property
		Public ReadOnly Property TeilnehmerGebuchtErwachsene() As Integer
			Get
				Return _teilnehmerGebuchtErwachsene
			End Get
		End Property
		Public ReadOnly Property TeilnehmerGebuchtKinder() As Integer
			Get
				Return _teilnehmerGebuchtKinder
			End Get
		End Property
		Public Property PreisProPerson() As Single
			Get
				Return _preisProPerson
			End Get
			Set(ByVal Value As Single)
				_preisProPerson = Value
			End Set
		End Property
		Public Property Gruppenpreis() As Single
			Get
				Return _gruppenPreis
			End Get
			Set(ByVal Value As Single)
				_gruppenPreis = Value
			End Set
		End Property
		Public Property Preis1() As Single
			Get
				Return _preis1
			End Get
			Set(ByVal Value As Single)
				_preis1 = Value
			End Set
		End Property
		Public Property PreisEinheit1Id() As String
			Get
				Return _preisEinheit_1
			End Get
			Set(ByVal Value As String)
				_preisEinheit_1 = Value
			End Set
		End Property
		Public ReadOnly Property PreisEinheit1Name() As String
			Get
				Return _preisEinheit_1_Name
			End Get
		End Property
		Public Property Preis2() As Single
			Get
				Return _preis2
			End Get
			Set(ByVal Value As Single)
				_preis2 = Value
			End Set
		End Property
		Public Property PreisEinheit2Id() As String
			Get
				Return _preisEinheit_2
			End Get
			Set(ByVal Value As String)
				_preisEinheit_2 = Value
			End Set
		End Property
		Public ReadOnly Property PreisEinheit2Name() As String
			Get
				Return _preisEinheit_2_Name
			End Get
		End Property
		Public Property AnlassNr() As String
			Get
				Return _anlassNr
			End Get
			Set(ByVal Value As String)
				_anlassNr = Value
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
		Public Property Notizen() As String
			Get
				Return _notizen
			End Get
			Set(ByVal Value As String)
				_notizen = Value
			End Set
		End Property
		''' <summary>
		''' Six values in parallel with DefTbl.INFO. CollectData fills them and Save writes them in
		''' that order.
		''' </summary>
		Public Property VariableInfo() As String()
			Get
				Return _variableInfo
			End Get
			Set(ByVal Value As String())
				_variableInfo = Value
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
		Public Property FileNameDokumention() As String
			Get
				Return _filename1
			End Get
			Set(ByVal Value As String)
				_filename1 = Value
			End Set
		End Property
		Public Property EventOrdner() As String
			Get
				Return _filename2
			End Get
			Set(ByVal Value As String)
				_filename2 = Value
			End Set
		End Property
		Public Property BildName1() As String
			Get
				Return _bildName
			End Get
			Set(ByVal Value As String)
				_bildName = Value
			End Set
		End Property
		Public Property BildCopyright() As String
			Get
				Return _bildCopyright
			End Get
			Set(ByVal Value As String)
				_bildCopyright = Value
			End Set
		End Property
		Public Property BildContent() As Byte()
			Get
				Return _bildContent
			End Get
			Set(ByVal Value As Byte())
				_bildContent = Value
			End Set
		End Property
		''' <summary>
		''' Only Save reads this value, as BILD_CONTENTSIZE, and only when image content is also
		''' set.
		''' </summary>
		Public WriteOnly Property BildSize() As Long
			Set(ByVal Value As Long)
				_bildSize = Value
			End Set
		End Property
		Public Property KontaktAdressID() As String
			Get
				Return _kontaktAdressID
			End Get
			Set(ByVal Value As String)
				_kontaktAdressID = Value
			End Set
		End Property
		Public Property KontaktName() As String
			Get
				Return _kontaktName
			End Get
			Set(ByVal Value As String)
				_kontaktName = Value
			End Set
		End Property
		Public Property KontaktInstitution() As String
			Get
				Return _kontaktInstitution
			End Get
			Set(ByVal Value As String)
				_kontaktInstitution = Value
			End Set
		End Property

		Public Property KontaktTel() As String
			Get
				Return _kontaktTel
			End Get
			Set(ByVal Value As String)
				_kontaktTel = Value
			End Set
		End Property
		Public Property KontaktEmail() As String
			Get
				Return _kontaktEmail
			End Get
			Set(ByVal Value As String)
				_kontaktEmail = Value
			End Set
		End Property
		Public Property KontaktPWD() As String
			Get
				Return _kontaktPwd
			End Get
			Set(ByVal Value As String)
				_kontaktPwd = Value
			End Set
		End Property
		Public Property KontaktStrasse() As String
			Get
				Return _kontaktStrasse
			End Get
			Set(ByVal Value As String)
				_kontaktStrasse = Value
			End Set
		End Property
		Public Property KontaktPLZ() As String
			Get
				Return _kontaktPLZ
			End Get
			Set(ByVal Value As String)
				_kontaktPLZ = Value
			End Set
		End Property
		Public Property KontaktOrt() As String
			Get
				Return _kontaktOrt
			End Get
			Set(ByVal Value As String)
				_kontaktOrt = Value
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
		Public Sub New()
			Me._itemID = String.Empty
			Me._moduleID = 0
			_serieID = ""
			Me._userName = String.Empty
			Me._datumVon = String.Empty
			Me._datumBis = String.Empty
			Me._title = String.Empty
			Me._place = String.Empty
			Me._von = String.Empty
			Me._bis = String.Empty
			Me._expireDate = String.Empty

			Me._publish = False
			Me._freigegeben = True
			Me._description = String.Empty
			Me._moreInfo = String.Empty
			Me._kunde = String.Empty
			Me._url = String.Empty
			Me._raumID = String.Empty
			_raumBEZ = ""
			Me._lokalität = String.Empty
			Me._verantwortlich = String.Empty
			_propagandistId = String.Empty
			_propagandistName = ""
			Me._programmnr = String.Empty
			Me._themaId = String.Empty
			Me._themaName = String.Empty
			Me._status = String.Empty
			Me._anlassNr = String.Empty
			Me._rechnungsNr = String.Empty
			Me._teilnehmerMax = 0
			Me._teilnehmerGebuchtErwachsene = 0
			Me._teilnehmerGebuchtKinder = 0

			_preisProPerson = 0.0!
			_gruppenPreis = 0.0!
			_preis1 = 0.0!
			_preisEinheit_1 = ""
			_preisEinheit_1_Name = ""
			_preis2 = 0.0!
			_preisEinheit_2 = ""
			_preisEinheit_2_Name = ""

			Me._notizen = String.Empty
			_anmeldeschluss = ""
			_trailerURL = ""
			_filename1 = ""
			_filename2 = ""
			_bildName = ""
			_bildCopyright = ""
			_variableInfo = New String() {"", "", "", "", "", ""}

			Me._kontaktAdressID = String.Empty
			Me._kontaktName = String.Empty
			Me._kontaktTel = String.Empty
			Me._kontaktEmail = String.Empty
			Me._kontaktPwd = String.Empty
			Me._kontaktStrasse = String.Empty
			Me._kontaktPLZ = String.Empty
			Me._kontaktOrt = String.Empty
			Me._kontaktInstitution = String.Empty
			Me._mutiertAm = String.Empty
			Me._mutiertDurch = String.Empty
		End Sub

		''' <summary>
		''' Sets the same defaults as the parameterless constructor and then copies the row. Every
		''' column that CollectData names, including the joined aliases, must exist, or the indexer
		''' throws, so only rows shaped like those of Items.Read fit.
		''' </summary>
		Friend Sub New(ByVal dr As DataRow)
			Me._itemID = String.Empty
			Me._moduleID = 0
			_serieID = ""
			Me._userName = String.Empty
			Me._datumVon = String.Empty
			Me._datumBis = String.Empty
			Me._title = String.Empty
			Me._place = String.Empty
			Me._von = String.Empty
			Me._bis = String.Empty
			Me._expireDate = String.Empty

			Me._publish = False
			Me._freigegeben = True
			Me._description = String.Empty
			Me._moreInfo = String.Empty
			Me._kunde = String.Empty
			Me._url = String.Empty
			Me._raumID = String.Empty
			_raumBEZ = ""
			Me._lokalität = String.Empty
			Me._verantwortlich = String.Empty
			_propagandistId = String.Empty
			_propagandistName = ""
			Me._programmnr = String.Empty
			Me._themaId = String.Empty
			Me._themaName = String.Empty
			Me._status = String.Empty
			Me._anlassNr = String.Empty
			Me._rechnungsNr = String.Empty
			Me._teilnehmerMax = 0
			Me._teilnehmerGebuchtErwachsene = 0
			Me._teilnehmerGebuchtKinder = 0

			_preisProPerson = 0.0!
			_gruppenPreis = 0.0!
			_preis1 = 0.0!
			_preisEinheit_1 = ""
			_preisEinheit_1_Name = ""
			_preis2 = 0.0!
			_preisEinheit_2 = ""
			_preisEinheit_2_Name = ""

			Me._notizen = String.Empty
			_anmeldeschluss = ""
			_trailerURL = ""
			_filename1 = ""
			_filename2 = ""
			_bildName = ""
			_bildCopyright = ""
			_variableInfo = New String() {"", "", "", "", "", ""}

			Me._kontaktAdressID = String.Empty
			Me._kontaktName = String.Empty
			Me._kontaktTel = String.Empty
			Me._kontaktEmail = String.Empty
			Me._kontaktPwd = String.Empty
			Me._kontaktStrasse = String.Empty
			Me._kontaktPLZ = String.Empty
			Me._kontaktOrt = String.Empty
			Me._kontaktInstitution = String.Empty
			Me._mutiertAm = String.Empty
			Me._mutiertDurch = String.Empty

			CollectData(dr)
		End Sub

		Private Sub CollectData(ByVal dr As DataRow)
			_itemID = Format.ToString(dr("ItemID"))
			' The text is converted implicitly to Int16, so ModuleID must hold a number.
			_moduleID = Format.ToString(dr("ModuleID"))
			_title = Format.ToString(dr("Title"))
			_place = Format.ToString(dr("WHEREPLACE"))
			_datumVon = Format.ToString(dr("DATUM"))
			_datumBis = Format.ToString(dr("DATUMBIS"))
			_von = Format.ToString(dr("VON"))
			_bis = Format.ToString(dr("BIS"))
			_description = Format.ToString(dr("Description"))
			_raumID = Format.ToString(dr("RAUM_ID"))
			_raumBEZ = Format.ToString(dr("RAUM_BEZ"))
			_kunde = Format.ToString(dr("KUNDE"))
			_url = Format.ToString(dr("URL"))
			_serieID = Format.ToString(dr("SerieID"))
			_themaId = Format.ToString(dr("THEMA"))
			_themaName = Format.ToString(dr("THEMA_BEZ"))
			_lokalität = Format.ToString(dr("LOKALNAME"))
			_verantwortlich = Format.ToString(dr("VERANTW"))
			_propagandistId = Format.ToString(dr("PROPAGANDIST"))
			_propagandistName = Format.ToString(dr("PROPAGANDIST_BEZ"))
			_programmnr = Format.ToString(dr("PROGNAMMNR"))
			_kontaktName = Format.ToString(dr("NAME"))
			_kontaktInstitution = Format.ToString(dr("K_INSTITUTION"))
			_kontaktTel = Format.ToString(dr("TEL"))
			_kontaktEmail = Format.ToString(dr("EMAIL"))
			_kontaktPwd = Format.ToString(dr("PWD"))
			_kontaktStrasse = Format.ToString(dr("K_STRASSE"))
			_kontaktPLZ = Format.ToString(dr("K_PLZ"))
			_kontaktOrt = Format.ToString(dr("K_ORT"))

			' Any FREIGABE value other than "0", including an empty one, counts as approved.
			' PUBLISH counts only when it is "1".
			_freigegeben = True
			If Format.ToString(dr("FREIGABE")) = "0" Then _freigegeben = False

			_kontaktAdressID = Format.ToString(dr("ADRESSID"))
			_anlassNr = Format.ToString(dr("ANLASSNR"))
			_rechnungsNr = Format.ToString(dr("RECHNR"))
			_status = Format.ToString(dr("STATUS"))
			_notizen = Format.ToString(dr("NOTIZ"))
			_anmeldeschluss = Format.ToString(dr("ANMELDESCHLUSS"))
			_moreInfo = Format.ToString(dr("MOREINFO"))
			_trailerURL = Format.ToString(dr("URL_TRAILER"))
			_filename1 = Format.ToString(dr("FILENAME1"))
			_filename2 = Format.ToString(dr("FILENAME2"))
			_bildName = Format.ToString(dr("BILD_NAME"))
			_bildCopyright = Format.ToString(dr("BILD_COPYRIGHT"))
			_teilnehmerMax = Validation.ToInteger(dr("TEILNEHMER"))
			_teilnehmerGebuchtErwachsene = Validation.ToInteger(dr("PERSONEN1_GEBUCHT"))
			_teilnehmerGebuchtKinder = Validation.ToInteger(dr("PERSONEN2_GEBUCHT"))
			_preisProPerson = Validation.ToSingle(dr("ANSATZ"))
			_gruppenPreis = Validation.ToSingle(dr("ANSATZ_GRP"))
			_preis1 = Validation.ToSingle(dr("PREIS1"))
			_preis2 = Validation.ToSingle(dr("PREIS2"))
			_preisEinheit_1 = Format.ToString(dr("PREIS_EINHEIT1"))
			_preisEinheit_1_Name = Format.ToString(dr("PREISEINHEIT_1_BEZ"))
			_preisEinheit_2 = Format.ToString(dr("PREIS_EINHEIT2"))
			_preisEinheit_2_Name = Format.ToString(dr("PREISEINHEIT_2_BEZ"))

			For i As Integer = 0 To DefTbl.INFO.Length - 1
				_variableInfo(i) = Format.ToString(dr(DefTbl.INFO(i)))
			Next
			If Format.ToString(dr("PUBLISH")) = "1" Then _publish = True

			' ExpireDate is kept only when it is a valid date, formatted with the current culture
			' by ToString. Otherwise it stays "" and Save falls back to DatumVon.
			If Validation.IsDate(dr("ExpireDate")) Then
				_expireDate = dr("ExpireDate").ToString
			End If
			' Save writes today's date and the saving user into these columns, so they hold the
			' last save.
			_mutiertAm = Format.ToString(dr("CreatedDate"))
			_mutiertDurch = Format.ToString(dr("CreatedByUser"))
		End Sub

		''' <summary>
		''' Normalises the item and writes it. DatumVon becomes dd.MM.yyyy, or today when it is not
		''' a date. DatumBis defaults to DatumVon, and ExpireDate defaults to DatumVon and is raised
		''' to DatumBis. Times go through Format.Zeit, or become "00:00" when empty, and Description
		''' is cut to 255 characters. One UpdateRow then writes all columns, and the image is
		''' handled in a second statement.
		''' </summary>
		Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
			If Validation.IsDate(_datumVon) Then
				_datumVon = CDate(_datumVon).ToString("dd.MM.yyyy")
			Else
				_datumVon = Date.Today.ToString("dd.MM.yyyy")
			End If

			If _datumBis.Length = 0 Then _datumBis = _datumVon

			If _expireDate.Length = 0 Then
				_expireDate = _datumVon
			Else
				If Validation.IsDate(_expireDate) = False Then _expireDate = _datumVon
			End If

			' DatumBis is not validated first, so text that is not a date makes Convert.ToDateTime
			' throw. For an event from day 10 to day 12 with no ExpireDate, ExpireDate starts at
			' day 10 and is raised to day 12.
			If Convert.ToDateTime(_expireDate) < Convert.ToDateTime(_datumBis) Then _expireDate = _datumBis

			If _von.Length = 0 Then
				_von = "00:00"
			Else
				_von = Format.Zeit(_von)
			End If
			If _bis.Length = 0 Then
				_bis = "00:00"
			Else
				_bis = Format.Zeit(_bis)
			End If

			If _description.Length > 255 Then _description = _description.Substring(0, 255)


			Dim aUpdateResult As DbOperationResult
			Dim i As Integer
			Dim refs As String() = New String() {"ItemID"}
			Dim vals As String() = New String() {_itemID}
			' An upper bound of 48 + 6 gives 55 slots: the fixed columns 0 to 48 and INFO at 49 to
			' 54. With a series the bound is 55 and slot 55 holds SerieID. SerieID is written only
			' when it is non-empty, so clearing it on an Item leaves the stored value in place.
			Dim cols As String() = New String(48 + EventsDB.DefTbl.INFO.Length) {}
			Dim values As String() = New String(48 + EventsDB.DefTbl.INFO.Length) {}

			If _serieID.Length <> 0 Then
				cols = New String(48 + EventsDB.DefTbl.INFO.Length + 1) {}
				values = New String(48 + EventsDB.DefTbl.INFO.Length + 1) {}
			End If

			cols(0) = "ModuleID"
			cols(1) = "Title"
			cols(2) = "WHEREPLACE"
			cols(3) = "DATUM"
			cols(4) = "VON"
			cols(5) = "BIS"
			cols(6) = "Description"
			cols(7) = "ExpireDate"
			cols(8) = "PUBLISH"
			cols(9) = "RAUM_ID"
			cols(10) = "KUNDE"
			cols(11) = "URL"
			cols(12) = "DATSORT"
			cols(13) = "CreatedByUser"
			cols(14) = "CreatedDate"
			cols(15) = "NAME"
			cols(16) = "TEL"
			cols(17) = "EMAIL"
			cols(18) = "PWD"
			cols(19) = "K_STRASSE"
			cols(20) = "K_PLZ"
			cols(21) = "K_ORT"
			cols(22) = "FREIGABE"
			cols(23) = "LOKALNAME"
			cols(24) = "DATUMBIS"
			cols(25) = "THEMA"
			cols(26) = "TEILNEHMER"
			cols(27) = "ADRESSID"
			cols(28) = "ANLASSNR"
			cols(29) = "RECHNR"
			cols(30) = "STATUS"
			cols(31) = "NOTIZ"
			cols(32) = "ANSATZ"
			cols(33) = "PREIS1"
			cols(34) = "PREIS_EINHEIT1"
			cols(35) = "PREIS2"
			cols(36) = "PREIS_EINHEIT2"
			cols(37) = "MOREINFO"
			cols(38) = "URL_TRAILER"
			cols(39) = "BILD_NAME"
			cols(40) = "ANMELDESCHLUSS"
			cols(41) = "FILENAME1"
			cols(42) = "FILENAME2"
			cols(43) = "VERANTW"
			cols(44) = "PROPAGANDIST"
			cols(45) = "PROGNAMMNR"
			cols(46) = "ANSATZ_GRP"
			cols(47) = "K_INSTITUTION"
			cols(48) = "BILD_COPYRIGHT"
			For i = 0 To EventsDB.DefTbl.INFO.Length - 1
				cols(49 + i) = EventsDB.DefTbl.INFO(i)
			Next
			If _serieID.Length <> 0 Then
				cols(cols.Length - 1) = "SerieID"
			End If

			values(0) = _moduleID.ToString
			values(1) = _title
			values(2) = _place
			values(3) = _datumVon
			values(4) = _von
			values(5) = _bis
			values(6) = _description
			' ExpireDate and DATSORT are stored as yyyy.MM.dd because the list queries compare
			' them as strings. DATUM and DATUMBIS keep dd.MM.yyyy.
			values(7) = Convert.ToDateTime(_expireDate).ToString("yyyy.MM.dd")
			values(8) = "0"
			If _publish = True Then values(8) = "1"
			values(9) = _raumID
			values(10) = _kunde
			values(11) = _url
			values(12) = Convert.ToDateTime(_datumVon).ToString("yyyy.MM.dd")
			values(13) = benutzerID
			values(14) = Date.Today.ToString("dd.MM.yyyy")
			values(15) = _kontaktName
			values(16) = _kontaktTel
			values(17) = _kontaktEmail
			values(18) = _kontaktPwd
			values(19) = _kontaktStrasse
			values(20) = _kontaktPLZ
			values(21) = _kontaktOrt
			values(22) = "1"
			If _freigegeben = False Then values(22) = "0"
			values(23) = _lokalität
			values(24) = _datumBis
			values(25) = _themaId
			values(26) = _teilnehmerMax.ToString
			values(27) = _kontaktAdressID
			values(28) = _anlassNr
			values(29) = _rechnungsNr
			values(30) = _status
			values(31) = _notizen
			' Single.ToString uses the current culture, so the decimal separator in the stored
			' price follows it.
			values(32) = _preisProPerson.ToString
			values(33) = _preis1.ToString
			values(34) = _preisEinheit_1
			values(35) = _preis2.ToString
			values(36) = _preisEinheit_2
			values(37) = _moreInfo
			values(38) = _trailerURL
			values(39) = _bildName
			values(40) = _anmeldeschluss
			values(41) = _filename1
			values(42) = _filename2
			values(43) = _verantwortlich

			values(44) = _propagandistId
			values(45) = _programmnr
			values(46) = _gruppenPreis.ToString
			values(47) = _kontaktInstitution
			values(48) = _bildCopyright
			For i = 0 To EventsDB.DefTbl.INFO.Length - 1
				values(49 + i) = _variableInfo(i)
			Next

			If _serieID.Length <> 0 Then
				values(values.Length - 1) = _serieID
			End If

			' Evaluated before UpdateRow, so it reflects the table as it was before this write.
			Dim rowIsAdded As Boolean = DataLayer.RowIsAdded(cTableName, refs, vals, connectString, pt, False)

			aUpdateResult = UpdateRow(cTableName, refs, vals, cols, values, benutzerID, connectString, pt, False, False)

			If aUpdateResult.ErrorMessage.Length <> 0 Then Return aUpdateResult.ErrorMessage

			Dim sql As String
			' A new row without an image name gets an empty blob and size 0. An image name with
			' content writes the bytes through the @CONTENT parameter. An image name without
			' content leaves the stored blob unchanged. When neither branch runs, UpdateRow's own
			' message is returned.
			If rowIsAdded And _bildName.Length = 0 Then
				sql = "UPDATE Portal_Events"
				sql += " SET BILD_CONTENT = Null"
				sql += ", BILD_CONTENTSIZE=0"
				sql += " WHERE ItemID='" & Replace(_itemID, "'", "''") & "'"
				aUpdateResult = ExecuteSqlCommand(sql, connectString, pt)
			ElseIf _bildName.Length <> 0 And Not _bildContent Is Nothing Then
				sql = "UPDATE Portal_Events"
				sql += " SET BILD_CONTENT = @CONTENT"
				sql += ", BILD_CONTENTSIZE=" & _bildSize.ToString
				sql += " WHERE ItemID='" & Replace(_itemID, "'", "''") & "'"
				aUpdateResult = InsertBlobObject(sql, _bildContent, connectString, pt)
			End If
			Return aUpdateResult.ErrorMessage
		End Function

		''' <summary>
		''' Writes only the contact columns plus ModuleID and leaves all other columns alone. An
		''' Item whose module is still 0 is saved as an event.
		''' </summary>
		Public Function SaveKundenKontakt(ByVal benutzerID As String, ByVal connectString As String) As String
			If _moduleID = 0 Then _moduleID = EventsDB.DefModuleIdEvent

			Dim aUpdateResult As DbOperationResult
			Dim references() As String = New String() {"ItemID"}
			Dim keys As String() = New String() {_itemID}

			Dim columnNames() As String = New String() {"ModuleID", "ADRESSID", "NAME", "TEL", "EMAIL", "K_STRASSE", "K_PLZ", "K_ORT", "K_INSTITUTION"}
			Dim columnValues() As String = New String() {_moduleID.ToString, _kontaktAdressID, _kontaktName, _kontaktTel, _kontaktEmail, _kontaktStrasse, _kontaktPLZ, _kontaktOrt, _kontaktInstitution}
			aUpdateResult = UpdateRow(cTableName, references, keys, columnNames, columnValues, benutzerID, connectString, pt, False, False)

			Return aUpdateResult.ErrorMessage
		End Function

	End Class

	Public Class Spielplan

#Region "Export"

		''' <summary>
		''' HTML block for an info monitor. The public version shows a heading and today's date,
		''' while the desktop version also includes unapproved and unpublished events and returns ""
		''' when there are none. ToTable1 with pAnzahl 0 gives only events whose ExpireDate is
		''' today. RemoveItemsElapsed then removes past ones, and at most four events are shown,
		''' each as a theme row and a detail row.
		''' </summary>
		Public Shared Function CreateHtmlPageForInfoMonitor(ByVal displayForDesktop As Boolean, ByVal accountID As String, ByVal connectString As String) As String
			Dim result As String = "<section id='spielplan'>"

			result += "<div class='info-monitor-body'><div class='info-monitor-innerbody'>"
			If displayForDesktop = False Then
				result += "<p class='info-monitor-title'>THEATERTOUREN UND WEITERE ANGEBOTE HEUTE</p>"
				result += "<p class='info-monitor-currentdate'>" & Format.ToDateString(Today, Format.FormatProvider.DatumLang) & "</p>"
			End If

			Dim oEvents As New EventsDB
			Dim dt As DataTable
			Dim istÖffentlicheSicht As Boolean = True
			If displayForDesktop = True Then istÖffentlicheSicht = False

			dt = oEvents.ToTable1(EventsDB.DefModuleIdEvent, connectString, istÖffentlicheSicht)

			If dt Is Nothing = False Then
				' The public view keeps only events that have not started. The desktop view also
				' keeps events that have started but not yet ended.
				dt = EventsDB.Spielplan.RemoveItemsElapsed(dt, istÖffentlicheSicht)
				If dt.Rows.Count = 0 And displayForDesktop = True Then
					Return ""
				End If

				If dt.Rows.Count <> 0 Then
					If displayForDesktop Then
						result += "<table class='info-monitor-events info-monitor-events-internal'>"
					Else
						result += "<table class='info-monitor-events'>"
					End If

					result += "<tr>"
					result += "<th class='spalte1'>Zeit</th>"
					result += "<th class='spalte2'>Veranstaltung</th>"
					result += "<th class='spalte3'>Präsentiert von</th>"
					result += "<th class='spalte4'>Freie Plätze</th>"
					result += "</tr>"

					Dim theThemaName As String
					Dim datum As String = ""
					Dim rowCount As Integer = 0
					For Each dr As DataRow In dt.Rows
						theThemaName = Format.ToString(dr("ThemaName"))

						Dim theTitle As String = Format.ToString(dr("Title"))
						Dim thePropagandist As String

						thePropagandist = Format.ToString(dr("Propagandist"))
						If thePropagandist.Length = 0 Then
							thePropagandist = Format.ToString(dr("Kunde"))
						End If

						Dim theDatum As String = Format.ToString(dr("Datum"))
						Dim theStartZeit As String = Format.ToString(dr("StartZeit"))

						Dim verbleibendeMinutenToDisplay As String = ""
						If displayForDesktop Then

							Dim theStartDateTime As DateTime
							' StartZeit is read by fixed positions as HH:mm. RemoveItemsElapsed
							' already removed rows whose StartZeit is not a valid time, so only
							' validated values reach this point.
							Dim theStartDate As Date = CDate(theDatum)
							Dim hh As Integer = CInt(theStartZeit.Substring(0, 2))
							Dim mm As Integer = CInt(theStartZeit.Substring(3, 2))
							theStartDateTime = New Date(theStartDate.Year, theStartDate.Month, theStartDate.Day, hh, mm, 0)

							Dim theEndeZeit As String = Format.ToString(dr("BIS"))
							If theStartDateTime < Date.Now And Validation.IsZeit(theEndeZeit, False) Then
								hh = CInt(theEndeZeit.Substring(0, 2))
								mm = CInt(theEndeZeit.Substring(3, 2))
								Dim theEndeDateTime As New Date(theStartDate.Year, theStartDate.Month, theStartDate.Day, hh, mm, 0)

								If theEndeDateTime >= Date.Now Then
									' Minutes left for a running event, rounded and grouped by
									' "#,##0". An end at 16:00 seen at 15:20 gives "40".
									verbleibendeMinutenToDisplay = theEndeDateTime.Subtract(Date.Now).TotalMinutes.ToString("#,##0")
								End If
							End If
						End If

						result += "<tr class='info-monitor-events-first'>"
						result += "<td class='spalte1'>&nbsp;&nbsp;</td>"
						result += "<td class='spalte2 info-monitor-thema' colspan='3'>" & WebUtility.HtmlEncode(theThemaName) & "</td>"
						result += "</tr>"

						result += "<tr class='info-monitor-events-last'>"
						result += "<td class='spalte1'>" & WebUtility.HtmlEncode(theStartZeit) & "</td>"

						result += "<td class='spalte2'>" & WebUtility.HtmlEncode(theTitle)
						If verbleibendeMinutenToDisplay.Length <> 0 Then
							result += "<span class='zeitverbleibend'> (noch " & verbleibendeMinutenToDisplay & " Minuten)</span>"
						End If
						result += "</td>"

						result += "<td class='spalte3'>" & WebUtility.HtmlEncode(thePropagandist) & "</td>"
						Dim itemID As String = Format.ToString(dr("ItemID"))
						Dim p As EventMembersDB.Teilnehmer = EventMembersDB.Verfügbar2(itemID, "", 0, connectString)
						' A lock message wins. A maximum of 0 means no limit and shows
						' "Verfügbar". Zero or fewer free places show "Ausgebucht". Exactly one
						' place uses the singular "Platz".
						If p.Gesperrt = True Then
							result += "<td class='spalte4'>" & p.Message & "</td>"
						ElseIf p.Maximal = 0 Then
							result += "<td class='spalte4'>Verfügbar</td>"
						ElseIf p.Verfügbar <= 0 Then
							result += "<td class='spalte4'>Ausgebucht</td>"
						Else
							If p.Verfügbar = 1 Then
								result += "<td class='spalte4'>1 Platz"
							Else
								result += "<td class='spalte4'>" & p.Verfügbar.ToString & " Plätze"
							End If
							result += "</td>"
						End If

						result += "</tr>"

						rowCount += 1
						datum = theDatum
						If rowCount = 4 Then Exit For
					Next
					result += "</table>"
				End If

			End If

			result += "</div></div>"
			result += "</section>"

			Return result
		End Function

		''' <summary>
		''' Public schedule HTML. The short layout is used for Spielplan_2 when pAnzahl limits
		''' entries rather than days. It has no header, no theme rows and no date rows, and date,
		''' time and presenter share one cell. The long layout starts a date row whenever Datum
		''' changes from the previous row and shows a theme row before each event. With free places
		''' and a form URL, a booking link follows.
		''' </summary>
		Public Shared Function CreateHtml(ByVal connectString As String, ByVal pTypeOfPage As Spielplan.TypeOfHtml, Optional ByVal pAnzahl As Integer = 0, _
			Optional ByVal pAnzahlIsTage As Boolean = False, Optional ByVal pThemaID As String = "", Optional ByVal pAnlassNr As String = "", _
			Optional ByVal urlBuchungsformular As String = "", Optional ByVal accountID As String = "") As String
			Dim result As String
			Dim showSpielplanShort As Boolean = False
			' Spielplan_2 with pAnzahl = 5 and pAnzahlIsTage = False gives the short layout. The
			' same call with pAnzahlIsTage = True does not.
			If pTypeOfPage = Spielplan.TypeOfHtml.Spielplan_2 And pAnzahlIsTage = False And pAnzahl > 0 Then showSpielplanShort = True

			Dim oEvents As New EventsDB
			Dim dt As DataTable
			dt = oEvents.ToTable1(EventsDB.DefModuleIdEvent, connectString, True, pAnzahl, pAnzahlIsTage, "", "", pThemaID, pAnlassNr)
			If dt Is Nothing Then Return ""

			dt = EventsDB.Spielplan.RemoveItemsElapsed(dt, True)
			If dt.Rows.Count = 0 Then Return ""

			result = "<section id='spielplan'>"
			result += "<div class='info-spielplan-body'><div class='info-spielplan-innerbody'>"
			If showSpielplanShort Then
				result += "<table class='info-monitor-events info-events-short'>"
			Else
				result += "<table class='info-monitor-events'>"

				result += "<tr>"
				result += "<th class='spalte1'>Zeit</th>"
				result += "<th class='spalte2'>Veranstaltung</th>"
				result += "<th class='spalte3'>Präsentiert von</th>"
				result += "<th class='spalte4'>Freie Plätze</th>"
				result += "</tr>"
			End If

			Dim thisExpireDate As String = ""
			Dim rowCount As Integer = 0
			For Each dr As DataRow In dt.Rows
				Dim theThemaName As String = Format.ToString(dr("ThemaName"))

				Dim theTitle As String = Format.ToString(dr("Title"))
				Dim theLink As String = ""

				' Only Spielplan_2 pages link the title, using the URL that AddRow may have taken
				' from the tour code.
				If pTypeOfPage = Spielplan.TypeOfHtml.Spielplan_2 Or showSpielplanShort Then
					theLink = Format.ToString(dr("Url"))
				End If
				Dim thePropagandist As String
				' Reads Kunde, which AddRow already fills with the propagandist when it is empty.
				' The info monitor reads the propagandist first instead.
				thePropagandist = Format.ToString(dr("Kunde"))

				Dim theDatum As String = Format.ToString(dr("Datum"))
				Dim theStartZeit As String = Format.ToString(dr("StartZeit"))

				If showSpielplanShort = False Then
					' Rows arrive sorted by ExpireDate and start time, so comparing with the
					' previous row's date is enough to write each date heading once for each run
					' of rows with that date.
					If theDatum <> thisExpireDate Then
						result += "<tr class='info-spielplan-events-datum'>"
						result += "<td colspan='4'>" & Format.ToDateString(theDatum, Format.FormatProvider.DatumLang) & "</td>"
						result += "</tr>"
					End If
				End If

				If showSpielplanShort Then
				Else
					result += "<tr class='info-spielplan-events-first'>"
					result += "<td class='spalte1'>&nbsp;&nbsp;</td>"
					result += "<td class='spalte2 info-monitor-thema' colspan='3'>" & WebUtility.HtmlEncode(theThemaName) & "</td>"
					result += "</tr>"
				End If

				If showSpielplanShort Then
					result += "<tr class='info-spielplan-events-last'>"
					' Short date such as "Mo, 3. Mär", formatted with the current culture's day
					' and month names.
					result += "<td>" & CDate(theDatum).ToString("ddd, d. MMM") & ", " & WebUtility.HtmlEncode(theStartZeit) & "<br />"
					If thePropagandist.Length <> 0 Then
						result += "mit " & WebUtility.HtmlEncode(thePropagandist)
					End If
					result += "</td>"

				Else
					result += "<tr class='info-spielplan-events-last'>"
					result += "<td class='spalte1'>" & WebUtility.HtmlEncode(theStartZeit) & "</td>"
					If theLink.Length = 0 Then
						result += "<td class='spalte2'>" & WebUtility.HtmlEncode(theTitle) & "</td>"
					Else
						result += "<td class='spalte2'><a href='" & WebUtility.HtmlEncode(theLink) & "'>" & WebUtility.HtmlEncode(theTitle) & "</a></td>"
					End If

					result += "<td class='spalte3'>" & WebUtility.HtmlEncode(thePropagandist) & "</td>"
				End If

				Dim itemID As String = Format.ToString(dr("ItemID"))
				Dim p As EventMembersDB.Teilnehmer = EventMembersDB.Verfügbar2(itemID, "", 0, connectString)
				If p.Gesperrt = True Then
					If showSpielplanShort Then
						result += "<td>" & p.Message & "</td>"
					Else
						result += "<td class='spalte4'>" & p.Message & "</td>"
					End If
				ElseIf p.Maximal = 0 Then
					If showSpielplanShort Then
						result += "<td>Verfügbar</td>"
					Else
						result += "<td class='spalte4'>Verfügbar</td>"
					End If
				ElseIf p.Verfügbar <= 0 Then
					If showSpielplanShort Then
						result += "<td>Ausgebucht</td>"
					Else
						result += "<td class='spalte4'>Ausgebucht</td>"
					End If
				Else
					If showSpielplanShort Then
						If p.Verfügbar = 1 Then
							result += "<td>1 Platz"
						Else
							result += "<td>" & p.Verfügbar.ToString & " Plätze"
						End If
					Else
						If p.Verfügbar = 1 Then
							result += "<td class='spalte4'>1 Platz"
						Else
							result += "<td class='spalte4'>" & p.Verfügbar.ToString & " Plätze"
						End If
					End If

					If urlBuchungsformular.Length <> 0 Then
						Dim urlFormular As String = urlBuchungsformular
						' A base URL without a trailing "?" gets one, so "form" becomes
						' "form?id=<escaped id>&account=<escaped account>". Both values are
						' URL-escaped, and the whole URL is then HTML-encoded for the attribute.
						If urlFormular.EndsWith("?") = False Then urlFormular += "?"
						urlFormular += "id=" & Uri.EscapeDataString(itemID) & "&account=" & Uri.EscapeDataString(accountID)
						Dim htmAnchor As String = "<a href='" & WebUtility.HtmlEncode(urlFormular) & "'>&raquo;</a>"
						result += "<div class='buchen'>" & htmAnchor & "</div>"
					End If

					result += "</td>"
				End If

				result += "</tr>"

				rowCount += 1
				thisExpireDate = theDatum
			Next
			result += "</table>"
			result += "</div></div>"
			result += "</section>"

			Return result
		End Function

		''' <summary>
		''' Returns a new table with the same schema that holds only rows whose start, "Date" plus
		''' "StartZeit", is now or later. For the internal view, it also keeps rows that have
		''' started and whose end has not passed. Rows whose StartZeit is not a time are dropped. An
		''' empty input table is returned as it is after AcceptChanges.
		''' </summary>
		Private Shared Function RemoveItemsElapsed(ByVal dt As DataTable, ByVal istÖffentlicheSicht As Boolean) As DataTable
			If dt Is Nothing Then Return dt
			If dt.Rows.Count = 0 Then
				dt.AcceptChanges()
				Return dt
			End If

			Dim result As DataTable = dt.Clone

			Dim theDate As Date
			For Each dr As DataRow In dt.Rows
				theDate = Convert.ToDateTime(dr("Date"))
				Dim theStartZeit As String = Format.ToString(dr("StartZeit"))
				Dim theEndeZeit As String = Format.ToString(dr("BIS"))
				If Validation.IsZeit(theStartZeit, False) = False Then Continue For

				Dim hh As Integer = CInt(theStartZeit.Substring(0, 2))
				Dim mm As Integer = CInt(theStartZeit.Substring(3, 2))
				Dim theStartZeitDateTime As New DateTime(theDate.Year, theDate.Month, theDate.Day, hh, mm, 0)

				If theStartZeitDateTime >= Date.Now Then
					result.ImportRow(dr)
				ElseIf istÖffentlicheSicht = False Then
					'für interne Übersichten zählen auch die, deren Ende noch nicht erreicht ist, obwohl der Start bereits vorbei ist
					If Validation.IsZeit(theEndeZeit, False) Then
						hh = CInt(theEndeZeit.Substring(0, 2))
						mm = CInt(theEndeZeit.Substring(3, 2))
						' The end is placed on the same day as the start. An end of "00:00"
						' therefore lies before any start of that day, and such a row is dropped
						' once it has started. For start 14:00, end 16:00 and now 15:00, the
						' internal view keeps the row and the public view drops it.
						Dim theEndeZeitDateTime As New DateTime(theDate.Year, theDate.Month, theDate.Day, hh, mm, 0)
						If theEndeZeitDateTime >= Date.Now Then
							result.ImportRow(dr)
						End If
					End If
				End If
			Next

			Return result
		End Function

#End Region

		Public Enum TypeOfHtml
			Spielplan_1 = 0
			Spielplan_2 = 1
		End Enum
	End Class

	''' <summary>
	''' Log of event imports in Portal_EventImport, one row per programme number. Its Delete also
	''' removes the events and bookings created by that import.
	''' </summary>
	Public Class Import
		Private Const cTableName As String = "Portal_EventImport"
		Public Class Item

			Private _itemID As String
			Private _programmNr As String
			Private _bezeichnung As String
			Private _mutiertAm As String
			Private _mutiertDurch As String

			Public Property ID() As String
				Get
					Return Me._itemID
				End Get
				Set(ByVal Value As String)
					Me._itemID = Value
				End Set
			End Property
			Public Property ProgrammNr() As String
				Get
					Return Me._programmNr
				End Get
				Set(ByVal Value As String)
					Me._programmNr = Value
				End Set
			End Property
			Public Property Bezeichnung() As String
				Get
					Return Me._bezeichnung
				End Get
				Set(ByVal Value As String)
					Me._bezeichnung = Value
				End Set
			End Property
			Public ReadOnly Property MutiertAm() As String
				Get
					Return Me._mutiertAm
				End Get
			End Property
			Public ReadOnly Property MutiertDurch() As String
				Get
					Return Me._mutiertDurch
				End Get
			End Property
			Public Sub New()
				_itemID = ""
				_programmNr = ""
				_bezeichnung = ""
			End Sub
			''' <summary>
			''' The reader must offer ID, BEZ, PROGRAMMNR, MDATUM and BENUTZER. GetItem below builds
			''' from a DataRow instead, so its items keep MutiertAm and MutiertDurch as Nothing.
			''' </summary>
			Friend Sub New(ByVal dr As IDataReader)
				_itemID = ""
				_programmNr = ""
				_bezeichnung = ""
				CollectData(dr)
			End Sub
			Private Sub CollectData(ByVal dr As IDataReader)
				_itemID = Format.ToString(dr("ID"))
				_bezeichnung = Format.ToString(dr("BEZ"))
				_programmNr = Format.ToString(dr("PROGRAMMNR"))
				_mutiertAm = Format.ToString(dr("MDATUM"))
				_mutiertDurch = Format.ToString(dr("BENUTZER"))
			End Sub
			''' <summary>
			''' Assigns a new GUID when the item has no ID yet and cuts BEZ to 50 characters before
			''' writing.
			''' </summary>
			Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
				If _itemID.Length = 0 Then _itemID = FormatValue.NewGUID
				If _bezeichnung.Length > 50 Then _bezeichnung = _bezeichnung.Substring(0, 50)

				Dim aUpdateResult As DbOperationResult
				Dim references As String() = New String() {"ID"}
				Dim keys As String() = New String() {_itemID}

				Dim columnNames As String() = New String() {"PROGRAMMNR", "BEZ"}
				Dim columnValues As String() = New String() {_programmNr, _bezeichnung}

				aUpdateResult = UpdateRow(cTableName, references, keys, columnNames, columnValues, benutzerID, connectString, pt, False, False)

				Return aUpdateResult.ErrorMessage
			End Function
		End Class
		''' <summary>
		''' Records an import labelled with today's date in dd.MM.yyyy. The message returned by Save
		''' is not passed on.
		''' </summary>
		Public Shared Sub CreateProtokolleintrag(ByVal programmNr As String, ByVal connectString As String)

			Dim item As New EventsDB.Import.Item
			With item
				.ID = FormatValue.NewGUID
				.ProgrammNr = programmNr
				.Bezeichnung = "Import vom " & Today.ToString("dd.MM.yyyy")
			End With
			Dim errorMessage As String = item.Save("SYSTEM", connectString)
		End Sub

		''' <summary>
		''' Returns Nothing when no active row has this ID.
		''' </summary>
		Public Shared Function GetItem(ByVal pItemID As String, ByVal connectString As String) As Item
			Dim result As Item = Nothing
			Dim sql As String
			sql = "SELECT * FROM Portal_EventImport"
			sql += " WHERE LC<>'J'"
			sql += " AND ID='" & Replace(pItemID, "'", "''") & "'"

			Dim dr As DataRow
			dr = GetDataRow(sql, Nothing, connectString, pt, True, "", Nothing)
			If dr Is Nothing = False Then
				result = New EventsDB.Import.Item
				result.ID = Format.ToString(dr("ID"))
				result.Bezeichnung = Format.ToString(dr("BEZ"))
				result.ProgrammNr = Format.ToString(dr("PROGRAMMNR"))
			End If
			Return result
		End Function
		Public Shared Function ToTable(ByVal connectString As String) As DataTable
			Dim sb As String

			sb = "SELECT ID"
			sb += ", BEZ"
			sb += ", PROGRAMMNR"
			sb += " FROM Portal_EventImport"
			sb += " WHERE LC<>'J'"
			sb += " ORDER BY PROGRAMMNR"

			Dim dt As DataTable = GetData(sb, Nothing, connectString, pt, "", Nothing)
			Return dt
		End Function

		''' <summary>
		''' Only events of this programme whose cached counts PERSONEN1_GEBUCHT and
		''' PERSONEN2_GEBUCHT are both 0 (the catalogue's default for a new event) are deleted.
		''' Events with bookings stay. The counts are the ones written by UpdatePersonenGebucht, not
		''' a live sum of Portal_EventMembers.
		''' </summary>
		Public Shared Function Delete(ByVal pItemID As String, ByVal pProgrammNr As String, ByVal connectString As String) As String
			If pItemID.Length = 0 Then Return "ID nicht definiert"
			If pProgrammNr.Length = 0 Then Return "PROGRAMMNR nicht definiert"

			Dim aResult As DbOperationResult
			Dim sql As String
			sql = "DELETE FROM Portal_Events"
			sql += " WHERE PROGNAMMNR='" & Replace(pProgrammNr, "'", "''") & "'"
			sql += " AND PERSONEN1_GEBUCHT=0"
			sql += " AND PERSONEN2_GEBUCHT=0"
			aResult = ExecuteSqlCommand(sql, connectString, pt)
			If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage

			sql = "DELETE FROM RaumBelegt"
			sql += " WHERE IMPORT_ID='" & Replace(pProgrammNr, "'", "''") & "'"
			aResult = ExecuteSqlCommand(sql, connectString, pt)
			If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage

			sql = "DELETE FROM Jumbo"
			sql += " WHERE SERIEID='" & Replace(pProgrammNr, "'", "''") & "'"
			aResult = ExecuteSqlCommand(sql, connectString, pt)
			If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage

			sql = "DELETE FROM Portal_EventImport"
			sql += " WHERE ID='" & Replace(pItemID, "'", "''") & "'"
			aResult = ExecuteSqlCommand(sql, connectString, pt)
			If aResult.ErrorMessage.Length <> 0 Then Return aResult.ErrorMessage

			Return ""
		End Function

		Structure DefTbl
			Private Dummy As String
			Public Const ID As String = "ID"
			Public Const BEZ As String = "BEZ"
			Public Const PROGRAMMNR As String = "PROGRAMMNR"
		End Structure
	End Class

#End Region


	''' <summary>
	''' Names of columns in the CreateTableOutput schema. EndZeit maps to "BIS", the column that
	''' RemoveItemsElapsed and the info monitor read as the end time.
	''' </summary>
	Structure DefTblOutput				 'Zur Verwendung als Columns in DataTable-Objekten
		Private Dummy As String
		Public Const DateCurrent As String = "Date"
		Public Const DatumFriendly As String = "Datum"
		Public Const StartZeit As String = "StartZeit"
		Public Const EndZeit As String = "BIS"
	End Structure

	Enum PreisCd
		KeinPreis = -1
		Museumseintritt = -2
		Preisliste = -3
	End Enum

	''' <summary>
	''' STATUS codes, stored and compared as quoted strings in the SQL of this class, for example
	''' STATUS='0'.
	''' </summary>
	Public Structure Status
		Dim dummy As String
		Public Const Reserviert As String = "0"
		Public Const Gestrichen As String = "1"
		Public Const Geblockt As String = "2"
		Public Const Information As String = "8"
		Public Const Vormerkung As String = "9"
	End Structure

	''' <summary>
	''' Display name of a status code, short or long. Unknown codes return "", not the code itself,
	''' because Case Else returns before the initial value can be used. "2" with nameLang gives
	''' "Termin provisorisch".
	''' </summary>
	Public Shared ReadOnly Property StatusName(ByVal statusCd As String, Optional ByVal nameLang As Boolean = False) As String
		Get
			Dim theStatusName As String = statusCd
			Select Case statusCd
				Case EventsDB.Status.Reserviert
					theStatusName = "Gebucht"
					If nameLang Then theStatusName = "Termin gebucht und freigegeben"
				Case EventsDB.Status.Gestrichen
					theStatusName = "Annulliert"
					If nameLang Then theStatusName = "Termin annulliert"
				Case EventsDB.Status.Geblockt
					theStatusName = "Provisorisch"
					If nameLang Then theStatusName = "Termin provisorisch"
				Case EventsDB.Status.Information
					theStatusName = "Hinweis"
					If nameLang Then theStatusName = "Kalenderhinweis"
				Case EventsDB.Status.Vormerkung
					theStatusName = "Temporär"
					If nameLang Then theStatusName = "Technischer Eintrag"
				Case Else
					Return ""
			End Select
			Return theStatusName
		End Get
	End Property

	''' <summary>
	''' Loads one event through Items.Read. Returns Nothing when no row matches, and also when more
	''' than one does. There is no LC condition, so rows with LC 'J' are returned as well.
	''' </summary>
	Public Shared Function GetItem(ByVal pEventID As String, ByVal connectString As String) As EventsDB.Item
		Dim gefThis As String

		Dim ap As String = GetParameterPlaceholder(connectString, pt)
		Dim kc As New List(Of GetDataColumnResult)

		gefThis = "ItemID"
		kc.Add(GetDataColumn(gefThis, pEventID, False))

		Dim sV As String = ""
		If ap = "@" Then
			sV = "Portal_Events." & gefThis & "=" & ap & gefThis
		Else
			sV = "Portal_Events." & gefThis & "=" & ap
		End If

		Dim oList As EventsDB.Items = New EventsDB.Items

		oList.Read(sV, kc, "", connectString)
		If oList Is Nothing = False AndAlso oList.List.Count = 1 Then
			Return oList.List(0)
		End If
		Return Nothing
	End Function

End Class
