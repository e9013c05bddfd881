' Reads and maintains Kostenstellen (TYP 'S') and Kostenträger (TYP 'T'), which are rows of the
' Stamm table keyed by the pair TYP and ID. The shared members build SQL text, escape literal
' values through SqlText and pass the text to DataLayer together with the shared provider type pt.
' Most of these queries leave out rows whose LC column is 'J'. Delete and Rename both run through
' BearbeiteFolgeTabellen, which checks or rewrites the references held in dependent tables before
' the Stamm row itself is changed. The nested Item, ItemsCollection and Items classes load rows
' into objects through Items.Read and write a single row back through Item.Save.
Imports gecko.runtime

Namespace Karteien

Public Class KontoKore
	Private Const cTableName As String = "Stamm"
	''' <summary>
	''' Provider type handed to every DataLayer call in this class, including the nested classes, so
	''' changing it switches all queries at once.
	''' </summary>
	Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer


	'####################################################################
	'#####    Kostenstellen / Kostenträger                          #####
	'####################################################################


	#Region " Struktur "

	''' <summary>
	''' Maps logical field names to Stamm column names, so GÜLTIGVON resolves to the column
	''' GULTIGVON without the umlaut. The private Dummy field is there because a Visual Basic
	''' Structure must declare at least one instance member, and constants do not count.
	''' </summary>
	Public Structure DefTbl
		Const TYP As String = "TYP"
		Const ID As String = "ID"
		Const BEZ As String = "BEZ"
		Const FIBUKTO As String = "FIBUKTO"
		Const VCODE As String = "VCODE"
		Const KONTO As String = "KONTO"
		Const GÜLTIGVON As String = "GULTIGVON"
		Const GÜLTIGBIS As String = "GULTIGBIS"
		Const BENUTZER As String = "BENUTZER"
		Const MDATUM As String = "MDATUM"

		Private Dummy As String
	End Structure

	#End Region 'Struktur


	#Region " Items-Liste "

	''' <summary>
	''' Returns an ArrayList of myItems objects, each built from the ID and BEZ of one row of the
	''' requested type, ordered by ID and without rows whose LC is 'J'. When bOnlyAktive is set,
	''' only rows that Validation.RecIsGültig accepts are added. If GetData returns Nothing, the
	''' result is an empty list rather than Nothing.
	''' </summary>
	Public Shared Function GetItems(ByVal pIsKostenstelle As Boolean, ByVal bOnlyAktive As Boolean, ByVal connectString As String) As ArrayList
		Dim listOfItems As New ArrayList
		Dim strSQL As String
		Dim dt As DataTable

		strSQL = "SELECT " & DefTbl.ID
		strSQL = strSQL & ", " & DefTbl.BEZ
		strSQL = strSQL & ", " & DefTbl.GÜLTIGVON
		strSQL = strSQL & ", " & DefTbl.GÜLTIGBIS
		strSQL = strSQL & " FROM " & cTableName
		If pIsKostenstelle = True Then
			strSQL = strSQL & " WHERE " & DefTbl.TYP & "='S'"
		Else
			strSQL = strSQL & " WHERE " & DefTbl.TYP & "='T'"
		End If
		' The first WHERE clause is always written by one of the two branches above, so this
		' condition can safely start with And.
		strSQL += " And LC<>'J'"
		strSQL = strSQL & " ORDER BY " & DefTbl.ID

		dt = DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
		If Not dt Is Nothing Then
			For Each dr As DataRow In dt.Rows
				If bOnlyAktive = True Then
					If Validation.RecIsGültig(dr, True, "") = True Then
						listOfItems.Add(New myItems(Format.ToString(dr(DefTbl.ID)), Format.ToString(dr(DefTbl.BEZ))))
					End If
				Else
					listOfItems.Add(New myItems(Format.ToString(dr(DefTbl.ID)), Format.ToString(dr(DefTbl.BEZ))))
				End If
			Next
		End If
		Return listOfItems
	End Function

	#End Region 'Items-Liste


	#Region " Item laden "

	''' <summary>
	''' Loads the row through Items.Read, which already restricts TYP to 'S' or 'T'. The only filter
	''' added here is the escaped ID. Returns Nothing when no row matches. With bOnlyAktive it also
	''' returns Nothing when the item is not valid today.
	''' </summary>
	Public Shared Function GetItem(ByVal pItemID As String, ByVal pIsKostenstelle As Boolean, ByVal bOnlyAktive As Boolean, ByVal connectString As String) As Item
		GetItem = Nothing

		Dim items_ As New Items(pIsKostenstelle)
		' The column is qualified with the table name because the text goes into Items.Read
		' unchanged as an extra AND condition.
		Dim strWhere As String = cTableName & "." & DefTbl.ID & "='" & SqlText(pItemID) & "'"
		items_.Read(strWhere, "", connectString)
		If items_.List Is Nothing OrElse items_.List.Count = 0 Then
		Else
			GetItem = items_.List(0)

			If bOnlyAktive = True Then
				Dim exclude As Boolean = False
				' A GültigVon later than today excludes the item, and so does a GültigBis earlier
				' than today. Values that Validation.IsDate rejects, such as an empty string,
				' leave that bound open, so an item with both fields empty is always kept.
				If Validation.IsDate(GetItem.GültigVon) AndAlso CDate(GetItem.GültigVon) > Date.Today Then exclude = True
				If Validation.IsDate(GetItem.GültigBis) AndAlso CDate(GetItem.GültigBis) < Date.Today Then exclude = True
				If exclude = True Then GetItem = Nothing
			End If
		End If
	End Function

	#End Region 'Item laden


	#Region " Item-Werte zurückgeben "

	''' <summary>
	''' Delegates to GetValue with the BEZ column, so the lookup itself happens in Basis.GetValue.
	''' </summary>
	Public Shared ReadOnly Property Bezeichnung(ByVal kontoID As String, ByVal boolKostenstelle As Boolean, ByVal connectString As String) As String
		Get
			Return GetValue(DefTbl.BEZ, kontoID, boolKostenstelle, connectString)
		End Get
	End Property

	''' <summary>
	''' Translates the Boolean into the type letter ('S' for Kostenstelle, otherwise 'T') and passes
	''' an empty group to Basis.GetValue, reading strColumnBEZ from the Stamm Kartei.
	''' </summary>
	Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal kontoID As String, ByVal boolKostenstelle As Boolean, ByVal connectString As String) As String
		Dim strGruppe As String = ""
		Dim strTyp As String = "T"
		If boolKostenstelle = True Then strTyp = "S"

		Return Basis.GetValue(Basis.typeOfKartei.Stamm, strColumnBEZ, kontoID, strGruppe, connectString, strTyp, "")
	End Function

	#End Region 'Item-Werte zurückgeben


	#Region " Datensatz abrufen "

	''' <summary>
	''' Returns the first full Stamm row that matches the type and the escaped ID and whose LC is
	''' not 'J'. Returns Nothing when the query yields no table or no rows.
	''' </summary>
	Public Shared ReadOnly Property [GetKonto](ByVal kontoID As String, ByVal boolKostenstelle As Boolean, ByVal connectString As String) As DataRow
		Get
			[GetKonto] = Nothing
			Dim strSQL As String = "SELECT * FROM " & cTableName

			If boolKostenstelle = True Then
				strSQL = strSQL & " WHERE " & DefTbl.TYP & "='S'"
			Else
				strSQL = strSQL & " WHERE " & DefTbl.TYP & "='T'"
			End If
			strSQL = strSQL & " AND " & DefTbl.ID & "='" & SqlText(kontoID) & "'"
			strSQL += " AND LC<>'J'"

			Dim dt As DataTable = DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
			If Not dt Is Nothing Then
				If dt.Rows.Count <> 0 Then
					[GetKonto] = dt.Rows(0)
				End If
			End If
		End Get
	End Property

	#End Region 'Datensatz abrufen


	#Region " Tabelle bereitstellen "

	''' <summary>
	''' Returns every column of all rows of one type, ordered by ID. The result is passed through
	''' exactly as DataLayer.GetData returns it, with no check for Nothing.
	''' </summary>
	Public Shared ReadOnly Property [GetTable](ByVal boolKostenstelle As Boolean, ByVal connectString As String) As DataTable
		Get
			Dim strSQL As String = "Select * From " & cTableName
			If boolKostenstelle = True Then
				strSQL = strSQL & " WHERE " & DefTbl.TYP & "='S'"
			Else
				strSQL = strSQL & " WHERE " & DefTbl.TYP & "='T'"
			End If
			strSQL = strSQL & " And LC<>'J'"
			strSQL = strSQL & " ORDER BY " & DefTbl.ID

			Return DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
		End Get
	End Property


	''' <summary>
	''' Loads both types in one table. FIBUKTO keeps its name, while KONTO is returned under the
	''' alias KONTO_HRM2, so consumers of this table must use that alias.
	''' </summary>
	Public Shared ReadOnly Property LoadKonten(ByVal connectString As String) As DataTable
		'Formatiert Stamm-Tabelle f. Laden Konten

		Get
			Dim strSQL As String = "SELECT " & DefTbl.ID
			strSQL = strSQL & ", " & DefTbl.BEZ
			strSQL = strSQL & ", " & DefTbl.TYP
			strSQL = strSQL & ", FIBUKTO"
			strSQL = strSQL & ", KONTO AS KONTO_HRM2"
			strSQL = strSQL & " FROM " & cTableName
			strSQL = strSQL & " WHERE " & DefTbl.TYP & " In ('S','T')"
			strSQL = strSQL & " And LC<>'J'"
			strSQL = strSQL & " ORDER BY " & DefTbl.ID

			Return DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)
		End Get
	End Property

	#End Region 'Tabelle bereitstellen


	#Region " Datensatz existiert "

	''' <summary>
	''' Checks the ID against both types at once by reading the LC value of a matching row. Any
	''' non-empty string that comes back counts as existing, and an empty one as missing.
	''' </summary>
	Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal connectString As String) As Boolean
		Get
			Dim strSQL As String = "SELECT LC FROM " & cTableName
			strSQL = strSQL & " WHERE " & DefTbl.ID & "='" & SqlText(strID) & "'"

			strSQL = strSQL & " AND " & DefTbl.TYP & " IN ('S','T')"
			strSQL += " AND LC<>'J'"

			Dim strGF As String = DataLayer.GetSingleStringValue(strSQL, Nothing, connectString, pt)
			If strGF.Length = 0 Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	''' <summary>
	''' Type-specific variant: it only translates the Boolean into 'S' or 'T' and leaves the check
	''' to Basis.IsExisting for the Stamm Kartei.
	''' </summary>
	Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal boolKostenstelle As Boolean, ByVal connectString As String) As Boolean
		Get
			Dim strGruppe As String = ""
			Dim strTyp As String = "T"
			If boolKostenstelle = True Then strTyp = "S"

			Return Basis.IsExisting(Basis.typeOfKartei.Stamm, strID, strGruppe, connectString, strTyp, "")
		End Get
	End Property

	#End Region 'Datensatz existiert


	#Region " Ist Koore-Nr. ein Kostenträger? "

	''' <summary>
	''' Works entirely on the in-memory dtKonten, which must carry ID, KONTO and TYP columns. A row
	''' matches when either its ID or its KONTO equals koreNr.
	''' </summary>
	Public Shared Function IstKostenträger(ByVal koreNr As String, ByVal dtKonten As DataTable) As Boolean
		'Ermittelt, ob die KoreNr einen Kostenträger bezeichnet.
		'Hat insofern Sonderstatus, weil Rekursion aller Konten analysiert werden muss und daher im Speicher gehalten sein muss.

		Dim bolKostenträger As Boolean = False

		Dim filterExpr As String = DefTbl.ID & "='" & SqlText(koreNr) & "'"
		filterExpr = filterExpr & " OR " & DefTbl.KONTO & "='" & SqlText(koreNr) & "'"
		Dim foundRows() As DataRow = dtKonten.Select(filterExpr)

		' Only the first matching row decides. If, for example, a row of TYP 'K' whose KONTO
		' equals koreNr comes before the 'T' row with that ID, the result is False. No match also
		' gives False.
		If foundRows.Length <> 0 AndAlso Format.ToString(foundRows(0)(DefTbl.TYP)) = "T" Then bolKostenträger = True

		Return bolKostenträger
	End Function

	#End Region 'Ist Koore-Nr. ein Kostenträger?


	#Region " DELETE "

	''' <summary>
	''' Returns a two-element array: element 0 holds a user message and element 1 holds the database
	''' error text. Both are empty on success. The row is removed only when no dependent table still
	''' refers to the ID.
	''' </summary>
	Public Shared Function Delete(ByVal strID As String, ByVal boolKostenstelle As Boolean, ByVal connectString As String) As String()
		Dim aniMsg(1) As String : aniMsg(0) = "" : aniMsg(1) = ""

		' Checked before any database access. An empty ID returns at once with only element 0 set.
		If strID.Length = 0 Then
			aniMsg(0) = "ID KoSt/Ktr nicht definiert."
			Return aniMsg
		End If

		'Referenzsätze eruieren.
		Dim boolHasReferenzItem As Boolean = HasReferenzItems(strID, boolKostenstelle, connectString)
		If boolHasReferenzItem = True Then
			aniMsg(0) = "Bei KoSt/Ktr " & strID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
			Return aniMsg
		End If

		Dim kontoTyp As String = "T"
		If boolKostenstelle = True Then kontoTyp = "S"
		' The key is the pair ID and TYP, so a Kostenstelle and a Kostenträger that share the same
		' ID are deleted independently.
		Dim keyFields() As String = {DefTbl.ID, DefTbl.TYP}
		Dim keyValues() As String = {strID, kontoTyp}

		Dim result As DataLayer.DbOperationResult = DataLayer.DeleteRow(cTableName, keyFields, keyValues, connectString, pt)
		If result.ErrorMessage.Length <> 0 Then
			aniMsg(0) = "Datensatz konnte in der Datenbank nicht gelöscht werden."
			aniMsg(1) = result.ErrorMessage
		End If

		Return aniMsg
	End Function

	''' <summary>
	''' Runs BearbeiteFolgeTabellen in check mode, with both delete and rename off, so it only
	''' selects. Any message in element 0, such as a row count from a dependent table, counts as a
	''' reference.
	''' </summary>
	Private Shared Function HasReferenzItems(ByVal strID As String, ByVal boolKostenstelle As Boolean, ByVal connectString As String) As Boolean
		Dim aniMsg() As String = BearbeiteFolgeTabellen(strID, boolKostenstelle, False, False, connectString)
		If aniMsg(0).Length <> 0 Then
			Return True
		Else
			Return False
		End If
	End Function

	#End Region 'DELETE


	#Region " RENAME, BearbeiteFolgeTabellen "

	''' <summary>
	''' Same two-element message contract as Delete. The order is: validate both IDs, check the new
	''' ID, repoint all references, and only then rename the Stamm row. Because of this order,
	''' references are never left pointing to an ID that no longer exists when the final update
	''' fails.
	''' </summary>
	Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String, ByVal istKostenstelle As Boolean, ByVal connectString As String, Optional ByVal istUmteilungHRM2 As Boolean = False) As String()
		Dim aniMsg() As String = {"", ""}

		If strID_Old.Length = 0 Then
			aniMsg(0) = "ID KOST/KTR ALT nicht definiert"
			Return aniMsg
		End If
		If strID_New.Length = 0 Then
			aniMsg(0) = "ID KOST/KTR NEU nicht definiert"
			Return aniMsg
		End If

		Dim bestehtBereits As Boolean = IsExisting(strID_New, istKostenstelle, connectString)
		' An existing target ID is an error unless istUmteilungHRM2 is set. In that case
		' references are merged into the existing entry.
		If bestehtBereits And istUmteilungHRM2 = False Then
			aniMsg(0) = "KOST/KTR " & strID_New & " besteht bereits."
			Return aniMsg
		End If

		aniMsg = BearbeiteFolgeTabellen(strID_Old, istKostenstelle, False, True, connectString, strID_New)
		If aniMsg(0).Length <> 0 Then Return aniMsg

		' When merging into an existing ID, the references have already been moved, so the old
		' Stamm row is left as it is instead of being renamed onto a key that is already taken.
		If bestehtBereits = True AndAlso istUmteilungHRM2 = True Then Return aniMsg
		'Satz selbst in Stamm bearbeiten
		Dim strSQLupdate As String
		strSQLupdate = "UPDATE " & cTableName
		' Only the ID changes. TYP stays in the WHERE clause so that a row of the other type with
		' the same ID is not touched.
		strSQLupdate = strSQLupdate & " SET " & DefTbl.ID & "='" & SqlText(strID_New) & "'"
		strSQLupdate = strSQLupdate & " WHERE " & DefTbl.ID & "='" & SqlText(strID_Old) & "'"
		If istKostenstelle = True Then
			strSQLupdate = strSQLupdate & " AND " & DefTbl.TYP & "='S'"
		Else
			strSQLupdate = strSQLupdate & " AND " & DefTbl.TYP & "='T'"
		End If

		Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
		If result.ErrorMessage.Length <> 0 Then
			aniMsg(0) = "Rename: ID konnte in der Tabelle Stamm nicht aktualisiert werden."
			aniMsg(1) = result.ErrorMessage
		End If

		Return aniMsg
	End Function

	''' <summary>
	''' Runs in one of three modes chosen by the flags: delete, rename to newValue, or, with both
	''' off, check (select). Returns the usual message pair and stops at the first non-empty
	''' message. Statements sent before that point have already been executed.
	''' </summary>
	Private Shared Function BearbeiteFolgeTabellen(ByVal kontoID As String, ByVal istKostenstelle As Boolean, ByVal deleteRecords As Boolean, ByVal renameRecords As Boolean, ByVal connectString As String, Optional ByVal newValue As String = "") As String()
		Const noCommand As Boolean = False
		Const isCommand As Boolean = True

		Dim boolDelete As Boolean = deleteRecords
		Dim boolRename As Boolean = renameRecords
		Dim aniMsg() As String = {"", ""}

		' Delete and rename together are contradictory, and rename needs a target value. Both
		' cases return an error before any SQL is built.
		If boolDelete = isCommand And boolRename = isCommand Then
			aniMsg(0) = "Methode BearbeiteFolgeTabellen(): Parameter falsch festgelegt."
			Return aniMsg
		End If
		If boolRename = isCommand And newValue.Length = 0 Then
			aniMsg(0) = "Methode BearbeiteFolgeTabellen(): Neuer Wert bei Rename() nicht festgelegt."
			Return aniMsg
		End If

		'------------------------------------------------------------------------
		'Folgetabellen finden und bearbeiten:
		'------------------------------------------------------------------------
		Dim arrayFolgeTbl As String() = {"Buchung", "Stunden", "FibuBuchung", "InventarBuch", "ProjBuchung"}
		' Dependent tables store the reference in a column named KOST for Kostenstellen and KTR
		' for Kostenträger.
		Dim kostenträgerkostenstelle As String = "KTR"
		If istKostenstelle = True Then kostenträgerkostenstelle = "KOST"

		For z As Integer = 0 To arrayFolgeTbl.Length - 1
			' Tables that DataLayer.DbTableExists does not report, checked with the column name
			' LC, are skipped, so the same code works on databases that lack some of them.
			If DataLayer.DbTableExists(arrayFolgeTbl(z), connectString, pt, "LC") = True Then

				'DELETE-----------------------------------------------------------------------
				If boolDelete = isCommand Then
					Dim strSQLdelete As String = "DELETE FROM " & arrayFolgeTbl(z)
					strSQLdelete = strSQLdelete & " WHERE " & kostenträgerkostenstelle & "='" & SqlText(kontoID) & "'"
					strSQLdelete += " AND LC<>'J'"

					aniMsg = BearbeiteFolgeTabellenExecute(noCommand, strSQLdelete, connectString)
					If aniMsg(0).Length <> 0 Then Return aniMsg
				ElseIf boolRename = isCommand Then
					' The rename update has no LC condition, so it rewrites every referencing row,
					' while the delete and the check both leave out rows whose LC is 'J'.
					Dim strSQLupdate As String = "UPDATE " & arrayFolgeTbl(z)
					strSQLupdate = strSQLupdate & " SET " & kostenträgerkostenstelle & "='" & SqlText(newValue) & "'"
					strSQLupdate = strSQLupdate & " WHERE " & kostenträgerkostenstelle & "='" & SqlText(kontoID) & "'"

					aniMsg = BearbeiteFolgeTabellenExecute(noCommand, strSQLupdate, connectString)
					If aniMsg(0).Length <> 0 Then Return aniMsg
				Else
					Dim strSQLselect As String = "SELECT LC FROM " & arrayFolgeTbl(z)
					strSQLselect = strSQLselect & " WHERE " & kostenträgerkostenstelle & "='" & SqlText(kontoID) & "'"
					strSQLselect += " AND LC<>'J'"

					' Check mode passes the table name so that a hit is reported as, for example,
					' "3 Datensätze in Tabelle Buchung enthalten.", which HasReferenzItems then
					' treats as a blocking reference.
					aniMsg = BearbeiteFolgeTabellenExecute(isCommand, strSQLselect, connectString, arrayFolgeTbl(z))
					If aniMsg(0).Length <> 0 Then Return aniMsg
				End If
			End If
		Next

		'------------------------------------------------------------------------
		'Weitere Fremdbezüge auf Stamm prüfen und bearbeiten:
		'------------------------------------------------------------------------
		If istKostenstelle = True Then
			' The three Kostenstelle blocks below act only when renaming. In check or delete mode,
			' only the five tables above are examined for a Kostenstelle.
			If boolRename = True Then
				Dim strSQLupdate As String = "UPDATE " & cTableName
				' Stamm rows of TYP 'M' refer to a Kostenstelle through GRUPPE3, and these links
				' are repointed to the new ID.
				strSQLupdate = strSQLupdate & " SET GRUPPE3='" & SqlText(newValue) & "'"
				strSQLupdate = strSQLupdate & " WHERE GRUPPE3='" & SqlText(kontoID) & "'"
				strSQLupdate = strSQLupdate & " AND " & DefTbl.TYP & "='M'"

				Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
				If result.ErrorMessage.Length <> 0 Then
					aniMsg(0) = "Rename: GRUPPE3 konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
					aniMsg(1) = result.ErrorMessage
					Return aniMsg
				End If
			End If

			If boolRename = True Then
				Dim strSQLupdate As String = "UPDATE " & cTableName
				strSQLupdate = strSQLupdate & " SET " & DefTbl.KONTO & "='" & SqlText(newValue) & "'"
				strSQLupdate = strSQLupdate & " WHERE " & DefTbl.KONTO & "='" & SqlText(kontoID) & "'"
				' Repoints KONTO on Stamm rows of TYP K, Z or F whose KORE is 'S'. The KORE value
				' keeps the update from touching rows that link to a Kostenträger with the same
				' ID.
				strSQLupdate = strSQLupdate & " AND KORE='S'"
				strSQLupdate = strSQLupdate & " AND " & DefTbl.TYP & " In ('K','Z','F')"

				Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
				If result.ErrorMessage.Length <> 0 Then
					aniMsg(0) = "Rename: " & DefTbl.KONTO & " konnte in der Tabelle " & cTableName & " nicht aktualisiert werden."
					aniMsg(1) = result.ErrorMessage
					Return aniMsg
				End If
			End If

			If boolRename = True Then
				'INVENTAR: ------------------------------
				If DataLayer.DbTableExists("Inventar", connectString, pt, "LC") = True Then
					Dim strSQLupdate As String = "UPDATE Inventar"
					strSQLupdate = strSQLupdate & " Set KOST='" & SqlText(newValue) & "'"
					strSQLupdate = strSQLupdate & " Where KOST='" & SqlText(kontoID) & "'"

					Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
					If result.ErrorMessage.Length <> 0 Then
						aniMsg(0) = "Rename: KOST konnte in der Tabelle Inventar nicht aktualisiert werden."
						aniMsg(1) = result.ErrorMessage
						Return aniMsg
					End If
				End If
			End If

		Else

			' From here on, the references are specific to Kostenträger: Bereich rows of MODUL
			' 'PEKO', Stamm rows with KORE 'T', and MyInternCode groups, followed by Pendenz and
			' Meldung.
			If boolRename = True AndAlso DataLayer.DbTableExists("Bereich", connectString, pt, "LC") = True Then
				Dim strSQLupdate As String = "UPDATE Bereich"
				strSQLupdate = strSQLupdate & " Set KONTO1='" & SqlText(newValue) & "'"
				strSQLupdate = strSQLupdate & " Where KONTO1='" & SqlText(kontoID) & "'"
				strSQLupdate = strSQLupdate & " And MODUL='PEKO'"

				Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
				If result.ErrorMessage.Length <> 0 Then
					aniMsg(0) = "Rename: KONTO1 konnte in der Tabelle Bereich nicht aktualisiert werden."
					aniMsg(1) = result.ErrorMessage
					Return aniMsg
				End If
			End If
			If boolRename = True Then
				Dim strSQLupdate As String = "UPDATE Stamm"
				strSQLupdate = strSQLupdate & " Set KONTO='" & SqlText(newValue) & "'"
				strSQLupdate = strSQLupdate & " Where KONTO='" & SqlText(kontoID) & "'"
				strSQLupdate = strSQLupdate & " And KORE='T'"
				strSQLupdate = strSQLupdate & " And TYP In ('K','Z','F')"

				Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
				If result.ErrorMessage.Length <> 0 Then
					aniMsg(0) = "Rename: KONTO konnte in der Tabelle Stamm nicht aktualisiert werden."
					aniMsg(1) = result.ErrorMessage
					Return aniMsg
				End If
			End If

			If boolRename = True Then
				Dim strSQLupdate As String = "UPDATE MyInternCode"
				strSQLupdate = strSQLupdate & " Set OPTION1='" & SqlText(newValue) & "'"
				strSQLupdate = strSQLupdate & " Where OPTION1='" & SqlText(kontoID) & "'"
				strSQLupdate = strSQLupdate & " And GRUPPE Like '%REGGRP_%'"

				Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
				If result.ErrorMessage.Length <> 0 Then
					aniMsg(0) = "Rename: OPTION1 konnte in der Tabelle MyInternCode nicht aktualisiert werden."
					aniMsg(1) = result.ErrorMessage
					Return aniMsg
				End If
			End If

			Dim strTable As String = "Pendenz"
			If DataLayer.DbTableExists(strTable, connectString, pt, "LC") = True Then
				' In delete mode, Pendenz is left untouched. In rename mode its KTR values are
				' rewritten. In check mode, any active row counts as a reference.
				If boolDelete = isCommand Then
				ElseIf boolRename = isCommand Then
					Dim strSQLupdate As String = "UPDATE " & strTable
					strSQLupdate = strSQLupdate & " Set KTR='" & SqlText(newValue) & "'"
					strSQLupdate = strSQLupdate & " Where KTR='" & SqlText(kontoID) & "'"

					aniMsg = BearbeiteFolgeTabellenExecute(noCommand, strSQLupdate, connectString)
					If aniMsg(0).Length <> 0 Then Return aniMsg
				Else
					Dim strSQLselect As String = "Select LC From " & strTable
					strSQLselect = strSQLselect & " Where KTR='" & SqlText(kontoID) & "'"
					strSQLselect += " And LC<>'J'"

					aniMsg = BearbeiteFolgeTabellenExecute(isCommand, strSQLselect, connectString, strTable)
					If aniMsg(0).Length <> 0 Then Return aniMsg
				End If
			End If

			' Meldung refers to a Kostenträger through its AUFTRAG column and follows the same
			' three-mode pattern as Pendenz.
			strTable = "Meldung"
			If DataLayer.DbTableExists(strTable, connectString, pt, "LC") = True Then
				If boolDelete = isCommand Then
				ElseIf boolRename = isCommand Then
					Dim strSQLupdate As String = "UPDATE " & strTable
					strSQLupdate = strSQLupdate & " Set AUFTRAG='" & SqlText(newValue) & "'"
					strSQLupdate = strSQLupdate & " Where AUFTRAG='" & SqlText(kontoID) & "'"

					aniMsg = BearbeiteFolgeTabellenExecute(noCommand, strSQLupdate, connectString)
					If aniMsg(0).Length <> 0 Then Return aniMsg
				Else
					Dim strSQLselect As String = "Select LC From " & strTable
					strSQLselect = strSQLselect & " Where AUFTRAG='" & SqlText(kontoID) & "'"
					strSQLselect += " And LC<>'J'"

					aniMsg = BearbeiteFolgeTabellenExecute(isCommand, strSQLselect, connectString, strTable)
					If aniMsg(0).Length <> 0 Then Return aniMsg
				End If
			End If
		End If

		' Runs for both types when renaming. It rewrites favourite entries in Settings whose WERT
		' holds the old ID, and the EINTRAG value selects the entries of the matching type.
		If boolRename = True AndAlso DataLayer.DbTableExists("Settings", connectString, pt, "LC") = True Then
			Dim strSQLupdate As String = "UPDATE Settings"
			strSQLupdate = strSQLupdate & " Set WERT='" & SqlText(newValue) & "'"
			strSQLupdate = strSQLupdate & " Where WERT='" & SqlText(kontoID) & "'"
			strSQLupdate = strSQLupdate & " And REGISTER='Favoriten'"

			If istKostenstelle = True Then
				strSQLupdate = strSQLupdate & " And EINTRAG='StammS '"
			Else
				strSQLupdate = strSQLupdate & " And EINTRAG='StammT'"
			End If

			Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(strSQLupdate, connectString, pt)
			If result.ErrorMessage.Length <> 0 Then
				aniMsg(0) = "Rename: WERT konnte in der Tabelle Settings nicht aktualisiert werden."
				aniMsg(1) = result.ErrorMessage
				Return aniMsg
			End If
		End If

		Return aniMsg
	End Function

	''' <summary>
	''' In select mode, it runs sq and reports the number of rows found in element 0. A missing
	''' table result or zero rows leaves both elements empty. In command mode, it executes sq and
	''' fills the message pair only when DataLayer reports an error.
	''' </summary>
	Private Shared Function BearbeiteFolgeTabellenExecute(ByVal isSqlSelectCommand As Boolean, ByVal sq As String,
				ByVal connectString As String, Optional ByVal tableName As String = "") As String()
		Dim aniMsg() As String = {"", ""}

		If isSqlSelectCommand = True Then
			Dim dt As DataTable = DataLayer.GetData(sq, Nothing, connectString, pt, "", Nothing)
			If Not dt Is Nothing Then
				If dt.Rows.Count <> 0 Then
					aniMsg(0) = dt.Rows.Count.ToString & " Datensätze in Tabelle " & tableName & " enthalten."
				End If
			End If
		Else
			Dim result As DataLayer.DbOperationResult = DataLayer.ExecuteSqlCommand(sq, connectString, pt)
			If result.ErrorMessage.Length <> 0 Then
				aniMsg(0) = "Datenbank konnte nicht aktualisiert werden."
				aniMsg(1) = result.ErrorMessage
			End If
		End If

		Return aniMsg
	End Function

	''' <summary>
	''' Doubles each single quote so that a value can sit inside a quoted SQL literal, for example
	''' A'B becomes A''B. Nothing becomes an empty string, so callers can pass unset values without
	''' checking them first.
	''' </summary>
	Private Shared Function SqlText(ByVal value As String) As String
		If value Is Nothing Then Return ""
		Return value.Replace("'", "''")
	End Function

	#End Region 'RENAME, BearbeiteFolgeTabellen


	#Region " Item-Klasse "

	''' <summary>
	''' In-memory form of one Stamm row. An instance made with New(Boolean) carries only its type
	''' until the properties are set. An instance made with New(DataRow) is filled from a row and
	''' also carries the read-only change stamp.
	''' </summary>
	Public Class Item
		Private _typ As String = String.Empty
		Private _id As String = String.Empty
		Private _bez As String = String.Empty
		''' <summary>
		''' Defaults to True, which matches CollectData: only a VCODE of "N" turns it off.
		''' </summary>
		Private _verrechnen As Boolean = True
		Private _fibuKonto As String = String.Empty
		Private _kontoId_HRM2 As String = ""
		Private _gültigVon As String = ""
		Private _gültigBis As String = ""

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

		Public Property ID_Hrm2() As String
			Get
				Return _kontoId_HRM2
			End Get
			Set(ByVal Value As String)
				_kontoId_HRM2 = Value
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

		''' <summary>
		''' Despite its name, this property reads and writes the FIBUKTO value held in _fibuKonto.
		''' </summary>
		Public Property Gruppe() As String
			Get
				Return _fibuKonto
			End Get
			Set(ByVal Value As String)
				_fibuKonto = Value
			End Set
		End Property

		Public Property Verrechnen() As Boolean
			Get
				Return _verrechnen
			End Get
			Set(ByVal Value As Boolean)
				_verrechnen = Value
			End Set
		End Property

		Public Property GültigVon() As String
			Get
				Return _gültigVon
			End Get
			Set(ByVal Value As String)
				_gültigVon = Value
			End Set
		End Property

		Public Property GültigBis() As String
			Get
				Return _gültigBis
			End Get
			Set(ByVal Value As String)
				_gültigBis = Value
			End Set
		End Property


		''' <summary>
		''' Filled only by CollectData from MDATUM and BENUTZER. For an item created with
		''' New(Boolean), this and MutiertDurch stay Nothing.
		''' </summary>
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


		Public Sub New(ByVal kostenstelle As Boolean)
			If kostenstelle = True Then
				_typ = "S"
			Else
				_typ = "T"
			End If
		End Sub

		Public Sub New(ByVal dr As DataRow)
			CollectData(dr)
		End Sub


		''' <summary>
		''' Requires the row to contain every column read here. A row from GetTable or Items.Read
		''' qualifies, but a row from GetItems or LoadKonten does not.
		''' </summary>
		Private Sub CollectData(ByVal dr As DataRow)
			_typ = Format.ToString(dr("TYP"))
			_id = Format.ToString(dr("ID"))
			_bez = Format.ToString(dr("BEZ"))
			_kontoId_HRM2 = Format.ToString(dr("KONTO"))
			_fibuKonto = Format.ToString(dr("FIBUKTO"))
			_gültigVon = Format.ToString(dr("GULTIGVON"))
			_gültigBis = Format.ToString(dr("GULTIGBIS"))

			_verrechnen = True
			If Format.ToString(dr("VCODE")) = "N" Then _verrechnen = False
			_mutiertAm = Format.ToString(dr("MDATUM"))
			_mutiertDurch = Format.ToString(dr("BENUTZER"))
		End Sub

		''' <summary>
		''' Requires a type and an ID, and falls back to the ID as the description when BEZ is
		''' empty. Returns DataLayer's error text, which is empty when the update reports no error.
		''' </summary>
		Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
			If _typ.Length = 0 Then Return "TYP nicht definiert"
			If _id.Length = 0 Then Return "ID nicht definiert"
			If _bez.Length = 0 Then
				_bez = _id
			End If

			' Dates that Validation.IsDate accepts are rewritten as dd.MM.yyyy before saving.
			' Other text, including an empty string, is stored unchanged.
			If Validation.IsDate(_gültigVon) Then
				_gültigVon = CDate(_gültigVon).ToString("dd.MM.yyyy")
			End If
			If Validation.IsDate(_gültigBis) Then
				_gültigBis = CDate(_gültigBis).ToString("dd.MM.yyyy")
			End If

			' The row is addressed by TYP and ID. The seven column/value pairs below must stay in
			' step by index, and BEREICH is always written as "-".
			Dim keyFields() As String = {"TYP", "ID"}
			Dim keyValues() As String = {_typ, _id}
			Dim cols(6) As String
			Dim vari(6) As String
			cols(0) = "BEREICH" : vari(0) = "-"
			cols(1) = DefTbl.BEZ : vari(1) = _bez
			cols(2) = DefTbl.FIBUKTO : vari(2) = _fibuKonto
			' Verrechnen is stored as "J" or "N", the opposite of how CollectData reads VCODE,
			' where any value except "N" means True.
			cols(3) = DefTbl.VCODE : vari(3) = "N" : If _verrechnen = True Then vari(3) = "J"
			cols(4) = DefTbl.GÜLTIGVON : vari(4) = _gültigVon
			cols(5) = DefTbl.GÜLTIGBIS : vari(5) = _gültigBis
			cols(6) = DefTbl.KONTO : vari(6) = _kontoId_HRM2

			Dim result As DataLayer.DbOperationResult = DataLayer.UpdateRow(cTableName, keyFields, keyValues, cols, vari, benutzerID, connectString, pt, False, False)
			Return result.ErrorMessage
		End Function

	End Class

	''' <summary>
	''' Typed wrapper around CollectionBase. The indexer casts to Item, and Add is Friend, so only
	''' code in this assembly can append items.
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase

		Default Public Property Item(ByVal index As Integer) As Item
			Get
				Return CType(List(index), Item)
			End Get
			Set(ByVal Item As Item)
				List(index) = Item
			End Set
		End Property

		Friend Function Add(ByVal value As Item) As Integer
			Return (List.Add(value))
		End Function

	End Class


	''' <summary>
	''' Loads items of one type, fixed by the constructor as 'S' or 'T', into List.
	''' </summary>
	Public Class Items
		Private _typOfKonto As String		'"S","T"
		Private _items As New ItemsCollection()

		Public Property List() As ItemsCollection
			Get
				Return _items
			End Get
			Set(ByVal Value As ItemsCollection)
				_items = Value
			End Set
		End Property

		Public Sub New(kostenstellen As Boolean)
			If kostenstellen = True Then
				_typOfKonto = "S"
			Else
				_typOfKonto = "T"
			End If
		End Sub

		''' <summary>
		''' filterExpression is appended as raw SQL after AND, so callers must escape any values
		''' themselves, as GetItem does with SqlText. An empty sort expression falls back to
		''' ordering by ID.
		''' </summary>
		Public Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
			Dim strSortExpression As String = sortExpression
			If strSortExpression.Length = 0 Then strSortExpression = DefTbl.ID

			Dim strSQL As String = "SELECT * FROM " & cTableName
			strSQL = strSQL & " WHERE " & DefTbl.TYP & "='" & _typOfKonto & "'"

			If filterExpression.Length <> 0 Then
				strSQL = strSQL & " AND " & filterExpression
			End If

			strSQL = strSQL & " ORDER BY " & strSortExpression

			Dim dt As DataTable = DataLayer.GetData(strSQL, Nothing, connectString, pt, "", Nothing)

			If Not dt Is Nothing Then
				' New items are appended to the existing List without clearing it first, so
				' calling Read twice on the same instance accumulates the results of both calls.
				For Each dr As DataRow In dt.Rows
					Dim newItem As New Item(dr)
					Me.List.Add(newItem)
				Next
			End If
		End Sub

	End Class
	#End Region 'Item-Klasse


End Class
End Namespace
