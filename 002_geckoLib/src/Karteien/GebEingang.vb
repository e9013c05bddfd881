Imports gecko.runtime

Namespace Karteien
Public Class GebEingang

	''' <summary>
	''' SQL IN-list literal, spliced verbatim after "Not In" in GetItems, IsExisting and
	''' Deaktivieren; the two codes equal Status.Aufgehoben and Status.Annulliert, so those filters
	''' drop entrances carrying either status.
	''' </summary>
	Public Const inRangeGebäudeEingangNotExisting As String = "('2007','2009')"
	''' <summary>
	''' Table name of the entrance rows, used both as the target of DeleteRow and UpdateRow and as
	''' the column prefix in filter and sort expressions such as "GebEingang.EINGNR ASC".
	''' </summary>
	Private Const mTableName As String = "GebEingang"
	''' <summary>
	''' Two-digit fallback entrance number returned by Haupteingang and NextEingangsNr when no
	''' usable row exists, and written by Item.Save when EINGNR is empty or a dash placeholder.
	''' </summary>
	Public Const def_EDID As String = "00"
    ''' <summary>
    ''' Provider type handed to every DataLayer call in this class and in the nested Item and Items
    ''' classes, so all queries here are built for one provider.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' Entrance status codes as string constants; the 200x values are what DSTAT holds and what
    ''' StatusCd, GetStatus and the IN-list above refer to.
    ''' </summary>
    Public Structure Status
		Dim Dummy As String
		Public Const Projektiert As String = "2001"
		Public Const InBau As String = "2003"
		Public Const Bestehend As String = "2004"
		Public Const Aufgehoben As String = "2007"
		Public Const Annulliert As String = "2009"

		Public Const Bewilligt As String = "2002"
		Public Const NichtNutzbar As String = "2005"
		Public Const NichtRealisiert As String = "2008"
	End Structure
	''' <summary>
	''' Maps a 100x code to the 200x entrance code with the same last digit, e.g. "1004" gives
	''' Status.Bestehend "2004"; any code not listed, such as "1006" or "", yields "".
	''' </summary>
	Public Shared ReadOnly Property StatusCd(ByVal gebäudeStatus As String) As String
		Get
			If gebäudeStatus = "1001" Then Return GebEingang.Status.Projektiert
			If gebäudeStatus = "1002" Then Return GebEingang.Status.Bewilligt
			If gebäudeStatus = "1003" Then Return GebEingang.Status.InBau
			If gebäudeStatus = "1004" Then Return GebEingang.Status.Bestehend
			If gebäudeStatus = "1007" Then Return GebEingang.Status.Aufgehoben
			If gebäudeStatus = "1005" Then Return GebEingang.Status.NichtNutzbar
			If gebäudeStatus = "1008" Then Return GebEingang.Status.NichtRealisiert
			If gebäudeStatus = "1009" Then Return GebEingang.Status.Annulliert
			Return ""
		End Get
	End Property
	''' <summary>
	''' Builds the pick list of code/label pairs wrapped in myItems, in the order shown; only five
	''' of the eight Status constants appear, Bewilligt, NichtNutzbar and NichtRealisiert are left
	''' out.
	''' </summary>
	Public Shared Function GetStatus() As ArrayList
		Dim strValues As New ArrayList
		strValues.Add(New myItems(Status.Projektiert, "Projektiert"))
		strValues.Add(New myItems(Status.InBau, "In Bau"))
		strValues.Add(New myItems(Status.Bestehend, "Bestehend"))
		strValues.Add(New myItems(Status.Aufgehoben, "Aufgehoben"))
		strValues.Add(New myItems(Status.Annulliert, "Annulliert/Ungültig"))
		Return strValues
	End Function

	''' <summary>
	''' Returns entrance rows joined to their building (EGID, PARZNR), skipping rows whose LC is
	''' 'J'; each string argument must not be Nothing because its Length is read, and an empty
	''' string drops that filter.
	''' </summary>
	Public Shared Function GetItems(ByVal gebäudeID As String, _
																		ByVal strasseName As String, _
																		ByVal onlyAktiveEingänge As Boolean, _
																		ByVal connectString As String) As DataTable
		Dim strSql As String = "SELECT GebEingang.GEBID"
		strSql &= ", GebEingang.EDID"
		strSql &= ", GebEingang.EINGNR"
		strSql &= ", GebEingang.GSTR"
		strSql &= ", GebEingang.GEINR"
		strSql &= ", GebEingang.DSTAT"
		strSql &= ", Gebaeude.EGID"
		strSql &= ", Gebaeude.PARZNR"
		strSql &= " FROM GebEingang"
		strSql &= " INNER JOIN Gebaeude ON (GebEingang.GEBID=Gebaeude.ID)"
		strSql &= " WHERE GebEingang.LC<>'J'"
		' gebäudeID is inserted as given, so the exact GEBID text must be passed.
		If Not gebäudeID.Length = 0 Then
			strSql &= " AND GebEingang.GEBID='" & gebäudeID & "'"
		End If
		' Prefix match on the street text: "Haupt'str" becomes LIKE 'Haupt''str%', the single
		' quote doubled so it stays inside the SQL literal.
		If Not strasseName.Length = 0 Then
			strSql &= " AND GebEingang.GSTR LIKE '" & strasseName.Replace("'", "''") & "%'"
		End If
		' When set, entrances whose DSTAT is in inRangeGebäudeEingangNotExisting are excluded in
		' addition to the LC filter above.
		If onlyAktiveEingänge Then
			strSql &= " AND GebEingang.DSTAT Not In " & inRangeGebäudeEingangNotExisting
		End If
		strSql &= " ORDER BY GebEingang.GEBID, GebEingang.EINGNR"

        Dim dt As DataTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
		Return dt
	End Function
	''' <summary>
	''' Looks up the entrance ID by EGID and EDID among rows not flagged LC 'J'; an empty EDID
	''' returns "" without querying, and EGID is matched on the entrance table's own EGID column.
	''' </summary>
	Public Shared ReadOnly Property GetIdByEGID(ByVal strEGID As String, _
																							 ByVal strEDID As String, _
																							 ByVal connectString As String) As String
		Get
			If strEDID.Length = 0 Then
				Return ""
			End If
			' Integer EDIDs are normalised through CInt so "01" is searched as "1"; non-integer
			' text is searched unchanged, so stored EDIDs must be in the same unpadded form to
			' match.
			If Validation.IsGanzzahl(strEDID) Then
				strEDID = CInt(strEDID).ToString()
			End If
			Dim strSql As String = "SELECT ID FROM GebEingang"
			strSql &= " WHERE EGID='" & strEGID & "'"
			strSql &= " AND EDID='" & strEDID & "'"
			strSql &= " AND LC<>'J'"
			' When several entrances share EGID and EDID, this ordering decides which ID comes
			' first in the result set.
			strSql &= " ORDER BY EINGNR"

			Dim strID As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			Return strID
		End Get
	End Property
	''' <summary>
	''' Same lookup as GetIdByEGID but keyed on the building ID (GEBID) instead of EGID; same EDID
	''' normalisation and empty-EDID short-cut.
	''' </summary>
	Public Shared ReadOnly Property GetIdByGebäudeID(ByVal strGebäudeID As String, _
																									 ByVal strEDID As String, _
																									 ByVal connectString As String) As String
		Get
			If strEDID.Length = 0 Then
				Return ""
			End If
			If Validation.IsGanzzahl(strEDID) Then
				strEDID = CInt(strEDID).ToString()
			End If
			Dim strSql As String = "SELECT ID FROM GebEingang"
			strSql &= " WHERE GEBID='" & strGebäudeID & "'"
			strSql &= " AND EDID='" & strEDID & "'"
			strSql &= " AND LC<>'J'"
			strSql &= " ORDER BY EINGNR"

			Dim strID As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			Return strID
		End Get
	End Property

	''' <summary>
	''' Looks up an entrance ID by building and entrance number; an empty number returns "" at once,
	''' otherwise the number is left-padded to two characters, e.g. "3" becomes "03", matching how
	''' Item.Save stores EINGNR.
	''' </summary>
	Public Shared ReadOnly Property GetIdByEingangsNr(ByVal strGebäudeID As String, _
																										ByVal strEingangsNr As String, _
																										ByVal connectString As String) As String
		Get
			If strEingangsNr.Length = 0 Then
				Return ""
			End If
			strEingangsNr = strEingangsNr.PadLeft(2, "0")
			Dim strSql As String = "SELECT ID FROM GebEingang"
			strSql &= " WHERE GEBID='" & strGebäudeID & "'"
			strSql &= " AND EINGNR='" & strEingangsNr & "'"
			strSql &= " AND LC<>'J'"

			Dim strID As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
			Return strID
		End Get
	End Property

	''' <summary>
	''' Returns True when another active entrance already has the same street, house number, parcel
	''' and building designation; eingangsID is excluded so an entrance does not collide with itself
	''' when re-saved.
	''' </summary>
	Public Shared Function IsExisting(ByVal eingangsID As String, _
									  ByVal strassenID As String, _
									  ByVal hausNr As String, _
									  ByVal parzelleID As String, _
									  ByVal gebäudeBezeichnung As String, _
									  ByVal connectString As String) As Boolean

		' Despite the names, tblNameGebaeude holds the entrance table (mTableName) and
		' tblNameGebäude the building table; the SQL below depends on that assignment.
		Dim tblNameGebaeude As String = mTableName
		Dim tblNameGebäude As String = "Gebaeude"

		Dim strSql As String = "SELECT " & tblNameGebaeude & ".LC"
		strSql = strSql & " FROM " & tblNameGebaeude
		strSql = strSql & " INNER JOIN " & tblNameGebäude & " ON (" & tblNameGebaeude & ".GEBID=" & tblNameGebäude & ".ID)"
		strSql = strSql & " WHERE " & tblNameGebaeude & ".STRID='" & strassenID & "'"

		' Only entrances with an active status and without LC 'J' count as duplicates, so a
		' removed or annulled entrance never blocks a new one.
		strSql = strSql & " AND " & tblNameGebaeude & ".DSTAT Not In " & inRangeGebäudeEingangNotExisting
		strSql = strSql & " AND " & tblNameGebaeude & ".LC<>'J'"

		' Length is used as a Boolean here: any non-zero length adds the house-number filter,
		' while an empty hausNr compares entrances regardless of house number.
		If hausNr.Length Then
			strSql = strSql & " AND " & tblNameGebaeude & ".GEINR='" & hausNr & "'"
		End If
		strSql = strSql & " And " & tblNameGebaeude & ".ID<>'" & eingangsID & "'"
		' An empty parcel or designation is matched against the placeholders '-' and '--', so
		' blank input only finds buildings stored with such a placeholder.
		If parzelleID.Length = 0 Then
			strSql = strSql & " AND " & tblNameGebäude & ".PARZNR In ('-','--')"
		Else
			strSql = strSql & " AND " & tblNameGebäude & ".PARZNR='" & parzelleID & "'"
		End If
		If gebäudeBezeichnung.Length = 0 Then
			strSql = strSql & " AND " & tblNameGebäude & ".GBEZ In ('-','--')"
		Else
			' The designation has its quotes doubled, while the IDs and house number above are
			' inserted as given.
			strSql = strSql & " AND " & tblNameGebäude & ".GBEZ='" & gebäudeBezeichnung.Replace("'", "''") & "'"
		End If

        Dim id As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
		' Any non-empty LC value returned means a matching row was found; an empty result means no
		' duplicate.
		If id.Length = 0 Then Return False
		Return True
	End Function

    ''' <summary>
    ''' Lists entrances with their building number, parcel, EGID and building status, ordered by
    ''' parcel then building number, skipping rows whose LC is 'J'.
    ''' </summary>
    Public Shared Function GetGebäudeByParzelle(ByVal inRangeParzellenID As String,
                                                ByVal strStatus As String,
                                                ByVal connectString As String) As DataTable
        Dim tblNameGebaeude As String = mTableName
        Dim tblNameGebäude As String = "Gebaeude"
        Dim strSql As String = "SELECT " & tblNameGebaeude & ".GEBID"
        strSql = strSql & ", " & tblNameGebaeude & ".GSTR"
        strSql = strSql & ", " & tblNameGebaeude & ".GEINR"
        strSql = strSql & ", " & tblNameGebaeude & ".EINGNR"
        strSql = strSql & ", " & tblNameGebäude & ".GEBNR"
        strSql = strSql & ", " & tblNameGebäude & ".PARZNR"
        strSql = strSql & ", " & tblNameGebäude & ".EGID"
        strSql = strSql & ", " & tblNameGebäude & ".GSTAT"
        strSql = strSql & " FROM " & tblNameGebaeude
        strSql = strSql & " INNER JOIN " & tblNameGebäude & " ON (" & tblNameGebaeude & ".GEBID=" & tblNameGebäude & ".ID)"

        strSql = strSql & " WHERE " & tblNameGebaeude & ".LC<>'J'"
        ' inRangeParzellenID must already be a complete parenthesised SQL list such as
        ' "('12','13')"; it is appended after IN without change, and an empty string drops the
        ' parcel filter.
        If Not inRangeParzellenID.Length = 0 Then
            strSql = strSql & " AND " & tblNameGebäude & ".PARZNR IN " & inRangeParzellenID
        End If
        ' Only whether strStatus is empty matters: any non-empty value restricts the result to
        ' GSTAT '1004', the code StatusCd maps to Bestehend, whatever text was passed.
        If Not strStatus.Length = 0 Then
            strSql = strSql & " AND " & tblNameGebäude & ".GSTAT='1004'"
        End If
        strSql = strSql & " ORDER BY " & tblNameGebäude & ".PARZNR"
        strSql = strSql & ", " & tblNameGebäude & ".GEBNR"

        Dim dt As DataTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
        Return dt
    End Function

	''' <summary>
	''' Bei jedem Gebäudeeingang muss die zugehörige Wohnung auf den Haupteingang gesetzt werden.
	''' Die zugehörigen Dwellings müssen ebenfalls auf den Haupteingang gesetzt werden.
	''' </summary>
	''' <param name="gebäudeID"></param>
	''' <param name="eingangsID"></param>
	''' <param name="connectString"></param>
	Public Shared Function Deaktivieren(ByVal gebäudeID As String, ByVal eingangsID As String, ByVal connectString As String) As String()
		' Result pair: element 0 is a user message and element 1 the database error text; both
		' stay "" on success, so callers test element 0 for failure.
		Dim retVal() As String = New String() {"", ""}
		If gebäudeID.Length = 0 Then
			retVal(0) = "Gebäude: ID nicht definiert"
			Return retVal
		End If
		If eingangsID.Length = 0 Then
			retVal(0) = "GebEingang: ID nicht definiert"
			Return retVal
		End If

		Dim td As String = ""

		Dim strFilterExpression As String = ""
		Dim strSortExpression As String = ""
		Dim dbResult As DataLayer.DbOperationResult
		Dim haupteingangID As String = ""
		Dim haupteingangEDID As String = ""

		'-------------------------------------------------------------------------------------
		'den Haupteingang ermitteln
		'-------------------------------------------------------------------------------------
		Dim eingangItems As GebEingang.Items = New GebEingang.Items

		' Ascending EINGNR puts the lowest remaining entrance first, and List(0) below is taken as
		' the main entrance.
		strSortExpression = mTableName & ".EINGNR ASC"
		strFilterExpression = mTableName & ".GEBID='" & gebäudeID & "'"
		' The entrance being deactivated and entrances with a removed status are excluded, so the
		' main entrance is chosen only among entrances that stay active.
		strFilterExpression &= " AND " & mTableName & ".DSTAT NOT IN " & inRangeGebäudeEingangNotExisting
		strFilterExpression &= " AND " & mTableName & ".ID<>'" & eingangsID & "'"

        ' Passing includeDeactivatedEntrances False makes Read_TOCHECK add LC<>'J' as well;
        ' useMerkmalskatalog4 False means no EGAID column is read.
        eingangItems.Read_TOCHECK(strFilterExpression, strSortExpression, connectString, False, False)
		' With no other active entrance there is nowhere to move the apartments, so the last
		' entrance of a building is refused.
		If eingangItems.List.Count = 0 Then
			retVal(0) = "Der letzte Gebäudeeingang kann nicht gelöscht werden."
			Return retVal
		End If
		Dim itemEingang As GebEingang.Item = eingangItems.List(0)
		haupteingangID = itemEingang.EingangsID
		' The main entrance's EDID is copied onto the moved rows so they carry the EDID of their
		' new entrance.
		haupteingangEDID = itemEingang.EDID
		If haupteingangID.Length = 0 Then
			retVal(0) = "ID des Haupteinganges konnte nicht ermittelt werden."
			Return retVal
		End If
		td = ""
		' Moves every apartment row of the deactivated entrance to the main entrance; this runs
		' before any LC change so the apartments stay attached to an active entrance.
		td = "UPDATE Wohnung"
		td = td & " SET EINGID='" & haupteingangID & "'"
		td = td & ", EDID='" & haupteingangEDID & "'"
		td = td & " WHERE EINGID='" & eingangsID & "'"
        ' Each statement runs on its own; on failure the method returns at once, and updates
        ' already executed by earlier steps remain in the database.
        dbResult = DataLayer.ExecuteSqlCommand(td, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			retVal(0) = "EINGID konnte in der Tabelle Wohnung nicht gesetzt werden."
			retVal(1) = dbResult.ErrorMessage
			Return retVal
		End If

        'Sollte nicht auftreten: Dwelling soll(te) immer einer Wohnung zugeordnet sein.
        Dim tableDwelling = "BauDwelling"
        ' BauDwelling is only touched when DbTableExists (called with column name "LC") reports
        ' it, so databases without that table skip these steps without error.
        If DataLayer.DbTableExists(tableDwelling, connectString, pt, "LC") Then
            td = "UPDATE BauDwelling"
            td = td & " SET EINGID='" & haupteingangID & "'"
            td = td & ", EDID='" & haupteingangEDID & "'"
            td = td & " WHERE EINGID='" & eingangsID & "'"
            dbResult = DataLayer.ExecuteSqlCommand(td, connectString, pt)
            If dbResult.ErrorMessage.Length Then
                retVal(0) = "EINGID konnte in der Tabelle BauDwelling nicht gesetzt werden."
                retVal(1) = dbResult.ErrorMessage
                Return retVal
            End If
        End If


        td = "UPDATE Wohnung"
		td = td & " SET LC='J'"
		td = td & " WHERE EINGID='" & eingangsID & "'"
        dbResult = DataLayer.ExecuteSqlCommand(td, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			retVal(0) = "Löschcode konnte in der Tabelle Wohnung nicht gesetzt werden."
			retVal(1) = dbResult.ErrorMessage
			Return retVal
		End If
        If DataLayer.DbTableExists(tableDwelling, connectString, pt, "LC") Then
            td = "UPDATE BauDwelling"
            td = td & " SET LC='J'"
            td = td & " WHERE EINGID='" & eingangsID & "'"
            dbResult = DataLayer.ExecuteSqlCommand(td, connectString, pt)
            If dbResult.ErrorMessage.Length Then
                retVal(0) = "Löschcode konnte in der Tabelle BauDwelling nicht gesetzt werden."
                retVal(1) = dbResult.ErrorMessage
                Return retVal
            End If
        End If
        ' The entrance itself is flagged LC 'J' last, after its dependent rows were handled; it is
        ' a soft delete, the row stays and Reaktivieren can clear the flag.
        td = "UPDATE GebEingang"
		td = td & " SET LC='J'"
		td = td & " WHERE ID='" & eingangsID & "'"
        dbResult = DataLayer.ExecuteSqlCommand(td, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			retVal(0) = "Löschcode konnte in der Tabelle GebEingang nicht gesetzt werden."
			retVal(1) = dbResult.ErrorMessage
			Return retVal
		End If

		Return retVal
	End Function

	''' <summary>
	''' Die LC auf N setzen.
	''' </summary>
	''' <param name="gebäudeID"></param>
	''' <param name="eingangsID"></param>
	''' <param name="connectString"></param>
	Public Shared Function Reaktivieren(ByVal gebäudeID As String, ByVal eingangsID As String, ByVal connectString As String) As String()
		' Same two-element result convention as Deaktivieren; gebäudeID is only checked for
		' emptiness and does not appear in the SQL.
		Dim retVal() As String = New String() {"", ""}
		If gebäudeID.Length = 0 Then
			retVal(0) = "Gebäude: ID nicht definiert"
			Return retVal
		End If
		If eingangsID.Length = 0 Then
			retVal(0) = "GebEingang: ID nicht definiert"
			Return retVal
		End If

		Dim dbResult As DataLayer.DbOperationResult
		Dim strSql As String = ""

		' Clears the delete flag by setting LC to 'N' on the entrance first, then on Wohnung and
		' BauDwelling rows whose EINGID still equals eingangsID.
		strSql = "UPDATE GebEingang"
		strSql = strSql & " SET LC='N'"
		strSql = strSql & " WHERE ID='" & eingangsID & "'"
        dbResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			retVal(0) = "Löschcode konnte in der Tabelle GebEingang nicht zurückgesetzt werden."
			retVal(1) = dbResult.ErrorMessage
			Return retVal
		End If

		strSql = "UPDATE Wohnung"
		strSql = strSql & " SET LC='N'"
		strSql = strSql & " WHERE EINGID='" & eingangsID & "'"
        dbResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			retVal(0) = "Löschcode konnte in der Tabelle Wohnung nicht zurückgesetzt werden."
			retVal(1) = dbResult.ErrorMessage
			Return retVal
		End If

        ' As in Deaktivieren, the BauDwelling step only runs when DbTableExists reports the table.
        If DataLayer.DbTableExists("BauDwelling", connectString, pt, "LC") Then
            strSql = "UPDATE BauDwelling"
            strSql = strSql & " SET LC='N'"
            strSql = strSql & " WHERE EINGID='" & eingangsID & "'"
            dbResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
            If dbResult.ErrorMessage.Length Then
                retVal(0) = "Löschcode konnte in der Tabelle BauDwelling nicht zurückgesetzt werden."
                retVal(1) = dbResult.ErrorMessage
                Return retVal
            End If
        End If
        Return retVal
	End Function

	''' <summary>
	''' Removes the entrance row for good through DataLayer.DeleteRow keyed on ID; unlike
	''' Deaktivieren it neither moves nor flags Wohnung or BauDwelling rows, and gebäudeID is only
	''' validated.
	''' </summary>
	Public Shared Function Delete(ByVal gebäudeID As String, ByVal eingangsID As String, ByVal connectString As String) As String()
		Dim retVal() As String = New String() {"", ""}
		If gebäudeID.Length = 0 Then
			retVal(0) = "Gebäude: ID nicht definiert"
			Return retVal
		End If
		If eingangsID.Length = 0 Then
			retVal(0) = "GebEingang: ID nicht definiert"
			Return retVal
		End If

		Dim keyNames() As String = {"ID"}
		Dim keyValues() As String = {eingangsID}
		Dim dbResult As DataLayer.DbOperationResult
		dbResult = DataLayer.DeleteRow(mTableName, keyNames, keyValues, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			retVal(0) = "Gebäudeeingang konnte nicht gelöscht werden."
			retVal(1) = dbResult.ErrorMessage
			Return retVal
		End If
		Return retVal
	End Function

	''' <summary>
	''' The EDID, DBADID and EingangsNr properties each read one column of one entrance through
	''' GetValue and return its text.
	''' </summary>
	Public Shared ReadOnly Property EDID(ByVal eingangsID As String, ByVal connectString As String) As String
		Get
			Dim retVal As String = GetValue("EDID", eingangsID, connectString)
			Return retVal
		End Get
	End Property
	Public Shared ReadOnly Property DBADID(ByVal eingangsID As String, ByVal connectString As String) As String
		Get
			Dim retVal As String = GetValue("DBADID", eingangsID, connectString)
			Return retVal
		End Get
	End Property


	Public Shared ReadOnly Property EingangsNr(ByVal eingangsID As String, ByVal connectString As String) As String
		Get
			Dim retVal As String = GetValue("EINGNR", eingangsID, connectString)
			Return retVal
		End Get
	End Property
	''' <summary>
	''' strColumnBEZ is spliced into the SELECT as a column name and must name a GebEingang column;
	''' rows flagged LC 'J' are ignored, so a deleted entrance yields no value.
	''' </summary>
	Private Shared Function GetValue(ByVal strColumnBEZ As String, strEingangsID As String, ByVal connectString As String) As String
        Dim strSql As String = "SELECT " & strColumnBEZ & " FROM GebEingang"
        strSql = strSql & " WHERE ID='" & strEingangsID & "'"
        strSql = strSql & " AND LC<>'J'"
        Dim id As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
        Return id
    End Function

	''' <summary>
	''' Returns the main entrance number: the first row, in ORDER BY EINGNR order, whose EINGNR is
	''' numeric, padded to two digits, e.g. "1" gives "01"; with no rows or no numeric row it
	''' returns def_EDID "00".
	''' </summary>
	Public Shared ReadOnly Property Haupteingang(ByVal gebäudeID As String, ByVal connectString As String) As String
		Get
			Dim resultNr As String = def_EDID
            Dim dt As DataTable = Nothing
            Dim strSql As String = "SELECT EINGNR FROM GebEingang"
            strSql = strSql & " WHERE GEBID='" & gebäudeID & "'"
            strSql = strSql & " AND LC<>'J'"
            strSql = strSql & " ORDER BY EINGNR"
            dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            ' GetData may return Nothing; both this case and an empty table fall back to "00".
            If dt Is Nothing Then Return resultNr
            If dt.Rows.Count = 0 Then Return resultNr

            For Each row As DataRow In dt.Rows
                If Validation.IsLong(row("EINGNR")) Then
                    resultNr = CLng(row("EINGNR")).ToString().PadLeft(2, "0")
                    Exit For
                End If
            Next
            Return resultNr
		End Get
	End Property

	''' <summary>
	''' Nächste verfügbare Eingangsnummer des Gebäudes ermitteln.
	''' </summary>
	''' <param name="gebäudeID"></param>
	''' <value></value>
	''' <returns>String [00-99]</returns>
	''' <remarks></remarks>
	Public Shared ReadOnly Property NextEingangsNr(ByVal gebäudeID As String, ByVal connectString As String) As String
		Get
			' Next free entrance number: highest-sorting numeric EINGNR plus one, padded, e.g.
			' "07" gives 8 and then "08"; with no rows it returns "00". PadLeft only pads, so "99"
			' yields "100".
			Dim resultNr As String = def_EDID
            Dim dt As DataTable = Nothing
            Dim strSql As String = "SELECT EINGNR FROM GebEingang"
            ' No LC filter here, so numbers of entrances flagged LC 'J' count as taken and are not
            ' handed out again.
            strSql = strSql & " WHERE GEBID='" & gebäudeID & "'"
            strSql = strSql & " ORDER BY EINGNR DESC"
            dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt Is Nothing Then Return resultNr
            If dt.Rows.Count = 0 Then Return resultNr

            For Each row As DataRow In dt.Rows
                If Validation.IsGanzzahl(row("EINGNR")) Then
                    ' resultNr is a String, so the Long sum is converted implicitly to text before
                    ' the padding on the next line.
                    resultNr = CLng(row("EINGNR")) + 1
                    resultNr = resultNr.ToString().PadLeft(2, "0")
                    Exit For
                End If
            Next
            Return resultNr
		End Get
	End Property
	''' <summary>
	''' Next external ID: largest numeric DBADID plus one; the start value "100000000" is returned
	''' only when GetData returns Nothing or no row holds a numeric DBADID.
	''' </summary>
	Public Shared ReadOnly Property NextDBADID(ByVal connectString As String) As String
		Get
			Dim nextID As String = "100000000"
            Dim dt As DataTable = Nothing
            Dim strSql As String = "SELECT DBADID FROM GebEingang"
            strSql = strSql & " ORDER BY DBADID DESC"
            dt = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt Is Nothing Then Return nextID

            Dim found As Boolean = False
            ' Every row is scanned rather than trusting the DESC order, because text ordering can
            ' put "99" before "100": "99" gives 100, then "100" gives 101, which is larger and
            ' wins.
            For Each row As DataRow In dt.Rows
                ' found = False lets the first numeric value replace the start value even when
                ' smaller, e.g. a single DBADID "5" yields "6", not "100000001".
                If Validation.IsLong(row("DBADID")) AndAlso (found = False OrElse CLng(row("DBADID")) + 1 > CLng(nextID)) Then
                    nextID = CLng(row("DBADID")) + 1
                    nextID = nextID.ToString()
                    found = True
                End If
            Next
            Return nextID
		End Get
	End Property
	''' <summary>
	''' Writes the external ID to an active entrance and returns the DataLayer error text, empty
	''' when the update succeeded; rows flagged LC 'J' are not changed.
	''' </summary>
	Public Shared Function SetDBADID(eingangsID As String, externalID As String, connectString As String) As String
		Dim retVal As String = ""
		Dim strSql As String = "UPDATE GebEingang"
		strSql = strSql & " SET DBADID='" & externalID & "'"
		strSql = strSql & " WHERE ID='" & eingangsID & "'"
		strSql = strSql & " AND LC<>'J'"
        Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		retVal = dbResult.ErrorMessage
		Return retVal
	End Function
	''' <summary>
	''' An empty egaid returns "" without touching the database, so an existing EGAID can never be
	''' cleared through this method.
	''' </summary>
	Public Shared Function SetEGAID(eingangsID As String, egaid As String, connectString As String) As String
		If egaid.Length = 0 Then
			Return ""
		End If

		Dim retVal As String = ""
		Dim strSql As String = "UPDATE GebEingang"
		strSql = strSql & " SET EGAID='" & egaid & "'"
		strSql = strSql & " WHERE ID='" & eingangsID & "'"
		strSql = strSql & " AND LC<>'J'"
        Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		retVal = dbResult.ErrorMessage
		Return retVal
	End Function

	''' <summary>
	''' Writes EDID and EGID (and EGAID when given) on the entrance, then the same EGID and EDID on
	''' BauBuildEnt rows linked through EINGID; a failure of the first update returns before
	''' BauBuildEnt is touched.
	''' </summary>
	Public Shared Function UpdateEDID(ByVal eingangsID As String,
																		ByVal egid As String,
																		ByVal edid As String,
																		ByVal egaid As String,
																		ByVal connectString As String) As String
		Dim strSql As String = "UPDATE GebEingang"
		strSql = strSql & " SET EDID='" & edid & "'"
		strSql = strSql & ", EGID='" & egid & "'"
		If egaid.Length Then
			strSql = strSql & ", EGAID='" & egaid & "'"
		End If
		strSql = strSql & " WHERE ID='" & eingangsID & "'"
		strSql = strSql & " AND LC<>'J'"
        Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		If dbResult.ErrorMessage.Length Then
			Return dbResult.ErrorMessage
		End If

		' Unlike the BauDwelling steps in Deaktivieren, no DbTableExists check precedes this
		' update.
		strSql = "UPDATE BauBuildEnt"
		strSql = strSql & " SET EGID='" & egid & "'"
		strSql = strSql & ", EDID='" & edid & "'"
		strSql = strSql & " WHERE EINGID='" & eingangsID & "'"
		strSql = strSql & " AND LC<>'J'"
        dbResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		Return dbResult.ErrorMessage
	End Function
	''' <summary>
	''' Sets DSTAT on an active entrance; status should be one of the Status constants, since the
	''' IN-list filters elsewhere compare DSTAT against those codes.
	''' </summary>
	Public Shared Function UpdateStatus(ByVal eingangsID As String, ByVal status As String, ByVal connectString As String) As String
		Dim retVal As String = ""
		Dim strSql As String = "UPDATE GebEingang"
		strSql = strSql & " SET DSTAT='" & status & "'"
		strSql = strSql & " WHERE ID='" & eingangsID & "'"
		strSql = strSql & " AND LC<>'J'"
        Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		retVal = dbResult.ErrorMessage
		Return retVal
	End Function

	''' <summary>
	''' Moves every active entrance from one street ID to another, keeping the old ID in
	''' STRID_BISHER; DSTRID is overwritten only when esid is non-empty. Returns the DataLayer error
	''' text.
	''' </summary>
	Public Shared Function SetNewStrassenID(ByVal strassenId_BISHER As String,
																ByVal strassenId_NEU As String,
																ByVal esid As String,
																ByVal connectString As String) As String
		Dim strSql As String = "UPDATE GebEingang"
		strSql = strSql & " SET STRID='" & strassenId_NEU & "'"
		strSql = strSql & ",  STRID_BISHER='" & strassenId_BISHER & "'"
		If esid.Length Then
			strSql = strSql & ",  DSTRID='" & esid & "'"
		End If
		strSql = strSql & " WHERE STRID='" & strassenId_BISHER & "'"
		strSql = strSql & " AND LC<>'J'"
        Dim dbResult As gecko.runtime.DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
		Return dbResult.ErrorMessage
	End Function

	''' <summary>
	''' One entrance together with its building (Gebäude) and street data as read by
	''' Items.Read_TOCHECK, and written back to GebEingang through Save.
	''' </summary>
	Public Class Item
		Private _eingangsNr As String = String.Empty
		Public Property EingangsNr() As String
			Get
				Return _eingangsNr
			End Get
			Set(ByVal strValue As String)
				_eingangsNr = strValue
			End Set
		End Property

		Private _eingangID As String = String.Empty
		Public Property EingangsID() As String
			Get
				Return _eingangID
			End Get
			Set(ByVal strValue As String)
				_eingangID = strValue
			End Set
		End Property
		Private _externalEntranceID As String = String.Empty
		Public Property ExternalEntranceID() As String
			Get
				Return _externalEntranceID
			End Get
			Set(ByVal Value As String)
				_externalEntranceID = Value
			End Set
		End Property

		Private _eingangEDID As String = String.Empty
		Public Property EDID() As String
			Get
				Return _eingangEDID
			End Get
			Set(ByVal strValue As String)
				' Integer text is normalised through CInt, so "03" is stored as "3"; the DataRow
				' constructor assigns the field directly and skips this step.
				If Validation.IsGanzzahl(strValue) Then
					strValue = CInt(strValue).ToString()
				End If
				_eingangEDID = strValue
			End Set
		End Property
		Private _eingangEGAID As String = String.Empty
		Public ReadOnly Property EGAID() As String
			Get
				Return _eingangEGAID
			End Get
		End Property

		Private _eingangStatus As String = String.Empty
		''' <summary>
		''' StatusCode:
		'''	2001	Projektiert
		'''	2002	Bewilligt
		'''	2003	In Bau
		'''	2004	Bestehend
		'''	2007	Aufgehoben
		'''	2009	Annulliert
		'''	Spezialcode Auflagemerkmal:
		'''	2005	nicht nutzbar
		'''	2008	nicht erfolgt
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		Public Property Status() As String
			Get
				' When the entrance has no own status, one is derived from the building status by
				' replacing its first digit with 2, e.g. building "1004" becomes "2004", and
				' cached in the field.
				If _eingangStatus.Length = 0 Then
					' A parameterless Item has a default itemGebäude whose Status is Nothing;
					' IsNullOrEmpty covers that, so the getter then returns "".
					If Not String.IsNullOrEmpty(_dataGebäude.Status) Then
						_eingangStatus = "2" & _dataGebäude.Status.Substring(1)
					End If
				End If
				Return _eingangStatus
			End Get
			Set(ByVal strValue As String)
				_eingangStatus = strValue
			End Set
		End Property

		Private _hausNr As String = String.Empty
		Public Property HausNr() As String
			Get
				' House numbers are lower-cased both when set and when read, so "12A" is stored
				' and returned as "12a"; the constructor stores the raw value, which the getter
				' still lowers.
				Return _hausNr.ToLower
			End Get
			Set(ByVal strValue As String)
				_hausNr = strValue.ToLower
			End Set
		End Property

		Private _koordinateE As Double = 0
		Public Property KoordinateE() As Double
			Get
				Return _koordinateE
			End Get
			Set(ByVal dblValue As Double)
				_koordinateE = dblValue
			End Set
		End Property
		Private _koordinateN As Double = 0
		Public Property KoordinateN() As Double
			Get
				Return _koordinateN
			End Get
			Set(ByVal dblValue As Double)
				_koordinateN = dblValue
			End Set
		End Property


		Private _gebäudeID As String = String.Empty
		Public Property GebäudeID() As String
			Get
				Return _gebäudeID
			End Get
			Set(ByVal strValue As String)
				_gebäudeID = strValue
			End Set
		End Property

		Private _gebäudeEGID As String = String.Empty
		Public Property EGID() As String
			Get
				Return _gebäudeEGID
			End Get
			Set(ByVal strValue As String)
				_gebäudeEGID = strValue
			End Set
		End Property
		Private _strasseID As String = String.Empty
		Public Property StrassenID() As String
			Get
				Return _strasseID
			End Get
			Set(ByVal strValue As String)
				_strasseID = strValue
			End Set
		End Property
		''' <summary>
		''' Backing field shared by DSTRID, ESID and ESTRID: the two write-only setters overwrite
		''' the same value that DSTRID returns, and Save writes it to the DSTRID column when
		''' non-empty.
		''' </summary>
		Private _eidgStrassenID1 As String = ""
		Public ReadOnly Property DSTRID() As String
			Get
				Return _eidgStrassenID1
			End Get
		End Property
		Public WriteOnly Property ESID() As String
			Set(ByVal value As String)
				_eidgStrassenID1 = value
			End Set
		End Property
		Public WriteOnly Property ESTRID() As String
			Set(ByVal value As String)
				_eidgStrassenID1 = value
			End Set
		End Property
		Private _estrsx As String = ""
		Public ReadOnly Property ESTRSX() As String
			Get
				Return _estrsx
			End Get
		End Property
		Private _strasseNameLang As String = String.Empty
		Public Property StrassenameLang() As String
			Get
				Return _strasseNameLang
			End Get
			Set(ByVal strValue As String)
				_strasseNameLang = strValue
			End Set
		End Property

		Private _strasseNameKurz As String = String.Empty
		Public Property StrassenameKurz() As String
			Get
				Return _strasseNameKurz
			End Get
			Set(ByVal strValue As String)
				_strasseNameKurz = strValue
			End Set
		End Property
		Private _strasseNameIndex As String = String.Empty
		Public Property StrassenameIndex() As String
			Get
				Return _strasseNameIndex
			End Get
			Set(ByVal strValue As String)
				_strasseNameIndex = strValue
			End Set
		End Property
		''' <summary>
		''' PLZ String [1234]
		''' </summary>
		''' <remarks></remarks>
		Private _postcodeField As PLZ.PostcodeType
		''' <summary>
		''' PLZ String [1234]
		''' </summary>
		''' <remarks></remarks>
		Public Property PostCode() As PLZ.PostcodeType
			Get
				Return _postcodeField
			End Get
			Set(ByVal value As PLZ.PostcodeType)
				_postcodeField = value
			End Set
		End Property
		Private _gemeindeNr As String = String.Empty
		Public Property GDENR() As String
			Get
				Return _gemeindeNr
			End Get
			Set(ByVal strValue As String)
				_gemeindeNr = strValue
			End Set
		End Property
		Private _amtlicheStrassenNr As String = ""
		Public Property DSTRANR() As String
			Get
				Return _amtlicheStrassenNr
			End Get
			Set(ByVal strValue As String)
				_amtlicheStrassenNr = strValue
			End Set
		End Property
		Private _amtlicherAdressCode As String = String.Empty
		Public Property GADRC() As String
			Get
				Return _amtlicherAdressCode
			End Get
			Set(ByVal strValue As String)
				_amtlicherAdressCode = strValue
			End Set
		End Property
		Private _plausibilitätsStatus As String = ""
		Public Property PlausibilitätsStatus() As String
			Get
				Return _plausibilitätsStatus
			End Get
			Set(ByVal strValue As String)
				_plausibilitätsStatus = strValue
			End Set
		End Property
		Private _mutiertDurch As String = ""
		Private _mutiertAm As String = ""
		''' <summary>
		''' Combines modification date and user as "date / user"; both parts are "" on a
		''' parameterless Item, which gives " / ".
		''' </summary>
		Public ReadOnly Property LastMutation() As String
			Get
				Return _mutiertAm & " / " & _mutiertDurch
			End Get
		End Property
		Private _istGelöscht As Boolean = False
		''' <summary>
		''' True only when the row's LC, upper-cased, is "J"; set by the DataRow constructor and
		''' never changed afterwards.
		''' </summary>
		Public ReadOnly Property IstGelöscht() As Boolean
			Get
				Return _istGelöscht
			End Get
		End Property

		''' <summary>
		''' Building attributes copied from the joined Gebaeude row; read-only from outside through
		''' the Gebäude property.
		''' </summary>
		Public Structure itemGebäude
			Public VersNr As String
			Public Bezeichnung As String
			Public ParzelleID As String
			Public Status As String
			Public Geschosse As Integer
			Public Fläche As Single
			Public SeparateWohnungen As Integer
			Public Kategorie As String
			Public Klasse As String
			Public Heizung As String
			Public EnergieträgerHeizung As String
			Public Warmwasser As Boolean
			Public EnergieträgerWarmwasser As String
		End Structure
		Private _dataGebäude As itemGebäude
		Public ReadOnly Property Gebäude As itemGebäude
			Get
				Return _dataGebäude
			End Get
		End Property
		Public Sub New()

		End Sub
		''' <summary>
		''' Reads every column selected by Items.Read_TOCHECK; a missing column makes DataRow throw,
		''' and EGAID is only read when hasColumnEGAID, matching useMerkmalskatalog4 in that query.
		''' </summary>
		Friend Sub New(ByVal dr As DataRow, hasColumnEGAID As Boolean)
			_eingangID = Format.ToString(dr("ID"))
			_externalEntranceID = Format.ToString(dr("DBADID"))
			_eingangsNr = Format.ToString(dr("EINGNR"))
			_eingangEDID = Format.ToString(dr("EDID"))
			If hasColumnEGAID Then
				_eingangEGAID = Format.ToString(dr("EGAID"))
			End If
			_eingangStatus = Format.ToString(dr("DSTAT"))
			_hausNr = Format.ToString(dr("GEINR"))
			_amtlicherAdressCode = Format.ToString(dr("GADRC"))
			_strasseID = Format.ToString(dr("STRID"))
			_gebäudeID = Format.ToString(dr("GEBID"))
			_gebäudeEGID = Format.ToString(dr("EGID"))
			_koordinateE = Validation.ToDouble(dr("DKODE"))
			_koordinateN = Validation.ToDouble(dr("DKODN"))


			' The street is joined with LEFT JOIN, so its names can be empty; the entrance's own
			' GSTR text then serves as both long and short name.
			Dim strasseNr As String = Format.ToString(dr("GSTR"))
			_strasseNameLang = Format.ToString(dr("STRNAME1"))
			If _strasseNameLang.Length = 0 Then
				_strasseNameLang = strasseNr
			End If
			_strasseNameKurz = Format.ToString(dr("STRNAMK1"))
			If _strasseNameKurz.Length = 0 Then
				_strasseNameKurz = strasseNr
			End If
			' Street ID fallback: empty DSTRID takes ESID, else ESTRID; a non-empty DSTRID is
			' replaced by ESTRID only when ESID is empty, e.g. DSTRID "X", ESID "", ESTRID "Y"
			' ends as "Y".
			_eidgStrassenID1 = Format.ToString(dr("DSTRID"))
			If _eidgStrassenID1.Length = 0 Then
				_eidgStrassenID1 = Format.ToString(dr("ESID"))
				If _eidgStrassenID1.Length = 0 Then
					_eidgStrassenID1 = Format.ToString(dr("ESTRID"))
				End If
			Else
				Dim esidValue As String = Format.ToString(dr("ESID"))
				If esidValue.Length = 0 Then
					_eidgStrassenID1 = Format.ToString(dr("ESTRID"))
				End If
			End If
			_estrsx = Format.ToString(dr("ESTRSX"))
			_strasseNameIndex = Format.ToString(dr("STRINDX1"))

			' Official street number and municipality number fall back to the street table values
			' (STRANR and GDENR aliased as SGDENR) when the entrance columns are empty.
			_amtlicheStrassenNr = Format.ToString(dr("DSTRANR"))
			If _amtlicheStrassenNr.Length = 0 Then
				_amtlicheStrassenNr = Format.ToString(dr("STRANR"))
			End If

			_gemeindeNr = Format.ToString(dr("GDENR"))
			If _gemeindeNr.Length = 0 Then
				_gemeindeNr = Format.ToString(dr("SGDENR"))
			End If

			_mutiertAm = Format.ToString(dr("MDATUM"))
			_mutiertDurch = Format.ToString(dr("BENUTZER"))
			Dim deleted As String = Format.ToString(dr("LC")).ToUpper()
			If deleted = "J" Then
				_istGelöscht = True
			End If

			_dataGebäude = New itemGebäude
			_dataGebäude.VersNr = Format.ToString(dr("GEBNR"))
			_dataGebäude.Bezeichnung = Format.ToString(dr("GBEZ"))
			_dataGebäude.ParzelleID = Format.ToString(dr("PARZNR"))
			_dataGebäude.Kategorie = Format.ToString(dr("GKAT"))
			_dataGebäude.Klasse = Format.ToString(dr("GKLASSE"))
			_dataGebäude.Heizung = Format.ToString(dr("GHEIZ"))
			_dataGebäude.EnergieträgerHeizung = Format.ToString(dr("GENHZ"))
			_dataGebäude.EnergieträgerWarmwasser = Format.ToString(dr("GENWW"))
			_dataGebäude.Status = Format.ToString(dr("GSTAT"))
			_dataGebäude.Geschosse = 0
			_dataGebäude.Fläche = 0
			_dataGebäude.SeparateWohnungen = 0
			_dataGebäude.Geschosse = Validation.ToInteger(dr("GASTW"))
			_dataGebäude.Fläche = Validation.ToSingle(dr("GAREA"))
			_dataGebäude.SeparateWohnungen = Validation.ToInteger(dr("GAZZI"))
			_dataGebäude.Warmwasser = False
			' Warmwasser is True only when GWWV reads exactly "1"; any other text, including
			' empty, leaves it False.
			If Format.ToString(dr("GWWV")) = "1" Then
				_dataGebäude.Warmwasser = True
			End If


			' The postcode comes from the joined street row, so an entrance without a street gets
			' the values Format.ToString returns for those empty columns.
			Dim newPostCode As New PLZ.PostcodeType
			newPostCode.postcodeForAddress = Format.ToString(dr("SPLZ"))
			newPostCode.extensionOfPostcode = Format.ToString(dr("SPLZZ"))
			newPostCode.nameOfPlace = Format.ToString(dr("SPLZNAME"))
			_postcodeField = newPostCode
		End Sub
		''' <summary>
		''' Writes the entrance back with DataLayer.UpdateRow keyed on ID and returns its error
		''' text, "" meaning success; missing entrance or building ID returns a message without any
		''' database call.
		''' </summary>
		Public Function Save(ByVal isImportFromBfs As Boolean, ByVal benutzerID As String, ByVal connectString As String) As String
			If _eingangID.Length = 0 Then
				Return "ID Eingang nicht definiert."
			End If

			If _gebäudeID.Length = 0 Then
				Return "ID Gebäude nicht definiert."
			End If

			' Dash placeholders count as no number: "-" becomes "" and then def_EDID "00", while
			' "5" is padded to "05", the form GetIdByEingangsNr searches for.
			If _eingangsNr = "-" Or _eingangsNr = "--" Then
				_eingangsNr = ""
			End If
			If _eingangsNr.Length = 0 Then
				_eingangsNr = def_EDID
			Else
				_eingangsNr = _eingangsNr.PadLeft(2, "0")
			End If

			' EDID is saved unpadded, e.g. "007" becomes "7"; any non-integer value is cleared to
			' "".
			If Validation.IsGanzzahl(_eingangEDID) Then
				_eingangEDID = CInt(_eingangEDID).ToString()
			Else
				_eingangEDID = ""
			End If

			Dim keyNames() As String = New String() {"ID"}
			Dim keyValues() As String = New String() {_eingangID}
			Dim colNames() As String = New String() {}
			Dim colValues() As String = New String() {}
            ' colNames and colValues are parallel arrays; index i of one must name the column of
            ' index i of the other, so reordering one list requires reordering the other.
            colNames = New String() {
                DefTbl.GEBID, DefTbl.EINGNR, DefTbl.EGID, DefTbl.EDID,
                DefTbl.GSTR, DefTbl.GEINR, DefTbl.STRID, DefTbl.DSTAT,
                DefTbl.DKODE, DefTbl.DKODN
            }
			colValues = New String(9) {}
			' An import from Bfs also writes GDENR, DSTRANR and GADRC, growing both arrays from 10
			' to 13 slots (indexes 0 to 12).
			If isImportFromBfs Then
                colNames = New String() {
                    DefTbl.GEBID, DefTbl.EINGNR, DefTbl.EGID, DefTbl.EDID,
                    DefTbl.GSTR, DefTbl.GEINR, DefTbl.STRID, DefTbl.DSTAT,
                    DefTbl.DKODE, DefTbl.DKODN, "GDENR", "DSTRANR", "GADRC"
                }
				colValues = New String(12) {}
			End If
			colValues(0) = _gebäudeID
			colValues(1) = _eingangsNr
			colValues(2) = _gebäudeEGID
			colValues(3) = _eingangEDID
			colValues(4) = _strasseNameLang
			' When the long street name is empty the short name is written to GSTR instead.
			If colValues(4).Length = 0 Then
				colValues(4) = _strasseNameKurz
			End If
			colValues(5) = _hausNr
			colValues(6) = _strasseID
			colValues(7) = _eingangStatus
			colValues(8) = Convert.ToDouble(_koordinateE).ToString()
			colValues(9) = Convert.ToDouble(_koordinateN).ToString()
			If isImportFromBfs Then
				colValues(10) = _gemeindeNr
				colValues(11) = _amtlicheStrassenNr
				colValues(12) = _amtlicherAdressCode
			End If
			' DSTRID is appended only when non-empty, so an empty value never overwrites the
			' stored one; ReDim Preserve grows each array by one, e.g. from 10 to 11 slots with
			' the new value at index 10.
			If Not _eidgStrassenID1.Length = 0 Then
				ReDim Preserve colNames(colNames.Length - 1 + 1)
				ReDim Preserve colValues(colValues.Length - 1 + 1)
                colNames(colNames.Length - 1) = DefTbl.DSTRID
				colValues(colValues.Length - 1) = _eidgStrassenID1
			End If
            Dim dbResult As DataLayer.DbOperationResult = DataLayer.UpdateRow(mTableName, keyNames, keyValues, colNames, colValues, benutzerID, connectString, GebEingang.pt, False, False)
			Return dbResult.ErrorMessage
		End Function

	End Class

	''' <summary>
	''' Holds the entrances loaded by Read_TOCHECK; List can also be replaced from outside.
	''' </summary>
	Public Class Items
		Private _items As ItemsCollection = New ItemsCollection
		Public Property List() As ItemsCollection
			Get
				Return _items
			End Get
			Set(ByVal Value As ItemsCollection)
				_items = Value
			End Set
		End Property
		Public Sub New()

		End Sub
		''' <summary>
		''' Loads entrances joined to building and street and appends one Item per row; the list is
		''' not cleared first, so repeated calls add rows again.
		''' </summary>
		Public Sub Read_TOCHECK(ByVal filterExpression As String,
                                     ByVal sortExpression As String,
                                     ByVal connectString As String,
                                     Optional ByVal useMerkmalskatalog4 As Boolean = False,
                                     Optional ByVal includeDeactivatedEntrances As Boolean = False)


			Dim tblNameGebaeude As String = mTableName
			Dim tblNameGebäude As String = "Gebaeude"
			Dim tblNameStrasse As String = "Strasse"
			Dim strSortExpression As String = sortExpression
			' An empty sort expression falls back to street text, then house number.
			If strSortExpression.Length = 0 Then
				strSortExpression = tblNameGebaeude & ".GSTR, "
				strSortExpression = strSortExpression & tblNameGebaeude & ".GEINR"
			End If
			Dim strSql As String = "SELECT "

			strSql = strSql & tblNameGebaeude & ".ID"
			strSql = strSql & ", " & tblNameGebaeude & ".GEBID"
			strSql = strSql & ", " & tblNameGebaeude & ".EINGNR"
			strSql = strSql & ", " & tblNameGebaeude & ".EDID"
			' EGAID is only selected when useMerkmalskatalog4 is True, and the same flag tells the
			' Item constructor whether to read it.
			If useMerkmalskatalog4 Then
				strSql = strSql & ", " & tblNameGebaeude & ".EGAID"
			End If
			strSql = strSql & ", " & tblNameGebaeude & ".DSTAT"
			strSql = strSql & ", " & tblNameGebaeude & ".GSTR"
			strSql = strSql & ", " & tblNameGebaeude & ".GEINR"
			strSql = strSql & ", " & tblNameGebaeude & ".DKODE"
			strSql = strSql & ", " & tblNameGebaeude & ".DKODN"
			strSql = strSql & ", " & tblNameGebaeude & ".STRID"
			strSql = strSql & ", " & tblNameGebaeude & ".DSTRID"
			strSql = strSql & ", " & tblNameGebaeude & ".GADRC"
			strSql = strSql & ", " & tblNameGebaeude & ".DSTRANR"
			strSql = strSql & ", " & tblNameGebaeude & ".GDENR"
			strSql = strSql & ", " & tblNameGebaeude & ".DBADID"
			strSql = strSql & ", " & tblNameGebaeude & ".MDATUM"
			strSql = strSql & ", " & tblNameGebaeude & ".BENUTZER"
			strSql = strSql & ", " & tblNameGebaeude & ".LC"

			strSql = strSql & ", " & tblNameGebäude & ".EGID"
			strSql = strSql & ", " & tblNameGebäude & ".GEBNR"
			strSql = strSql & ", " & tblNameGebäude & ".GBEZ"
			strSql = strSql & ", " & tblNameGebäude & ".PARZNR"
			strSql = strSql & ", " & tblNameGebäude & ".GSTAT"
			strSql = strSql & ", " & tblNameGebäude & ".GKAT"
			strSql = strSql & ", " & tblNameGebäude & ".GKLASSE"
			strSql = strSql & ", " & tblNameGebäude & ".GASTW"
			strSql = strSql & ", " & tblNameGebäude & ".GAREA"
			strSql = strSql & ", " & tblNameGebäude & ".GAZZI"
			strSql = strSql & ", " & tblNameGebäude & ".GHEIZ"
			strSql = strSql & ", " & tblNameGebäude & ".GENHZ"
			strSql = strSql & ", " & tblNameGebäude & ".GWWV"
			strSql = strSql & ", " & tblNameGebäude & ".GENWW"

			strSql = strSql & ", " & tblNameStrasse & ".ESTRID"
			strSql = strSql & ", " & tblNameStrasse & ".ESTRSX"
			strSql = strSql & ", " & tblNameStrasse & ".ESID"
			strSql = strSql & ", " & tblNameStrasse & ".STRNAME1"
			strSql = strSql & ", " & tblNameStrasse & ".STRNAMK1"
			strSql = strSql & ", " & tblNameStrasse & ".STRINDX1"

			strSql = strSql & ", " & tblNameStrasse & ".SPLZ"
			strSql = strSql & ", " & tblNameStrasse & ".SPLZZ"
			strSql = strSql & ", " & tblNameStrasse & ".SPLZNAME"
			strSql = strSql & ", " & tblNameStrasse & ".STRANR"
			' Aliased to SGDENR so it does not clash with the entrance's own GDENR; the Item
			' constructor uses it as fallback.
			strSql = strSql & ", " & tblNameStrasse & ".GDENR As SGDENR"
			strSql = strSql & " FROM " & tblNameGebaeude
			strSql = strSql & " INNER JOIN " & tblNameGebäude & " ON (" & tblNameGebaeude & ".GEBID=" & tblNameGebäude & ".ID)"
			strSql = strSql & " LEFT JOIN " & tblNameStrasse & " ON (" & tblNameGebaeude & ".STRID=" & tblNameStrasse & ".ID)"


			' filterExpression is raw SQL using table-qualified names such as
			' "GebEingang.GEBID='…'"; with includeDeactivatedEntrances and an empty filter the
			' query has no WHERE at all, otherwise LC<>'J' is always added.
			If includeDeactivatedEntrances Then
				If Not filterExpression.Length = 0 Then
                    strSql = strSql & " WHERE " & filterExpression
                End If
			Else
                strSql = strSql & " WHERE " & tblNameGebaeude & ".LC<>'J'"
                If Not filterExpression.Length = 0 Then
				strSql = strSql & " AND " & filterExpression
                End If
            End If

            strSql = strSql & " ORDER BY " & strSortExpression
            Dim dt As DataTable = DataLayer.GetData(strSql, Nothing, connectString, GebEingang.pt, "", Nothing)
            ' When GetData returns Nothing the list is left unchanged and no error is reported to
            ' the caller.
            If dt Is Nothing Then Exit Sub

            For Each dr As DataRow In dt.Rows
                Dim newItem As GebEingang.Item = New GebEingang.Item(dr, useMerkmalskatalog4)
                Me.List.Add(newItem)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Typed wrapper over CollectionBase so entries come back as GebEingang.Item; Add is Friend, so
    ''' only this assembly, such as Read_TOCHECK, can append.
    ''' </summary>
    Public Class ItemsCollection
        Inherits System.Collections.CollectionBase

        Default Public Property Item(ByVal index As Integer) As GebEingang.Item
            Get
                Return CType(MyBase.List(index), GebEingang.Item)
            End Get
            Set(ByVal value As GebEingang.Item)
                MyBase.List(index) = value
            End Set
        End Property
        Friend Function Add(ByVal value As GebEingang.Item) As Integer
            Return CType(MyBase.List.Add(value), Integer)
        End Function
        ''' <summary>
        ''' Linear scan returning the first item whose EDID equals edid, or Nothing; the comparison
        ''' is exact text, so "01" does not match an item holding "1".
        ''' </summary>
        Public Shared Function Find(ByVal edid As String, ByVal eingangItems As GebEingang.Items) As GebEingang.Item
            Dim tempAL As ArrayList = eingangItems.List.InnerList
            For i As Integer = 0 To tempAL.Count - 1
                Dim loopItem As GebEingang.Item = CType(tempAL(i), GebEingang.Item)
                Dim loopEDID As String = loopItem.EDID
                If loopEDID = edid Then
                    Return loopItem
                End If
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Column names used by Item.Save to build colNames; each constant equals its column name in
    ''' the GebEingang table.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const EDID As String = "EDID"
        Public Const EINGNR As String = "EINGNR"
        Public Const GSTR As String = "GSTR"
        Public Const GEINR As String = "GEINR"
        Public Const DKODE As String = "DKODE"
        Public Const DKODN As String = "DKODN"
        Public Const EGAID As String = "EGAID"
        Public Const DSTAT As String = "DSTAT"
        Public Const DBADID As String = "DBADID"
        Public Const STRID As String = "STRID"
        Public Const STRID_BISHER As String = "STRID_BISHER"
        Public Const GEBID As String = "GEBID"
        Public Const DSTRID As String = "DSTRID"
        Public Const EGID As String = "EGID"
        Public Const LC As String = "LC"
    End Structure

End Class
End Namespace
