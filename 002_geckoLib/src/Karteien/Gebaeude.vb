' Shared lookup and query helpers for building records (table Gebaeude) and their entrances,
' flats, parcels and streets. Each query is built as an SQL string with single quotes doubled and
' run through DataLayer using the provider held in pt. Most members take a building ID or number
' plus a connection string and return one value, a filled structure, or Nothing or an empty string
' when nothing matches. Many queries drop rows with LC='J' as deactivated, and several also skip
' GSTAT 1007–1009, which StatusName labels Abgebrochen, Nicht realisiert and Annulliert.
' SqlSelectCommand1 and the Item finders produce a search query or a filter fragment that the
' Items list reads into objects.
Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Karteien
	Partial Public Class Gebäude
#Region "Declarations"
		''' <summary>
		''' Holds the same three GSTAT codes that SqlSelectCommand1 and GetItemsByGebäudeNr write
		''' out literally, already in parenthesised IN-list form so it can follow an IN keyword.
		''' </summary>
		Public Const inRangeGebäudeNotExisting As String = "('1007', '1008', '1009')"
		''' <summary>
		''' Provider passed to every DataLayer call in this class.
		''' </summary>
		Shared pt As ProviderType = ProviderType.SqlServer
#End Region

		''' <summary>
		''' Builds a map.geo.admin.ch link centred on E/N with a marker at the crosshair. For
		''' example, E=2600000, N=1200000 and embed=True give the embed.html page with the given
		''' layer, ending in &amp;E=2600000&amp;N=1200000. Without embed the query string follows
		''' the site root directly.
		''' </summary>
		Public Shared Function UrlGeoAdmin(ByVal koordinateE As Double, ByVal koordinateN As Double, Optional ByVal embed As Boolean = True, Optional ByVal layer As String = "ch.bfs.gebaeude_wohnungs_register") As String
			Dim url As String = "https://map.geo.admin.ch/"
			If embed Then url &= "embed.html"
			url &= "?"
			url &= "layers=" & layer
			url &= "&bgLayer=ch.swisstopo.pixelkarte-farbe"
			url &= "&zoom=12"
			url &= "&crosshair=marker"
			url &= "&lang=de"
			url &= "&topic=ech"
			' Double.ToString follows the current culture, so a fractional coordinate is written
			' with that culture's decimal separator.
			url &= "&E=" & koordinateE.ToString & "&N=" & koordinateN.ToString
			Return url
		End Function


		''' <summary>
		''' Resolves koordinaten from clipboard. Returns string array with [0]=Ost, [1]=Nord
		''' </summary>
		Public Shared Function ResolveKoordinatenFromClipboard(ByVal clipboardText As String) As String()
			Dim strEast As String = ""
			Dim strNorth As String = ""
			Dim strArr As String()

			'break up coordinates depending on format
			strArr = clipboardText.Split(New Char() {","c})
			' The comma format is tried first, and the slash format only when the comma split
			' doesn't give exactly two parts. For example, "2'600'000/1'200'000" gives one part on
			' the comma split, then becomes "2600000" and "1200000" once the apostrophes are
			' removed. Input with three or more parts in both formats leaves both strings empty.
			If strArr.Length = 2 Then
				strEast = strArr(0).Replace("'", "")
				strNorth = strArr(1).Replace("'", "")
			Else
				strArr = clipboardText.Split(New Char() {"/"c})
				If strArr.Length = 2 Then
					strEast = strArr(0).Replace("'", "")
					strNorth = strArr(1).Replace("'", "")
				End If
			End If

			' The result is always a two-element array. When either part fails
			' Validation.IsDouble, both elements stay empty, so callers test for empty strings
			' rather than Nothing.
			Dim arrRet(1) As String
			arrRet(0) = ""
			arrRet(1) = ""
			If Validation.IsDouble(strEast) And (Validation.IsDouble(strNorth)) Then
				arrRet(0) = strEast.ToString
				arrRet(1) = strNorth.ToString
			End If
			Return arrRet
		End Function

		Public Shared ReadOnly Property KoordinatenEN(ByVal gebäudeID As String, ByVal connectString As String) As Double()
			Get
				' An empty ID returns Nothing, the same as a missing row or unusable coordinates.
				' Otherwise the result is an {E, N} pair.
				If gebäudeID.Length = 0 Then Return Nothing
				Dim arr(1) As Double

				Dim strSql As String = "SELECT GKODE, GKODN"
				strSql &= ", GKODX, GKODY"
				strSql &= " FROM Gebaeude"
				strSql &= " WHERE ID='" & Replace(gebäudeID, "'", "''") & "'"
				Dim Row As DataRow = GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)
				If Not (Row Is Nothing) Then
					Dim temp As String = Format.ToString(Row("GKODE"))
					Dim temp2 As String = Format.ToString(Row("GKODN"))

					'konsistente Behandlung von Koordinaten-Feldern damit keine Probleme durch Trigger
					If (temp = "0") Then temp = ""
					' A stored 0 counts as empty, so a zero in either E or N makes the method fall
					' back to the X/Y pair.
					If (temp2 = "0") Then temp2 = ""
					' With E or N missing, X/Y are converted by adding 2000000 to X and 1000000 to
					' Y. For example, GKODX 600000 and GKODY 200000 give {2600000, 1200000}. If
					' X/Y are also empty, zero or non-numeric, the result is Nothing.
					If temp.Length = 0 Or temp2.Length = 0 Then
						'jetzt verwenden wir die XY Koordinaten
						Dim tempX As String = Format.ToString(Row("GKODX"))
						Dim tempY As String = Format.ToString(Row("GKODY"))
						If (tempX = "0") Then tempX = ""
						If (tempY = "0") Then tempY = ""
						If Not (tempX.Length = 0) And Not (tempY.Length = 0) Then
							If Validation.IsDouble(tempX) And Validation.IsDouble(tempY) Then
								arr(0) = Convert.ToDouble(tempX) + 2000000
								arr(1) = Convert.ToDouble(tempY) + 1000000
								Return arr
							End If
						End If
					ElseIf temp.Length > 0 And temp2.Length > 0 Then
						' When E and N are both present but not numeric, the method returns
						' Nothing without trying X/Y.
						If Validation.IsDouble(temp) And Validation.IsDouble(temp2) Then
							arr(0) = Convert.ToDouble(temp)
							arr(1) = Convert.ToDouble(temp2)
							Return arr
						End If
					End If
				End If

				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Mirrors KoordinatenEN but returns whole-number {X, Y}: the X/Y columns are preferred,
		''' and E/N are the fallback with the offsets subtracted.
		''' </summary>
		Public Shared ReadOnly Property KoordinatenXY(ByVal gebäudeID As String, ByVal connectString As String) As Long()
			Get
				If gebäudeID.Length = 0 Then Return Nothing
				Dim arr(1) As Long
				' Set only where a branch has filled arr, so every other path ends in Nothing.
				Dim Koordinaten_XY As Boolean = False


				Dim strSql As String = "SELECT GKODX, GKODY, GKODE, GKODN"
				strSql &= " FROM Gebaeude"
				strSql &= " WHERE ID='" & Replace(gebäudeID, "'", "''") & "'"
				Dim Row As DataRow = GetDataRow(strSql, Nothing, connectString, pt, True, "", Nothing)
				If Not (Row Is Nothing) Then
					Dim temp As String = Format.ToString(Row("GKODX"))
					Dim temp2 As String = Format.ToString(Row("GKODY"))

					'konsistente Behandlung von Koordinaten-Feldern damit keine Probleme durch Trigger
					If (temp = "0") Then temp = ""
					If (temp2 = "0") Then temp2 = ""
					If temp.Length = 0 Or temp2.Length = 0 Then
						'jetzt verwenden wir die EN Koordinaten wenn XY leer sind
						Dim tempE As String = Format.ToString(Row("GKODE"))
						Dim tempN As String = Format.ToString(Row("GKODN"))
						If (tempE = "0") Then tempE = ""
						If (tempN = "0") Then tempN = ""
						If Not (tempE.Length = 0) And Not (tempN.Length = 0) Then
							' E/N only need to pass IsDouble. CLng then rounds to a whole number,
							' so GKODE 2600000.6 becomes 2600001 and X becomes 600001.
							If Validation.IsDouble(tempE) And Validation.IsDouble(tempN) Then
								Koordinaten_XY = True
								arr(0) = CLng(tempE) - 2000000
								arr(1) = CLng(tempN) - 1000000
							End If
						End If
					ElseIf temp.Length > 0 And temp2.Length > 0 Then
						' The direct X/Y path requires Validation.IsLong, while the E/N fallback
						' above only checks IsDouble.
						If Validation.IsLong(temp) And Validation.IsLong(temp2) Then
							Koordinaten_XY = True
							arr(0) = CLng(temp)
							arr(1) = CLng(temp2)
						End If
					End If
				End If

				If Koordinaten_XY Then Return arr
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Returns the PARZNR column of a non-deactivated building with this GEBNR. Elsewhere in
		''' this class PARZNR joins to Parzelle.ID, so the value is a parcel ID.
		''' </summary>
		Public Shared ReadOnly Property GetParzelleByGebäudeNr(ByVal pGebäudeVersNr As String, _
															   ByVal areaID As String, _
															   ByVal connectString As String) As String
			Get
				Dim strSqlSelect As String = "SELECT PARZNR"
				strSqlSelect &= " FROM Gebaeude"
				strSqlSelect &= " WHERE GEBNR='" & Replace(pGebäudeVersNr, "'", "''") & "'"
				strSqlSelect &= " AND LC<>'J'"
				Dim strGetParzelle As String = GetSingleStringValue(strSqlSelect, Nothing, connectString, pt, "", Nothing)

				Return strGetParzelle
			End Get
		End Property

		''' <summary>
		''' Returns the building's first active entrance as a structure with a readable address.
		''' </summary>
		Public Shared ReadOnly Property GetHaupteingang(ByVal gebäudeID As String, ByVal areaID As String, ByVal connectString As String) As Haupteingang
			Get
				Dim Row As DataRow
				' Every field starts as an empty string, so callers get empty values rather than
				' unset ones for an empty ID or when no entrance matches.
				Dim eingang As Haupteingang = Nothing
				eingang.GebäudeID = ""
				eingang.GebäudeEingangID = ""
				eingang.StrassenID = ""
				eingang.StrassenName = ""
				eingang.HausNr = ""
				eingang.Adresse = ""
				If gebäudeID.Length = 0 Then Return eingang

				Dim strSql As String = "SELECT GebEingang.ID, GebEingang.GEBID, GebEingang.STRID, "
				strSql &= "GebEingang.GSTR, GebEingang.GEINR, Strasse.SPLZ AS GPLZ"
				strSql &= " FROM GebEingang"
				strSql &= " INNER JOIN Gebaeude ON (GebEingang.GEBID=Gebaeude.ID)"
				' The LEFT JOIN keeps entrances without a street record; GPLZ is then empty and no
				' postcode is appended.
				strSql &= " LEFT JOIN Strasse ON (GebEingang.STRID=Strasse.ID)"
				strSql &= " WHERE GebEingang.LC<>'J'"
				' Entrances with DSTAT 2007 or 2009 are skipped, the same as in AnzahlEingänge.
				strSql &= " And GebEingang.DSTAT Not In ('2007','2009')"
				strSql &= " And GebEingang.GEBID='" & Replace(gebäudeID, "'", "''") & "'"
				' Ordering by EINGNR decides which entrance comes first when a building has
				' several.
				strSql &= " ORDER BY GebEingang.GEBID, GebEingang.EINGNR"
				Row = DataLayer.GetDataRow(strSql, Nothing, connectString, pt, False, "", Nothing)
				If Not (Row Is Nothing) Then
					eingang.GebäudeID = Format.ToString(Row("GEBID"))
					eingang.GebäudeEingangID = Format.ToString(Row("ID"))
					eingang.StrassenID = Format.ToString(Row("STRID"))
					eingang.StrassenName = Format.ToString(Row("GSTR"))
					eingang.HausNr = Format.ToString(Row("GEINR"))
					' The address is built as "GSTR GEINR", then ", GPLZ" if a postcode exists,
					' then a space and Strasse.Ortschaft when STRID is set. For example:
					' "Dorfstrasse 5, 8000 " followed by the locality.
					eingang.Adresse = eingang.StrassenName & " " & eingang.HausNr
					If Format.ToString(Row("GPLZ")).Length <> 0 Then
						eingang.Adresse = eingang.Adresse & ", " & Format.ToString(Row("GPLZ"))
					End If
					Dim strStrID As String = Format.ToString(Row("STRID"))
					If strStrID.Length <> 0 Then
						eingang.Adresse = eingang.Adresse & " " & Strasse.Ortschaft(strStrID, connectString)
					End If
				End If

				Return eingang
			End Get
		End Property

		''' <summary>
		''' The lookup by EGID has no LC filter, so the ID of a deactivated building is returned as
		''' well.
		''' </summary>
		Public Shared ReadOnly Property GetIdByEGID(ByVal pEGID As String, ByVal connectString As String) As String
			Get
				Dim strSql As String = "SELECT ID FROM Gebaeude"
				strSql &= " WHERE EGID='" & Replace(pEGID, "'", "''") & "'"
				Dim strGebID As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

				Return strGebID
			End Get
		End Property

		''' <summary>
		''' ID des Gebäudes soll gemäss GEBNR gefunden werden.
		''' </summary>
		Public Shared ReadOnly Property GetIdByGebäudeNr(ByVal pGebäudeNr As String, _
														 ByVal pParzelleID As String, _
														 ByVal pGrundbuchKreisNr As String, _
														 ByVal connectString As String) As String
			Get
				' Picks the query shape. With neither parcel nor Kreis, only GEBNR is searched.
				' With just a Kreis number, it filters on Parzelle.GBKREISNR. With a parcel ID, it
				' filters on Gebaeude.PARZNR.
				Dim bParzNrMithilfeGBKreisNr As Boolean = True
				If pParzelleID.Length = 0 And pGrundbuchKreisNr.Length = 0 Then
					bParzNrMithilfeGBKreisNr = False
				ElseIf pParzelleID.Length = 0 Then
					'use the pGrundbuchKreisNr
					If pGrundbuchKreisNr.Length = 0 Then
						pGrundbuchKreisNr = "0"
					End If
				Else
					'use the pGrundbuchKreisNr from parzelle
					Dim ParzInfo1 As Parzelle.ParzellenInfo1 = Parzelle.ParzInfo(pParzelleID, "", "", connectString)
					' If the parcel isn't found (ParzInfo1.ID is empty), the Grundbuchkreis number
					' passed in is kept.
					If ParzInfo1.ID.Length <> 0 Then
						pGrundbuchKreisNr = ParzInfo1.GrundbuchKreisNr
					End If
				End If

				Dim strSql As String = ""
				If bParzNrMithilfeGBKreisNr = True Then
					strSql = "SELECT Gebaeude.ID"
					strSql &= " FROM Gebaeude"
					strSql &= " INNER JOIN Parzelle ON (Gebaeude.PARZNR=Parzelle.ID)"
					strSql &= " WHERE Gebaeude.GEBNR='" & Replace(pGebäudeNr, "'", "''") & "'"
					strSql &= " AND Gebaeude.LC<>'J'"
					' A parcel ID narrows the match to that parcel directly; otherwise the joined
					' parcel's Grundbuchkreis must match.
					If pParzelleID.Length = 0 Then
						'use the pGrundbuchKreisNr
						strSql &= " AND Parzelle.GBKREISNR='" & Replace(pGrundbuchKreisNr, "'", "''") & "'"
					Else
						'use the pGrundbuchKreisNr from parzelle
						strSql &= " AND Gebaeude.PARZNR='" & Replace(pParzelleID, "'", "''") & "'"
					End If
				Else
					' Only GEBNR and LC are tested here, so the same number in different
					' Grundbuchkreise can match more than one building.
					strSql = "SELECT ID"
					strSql &= " FROM Gebaeude"
					strSql &= " WHERE GEBNR='" & Replace(pGebäudeNr, "'", "''") & "'"
					strSql &= " AND LC<>'J'"
				End If
				Dim strGetGebID As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)

				Return strGetGebID
			End Get
		End Property

		''' <summary>
		''' EGID des Gebäudes soll gemäss GEBNR gefunden werden.
		''' </summary>
		Public Shared ReadOnly Property GetEgidByGebäudeNr(ByVal pGebäudeNr As String, _
														   ByVal connectString As String) As String
			Get
				Dim strSql As String = "SELECT Gebaeude.EGID"
				strSql &= " FROM Gebaeude"
				strSql &= " WHERE Gebaeude.GEBNR='" & Replace(pGebäudeNr, "'", "''") & "'"
				strSql &= " AND Gebaeude.LC<>'J'"
				Dim strEGID As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
				' A stored EGID of 0 is reported as empty, as in FindGebäude.
				If strEGID = "0" Then strEGID = ""

				Return strEGID
			End Get
		End Property

#Region "Load"
		''' <summary>
		''' Finds a building by the street and house number of its non-deactivated entrances.
		''' </summary>
		Public Shared Function FindGebäude(ByVal strasse As String, ByVal hausNr As String, ByVal connectString As String) As String()
			Dim arrResult As String() = New String(1) {"", ""}
			Dim strSql As String

			strSql = "SELECT Gebaeude.EGID, Gebaeude.GEBNR"
			strSql &= " FROM GebEingang"
			strSql &= " INNER JOIN Gebaeude ON (GebEingang.GEBID=Gebaeude.ID)"
			strSql &= " WHERE GebEingang.GSTR='" & Replace(strasse, "'", "''") & "'"
			strSql &= " AND GebEingang.GEINR='" & Replace(hausNr, "'", "''") & "'"
			strSql &= " AND GebEingang.LC<>'J'"

			Dim Data As DataTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
			' Only an unambiguous match fills the result; no match, or several matching entrance
			' rows, leave both elements empty.
			If Not (Data Is Nothing) AndAlso Data.Rows.Count = 1 Then
				Dim Row As DataRow = CType(Data.Rows(0), DataRow)
				' The array order is {GEBNR, EGID}, reversed against the SELECT list.
				arrResult(0) = Format.ToString(Row("GEBNR"))
				arrResult(1) = Format.ToString(Row("EGID"))

				If arrResult(1) = "0" Then arrResult(1) = ""
			End If

			Return arrResult
		End Function

		Public Shared Function SqlSelectCommand1(ByVal f As SelectFilter) As String
			Dim Top As Integer = 0
			' With no filter set, the query is capped at TOP (1000). Any single filter, including
			' a Status value, removes the cap.
			If f.ParzelleID.Length = 0 And f.KatasterNr = 0 And f.GrundbuchNr.Length = 0 And f.GebäudeNr.Length = 0 And f.EGID.Length = 0 And f.Status.Length = 0 And f.ParzelleStrasse.Length = 0 And f.ParzelleHausNr.Length = 0 And f.MutiertAm.Length = 0 And f.MutiertDurch.Length = 0 Then
				Top = 1000
			End If

			Dim strSql As String = "SELECT "
			If Top <> 0 Then
				strSql &= "TOP (" & Top.ToString & ") "
			End If

			strSql &= "Gebaeude.ID"
			strSql &= ", Gebaeude.PARZNR AS PARZID"
			strSql &= ", Gebaeude.GBEZ"
			strSql &= ", Gebaeude.GSTAT"
			strSql &= ", Gebaeude.EGID"
			strSql &= ", Gebaeude.GEBNR"
			strSql &= ", Gebaeude.GEXPORT"
			strSql &= ", Gebaeude.MDATUM"
			strSql &= ", Gebaeude.BENUTZER"

			strSql &= ", Parzelle.PARZNR"
			strSql &= ", Parzelle.GBKREISNR"

			' The LEFT JOIN on GebEingang yields one row per entrance, so a building with two
			' entrances is listed twice. EINGANG is NULL for a building without an entrance.
			strSql &= ", GebEingang.GSTR + ' ' + GebEingang.GEINR AS EINGANG"

			strSql &= " FROM Gebaeude"
			strSql &= " LEFT JOIN GebEingang ON (Gebaeude.ID=GebEingang.GEBID)"

			' The INNER JOIN drops buildings whose PARZNR has no Parzelle row.
			strSql &= " INNER JOIN Parzelle ON (Gebaeude.PARZNR=Parzelle.ID)"

			' Status "deaktiviert", in any case, inverts the LC test so that only deactivated
			' buildings are listed, and adds no GSTAT condition further down.
			If f.Status.ToLower = "deaktiviert" Then
				strSql &= " WHERE Gebaeude.LC='J'"
			Else
				strSql &= " WHERE Gebaeude.LC<>'J'"
			End If
			If f.GebäudeNr.Length <> 0 Then
				strSql &= " AND Gebaeude.GEBNR='" & Replace(f.GebäudeNr, "'", "''") & "'"
			End If
			If f.EGID.Length <> 0 Then
				strSql &= " AND Gebaeude.EGID='" & Replace(f.EGID, "'", "''") & "'"
			End If
			' A parcel ID takes precedence: KatasterNr and GrundbuchNr are only applied when
			' ParzelleID is empty.
			If f.ParzelleID.Length <> 0 Then
				strSql &= " AND Gebaeude.PARZNR='" & Replace(f.ParzelleID, "'", "''") & "'"
			Else
				If f.KatasterNr <> 0 Then
					' KatasterNr is numeric and appended unquoted, and 0 means it isn't set.
					strSql &= " AND Parzelle.PARZNR=" & f.KatasterNr.ToString
				End If
				If f.GrundbuchNr.Length <> 0 Then
					strSql &= " AND Parzelle.GBKREISNR='" & Replace(f.GrundbuchNr, "'", "''") & "'"
				End If
			End If
			If f.ParzelleStrasse.Length <> 0 Then
				' The street is a prefix match through LIKE, so "Haupt" matches "Hauptstrasse",
				' while the house number must match exactly. Both conditions exclude buildings
				' without an entrance row.
				strSql &= " AND GebEingang.GSTR LIKE '" & Replace(f.ParzelleStrasse, "'", "''") & "%'"
			End If

			If f.ParzelleHausNr.Length <> 0 Then
				strSql &= " AND GebEingang.GEINR='" & Replace(f.ParzelleHausNr, "'", "''") & "'"
			End If

			If f.MutiertAm.Length <> 0 Then
				strSql &= " AND Gebaeude.MDATUM='" & Replace(f.MutiertAm, "'", "''") & "'"
			End If
			If f.MutiertDurch.Length <> 0 Then
				strSql &= " AND Gebaeude.BENUTZER='" & Replace(f.MutiertDurch, "'", "''") & "'"
			End If

			' "true" keeps buildings outside GSTAT 1007–1009 and "false" keeps only those; any
			' other Status value adds no condition.
			If f.Status.Length <> 0 Then
				If f.Status.ToLower = "true" Then
					strSql &= " AND Gebaeude.GSTAT NOT IN ('1007', '1008', '1009')"
				ElseIf f.Status.ToLower = "false" Then
					strSql &= " AND Gebaeude.GSTAT IN ('1007', '1008', '1009')"
				ElseIf f.Status.ToLower = "deaktiviert" Then
				End If
			End If

			Return strSql
		End Function

		''' <summary>
		''' The filter fragment goes to Items.Read. An item is returned only when exactly one was
		''' read, otherwise Nothing.
		''' </summary>
		Public Shared Function GetItem(ByVal gebäudeId As String, ByVal connectString As String) As Item
			Dim f As String = "Gebaeude.ID='" & Replace(gebäudeId, "'", "''") & "'"
			Dim itemList As New Items
			itemList.Read(f, "", connectString)
			If Not (itemList Is Nothing) AndAlso itemList.List.Count = 1 Then
				Dim foundItem As Item = CType(itemList.List(0), Item)
				Return foundItem
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Follows the same single-match rule as GetItem, keyed by EGID, so duplicate EGIDs give
		''' Nothing.
		''' </summary>
		Public Shared Function GetItemByEGID(ByVal egid As String, ByVal connectString As String) As Item
			Dim f As String = "Gebaeude.EGID='" & Replace(egid, "'", "''") & "'"
			Dim itemList As New Items
			itemList.Read(f, "", connectString)
			If Not (itemList Is Nothing) AndAlso itemList.List.Count = 1 Then
				Dim foundItem As Item = CType(itemList.List(0), Item)
				Return foundItem
			End If
			Return Nothing
		End Function

