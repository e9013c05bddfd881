' Static database helpers for buildings. They copy a building with its entrances and dwellings to
' a new ID and number, move or merge a building ID across dependent tables, and reassign its
' GEBNR, parcel, status, publication date, coordinates and BAGID values. They also work out the
' next free GEBNR and GBAGID. The methods that write return an error message, empty on success,
' and stop at the first failing command; these methods issue no rollback for commands that have
' already run. SQL is built by concatenation with single quotes doubled via Replace, and most
' methods first check each table with DbTableExists before touching it.
Namespace Karteien
Partial Public Class Gebäude

	''' <summary>
	''' Holds filter criteria as public fields, each starting as an empty string except KatasterNr,
	''' which starts at 0.
	''' </summary>
	Public Class SelectFilter
		Public GebäudeNr As String = ""
		Public EGID As String = ""
		Public KatasterNr As Int32 = 0
		Public GrundbuchNr As String = ""
		Public ParzelleID As String = ""
		Public ParzelleStrasse As String = ""
		Public ParzelleHausNr As String = ""
		Public Status As String = ""
		Public MutiertAm As String = ""
		Public MutiertDurch As String = ""
	End Class

#Region "Copy"

	''' <summary>
	''' Returns a two-element array: result(0) is the user-facing message and result(1) the
	''' underlying save error, and both are empty on success. The input checks and the
	''' duplicate-number check run before any read or write, so a rejected copy leaves the database
	''' untouched. The building is saved first, then each of its entrances, then the dwellings of
	''' each entrance.
	''' </summary>
	Public Shared Function Copy(strID_From As String, strID_To As String, pGebäudeNrNew As String, pGrundbuchKreisNr As String, benutzerLogin As String, connectString As String) As String()

		Dim result As String()
		' ReDim result(1) creates indices 0 and 1, so callers can always read both slots.
		ReDim result(1)
		result(0) = ""
		result(1) = ""
		If strID_From.Length = 0 Then
			result(0) = "ID Gebäude From nicht definiert."
			Return result
		End If
		If strID_To.Length = 0 Then
			result(0) = "ID Gebäude To nicht definiert."
			Return result
		End If
		If pGebäudeNrNew.Length = 0 Then
			result(0) = "GEBNR nicht definiert."
			Return result
		End If
		' The new number is checked for uniqueness within the given Grundbuch-Kreis before the
		' source is read.
		If IsExistingByGebäudeNr(pGebäudeNrNew, "", connectString, pGrundbuchKreisNr) = True Then
			' An empty Kreis number and "0" both produce the message without the Kreis part.
			If pGrundbuchKreisNr.Length = 0 Or pGrundbuchKreisNr = "0" Then
				result(0) = "Assekuranz-Nr. '" & pGebäudeNrNew & "' ist bereits vorhanden. Satz kann nicht kopiert werden."
			Else
				result(0) = "Assekuranz-Nr. '" & pGebäudeNrNew & "' auf Grundbuch-Kreis '" & pGrundbuchKreisNr & "'"
				result(0) &= " ist bereits vorhanden. Satz kann nicht kopiert werden."
			End If
			Return result
		End If
		Dim sqlWHERE As String = "Gebaeude.ID='" & Replace(strID_From, "'", "''") & "'"
		Dim itms As New Items
		itms.Read(sqlWHERE, "", connectString)
		If itms.List.Count = 0 Then
			result(0) = "Gebäude konnte in der gecko Datenbank nicht gefunden werden."
			Return result
		End If
		Dim itm As New Item
		' Only the first matching row is copied; the WHERE clause selects a single building ID.
		itm = itms.List(0)
		' The item read from the source is retargeted to strID_To and the new number. Its federal
		' and external identifiers, coordinates and data source are cleared so the copy does not
		' carry them over; all other fields keep the source values.
		With itm
			.GebäudeID = strID_To
			.GebVersNr = pGebäudeNrNew
			.EidgGebIdentifikator = ""
			.ExternalBuildingID = ""
			.KoordinateE = 0
			.KoordinateN = 0
			.KoordinateX = ""
			.KoordinateY = ""
			.Datenquelle = ""
			Dim strError As String = .SaveVersion4(Item.SaveRequestVersion4.None, benutzerLogin, connectString, False, False, False)
			' A failed building save ends the copy before any entrance is touched.
			If strError.Length <> 0 Then
				result(0) = "Gebäude konnte nicht kopiert werden."
				result(1) = strError
				Return result
			End If
		End With

		' copy geb eintraege
		sqlWHERE = "GebEingang.GEBID='" & Replace(strID_From, "'", "''") & "'"
		' Entrances are selected by the source building ID. Each one is modified in memory and
		' saved as a new row for the target building.
		Dim geb_eig_itms As New GebEingang.Items
		geb_eig_itms.Read_TOCHECK(sqlWHERE, "", connectString, False, False)
		If geb_eig_itms.List.Count <> 0 Then
			For Each geb_eig_itm As GebEingang.Item In geb_eig_itms.List
				' The old entrance ID is kept because the dwelling query below must still find
				' dwellings by the source entrance after EingangsID has been overwritten.
				Dim strGebEingangID_old As String = geb_eig_itm.EingangsID
				' Each copied entrance gets a fresh GUID, so the dwellings copied below can point
				' at it through EingangID.
				Dim strGebEingangID_new As String = gecko.runtime.FormatValue.NewGUID()
				geb_eig_itm.EingangsID = strGebEingangID_new
				geb_eig_itm.GebäudeID = strID_To
				geb_eig_itm.EDID = ""
				geb_eig_itm.EGID = ""
				geb_eig_itm.KoordinateE = 0
				geb_eig_itm.KoordinateN = 0
				geb_eig_itm.ExternalEntranceID = ""
				Dim strError As String = geb_eig_itm.Save(False, benutzerLogin, connectString)
				If strError.Length <> 0 Then
					result(0) = "Gebäudeeingang konnte nicht kopiert werden."
					result(1) = strError
					' Exit For leaves the entrance loop, so later entrances and their dwellings
					' are not copied, while rows already saved stay in place.
					Exit For
				End If

				' copy wohnugen
				sqlWHERE = "Wohnung.EINGID='" & Replace(strGebEingangID_old, "'", "''") & "'"
				Dim wohn_itms As New Wohnung.Items
				wohn_itms.Read(sqlWHERE, "", connectString, False)
				If wohn_itms.List.Count <> 0 Then
					For Each wohn_itm As Wohnung.Item In wohn_itms.List
						With wohn_itm
							' WohnungsID is set to empty, whereas entrances receive an explicit
							' new GUID here. The dwelling is attached to the new building, the new
							' entrance and the new number.
							.WohnungsID = ""
							.GebäudeID = strID_To
							.EingangID = strGebEingangID_new
							.EingangEDID = ""
							.EWID = ""
							.GebäudeEGID = ""
							.ExternalDwellingID = ""
							.GebäudeVersNr = pGebäudeNrNew
							.Datenquelle = ""
							strError = .Save(Wohnung.Item.SaveRequest.None, benutzerLogin, connectString)
							If strError.Length <> 0 Then
								result(0) = "Wohnung konnte nicht kopiert werden."
								result(1) = strError
								' This Exit For leaves only the dwelling loop, so the outer loop
								' goes on with the next entrance. A failure therefore stays in
								' result(0) even if later saves succeed, and a later failure
								' replaces the message.
								Exit For
							End If
						End With
					Next
				End If
			Next
		End If

		' The caller detects success by an empty result(0).
		Return result
	End Function

#End Region

#Region "Reference"

	' GebäudeID ersetzen

	Public Shared Function HasReferenzItems(strGebäudeID As String, connectString As String) As String

		' Returns the name of the first dependent table that has a row for the building whose LC
		' is not 'J', or an empty string if there is none. With both flags False, only PenParzGeb
		' and BauBuilding are checked.
		Dim tableNames As ArrayList = GetDependingTables(False, False)

		Dim i As Int32
		For i = 0 To tableNames.Count - 1

			Dim tableName As String = tableNames.Item(i).ToString
			' Tables that DbTableExists rejects are skipped rather than treated as an error.
			If gecko.runtime.DataLayer.DbTableExists(tableName, connectString, pt, "LC") = False Then Continue For

			Dim sql As String
			' TOP 1 is enough because only the existence of a matching row matters.
			sql = "SELECT TOP 1 LC FROM " & tableName
			sql &= " WHERE GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
			sql &= " AND LC<>'J'"
			Dim strLC As String = gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
			' A row counts only if its LC value comes back non-empty.
			If strLC.Length <> 0 Then
				Return tableName
			End If

		Next

		Return ""

	End Function

	''' <summary>
	''' Points every dependent row of strGebID_Old at strGebID_New. When gebäudeZusammenführen is
	''' True, the old building's own rows in Gebaeude-type core tables are deleted instead, so the
	''' rows of the target building take their place. The first failing command ends the method, and
	''' tables already processed keep their changes.
	''' </summary>
	Public Shared Function RenameGebäudeID(strGebID_Old As String, strGebID_New As String, gebäudeZusammenführen As Boolean, includeWebTables As Boolean, connectString As String) As String

		If strGebID_Old.Length = 0 Then
			Return "ID ALT nicht definiert"
		End If
		If strGebID_New.Length = 0 Then
			Return "ID NEU nicht definiert"
		End If

		' Asking for all tables includes GebEingang, Wohnung and GebKataster, which the merge
		' branch below deletes from.
		Dim tableNames As ArrayList = GetDependingTables(True, includeWebTables)
		' The building table is added last, so dependent rows are rewritten or deleted before the
		' building row itself.
		tableNames.Add(mTableName)

		Dim i As Int32
		For i = 0 To tableNames.Count - 1
			Dim tableName As String = tableNames.Item(i).ToString
			If gecko.runtime.DataLayer.DbTableExists(tableName, connectString, pt, "LC") = False Then Continue For

			' These four tables are the ones deleted in a merge. Every other dependent table is
			' always repointed to the new ID.
			If tableName = mTableName Or tableName = "GebKataster" Or tableName = "GebEingang" Or tableName = "Wohnung" Then
				If gebäudeZusammenführen = True Then
					' Gebäude alt löschen
					Dim strSql As String = "DELETE FROM " & tableName
					' The building table is keyed by ID, while all dependent tables link through
					' GEBID.
					If tableName = mTableName Then
						strSql &= " WHERE ID='" & Replace(strGebID_Old, "'", "''") & "'"
					Else
						strSql &= " WHERE GEBID='" & Replace(strGebID_Old, "'", "''") & "'"
					End If
					Dim dbres As gecko.runtime.DataLayer.DbOperationResult
					dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
					If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage
				Else
					'Name ersetzen
					Dim strSQL As String = "UPDATE " & tableName
					If tableName = mTableName Then
						strSQL &= " SET ID='" & Replace(strGebID_New, "'", "''") & "'"
						strSQL &= " WHERE ID='" & Replace(strGebID_Old, "'", "''") & "'"
					Else
						strSQL &= " SET GEBID='" & Replace(strGebID_New, "'", "''") & "'"
						strSQL &= " WHERE GEBID='" & Replace(strGebID_Old, "'", "''") & "'"
					End If
					Dim dbres As gecko.runtime.DataLayer.DbOperationResult
					dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
					If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage
				End If
			Else
				' Dependent tables outside the core four are updated the same way whether or not
				' the buildings are merged.
				Dim strSQL As String = "UPDATE " & tableName
				strSQL &= " SET GEBID='" & Replace(strGebID_New, "'", "''") & "'"
				strSQL &= " WHERE GEBID='" & Replace(strGebID_Old, "'", "''") & "'"
				Dim dbres As gecko.runtime.DataLayer.DbOperationResult
				dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
				If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage
			End If

		Next

		Return ""

	End Function

	''' <summary>
	''' Builds a new list on each call, so callers may Add to it. With (False, False) it holds 2
	''' tables; with (True, True) it holds 14: 2 base, 4 web, 5 from includeAllTables and 3 that
	''' need both flags.
	''' </summary>
	Private Shared Function GetDependingTables(includeAllTables As Boolean, includeWebTables As Boolean) As ArrayList

		Dim result As New ArrayList
		result.Add("PenParzGeb")
		result.Add("BauBuilding")
		If includeWebTables = True Then
			result.Add("GebBauteile")
			result.Add("GebPlanung")
			result.Add("GebKontakte")
			result.Add("GebSchaden")
		End If
		If includeAllTables = True Then
			result.Add("GebEingang")
			result.Add("Wohnung")
			result.Add("GebKataster")
			result.Add("GwrZuweisung")
			result.Add("KeyPlanGebRel")
			If includeWebTables = True Then
				result.Add("GebTeile")
				result.Add("GebTeileTermin")
				result.Add("GebZugriff")
			End If
		End If
		Return result

	End Function

