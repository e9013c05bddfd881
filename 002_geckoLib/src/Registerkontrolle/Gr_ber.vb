Option Strict Off
Option Explicit On

Imports gecko.[lib].Runtime
Imports gecko.[lib].Data
Imports gecko.[lib].Registerkontrolle

Namespace Registerkontrolle

''' <summary>
''' Reads and maintains the links between graves and concession cases (GrabKonzession), together
''' with burial entries stored as case addresses.
''' </summary>
Public Class Gräber

#Region "DefTbl"
  ''' <summary>
  ''' Column names of the GrabKonzession table used in the where and insert field lists.
  ''' </summary>
  Structure DefTbl
		Dim dummy As String

		Const ID As String = "ID"
		Const GRAB_ID As String = "GRAB_ID"
		Const FALLID As String = "FALLID"
		Const ZNR As String = "ZNR"

  End Structure

#End Region 'DefTbl

	Const mTable As String = "GrabKonzession"

	''' <summary>
	''' Verdoppelt Hochkommas, damit ein Wert sicher in einen SQL-String eingefügt werden kann.
	''' </summary>
	Private Shared Function SqlWert(ByVal wert As String) As String
		' Nothing becomes "", so a missing value is compared against an empty SQL string instead
		' of raising an error.
		If wert Is Nothing Then
			Return ""
		End If
		' Each quote is doubled, so a'b becomes a''b inside the quoted literal.
		Return wert.Replace("'", "''")
	End Function ' SqlWert

	''' <summary>
	''' Returnt True, wenn der Fall <paramref name="pFallID"/>/<paramref name="pFallZNR"/> bereits eine Konzession
	''' für den <paramref name="pGrabNr"/> besitzt.
	''' </summary>
	Public Shared Function IsExisting(ByVal pFallID As String, ByVal pFallZNR As String, ByVal pGrabNr As String, _
																													ByVal connectString As String) As Boolean
		Dim AL As ArrayList
		Dim CMD As String
		Dim r As Boolean = False

		CMD = "Select GrabKonzession.LC"
		CMD &= " From GrabKonzession,Grab"
		CMD &= " Where (GrabKonzession.Grab_ID=Grab.ID)"
		CMD &= " And GrabKonzession.FALLID='" & SqlWert(pFallID) & "'"
		CMD &= " And GrabKonzession.ZNR='" & SqlWert(pFallZNR) & "'"
		CMD &= " And Grab.GRABNR='" & SqlWert(pGrabNr) & "'"

		AL = Db.LoadDataArray(CMD, connectString)
		' When the query yields Nothing, the result is treated as "no concession".
		If AL Is Nothing = False Then
			If AL.Count <> 0 Then
				r = True
			End If
		End If
		Return r
	End Function ' IsExisting

	''' <summary>
	''' Returnt True, wenn <paramref name="pGrabNr"/> schon allenfalls mit irgendeinem
	''' anderen Fall verknüpft ist.
	''' </summary>
	Public Shared Function HasExistingVerträge(ByVal pFallID As String, ByVal pFallZNR As String, ByVal pGrabNr As String, _
																												ByVal connectString As String) As Boolean
		Dim AL As ArrayList
		Dim CMD As String
		Dim r As Boolean = False

		CMD = "Select GrabKonzession.LC"
		CMD &= " From GrabKonzession,Grab,Pendenz"
		CMD &= " Where (GrabKonzession.Grab_ID=Grab.ID)"
		CMD &= " And (GrabKonzession.FALLID=Pendenz.ID) And (GrabKonzession.ZNR=Pendenz.ZNR)"
		' Rows of the same FALLID are excluded whatever their ZNR. Only links to cases with status
		' 'N' count.
		CMD &= " And GrabKonzession.FALLID<>'" & SqlWert(pFallID) & "'"
		CMD &= " And Grab.GRABNR='" & SqlWert(pGrabNr) & "'"
		CMD &= " And Pendenz.STATUS='N'"

		AL = Db.LoadDataArray(CMD, connectString)
		If AL Is Nothing = False Then
			If AL.Count <> 0 Then
				r = True
			End If
		End If
		Return r
	End Function ' HasExistingVerträge

	''' <summary>
	''' Verbindet den Konzessionsvertrag, indem der Pendenz-GrabNr in der Grab-Kartei 
	''' ein Grab_ID zugewiesen wird (falls noch nicht vorhanden)
	''' </summary>
	''' <param name="pNewGrabStatus">Kann 'B' sein: Bestattet oder "R": Reserviert oder leerer String (''') bei Datenübernahme, da diese vom Grab-Editor ebenfalls gesetzt wird.</param>
	Public Overloads Shared Function SetGrabReferenz(ByVal fallID As String, ByVal fallZNR As String, ByVal grabNr As String, _
																			ByVal pNewGrabStatus As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
		Dim grabID As String

		' Grab_ID ermitteln
		grabID = Karteien.Grab.ID(grabNr, connectString)

		' An empty ID means the grave number is unknown, so no link is written.
		If grabID.Length = 0 Then
			Return "Grab ID konnte nicht ermittelt werden."
		End If


		' Grab_ID nach GrabKonzession kopieren
		Dim whereFelder, whereWerte As String()
		Dim recIDFelder, recIDWerte As String()
		Dim newID, errMsg As String

		whereFelder = New String() {DefTbl.GRAB_ID, DefTbl.FALLID, DefTbl.ZNR}
		whereWerte = New String() {grabID, fallID, fallZNR}
		' Adding the same grave to the same case twice does not create a second link row. The
		' status below is still applied when the link already exists.
		If Not Db.RecIsAdded(mTable, whereFelder, whereWerte, connectString, Nothing) Then
			' Eintrag in GrabKonzession vornehmen 
			newID = Db.GetNewID()

			recIDFelder = New String() {DefTbl.ID, DefTbl.GRAB_ID, DefTbl.FALLID, DefTbl.ZNR}
			recIDWerte = New String() {newID, grabID, fallID, fallZNR}

			errMsg = Db.RecAdd(mTable, recIDFelder, recIDWerte, benutzerLogin, connectString, False)

			If errMsg.Length <> 0 Then
				Return errMsg
			End If
		End If

		' Bei Bedarf Status von Grabstelle ändern
		If pNewGrabStatus.Length <> 0 Then
			errMsg = Karteien.Grab.SetStatus(grabID, pNewGrabStatus, connectString)
			If errMsg.Length <> 0 Then
				Return errMsg
			End If
		End If

		Return ""
	End Function ' SetGrabReferenz

	''' <summary>
	''' Löscht einen Konzessionsvertrag oder ein Grabreservationsverhältnis
	''' </summary>
	Public Shared Function DeleteGrabReferenz(ByVal pFallID As String, ByVal pFallZNR As String, ByVal pGrabID As String, _
																						ByVal pAdressID As String, _
																						ByVal connectString As String, Optional ByVal pIstReservation As Boolean = False) As String
		Dim grabNr As String
		Dim whereFelder, whereWerte As String()
		Dim errMsg As String
		Dim CMD, grabID, currentStatus As String
		Dim AL As ArrayList

		grabNr = ""
		If pGrabID.Length <> 0 Then
			grabNr = Karteien.Grab.GrabNr(pGrabID, connectString)

			If grabNr.Length = 0 Then
				Return "Grab-Nr. konnte nicht ermittelt werden. Vorgang abgebrochen."
			End If
		End If

		' A non-empty pAdressID replaces the grave number derived from pGrabID with the object ID
		' of the case's grave address.
		If pAdressID.Length <> 0 Then
			grabNr = Adressen.GetObjektID("FR", pFallID, pFallZNR, "G", pAdressID, connectString)

			If grabNr.Length = 0 = False And pGrabID.Length = 0 Then
				' Prüfen, ob der Grab überhaupt gefunden wird. Sonst Ende (Datenfehler beim Import)
				grabID = Karteien.Grab.ID(grabNr, connectString)
				' An import left an address pointing at an unknown grave. The method returns ""
				' and deletes nothing.
				If grabID.Length = 0 Then
					Return ""
				End If
				pGrabID = grabID
			End If
		End If

		If pIstReservation Then
			' Reservation kann immer gelöscht werden, wenn keine Verknüpfung mit einer Bestattung vorhanden
			If grabNr.Length <> 0 Then
				CMD = "Select LC From PendenzAdr"
				CMD &= " Where BEREICH='FR'"
				CMD &= " And FALLID='" & SqlWert(pFallID) & "'"
				CMD &= " And ZNR='" & SqlWert(pFallZNR) & "'"
				CMD &= " And TYP='G'"
				CMD &= " And OBJEKT_ID='" & SqlWert(grabNr) & "'"

				AL = Db.LoadDataArray(CMD, connectString)

				If AL Is Nothing = False Then
					If AL.Count <> 0 Then
						errMsg = "Bestattungen für Grab '" & grabNr & "' vorhanden."
						errMsg &= " Die Verbindung kann nicht gelöscht werden."
						Return errMsg
					End If
				End If
			End If
		Else
			' Nur löschen, wenn Grab nicht als Reservation gekennzeichnet ist.
			currentStatus = Karteien.Grab.CurrentStatus(pGrabID, connectString)

			' A reserved grave keeps its link. "" is returned, the same as for a successful
			' delete.
			If currentStatus = "R" Then
				Return ""
			End If

			' Nur, wenn es keine Bestattung gibt
			CMD = "Select LC From PendenzAdr"
			CMD &= " Where BEREICH='FR'"
			CMD &= " And FALLID='" & SqlWert(pFallID) & "'"
			CMD &= " And ZNR='" & SqlWert(pFallZNR) & "'"
			CMD &= " And TYP='G'"
			CMD &= " And OBJEKT_ID='" & SqlWert(grabNr) & "'"

			AL = Db.LoadDataArray(CMD, connectString)

			' Both here and below, "" means nothing was deleted, so callers cannot tell this apart
			' from success.
			If AL Is Nothing Then
				Return "" ' Nicht löschen, kann ein Exception sein
			End If

			If AL.Count <> 0 Then
				Return "" ' Nicht löschen, kann ein Exception sein
			End If
		End If

		whereFelder = New String() {DefTbl.FALLID, DefTbl.ZNR, DefTbl.GRAB_ID}
		whereWerte = New String() {pFallID, pFallZNR, pGrabID}
		' The delete matches FALLID, ZNR and pGrabID, or the grave ID found through the address
		' when pGrabID was empty. grabNr only drives the burial checks above.
		errMsg = Db.RecDel(mTable, whereFelder, whereWerte, connectString)

		Return errMsg
	End Function ' DeleteGrabReferenz

	''' <summary>
	''' Gibt die Liste der Gräber für einen Fall-Konzessionsvertrag zurück.
	''' </summary>
	Public Shared Function GetGräber(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As ArrayList

		Dim r As New ArrayList
		Dim dt As DataTable

		Dim CMD As String
		CMD = "Select Grab.ID, Grab.GRABNR, Grab.BEZ"
		CMD &= " From GrabKonzession,Grab"
		CMD &= " Where (GrabKonzession.Grab_ID=Grab.ID)"
		CMD &= " And GrabKonzession.FALLID='" & SqlWert(fallID) & "'"
		CMD &= " And GrabKonzession.ZNR='" & SqlWert(fallZNR) & "'"
		CMD &= " Order By Grab.GRABNR"

		dt = Db.GetDataTable(CMD, connectString, Db.ConnectionType.Missing)

		If Not dt Is Nothing Then
			For Each dr As DataRow In dt.Rows
				Dim grabID, name As String

				grabID = Check.IsVar(dr.Item("ID"))
				name = Check.IsVar(dr.Item("GRABNR"))
				' Each grave is returned as its ID paired with its grave number, with an empty
				' third value.
				r.Add(New myItems(grabID, name, ""))
			Next
		End If

		Return r

	End Function		' GetGräber

	''' <summary>
	''' Gibt die Liste der Gräber für alle Fall-Konzessionsverträge (Fallid/ZNR sind dann leer) oder
	''' für einen bestimmten Konzessionsvertrag (Fallid/ZNR sind dann nicht leer) als Datatable zurück
	''' </summary>
	Public Shared Function GetGräberListe(fallID As String, fallZNR As String, connectString As String) As DataTable
		Dim r As DataTable
		Dim CMD As String

		CMD = "Select Grab.GRABNR As Grab, Grab.BEZ As Name, "
		CMD &= "Grab.GRABART As Grabart"
		' An empty fallID returns every contract and adds FALLID and ZNR so the rows can be told
		' apart. fallZNR is then ignored.
		If fallID.Length = 0 Then
			CMD &= ", GrabKonzession.FALLID, GrabKonzession.ZNR"
		End If
		CMD &= " From GrabKonzession,Grab"
		CMD &= " Where (GrabKonzession.Grab_ID=Grab.ID)"
		If (fallID.Length <> 0) Then
			CMD &= " And GrabKonzession.FALLID='" & SqlWert(fallID) & "'"
			CMD &= " And GrabKonzession.ZNR='" & SqlWert(fallZNR) & "'"
		End If
		CMD &= " Order By Grab.GRABNR"

		r = Db.GetDataTable(CMD, connectString, Db.ConnectionType.Missing)

		Return r

	End Function		' GetGräberListe

	''' <summary>
	''' Gibt die Grab-Nummern des Fall-Konzessionsvertrags als kommagetrennten String zurück   
	''' </summary>
	Public Shared Function GetGrabNrn(ByVal fallID As String, ByVal fallZNR As String, ByVal connectString As String) As String

		Dim s As String = ""
		Dim AL As ArrayList
		Dim CMD As String


		CMD = "SELECT Grab.GRABNR"
		CMD &= " FROM GrabKonzession"
		CMD &= " INNER JOIN Grab ON GrabKonzession.GRAB_ID=Grab.ID"
		CMD &= " WHERE GrabKonzession.FALLID='" & SqlWert(fallID) & "'"
		CMD &= " AND GrabKonzession.ZNR='" & SqlWert(fallZNR) & "'"
		CMD &= " ORDER BY Grab.GRABNR"

		AL = Db.LoadDataArray(CMD, connectString)

		If Not AL Is Nothing Then
			For I As Integer = 0 To AL.Count - 1
				s &= Check.IsVar(AL.Item(I)) & ", "
			Next
			If s.Length <> 0 Then
				' Removes the trailing ", ". For example, "A1, B2, " becomes "A1, B2". With no
				' rows the result stays "".
				s = s.Substring(0, s.Length - 2)
			End If
		End If

		Return s

	End Function ' GetGrabNrn

	''' <summary>
	''' Gibt eine Datatable zurück mit allen Bestattungen
	''' </summary>
	Public Shared Function GetBestattungen(ByVal connectString As String) As DataTable
		Dim dt As New DataTable
		Dim CMD As String
		Dim lastDt As DataTable
		Dim lastDr, mDr As DataRow
		Dim dat As String

		With dt
			.Columns.Add(DefTbl.FALLID, Type.GetType("System.String"))
			.Columns.Add(DefTbl.ZNR, Type.GetType("System.String"))
			.Columns.Add("BEZ", Type.GetType("System.String"))
			.Columns.Add("OBJEKT_ID", Type.GetType("System.String"))
			.Columns.Add("DATUM", Type.GetType("System.String"))
			.Columns.Add("DATSORT", Type.GetType("System.String"))
		End With

		CMD = "Select FALLID, ZNR, BEZ, OBJEKT_ID, DATUM"
		CMD &= " From PendenzAdr"
		CMD &= " Where BEREICH='FR'"
		CMD &= " And TYP='G'"

		lastDt = Db.GetDataTable(CMD, connectString, Db.ConnectionType.Missing)

		If Not lastDt Is Nothing Then
			For Each lastDr In lastDt.Rows
				mDr = dt.NewRow
				mDr.Item(DefTbl.FALLID) = lastDr.Item(DefTbl.FALLID)
				mDr.Item(DefTbl.ZNR) = lastDr.Item(DefTbl.ZNR)
				mDr.Item("BEZ") = lastDr.Item("BEZ")
				mDr.Item("OBJEKT_ID") = lastDr.Item("OBJEKT_ID")
				mDr.Item("DATUM") = ""
				mDr.Item("DATSORT") = ""
				dat = Check.IsVar(lastDr.Item("DATUM"))
				' DATUM and DATSORT are filled only for a valid date. DATSORT holds ConvDatum's
				' converted form of the same value, and otherwise both stay "".
				If Check.IsDate(dat) Then
					mDr.Item("DATUM") = dat
					mDr.Item("DATSORT") = gFormat.ConvDatum(dat, True)
				End If

				dt.Rows.Add(mDr)
			Next
		End If

		Return dt
	End Function ' GetBestattungen

	''' <summary>
	''' Nimmt die Daten aus dem Pendenzformular des Bereichs Todesfall entgegen
	''' und versucht die Bestattung in den Adressen und Grabkartei nachzuführen.
	''' </summary>
	''' <param name="pBestattungsart">Erdbestattung</param>
	Public Overloads Shared Function AddBestattung(ByVal pTodesFallID As String,
																							ByVal pTodesFallZNR As String,
																							ByVal pKonzessionFallID As String,
																							ByVal pKonzessionFallZNR As String,
																							ByVal pGrabNr As String,
																							ByVal pTodesdatum As String,
																							ByVal pBestattungsdatum As String,
																							ByVal pBestattungsart As String,
																							ByVal benutzerLogin As String,
																							ByVal connectString As String) As String

		Dim pendenzTode As New Adressen.Items
		Dim where As String
		Dim errMsg As String

		Dim grabExist As Boolean
		' Nothing is written unless the grave exists in the grave register.
		grabExist = Karteien.Grab.IsExisting(pGrabNr, connectString)

		If grabExist = False Then
			Return "Grab '" & pGrabNr & "' besteht nicht. Die Bestattung kann nicht eingetragen werden."
		End If

		' Es muss zuerst der Todesfall gelesen werden 
		' --------------------------------------------
		where = "PendenzAdr.BEREICH = 'TO'"
		where &= " And PendenzAdr.FALLID = '" & SqlWert(pTodesFallID) & "'"
		where &= " And PendenzAdr.ZNR = '" & SqlWert(pTodesFallZNR) & "'"
		where &= " And PendenzAdr.TYP = 'S'"

		' Only the deceased's entries (type 'S') of the death case are read and copied.
		pendenzTode.Read1(where, "", "", connectString, False)

		' Die Daten übertragen
		' --------------------
		If Not pendenzTode Is Nothing Then
			' Each entry becomes a grave address ('G') on the concession case. The death case is
			' kept as its reference so the death case's object ID can be updated later.
			For Each Item As Adressen.Item In pendenzTode.List
				Dim mItem As Adressen.Item
				Dim saveErrMsg As String

				mItem = New Adressen.Item

				mItem.FallBereich = "FR"
				mItem.FallID = pKonzessionFallID
				mItem.FallZNR = pKonzessionFallZNR

				mItem.AdressID = Item.AdressID
				mItem.AdressGruppe = "G"
				mItem.DefaultAdresse = False
				mItem.NameAndAdresse = Karteien.Adresse.GetAdresse(Item.AdressID,
																			 Karteien.Adresse.FormatAdresse.Allgemein,
																			 connectString,
																			 False,
																			 False)
				mItem.GültigVon = Item.Gebdatum

				' A valid death date from the form takes precedence over the one stored on the
				' address.
				If Check.IsDate(pTodesdatum) Then
					mItem.GültigBis = pTodesdatum
				Else
					mItem.GültigBis = Item.Todesdatum
				End If

				mItem.Datum = pBestattungsdatum
				mItem.Notizen = ""
				mItem.ObjektID = pGrabNr
				mItem.GruppeID = pBestattungsart

				mItem.ReferenzFallBereich = "TO"
				mItem.ReferenzFallID = pTodesFallID
				mItem.ReferenzFallZNR = pTodesFallZNR

				saveErrMsg = Gräber.AddBestattung(mItem,
																				 benutzerLogin,
																				 connectString,
																				 False)
				If saveErrMsg.Length <> 0 Then
					errMsg = saveErrMsg
					' Stops at the first failure. Entries already saved for earlier rows stay in
					' place.
					GoTo ende
				End If
			Next
		End If

		Return ""

ende:
		Return errMsg
	End Function ' AddBestattung

	''' <summary>
	''' Nimmt die Daten entgegen und versucht die Bestattung in den Adressen und Grabkartei 
	''' nachzuführen.
	''' </summary>
	''' <param name="pIsImport">Bei pIsImport ist True kein Todesfall zu setzen (RefFall des Todesfalls ist leer), 
	''' ebenfalls wird der Todesfall beim Konzessionsvertrag nicht gesetzt.
	''' </param>
	Public Overloads Shared Function AddBestattung(ByVal itemGrabkonzession As Adressen.Item,
																								 ByVal benutzerLogin As String,
																								 ByVal connectString As String,
																								 Optional ByVal pIsImport As Boolean = False) As String

		Dim errMsg As String

		' Steps run in order: save the address, link the grave, update the death case, set the
		' death date. A failure stops the later steps but does not undo the earlier ones.
		errMsg = itemGrabkonzession.Save(True, benutzerLogin, connectString)

		If errMsg.Length <> 0 Then
			Return errMsg
		End If

		If itemGrabkonzession.ObjektID.Length <> 0 Then
			Dim newGrabStatus As String
			newGrabStatus = "B"
			' On import the grave status is left unchanged.
			If pIsImport Then
				newGrabStatus = ""
			End If
			errMsg = SetGrabReferenz(itemGrabkonzession.FallID,
																															itemGrabkonzession.FallZNR,
																															itemGrabkonzession.ObjektID,
																															newGrabStatus,
																															benutzerLogin,
																															connectString)
			If errMsg.Length <> 0 Then
				Return errMsg
			End If
		End If

		' Imports have no referenced death case, so the death case's object ID is left alone.
		If itemGrabkonzession.ReferenzFallID.Length <> 0 Then
			errMsg = Adressen.UpdateObjektID("TO",
																					 itemGrabkonzession.ReferenzFallID,
																					 itemGrabkonzession.ReferenzFallZNR,
																					 itemGrabkonzession.AdressID,
																					 "S",
																					 itemGrabkonzession.ObjektID,
																					 connectString)
			If errMsg.Length <> 0 Then
				Return errMsg
			End If
		End If

		' The death date is written to the address register only outside imports, and only when
		' GültigBis holds a valid date.
		If pIsImport = False And Check.IsDate(itemGrabkonzession.GültigBis) Then
			errMsg = Karteien.Adresse.SetTodesdatum(itemGrabkonzession.AdressID,
																							itemGrabkonzession.GültigBis,
																							connectString)
			If errMsg.Length <> 0 Then
				Return errMsg
			End If
		End If

		Return ""
	End Function ' AddBestattung

	''' <summary>
	''' Gibt eine Datatable mit allen Konzessionsverträgen zurück.
	''' </summary>
	''' <remarks>
	''' LC<>'J' sind alle gültigen, d.h. nicht gelöschten Verträge und können nur 
	''' Status='N' und 'A' haben.
	''' </remarks>
	Public Shared Function GetKonzessionsverträge(ByVal pOnlyAktiveVerträge As Boolean,
																								ByVal connectString As String) As DataTable
		Dim r As DataTable
		Dim CMD As String

		CMD = "Select Grab.GRABNR, Grab.ID, GrabKonzession.FALLID, GrabKonzession.ZNR, "
		CMD &= "Pendenz.DATUM1, Pendenz.DATUM2, Pendenz.BEZ"
		CMD &= " From GrabKonzession,Grab,Pendenz"
		CMD &= " Where (GrabKonzession.GRAB_ID=Grab.ID)"
		CMD &= " And (GrabKonzession.FALLID=Pendenz.ID) And (GrabKonzession.ZNR=Pendenz.ZNR)"
		CMD &= " And Pendenz.BEREICH='FR'"
		' Only contracts not marked deleted (LC<>'J') are listed.
		CMD &= " And GrabKonzession.LC<>'J'"
		If pOnlyAktiveVerträge Then
			CMD &= " And Pendenz.STATUS='N'"
		End If
		CMD &= " Order By GrabKonzession.FALLID, GrabKonzession.ZNR"

		r = Db.GetDataTable(CMD, connectString, Db.ConnectionType.Missing)
		Return r

	End Function ' GetKonzessionsverträge

	''' <summary>
	''' Gibt ein Array mit 2 Items zurück. Das erste Item enthält die FallID und FallZNR
	''' des Grabkonzessionsvertrags zurück. Das 2. Item enthält die Pendenzbezeichnung.
	''' </summary>
	''' <remarks>
	''' Der erste gefundene Grabkonzessionsvertrag-SortOrder wird vorzugsweise 
	''' zurückgegeben:
	''' Items(0) = FallId & "¦" & FallZNR
	''' Items(1) = Pendenzbezeichnung
	''' </remarks>
	Public Shared Function GetKonzessionsvertrag(ByVal pGrabNr As String,
																								ByVal pNurAktiveVerträge As Boolean,
																								ByVal connectString As String) As String()
		Dim dt As DataTable
		Dim r() As String
		Dim CMD As String
		Dim row As DataRow

		r = New String() {"", ""}

		CMD = "SELECT "
		CMD &= "GrabKonzession.FALLID"
		CMD &= ", GrabKonzession.ZNR"
		CMD &= ", Pendenz.BEZ"
		CMD &= " FROM (GrabKonzession"
		CMD &= " INNER JOIN Grab ON GrabKonzession.GRAB_ID=Grab.ID)"
		CMD &= " INNER JOIN Pendenz ON (GrabKonzession.FALLID=Pendenz.ID"
		CMD &= " AND GrabKonzession.ZNR=Pendenz.ZNR)"

		CMD &= " WHERE Grab.GRABNR='" & SqlWert(pGrabNr) & "'"
		CMD &= " AND GrabKonzession.LC<>'J'"
		CMD &= " AND Pendenz.BEREICH='FR'"
		If pNurAktiveVerträge Then
			CMD &= " AND Pendenz.STATUS='N'"
			' Sorted by FALLID ascending and ZNR descending. The first row is taken, which is the
			' highest ZNR of the lowest FALLID.
			CMD &= " ORDER BY GrabKonzession.FALLID, GrabKonzession.ZNR DESC"
		Else
			' Cases with status 'A' or 'Z' are never returned in this mode.
			CMD &= " AND Pendenz.STATUS NOT IN ('A','Z')"
			' Outside the active-only mode the status, sorted descending, decides before FALLID.
			' Only the first row is returned, so this sort order chooses which contract wins.
			CMD &= " ORDER BY Pendenz.STATUS DESC"
			CMD &= ", GrabKonzession.FALLID"
			CMD &= ", GrabKonzession.ZNR DESC"
		End If

		dt = Db.GetDataTable(CMD, connectString, Db.ConnectionType.Missing)

		If dt Is Nothing = False Then
			If dt.Rows.Count <> 0 Then
				row = dt.Rows(0)
				' FALLID and ZNR are joined with "¦" into a single item, so callers must split on
				' that character. For example, FALLID "123" and ZNR "2" give "123¦2". Both items
				' stay "" when no contract matches.
				r(0) = Check.IsVar(row.Item("FALLID")) & "¦" & Check.IsVar(row.Item(DefTbl.ZNR))
				r(1) = Check.IsVar(row.Item("BEZ"))
			End If
		End If

		Return r
	End Function ' GetKonzessionsvertrag

End Class ' Gräber

End Namespace