#Region "Helper Funktionen"
		''' <summary>
		''' Adresse des Gebäudes.
		''' </summary>
		Public Shared ReadOnly Property Adresse(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				Dim strResult As String = ""
				If gebäudeID.Length = 0 Then Return ""
				Dim strSql As String

				strSql = "SELECT GebEingang.GSTR, GebEingang.GEINR, Strasse.SPLZ AS GPLZ,Strasse.SPLZNAME"
				strSql &= " FROM GebEingang"
				strSql &= " INNER JOIN Strasse ON (GebEingang.STRID=Strasse.ID)"
				strSql &= " WHERE GebEingang.GEBID='" & Replace(gebäudeID, "'", "''") & "'"
				strSql &= " AND GebEingang.LC<>'J'"
				strSql &= " ORDER BY GebEingang.EINGNR"

				Dim Row As DataRow = DataLayer.GetDataRow(strSql, Nothing, connectString, pt, False, "", Nothing)
				If Not (Row Is Nothing) Then
					strResult = Format.ToString(Row("GSTR")) & " " & Format.ToString(Row("GEINR")) & ", "
					strResult &= Format.ToString(Row("GPLZ")) & " " & Format.ToString(Row("SPLZNAME"))
				End If

				Return strResult
			End Get
		End Property

#End Region

#Region "Existing"

		''' <summary>
		''' Any matching row with a non-empty LC counts as existing, whether the building is
		''' deactivated or not.
		''' </summary>
		Public Shared Function IsExistingByEGID(ByVal strEGID As String, ByVal connectString As String) As Boolean
			Dim strSql As String = "SELECT LC FROM Gebaeude"
			strSql &= " WHERE EGID='" & Replace(strEGID, "'", "''") & "'"
			Dim strIsExisting As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			If strIsExisting.Length = 0 Then Return False

			Return True

		End Function

		''' <summary>
		''' Prüft, ob das Gebäude mit der angegebenen Gebäudenummer im Grundbuchkreis existiert.
		''' </summary>
		Public Shared Function IsExistingByGebäudeNr(ByVal pGebäudeNr As String, _
													  ByVal pParzelleID As String, _
													  ByVal connectString As String, _
													  Optional ByVal pGrundbuchKreisNr As String = "") As Boolean
			' Without a parcel ID, the Kreis number is used as given, with "0" standing in for an
			' empty one. With a parcel ID, the parcel's Grundbuchkreis replaces the argument if
			' the parcel is found.
			If pParzelleID.Length = 0 Then
				'use the pGrundbuchKreisNr
				If pGrundbuchKreisNr.Length = 0 Then
					pGrundbuchKreisNr = "0"
				End If
			Else
				'use the pGrundbuchKreisNr from parzelle
				Dim ParzInfo1 As Parzelle.ParzellenInfo1 = Parzelle.ParzInfo(pParzelleID, "", "", connectString)
				If ParzInfo1.ID.Length <> 0 Then
					pGrundbuchKreisNr = ParzInfo1.GrundbuchKreisNr
				End If
			End If

			' There is no LC filter, so deactivated buildings also count. The answer rests on a
			' non-empty LC value coming back for the match.
			Dim strSql As String = "SELECT Gebaeude.LC"
			strSql &= " FROM Gebaeude"
			strSql &= " INNER JOIN Parzelle ON (Gebaeude.PARZNR=Parzelle.ID)"
			strSql &= " WHERE Gebaeude.GEBNR='" & Replace(pGebäudeNr, "'", "''") & "'"
			strSql &= " AND Parzelle.GBKREISNR='" & Replace(pGrundbuchKreisNr, "'", "''") & "'"
			Dim strResult As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			If strResult.Length = 0 Then Return False
			Return True

		End Function

		Public Shared Function IsExistingByID(ByVal strGebäudeID As String, ByVal connectString As String) As Boolean
			Dim ColNames() As String = New String() {"ID"}
			Dim ValueNames() As String = New String() {strGebäudeID}

			' Delegates to DataLayer.RowIsAdded with one column name and its value in parallel
			' arrays; AssekuranzNrIsExisting does the same for GEBNR.
			Dim result As Boolean = DataLayer.RowIsAdded(mTableName, ColNames, ValueNames, connectString, pt, True)
			Return result
		End Function
		Public Shared Function AssekuranzNrIsExisting(ByVal strGebäudeNr As String, ByVal connectString As String) As Boolean
			Dim ColNames() As String = New String() {"GEBNR"}
			Dim ValueNames() As String = New String() {strGebäudeNr}
			Dim result As Boolean = DataLayer.RowIsAdded(mTableName, ColNames, ValueNames, connectString, pt, True)
			Return result
		End Function