#End Region

	''' <summary>
	''' Returns one more than the highest integer GEBNR. With an empty connect string or no integer
	''' values, it returns 100001.
	''' </summary>
	Public Shared Function NextGebäudeVersNr(connectString As String) As Int32

		Dim result As Int32 = 100000
		If connectString.Length <> 0 Then
			Dim strSql As String = "SELECT GEBNR FROM Gebaeude"
			strSql &= " ORDER BY GEBNR DESC"
			Dim tbl As System.Data.DataTable
			tbl = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
			If tbl Is Nothing = False Then
				' found makes the first integer value replace the 100000 start even when it is
				' smaller. For example, the values "abc", "57" and "12" give 57, and the method
				' returns 58. Every row is compared, so the result does not depend on the sort
				' order.
				Dim found As Boolean = False
				For Each rw As System.Data.DataRow In tbl.Rows
					Dim gebnr As String = gecko.runtime.Format.ToString(rw.Item("GEBNR"))
					' Non-integer GEBNR values are skipped. The highest integer value is taken.
					If gecko.runtime.Validation.IsGanzzahl(gebnr) = True AndAlso (found = False OrElse Convert.ToInt32(gebnr) > result) Then
						result = Convert.ToInt32(gebnr)
						found = True
					End If
				Next
			End If
		End If

		result = result + 1
		Return result

	End Function

	''' <summary>
	''' Gebäude Nr neu setzen
	''' </summary>
	''' <param name="strGebäudeID"></param>
	''' <param name="strGebNr_New"></param>
	''' <param name="connectString"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function SetNewGebVersNr(strGebäudeID As String, strGebNr_New As String, connectString As String) As String

		' Writes the new GEBNR to PenParzGeb, Inventar and then the building table, in that order.
		' The value is written as given, without the lower-casing that the GebVersNr property
		' applies.
		If strGebäudeID.Length = 0 Then Return "GEBID nicht definiert"
		If strGebNr_New.Length = 0 Then Return "GEBNR nicht definiert"

		Dim ary(2) As String
		ary(0) = "PenParzGeb"
		ary(1) = "Inventar"
		ary(2) = mTableName

		Dim i As Int32
		For i = 0 To ary.Length - 1
			Dim tableName As String = ary(i)

			If gecko.runtime.DataLayer.DbTableExists(tableName, connectString, pt, "LC") = False Then Continue For

			Dim strSQL As String = "UPDATE " & tableName
			strSQL &= " SET GEBNR='" & Replace(strGebNr_New, "'", "''") & "'"
			' Only the building table is keyed by ID; the other two tables link through GEBID.
			If tableName = mTableName Then
				strSQL &= " WHERE ID='" & Replace(strGebäudeID, "'", "''") & "'"
			Else
				strSQL &= " WHERE GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
			End If
			Dim dbres As gecko.runtime.DataLayer.DbOperationResult
			dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
			If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage

		Next

		Return ""

	End Function

	''' <summary>
	''' Parzelle-ID neu setzen
	''' </summary>
	''' <param name="strGebäudeID"></param>
	''' <param name="strParzelleID_Old"></param>
	''' <param name="strParzelleID_New"></param>
	''' <param name="connectString"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function SetNewParzelle(strGebäudeID As String, strParzelleID_Old As String, strParzelleID_New As String, connectString As String) As String

		' Moves the building from one parcel to another in three dependent steps: mutation
		' history, building permit case bookings, then the building's PARZNR. A failure in any
		' step skips the later ones.
		If strGebäudeID.Length = 0 Then
			Return "GEBID nicht definiert"
		End If
		If strParzelleID_Old.Length = 0 Then
			Return "ID Parzelle alt nicht definiert"
		End If
		If strParzelleID_New.Length = 0 Then
			Return "ID Parzelle neu nicht definiert"
		End If

		' add history

		Dim strError As String = Parzelle.History.AddMutation(strParzelleID_Old, strParzelleID_New, "SYSTEM", connectString, False)
		If strError.Length <> 0 Then Return strError

		' set parzelle in pen

		strError = SetNewParzelleBaugesuche(strGebäudeID, strParzelleID_Old, strParzelleID_New, connectString)
		If strError.Length <> 0 Then Return strError

		' set parzelle in geb

		Dim strSql As String = "UPDATE Gebaeude"
		strSql &= " SET PARZNR='" & Replace(strParzelleID_New, "'", "''") & "'"
		strSql &= " WHERE ID='" & Replace(strGebäudeID, "'", "''") & "'"
		Dim dbres As gecko.runtime.DataLayer.DbOperationResult
		dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage

		Return ""

	End Function

	''' <summary>
	''' For each permit case (FALLID, ZNR) that links this building to the old parcel and whose row
	''' is not flagged LC='J', the new parcel is added to the case if it is missing. The old parcel
	''' and the case's master parcel PARZSTR1 are replaced only when this building is the sole
	''' building on the old parcel in that case. Afterwards, all PenParzGeb rows of the building get
	''' the new PARZNR.
	''' </summary>
	Private Shared Function SetNewParzelleBaugesuche(strGebäudeID As String, strParzelleID_Old As String, strParzelleID_New As String, connectString As String) As String

		' PenParzGeb ergänzen
		If gecko.runtime.DataLayer.DbTableExists("PenKopf", connectString, pt, "LC") = True Then
			Dim strSql As String = "SELECT PenParzGeb.FALLID"
			strSql &= ", PenParzGeb.ZNR"
			strSql &= ", PenKopf.PARZSTR1 As MasterParzelle"
			strSql &= " FROM PenParzGeb"
			strSql &= " INNER JOIN PenKopf ON (PenParzGeb.FALLID=PenKopf.ID"
			strSql &= " AND PenParzGeb.ZNR=PenKopf.ZNR)"
			strSql &= " WHERE PenParzGeb.GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
			strSql &= " AND PenParzGeb.PARZNR='" & Replace(strParzelleID_Old, "'", "''") & "'"
			strSql &= " AND PenParzGeb.LC<>'J'"
			strSql &= " Order By PenParzGeb.FALLID,PenParzGeb.ZNR"
			Dim tbl As System.Data.DataTable
			tbl = gecko.runtime.DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
			If tbl Is Nothing = False Then
				Dim strError As String = ""
				For Each rw As System.Data.DataRow In tbl.Rows

					Dim fallId As String = gecko.runtime.Format.ToString(rw.Item("FALLID"))
					Dim znr As String = gecko.runtime.Format.ToString(rw.Item("ZNR"))
					Dim masterParzelle As String = gecko.runtime.Format.ToString(rw.Item("MasterParzelle"))

					' The count is taken before any change in this case and before the PenParzGeb
					' update, so it still includes this building. For example, two buildings on
					' the old parcel give 2, and the old parcel and master stay as they are.
					Dim gbCount As Int32 = Bau.Gebäude.ItemsCount(fallId, znr, strParzelleID_Old, connectString)

					' buchung parzelle ergänzen
					If Bau.Parzellen.IsExisting(fallId, znr, strParzelleID_New, connectString) = False Then
						Dim parzellen(0) As String
						parzellen(0) = strParzelleID_New
						strError = Bau.Parzellen.Add(fallId, znr, parzellen, "SYSTEM", connectString)
						If strError.Length <> 0 Then
							Exit For
						End If
					End If
					' Removing the old parcel only when gbCount is 1 keeps it booked for any other
					' building of the case that still stands on it.
					If gbCount = 1 Then
						strError = Bau.Parzellen.Delete(fallId, znr, strParzelleID_Old, connectString)
						If strError.Length <> 0 Then
							Exit For
						End If
					End If

					If strParzelleID_Old = masterParzelle And gbCount = 1 Then
						strSql = "UPDATE PenKopf"
						strSql = strSql & " SET PARZSTR1='" & Replace(strParzelleID_New, "'", "''") & "'"
						strSql = strSql & " WHERE ID='" & Replace(fallId, "'", "''") & "'"
						strSql = strSql & " And ZNR='" & Replace(znr, "'", "''") & "'"
						Dim dbres As gecko.runtime.DataLayer.DbOperationResult
						dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
						If dbres.ErrorMessage.Length <> 0 Then
							strError = dbres.ErrorMessage
							Exit For
						End If
					End If

				Next
				' After an Exit For, the remaining cases are left unchanged and the PenParzGeb
				' update is skipped.
				If strError.Length <> 0 Then
					Return strError
				End If

			End If
		End If

		' buchung gebäude ergänzen
		If gecko.runtime.DataLayer.DbTableExists("PenParzGeb", connectString, pt, "LC") = True Then
			' This update has no filter on the old parcel or on LC, so every PenParzGeb row of the
			' building receives the new parcel.
			Dim strSql As String = "UPDATE PenParzGeb"
			strSql &= " SET PARZNR='" & Replace(strParzelleID_New, "'", "''") & "'"
			strSql &= " WHERE GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
			Dim dbres As gecko.runtime.DataLayer.DbOperationResult
			dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
			If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage
		End If

		Return ""

	End Function

	''' <summary>
	''' Status abändern
	''' </summary>
	''' <param name="gebäudeID">ID Gebäude</param>
	''' <param name="setStatus">Neuer Status</param>
	''' <param name="connectString">Datenbankverbindung</param>
	''' <returns>Nichts bei Erfolg, sonst Fehlermeldung</returns>
	''' <remarks></remarks>
	Public Shared Function UpdateStatus1(gebäudeID As String, setStatus As String, connectString As String, Optional updateStatusEntrances As Boolean = False, Optional jahr As Int32 = 0, Optional monat As Int32 = 0) As String

		' Status codes are compared as strings. An Int32 compared with Nothing means comparing
		' with 0, so a year or month of 0 leaves the matching column out of the update.
		Dim strSql As String = "UPDATE Gebaeude"
		strSql = strSql & " SET GSTAT='" & Replace(setStatus, "'", "''") & "'"
		If setStatus = "1004" And jahr <> Nothing Then
			strSql = strSql & ", GBAUJ='" & jahr.ToString & "'"
			If monat <> Nothing Then
				' The month is padded to two digits; for example, 3 is written as '03'.
				strSql = strSql & ", GBAUM='" & monat.ToString.PadLeft(2, "0"c) & "'"
			End If
		ElseIf setStatus = "1007" And jahr <> Nothing Then
			strSql = strSql & ", GABBJ='" & jahr.ToString & "'"
		End If
		strSql = strSql & " WHERE ID='" & Replace(gebäudeID, "'", "''") & "'"
		strSql &= " AND LC<>'J'"
		Dim dbres As gecko.runtime.DataLayer.DbOperationResult
		dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)

		' Entrance status is updated only after the building update succeeded, and only when
		' StatusCd maps the code to a non-empty value. The message of the last command executed is
		' returned.
		If updateStatusEntrances = True And dbres.ErrorMessage.Length = 0 Then
			Dim dStatCd As String = GebEingang.StatusCd(setStatus)
			If dStatCd.Length <> 0 Then
				strSql = "UPDATE GebEingang"
				strSql = strSql & " SET DSTAT='" & Replace(dStatCd, "'", "''") & "'"
				strSql = strSql & " WHERE GEBID='" & Replace(gebäudeID, "'", "''") & "'"
				strSql &= " AND LC<>'J'"
				dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
			End If
		End If

		Return dbres.ErrorMessage

	End Function

	''' <summary>
	''' Datum Abgabe setzen
	''' </summary>
	''' <param name="strGebäudeID">ID Gebäude</param>
	''' <param name="datum">Datum</param>
	''' <param name="connectString">Datenbankverbindung</param>
	''' <returns>Nichts bei Erfolg, sonst Fehlermeldung</returns>
	''' <remarks></remarks>
	Public Shared Function SetDatumPublikation(strGebäudeID As String, datum As String, connectString As String) As String

		' The date string is validated with IsDate but written unchanged to all three export
		' columns.
		If strGebäudeID.Length = 0 Then
			Return "GEBID nicht definiert"
		End If
		If gecko.runtime.Validation.IsDate(datum) = False Then
			Return "Kein gültiges Datum"
		End If

		Dim dbres As gecko.runtime.DataLayer.DbOperationResult

		' The building row is updated regardless of LC, while entrances and dwellings are updated
		' only where LC is not 'J'.
		Dim strSql As String = "UPDATE Gebaeude"
		strSql = strSql & " SET GEXPORT='" & Replace(datum, "'", "''") & "'"
		strSql = strSql & " WHERE ID='" & Replace(strGebäudeID, "'", "''") & "'"
		dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage

		strSql = "Update GebEingang"
		strSql = strSql & " Set DEXPORT='" & Replace(datum, "'", "''") & "'"
		strSql = strSql & " Where GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
		strSql &= " And LC<>'J'"
		dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage

		strSql = "Update Wohnung"
		strSql = strSql & " Set WEXPORT='" & Replace(datum, "'", "''") & "'"
		strSql = strSql & " Where GEBID='" & Replace(strGebäudeID, "'", "''") & "'"
		strSql &= " And LC<>'J'"
		dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbres.ErrorMessage.Length <> 0 Then Return dbres.ErrorMessage

		Return ""

	End Function

	''' <summary>
	''' Gebäude Update
	''' </summary>
	''' <param name="strGebäudeID">ID Gebäude</param>
	''' <param name="gemeindeNr">Gemeinde Nr</param>
	''' <param name="eidgParzelleID">EIDG Parzellennr</param>
	''' <param name="anzahlGebäudeEingänge">Anzahl Gebäudeeingänge</param>
	''' <param name="koordinateE">Koordinate Ost</param>
	''' <param name="koordinateN">Koordinate Nord</param>
	''' <param name="koordinateX">Koordinate X</param>
	''' <param name="koordinateY">Koordinate Y</param>
	''' <param name="connectString">Datenbankverbindung</param>
	''' <returns>Nichts bei Erfolg, sonst Fehlermeldung</returns>
	''' <remarks></remarks>
	Public Shared Function Update(strGebäudeID As String, gemeindeNr As String, eidgParzelleID As String, anzahlGebäudeEingänge As String, koordinateE As Double, koordinateN As Double, koordinateX As Int64, koordinateY As Int64, connectString As String) As String

		' GDENR is always written, even when it is empty. Every other column is written only when
		' a value is supplied, so omitted values keep their stored content.
		If strGebäudeID.Length = 0 Then Return "GEBID nicht definiert"

		Dim strSql As String = "UPDATE Gebaeude"
		strSql = strSql & " SET GDENR='" & Replace(gemeindeNr, "'", "''") & "'"
		If eidgParzelleID.Length <> 0 Then
			strSql = strSql & ", GEGRID='" & Replace(eidgParzelleID, "'", "''") & "'"
		End If
		' The entrance count is appended unquoted, which is why it must pass IsGanzzahl first.
		If anzahlGebäudeEingänge.Length <> 0 AndAlso gecko.runtime.Validation.IsGanzzahl(anzahlGebäudeEingänge) = True Then
			strSql = strSql & ", GANZDOM=" & anzahlGebäudeEingänge
		End If
		' The invariant culture keeps a decimal point in the SQL. For example, 1234.5 is written
		' as 1234.5, not as 1234,5 under a German culture.
		If koordinateE <> 0 Then
			strSql = strSql & ", GKODE=" & koordinateE.ToString(System.Globalization.CultureInfo.InvariantCulture)
		End If
		If koordinateN <> 0 Then
			strSql = strSql & ", GKODN=" & koordinateN.ToString(System.Globalization.CultureInfo.InvariantCulture)
		End If
		' For Int64, the comparison with Nothing is a check against 0. X and Y are written as
		' quoted text, unlike E and N.
		If koordinateX <> Nothing Then
			strSql = strSql & ", GKODX='" & koordinateX.ToString & "'"
		End If
		If koordinateY <> Nothing Then
			strSql = strSql & ", GKODY='" & koordinateY.ToString & "'"
		End If
		strSql = strSql & " WHERE ID='" & Replace(strGebäudeID, "'", "''") & "'"
		Dim dbres As gecko.runtime.DataLayer.DbOperationResult
		dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		Return dbres.ErrorMessage

	End Function

	''' <summary>
	''' Nächste BAGID etc abholen
	''' </summary>
	''' <param name="connectString">Datenbankverbindung</param>
	''' <returns>BAGID</returns>
	''' <remarks></remarks>
	Public Shared ReadOnly Property NextBAGID(connectString As String) As String
		Get
			Dim result As String = "100000000"
			Dim dt As System.Data.DataTable
			Dim sql As String = "SELECT GBAGID FROM Gebaeude"
			sql &= " Order By GBAGID Desc"
			dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
			' Takes the highest GBAGID that IsLong accepts and adds one, for
			' example 100000042 gives "100000043". With no such row the default "100000000" is
			' returned as is, without the increment applied in NextGebäudeVersNr.
			If dt Is Nothing = False AndAlso dt.Rows.Count <> 0 Then
				Dim sku As String = ""
				' found makes the first accepted value replace the default even when it is smaller
				' than "100000000".
				Dim found As Boolean = False
				For Each dr As System.Data.DataRow In dt.Rows
					If gecko.runtime.Validation.IsLong(dr.Item("GBAGID")) = True Then
						Dim l As Int64 = CType(dr.Item("GBAGID"), Int64)
						l = l + 1
						If found = False OrElse l > Convert.ToInt64(result) Then
							result = l.ToString
							found = True
						End If
					End If
				Next
			End If
			Return result
		End Get
	End Property

	''' <summary>
	''' Gebäude/Eingang/Wohnung BAGID setzen (amtlichen Gebäudeidentifikator)
	''' </summary>
	''' <param name="gebäudeID">ID Gebäude</param>
	''' <param name="setForGebäude">BAGID für Gebäude setzen</param>
	''' <param name="setForEingägeAndWohnungen">BAGID für Eingänge und Wohnungen setzen</param>
	''' <param name="connectString">Datenbankverbindung</param>
	''' <returns>Nichts bei Erfolg, sonst Fehlermeldung</returns>
	''' <remarks></remarks>
	Public Shared Function SetBAGID(gebäudeID As String, setForGebäude As Boolean, setForEingägeAndWohnungen As Boolean, connectString As String) As String

		' The building's new GBAGID is determined before any entrance or dwelling is written, and
		' it is stored last. Entrances and dwellings keep an identifier they already have; only
		' rows with an empty one receive the next number.
		Dim strError As String = ""

		Dim gbagid As String = ""
		If setForGebäude = True Then
			gbagid = NextBAGID(connectString)
			' An empty value from NextBAGID ends the method before anything is written.
			If gbagid.Length = 0 Then
				Return "Neue GBAGID konnte nicht ermittelt werden."
			End If
		End If

		If setForEingägeAndWohnungen = True Then
			Dim strSQL As String = ""
			' tables and fields are paired by index: GebEingang gets DBADID and Wohnung gets
			' WBAWID.
			Dim tables(1) As String
			tables(0) = "GebEingang"
			tables(1) = "Wohnung"
			Dim fields(1) As String
			fields(0) = "DBADID"
			fields(1) = "WBAWID"
			Dim i As Int32
			For i = 0 To tables.Length - 1
				strSQL = "SELECT ID FROM " & tables(i)
				strSQL &= " WHERE GEBID='" & Replace(gebäudeID, "'", "''") & "'"
				strSQL &= " And LC<>'J'"
				Dim dt As System.Data.DataTable
				dt = gecko.runtime.DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
				If dt Is Nothing = False Then
					For Each dr As System.Data.DataRow In dt.Rows
						Dim id As String = gecko.runtime.Format.ToString(dr.Item("ID"))
						Dim bgaid As String = ""
						Dim bgaidIsNew As Boolean = False
						If tables(i) = "Wohnung" Then
							bgaid = Wohnung.WBAWID(id, connectString)
							If bgaid.Length = 0 Then
								bgaidIsNew = True
								bgaid = Wohnung.NextWBAWID(connectString)
							End If
						Else
							bgaid = GebEingang.DBADID(id, connectString)
							If bgaid.Length = 0 Then
								bgaidIsNew = True
								bgaid = GebEingang.NextDBADID(connectString)
							End If
						End If
						' The update runs only for a newly issued identifier, so existing values
						' are never overwritten.
						If bgaidIsNew = True And bgaid.Length <> 0 Then
							strSQL = "UPDATE " & tables(i)
							strSQL = strSQL & " SET " & fields(i) & "='" & Replace(bgaid, "'", "''") & "'"
							strSQL = strSQL & " WHERE ID='" & Replace(id, "'", "''") & "'"
							strSQL &= " AND LC<>'J'"
							Dim dbres As gecko.runtime.DataLayer.DbOperationResult
							dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
							If dbres.ErrorMessage.Length <> 0 Then
								strError = dbres.ErrorMessage
								Return strError
							End If
						End If
					Next
				End If
			Next
			If strError.Length <> 0 Then Return strError
		End If
		If setForGebäude = True Then
			Dim strSQL As String

			strSQL = "UPDATE Gebaeude"
			strSQL = strSQL & " SET GBAGID='" & Replace(gbagid, "'", "''") & "'"
			strSQL = strSQL & " WHERE ID='" & Replace(gebäudeID, "'", "''") & "'"
			Dim dbres As gecko.runtime.DataLayer.DbOperationResult
			dbres = gecko.runtime.DataLayer.ExecuteSqlCommand(strSQL, connectString, pt)
			If dbres.ErrorMessage.Length <> 0 Then
				Return dbres.ErrorMessage
			End If
		End If

		Return ""

	End Function

	Public Partial Class Item
		' Version9 Koordinate
		' Version9 Koordinate

		Public Property GebäudeID() As String
			Get
				Return _gebäudeID
			End Get
			Set(value As String)
				_gebäudeID = value
			End Set
		End Property
		Public Property GebVersNr() As String
			Get
				' GebVersNr is lower-cased both when set and when read, so a number set as "A12"
				' is stored and returned as "a12".
				Return _gebäudeNR.ToLower
			End Get
			Set(value As String)
				_gebäudeNR = value.ToLower
			End Set
		End Property
		Public Property EidgGebIdentifikator() As String
			Get
				Return _eidgGebID
			End Get
			Set(value As String)
				_eidgGebID = value
			End Set
		End Property
		Public Property ExternalBuildingID() As String
			Get
				Return _externalBuildingID
			End Get
			Set(value As String)
				_externalBuildingID = value
			End Set
		End Property
		Public Property Bezeichnung() As String
			Get
				Return _gebäudeBez
			End Get
			Set(value As String)
				_gebäudeBez = value
			End Set
		End Property
		Public Property EidgParzelleID() As String
			Get
				Return _eidgParzelleID
			End Get
			Set(value As String)
				_eidgParzelleID = value
			End Set
		End Property
		Public Property ParzelleID() As String
			Get
				Return _parzelleID
			End Get
			Set(value As String)
				_parzelleID = value
			End Set
		End Property
		Public Property ParzelleKatasterNr() As String
			Get
				Return _parzelleKatasterNr
			End Get
			Set(value As String)
				_parzelleKatasterNr = value
			End Set
		End Property
		Public Property ParzelleGrundbuchNr() As String
			Get
				Return _parzelleGrundbuchNr
			End Get
			Set(value As String)
				_parzelleGrundbuchNr = value
			End Set
		End Property
		Public Property Datenquelle() As String
			Get
				Return _quelle
			End Get
			Set(value As String)
				_quelle = value
			End Set
		End Property
		Public Property Kategorie() As String
			Get
				Return _kategorie
			End Get
			Set(value As String)
				_kategorie = value
			End Set
		End Property
		Public Property Klasse() As String
			Get
				Return _klasse
			End Get
			Set(value As String)
				_klasse = value
			End Set
		End Property
		Public Property JahrBau() As String
			Get
				Return _jahrBau
			End Get
			Set(value As String)
				_jahrBau = value
			End Set
		End Property
	End Class

	''' <summary>
	''' Column name constants for the GebKlasse and GebTeile tables.
	''' </summary>
	Friend Class ReferenzenInternCode
		Public Structure DefTbl_GebKlasse
			''' <summary>
			''' A Visual Basic Structure must declare at least one instance member, which this
			''' private field provides next to the constants.
			''' </summary>
			Private Dummy As String
			Public Const ID As String = "ID"
			Public Const GRUPPE1 As String = "GRUPPE1"
			Public Const HRMKLASSE As String = "HRMKLASSE"
		End Structure
		Public Structure DefTbl_GebTeile
			Private Dummy As String
			Public Const ID As String = "ID"
			Public Const BEZ As String = "BEZ"
			Public Const CODE1 As String = "CODE1"
		End Structure
	End Class

End Class
End Namespace