#End Region

#End Region

#Region "Items"

		''' <summary>
		''' Uses the same filter and single-match rule as GetItem.
		''' </summary>
		Public Shared Function FindItem(ByVal gebäudeID As String, ByVal connectString As String) As Item
			Dim f As String = "Gebaeude.ID='" & Replace(gebäudeID, "'", "''") & "'"
			Dim itemList As New Items
			itemList.Read(f, "", connectString)
			If Not (itemList Is Nothing) AndAlso itemList.List.Count = 1 Then
				Dim foundItem As Item = CType(itemList.List(0), Item)
				Return foundItem
			End If
			Return Nothing
		End Function

		''' <summary>
		''' Die ItemsListe der übereinstimmenden Gebäude
		''' </summary>
		Public Shared Function GetItemsByGebäudeNr(ByVal pParzelleID As String, ByVal pGebäudeNr As String, ByVal pParams As Mandant.CurrentParameter, ByVal connectString As String, Optional ByVal pGrundbuchNr As String = "") As Items
			Dim GrundbuchNrTmp As String = pGrundbuchNr

			' Resolves the Grundbuchkreis in order. An explicit pGrundbuchNr wins. Otherwise, when
			' the mandant parameters report Grundbuch numbers, the parcel's ParzelleKreisNr is
			' used, with 0 meaning none. Otherwise the value comes from Parzelle.GrundbuchNr for a
			' non-empty parcel ID.
			If GrundbuchNrTmp.Length = 0 And Parzelle.HasGrundbuchNr(pParams) Then
				Dim parzParts As Parzelle.ParzellenParts = Parzelle.ParzParts(pParzelleID, connectString)
				If parzParts.ParzelleKreisNr <> 0 Then GrundbuchNrTmp = parzParts.ParzelleKreisNr.ToString
			ElseIf GrundbuchNrTmp.Length = 0 And pParzelleID.Length <> 0 Then
				GrundbuchNrTmp = Parzelle.GrundbuchNr(pParzelleID, connectString)
			End If

			Dim f As String = "Gebaeude.GEBNR='" & Replace(pGebäudeNr, "'", "''") & "'"
			' Excludes GSTAT 1007–1009. With no Kreis resolved, GEBNR is matched across all
			' Kreise, and the whole list is returned, possibly empty or with several entries.
			f &= " AND Gebaeude.GSTAT NOT IN ('1007', '1008', '1009')"
			If GrundbuchNrTmp.Length <> 0 Then f &= " And Parzelle.GBKREISNR='" & Replace(GrundbuchNrTmp, "'", "''") & "'"

			Dim itemList As New Items
			itemList.Read(f, "", connectString)
			Return itemList
		End Function

#End Region

#Region "Helper Funktionen"

		''' <summary>
		''' Counts flats whose WKCHE isn't 7300. Flats with WSTAT 3007–3009 or LC "J" are not read
		''' at all, and the count is 0 when no table comes back.
		''' </summary>
		Public Shared ReadOnly Property AnzahlWohnungen(ByVal gebäudeID As String, ByVal connectString As String) As Integer
			Get
				Dim strSql As String = "SELECT WKCHE FROM Wohnung"
				strSql &= " WHERE GEBID='" & Replace(gebäudeID, "'", "''") & "'"
				strSql &= " And WSTAT Not In ('3007', '3008', '3009')"
				strSql &= " And LC<>'J'"
				Dim intAnzahl As Integer = 0
				Dim Data As DataTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
				If Not (Data Is Nothing) Then
					For Each Row As DataRow In Data.Rows
						Dim strKueche As String = Format.ToString(Row("WKCHE"))
						If strKueche <> "7300" Then
							intAnzahl += 1
						End If
					Next
				End If

				Return intAnzahl
			End Get
		End Property

		''' <summary>
		''' Sums WAZIM over the same flats as AnzahlWohnungen, without the WKCHE test. It returns -1
		''' when the value fails Validation.IsInteger, which keeps that case apart from a real sum
		''' of 0.
		''' </summary>
		Public Shared Function Zimmer(ByVal gebäudeID As String, ByVal connectString As String) As Integer
			Dim strSql As String = "SELECT SUM(WAZIM) FROM Wohnung"
			strSql &= " WHERE GEBID='" & Replace(gebäudeID, "'", "''") & "'"
			strSql &= " And WSTAT NOT IN ('3007', '3008', '3009')"
			strSql &= " And LC<>'J'"
			Dim strZimmer As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			If Validation.IsInteger(strZimmer) Then
				Return Convert.ToInt32(strZimmer)
			End If

			Return -1
		End Function

		''' <summary>
		''' Counts entrances with the same DSTAT and LC exclusions as GetHaupteingang, giving 0 when
		''' no table comes back.
		''' </summary>
		Public Shared ReadOnly Property AnzahlEingänge(ByVal gebäudeID As String, ByVal connectString As String) As Integer
			Get
				Dim Data As DataTable
				Dim strSql As String = "Select LC From GebEingang"
				strSql &= " Where GEBID='" & Replace(gebäudeID, "'", "''") & "'"
				strSql &= " And DSTAT Not In ('2007','2009')"
				strSql &= " And LC<>'J'"
				Dim intAnzahl As Integer = 0
				Data = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
				If Not (Data Is Nothing) Then
					intAnzahl = Data.Rows.Count
				End If

				Return intAnzahl
			End Get
		End Property

		Public Shared ReadOnly Property ParzelleID(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				' This and the one-column getters below all go through GetValue, which reads by ID
				' with no LC filter.
				Return GetValue("PARZNR", gebäudeID, connectString)
			End Get
		End Property

		Public Shared ReadOnly Property EGID(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				Return GetValue("EGID", gebäudeID, connectString)
			End Get
		End Property

		Public Shared ReadOnly Property VersicherungsNr(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				Return GetValue("GEBNR", gebäudeID, connectString)
			End Get
		End Property

		Public Shared ReadOnly Property StatusAktuell(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				Return GetValue("GSTAT", gebäudeID, connectString)
			End Get
		End Property

		Public Shared ReadOnly Property DatumPublikation(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				Return GetValue("GEXPORT", gebäudeID, connectString)
			End Get
		End Property

		Public Shared ReadOnly Property BAGID(ByVal gebäudeID As String, ByVal connectString As String) As String
			Get
				Return GetValue("GBAGID", gebäudeID, connectString)
			End Get
		End Property

		Public Shared ReadOnly Property IstDeaktiviert(ByVal gebäudeID As String, ByVal connectString As String) As Boolean
			Get
				' The comparison is case-insensitive, so "J" or "j" in LC both mean deactivated.
				Dim strLC As String = GetValue("LC", gebäudeID, connectString)
				If strLC.ToUpper = "J" Then Return True
				Return False
			End Get
		End Property

		''' <summary>
		''' The column name is concatenated unquoted, so callers must pass an existing Gebaeude
		''' column; only the ID value is quoted and escaped.
		''' </summary>
		Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strGebID As String, ByVal connectString As String) As String
			Dim strSql As String

			strSql = "SELECT " & strColumnBEZ & " FROM Gebaeude"
			strSql &= " WHERE ID='" & Replace(strGebID, "'", "''") & "'"
			Dim Value As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			Return Value
		End Function

		''' <summary>
		''' With forMerkmalskatalog4 the list holds eight codes, 1001–1009 without 1006. Without it,
		''' the list holds five: 1001, 1003, 1004, 1007 and 1009. Entries stay in ascending code
		''' order.
		''' </summary>
		Public Shared Function GetStatus(ByVal forMerkmalskatalog4 As Boolean) As ArrayList
			Dim myReturn As ArrayList
			myReturn = New ArrayList

			myReturn.Add(New myItems("1001", "Projektiert"))
			If (forMerkmalskatalog4 = True) Then myReturn.Add(New myItems("1002", "Bewilligt"))
			myReturn.Add(New myItems("1003", "In Bau"))
			myReturn.Add(New myItems("1004", "Bestehend"))
			If (forMerkmalskatalog4 = True) Then myReturn.Add(New myItems("1005", "Nicht nutzbar"))
			myReturn.Add(New myItems("1007", "Abgebrochen"))
			If (forMerkmalskatalog4 = True) Then myReturn.Add(New myItems("1008", "Nicht realisiert"))
			myReturn.Add(New myItems("1009", "Annulliert/Ungültig"))

			Return myReturn
		End Function

		''' <summary>
		''' Unknown or empty codes return an empty string. Short labels differ from GetStatus in
		''' places: 1003 gives "in Bau" here and "In Bau" there, and 1009 gives "Annulliert" versus
		''' "Annulliert/Ungültig".
		''' </summary>
		Public Shared ReadOnly Property StatusName(ByVal strCodeStatus As String, Optional ByVal pShortVersion As Boolean = False) As String
			Get
				Dim strStatus As String = ""
				If strCodeStatus = "1001" Then
					strStatus = "Gebäude projektiert"
					If pShortVersion Then strStatus = "Projektiert"
				ElseIf strCodeStatus = "1002" Then
					strStatus = "Gebäude bewilligt"
					If pShortVersion Then strStatus = "Bewilligt"
				ElseIf strCodeStatus = "1003" Then
					strStatus = "Gebäude in Bau"
					If pShortVersion Then strStatus = "in Bau"
				ElseIf strCodeStatus = "1004" Then
					strStatus = "Gebäude fertigerstellt"
					If pShortVersion Then strStatus = "Bestehend"
				ElseIf strCodeStatus = "1005" Then
					strStatus = "Gebäude nicht nutzbar"
					If pShortVersion Then strStatus = "Nicht nutzbar"
				ElseIf strCodeStatus = "1007" Then
					strStatus = "Gebäude abgebrochen"
					If pShortVersion Then strStatus = "Abgebrochen"
				ElseIf strCodeStatus = "1008" Then
					strStatus = "Gebäude nicht realisiert"
					If pShortVersion Then strStatus = "Nicht realisiert"
				ElseIf strCodeStatus = "1009" Then
					strStatus = "Gebäude annulliert/ungültig"
					If pShortVersion Then strStatus = "Annulliert"
				End If

				Return strStatus
			End Get
		End Property

#End Region

	End Class

End Namespace
