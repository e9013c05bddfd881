' Reads and writes social-assistance bookings in the FibuBuchung ledger and related case tables
' (sh_Dossier, sh_Personen, Pendenz, Stamm, sh_FibuImport) by building SQL text and running it
' through Db. A case is keyed by the triple area/case ID/ZNR (GEBEREICH, GENR, GEZNR in the
' ledger) or by a dossier ID, and most shared functions filter on one of the two. Vortrag copies
' one year's bookings of a case into the next year's dossier, while Buchung writes one booking and
' can then mark the matching import rows as booked. Caller-supplied strings pass through SqlText
' before being embedded, and the payment queries that count, sum or date ledger rows skip rows
' whose LC is 'J'.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Sozialhilfe
Public Class Buchhaltung
	Const cTableName As String = "FibuBuchung"
	Public Const cKostenartALBV As String = "ALI"
	Public Const cKostenartWSH As String = "WSH"
	''' <summary>
	''' Doubles single quotes so the value can sit inside a single-quoted SQL literal, for example
	''' O'Neil becomes O''Neil; Nothing becomes an empty string.
	''' </summary>
	Friend Shared Function SqlText(ByVal value As String) As String
		If value Is Nothing Then Return ""
		Return value.Replace("'", "''")
	End Function
#Region "Public - Properties"
	''' <summary>
	''' Account numbers used when booking payments and refunds: the expense account for payments,
	''' the one for refunds and the shared counter account.
	''' </summary>
	Public Structure sh_kontierung
		Dim Konto_Zahlung As String
		Dim Konto_Rückerstattung As String
		Dim Gegenkonto As String
	End Structure
	''' <summary>
	''' Starts from fixed default accounts and overrides them from the first Stamm row whose GRUPPE4
	''' is sh_zahlung or sh_einnahme. GetDataRow yields at most one row, so only one of the two
	''' accounts is replaced: an sh_einnahme row sets the refund account, any other row the payment
	''' account. Either way the counter account comes from that row's FIBUKTO. With no matching row,
	''' all three defaults are returned unchanged.
	''' </summary>
	Public Shared ReadOnly Property Kontierung(ByVal pFallBereichID As String, ByVal connectString As String) As sh_kontierung
		Get
			Dim result As sh_kontierung = New sh_kontierung
			Dim dataRow As DataRow
			Dim sql As String
			Dim sql_Features As String
			' - Vorbelegungen
			result.Konto_Zahlung = "3637"
			result.Konto_Rückerstattung = "4637"
			result.Gegenkonto = "1000"
			' Kontierungskonten UA-Zahlungen/Rückerstattungen lesen
			sql_Features = "('sh_zahlung"
			sql_Features &= "','sh_einnahme')"
			sql = "SELECT Stamm.ID, Stamm.FIBUKTO, Stamm.GRUPPE4"
			sql &= " FROM Stamm"
			sql &= " WHERE Stamm.GRUPPE4 IN " & sql_Features
			dataRow = Db.GetDataRow(sql, connectString, Db.ConnectionType.Missing)
			If Not dataRow Is Nothing Then
				Dim gruppe4 As String = Check.IsVar(dataRow("GRUPPE4"))
				If gruppe4 = "sh_einnahme" Then
					result.Konto_Rückerstattung = Check.IsVar(dataRow("ID"))
				Else
					result.Konto_Zahlung = Check.IsVar(dataRow("ID"))
				End If
				result.Gegenkonto = Check.IsVar(dataRow("FIBUKTO"))
			End If
			' Return
			Return result
		End Get
	End Property
	''' <summary>
	''' Records holds the number of matching rows, while the other fields hold the values of the
	''' last row read, so a caller can tell an unambiguous match (Records = 1) from none or several.
	''' </summary>
	Public Structure GetDossierInfoResult
		Dim Records As Integer
		Dim DossierID As String
		Dim DossierNr As String
		Dim DossierVersion As String
		Dim FallID As String
		Dim FallZNR As String
		Dim FallBereichID As String
		Dim FallName As String
		Dim AdressID As String
		Dim AdresseIsAntragssteller1 As Boolean
	End Structure
	''' <summary>
	''' Finds the dossier of a debtor for a year by joining dossier, open case (Pendenz.STATUS 'N'),
	''' persons and address on the debtor number. For Kostenart ALI only ALBV cases are searched and
	''' both AP and UE persons may match. Any other Kostenart searches WSH and MBH cases and matches
	''' only AP persons.
	''' </summary>
	Public Shared Function GetDossierInfo(ByVal pDebitorNr As String, ByVal pJahr As String, ByVal pKostenart As String, ByVal connectString As String) As GetDossierInfoResult
		Dim result As GetDossierInfoResult = New GetDossierInfoResult
		Dim dataTable As DataTable
		Dim dataRow As DataRow
		Dim sql As String

		' Fields are reset to empty strings so that callers get "" rather than Nothing when no row
		' matches.
		result.Records = 0
		result.DossierID = ""
		result.DossierNr = ""
		result.DossierVersion = ""
		result.FallBereichID = ""
		result.FallID = ""
		result.FallZNR = ""
		result.FallName = ""
		result.AdressID = ""

		sql = "SELECT sh_Dossier.FALLID, sh_Dossier.ZNR, sh_Dossier.BEREICH, sh_Dossier.DOSSIERNR, "
		sql &= "sh_Dossier.ID, Pendenz.BEZ, sh_Personen.ADRESSID, sh_Personen.PERSON_TYP"
		sql &= " FROM ((sh_Dossier"
		sql &= " INNER JOIN Pendenz ON sh_Dossier.BEREICH=Pendenz.BEREICH And sh_Dossier.FALLID=Pendenz.ID And sh_Dossier.ZNR=Pendenz.ZNR)"
		sql &= " INNER JOIN sh_Personen ON sh_Dossier.ID=sh_Personen.ID)"
		sql &= " INNER JOIN Adresse ON sh_Personen.ADRESSID=Adresse.ID"

		sql &= " WHERE sh_Dossier.JAHR='" & SqlText(pJahr) & "'"
		sql &= " And Pendenz.STATUS='N'"

		If pKostenart = cKostenartALBV Then
			sql &= " And Pendenz.BEREICH='ALBV'"
			sql &= " And sh_Personen.PERSON_TYP IN ('AP','UE')"
		Else
			sql &= " And Pendenz.BEREICH IN ('WSH','MBH')"
			sql &= " And sh_Personen.PERSON_TYP='AP'"
		End If

		sql &= " And Adresse.DEBITOR='" & SqlText(pDebitorNr) & "'"

		dataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
		If Not dataTable Is Nothing Then
			For Each dataRow In dataTable.Rows
				' Each row overwrites the previous values, so with two matches Records is 2 and
				' the fields describe the second row.
				result.Records += 1
				result.DossierID = Check.IsVar(dataRow("ID"))
				' The version is the requested year itself, not a value read from the database.
				result.DossierVersion = pJahr
				result.DossierNr = Check.IsVar(dataRow("DOSSIERNR"))
				result.FallBereichID = Check.IsVar(dataRow("BEREICH"))
				result.FallID = Check.IsVar(dataRow("FALLID"))
				result.FallZNR = Check.IsVar(dataRow("ZNR"))
				result.FallName = Check.IsVar(dataRow("BEZ"))
				result.AdressID = Check.IsVar(dataRow("ADRESSID"))
			Next
		End If
		' Return
		Return result
	End Function
	''' <summary>
	''' Returns False only when the first person row for this dossier and address has type UE. No
	''' row, or any other type, yields True.
	''' </summary>
	Public Shared Function DebitorIsAntragsteller(ByVal pDossierID As String, ByVal pAdressID As String, ByVal connectString As String) As Boolean
		Dim result As Boolean = True
		Dim arrList As ArrayList
		Dim sql As String
		sql = "SELECT sh_Personen.PERSON_TYP"
		sql &= " FROM sh_Personen"
		sql &= " WHERE sh_Personen.ID='" & SqlText(pDossierID) & "'"
		sql &= " And sh_Personen.ADRESSID='" & SqlText(pAdressID) & "'"
		arrList = Db.LoadDataArray(sql, connectString)
		' Count is used as a Boolean here: any non-zero count is True.
		If Not arrList Is Nothing AndAlso arrList.Count Then
			If Check.IsVar(arrList(0)) = "UE" Then result = False
		End If
		' Return
		Return result
	End Function
	''' <summary>
	''' Loads the UE persons of a dossier through Person.Items with a WHERE clause built here and an
	''' empty second argument.
	''' </summary>
	Public Shared Function GetMitgliederUE(ByVal pDossierID As String, ByVal connectString As String) As Sozialhilfe.Person.Items
		Dim sql_Where As String = "sh_Personen.ID='" & SqlText(pDossierID) & "'"
		sql_Where &= " And sh_Personen.PERSON_TYP='UE'"
		Dim items As Sozialhilfe.Person.Items
		items = New Sozialhilfe.Person.Items
		items.Read(sql_Where, "", connectString)
		Return items
	End Function
	''' <summary>
	''' Sums BETRAG over the dossier's SZ bookings in the area. SUM yields a single row, and when
	''' nothing matches its TOTAL is not numeric and is skipped, so the result stays 0.
	''' </summary>
	Public Shared Function GetZahlungenJahr(ByVal pDossierID As String, ByVal pAreaID As String, ByVal connectString As String) As Double
		Dim Result As Double = 0.0
		Dim dataTable As DataTable
		Dim dataRow As DataRow
		Dim total As String = ""
		Dim sql As String
		sql = ""
		sql = "SELECT SUM(BETRAG) As TOTAL"
		sql &= " FROM FibuBuchung"
		sql &= " WHERE TYP='SZ'"
		sql &= " AND DOSSIER_ID='" & SqlText(pDossierID) & "'"
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		dataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
		If Not dataTable Is Nothing Then
			For Each dataRow In dataTable.Rows
				total = Check.IsVar(dataRow("TOTAL"))
				If Check.IsNumeric(total) Then
					Result += CDbl(total)
				End If
			Next
		End If
		Return Result
	End Function
	''' <summary>
	''' Returns twelve monthly SZ totals for one case, address and year, indexed 0 to 11. The query
	''' groups by MONAT, so each month that has bookings gets its own row.
	''' </summary>
	Public Shared Function GetMonatszahlungen(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal pAdressID As String, ByVal pErhebungsjahr As String, ByVal pAreaID As String, ByVal connectString As String) As Double()
		Dim Result(11) As Double
		Dim dataTable As DataTable
		Dim dataRow As DataRow
		Dim total, monat As String
		Dim monatInt As Integer
		Dim sql As String
		sql = ""
		sql = "SELECT SUM(BETRAG) As TOTAL, MONAT"
		sql &= " FROM FibuBuchung"
		sql &= " WHERE TYP='SZ'"
		sql &= " AND GEBEREICH='" & SqlText(pFallBereichID) & "'"
		sql &= " AND GENR='" & SqlText(pFallID) & "'"
		sql &= " AND GEZNR='" & SqlText(pFallZNR) & "'"
		sql &= " AND ADRESSID='" & SqlText(pAdressID) & "'"
		sql &= " AND JAHR='" & SqlText(pErhebungsjahr) & "'"
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		sql &= " GROUP BY MONAT"
		sql &= " ORDER BY MONAT Asc"
		dataTable = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
		If Not dataTable Is Nothing Then
			For Each dataRow In dataTable.Rows
				monat = Check.IsVar(dataRow("MONAT"))
				' MONAT is converted to a zero-based index, so month 1 goes to Result(0) and month
				' 12 to Result(11). MONAT must therefore be an integer text from 1 to 12.
				monatInt = CInt(monat) - 1
				' Months without bookings, or whose total is not numeric, stay at 0.0.
				Result(monatInt) = 0.0
				total = Check.IsVar(dataRow("TOTAL"))
				If Check.IsNumeric(total) Then
					Result(monatInt) = CDbl(total)
				End If
			Next
		End If
		Return Result
	End Function
	''' <summary>
	''' True when at least one SZ booking exists for the dossier in the area; only the row count is
	''' used, not the LC values read.
	''' </summary>
	Public Shared Function HatZahlungen(ByVal pDossierID As String, ByVal pAreaID As String, ByVal connectString As String) As Boolean
		Dim result As Boolean = False
		Dim arrList As ArrayList
		Dim sql As String
		sql = ""
		sql = "SELECT LC"
		sql &= " FROM FibuBuchung"
		sql &= " WHERE TYP='SZ'"
		sql &= " AND DOSSIER_ID='" & SqlText(pDossierID) & "'"
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		arrList = Db.LoadDataArray(sql, connectString)
		If Not arrList Is Nothing AndAlso arrList.Count Then result = True
		' Return
		Return result
	End Function
	''' <summary>
	''' Checks for a booking of the given type, dossier, account and area on exactly one day. BUCHDT
	''' is compared as text in dd.MM.yyyy form, so it matches only if stored in that same format.
	''' </summary>
	Public Shared Function HatBuchung(ByVal pDossierID As String, ByVal pBuchungsTyp As String, ByVal pKontoID As String, ByVal pBuchungsDatum As Date, ByVal pAreaID As String, ByVal connectString As String) As Boolean
		Dim result As Boolean = False
		Dim arrList As ArrayList
		Dim sql As String
		sql = ""
		sql = "SELECT LC"
		sql &= " FROM FibuBuchung"
		sql &= " WHERE TYP='" & SqlText(pBuchungsTyp) & "'"
		sql &= " AND DOSSIER_ID='" & SqlText(pDossierID) & "'"
		sql &= " AND KONTO='" & SqlText(pKontoID) & "'"
		sql &= " AND BUCHDT='" & pBuchungsDatum.ToString("dd.MM.yyyy") & "'"
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		arrList = Db.LoadDataArray(sql, connectString)
		If Not arrList Is Nothing AndAlso arrList.Count Then result = True
		' Return
		Return result
	End Function
	''' <summary>
	''' Looks for an SZ booking in month 12 for the case and address. By default it checks the year
	''' before pErhebungsjahr (for year N it checks N-1); with pInErhebungsjahr True it checks year
	''' N itself.
	''' </summary>
	Friend Shared Function HatZahlungImDezember(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal pAdressID As String, ByVal pErhebungsjahr As String, ByVal pAreaID As String, ByVal connectString As String, Optional ByVal pInErhebungsjahr As Boolean = False) As Boolean
		' This guard lets the later CInt conversion run only on integer text; non-integer input
		' returns False without querying.
		If Not Check.IsInteger(pErhebungsjahr) Then Return False
		Dim result As Boolean = False
		Dim arrList As ArrayList
		Dim sql As String
		sql = ""
		sql = "SELECT LC FROM FibuBuchung"
		sql &= " WHERE TYP='SZ'"
		sql &= " AND GEBEREICH='" & SqlText(pFallBereichID) & "'"
		sql &= " AND GENR='" & SqlText(pFallID) & "'"
		sql &= " AND GEZNR='" & SqlText(pFallZNR) & "'"
		sql &= " AND ADRESSID='" & SqlText(pAdressID) & "'"
		If pInErhebungsjahr Then
			sql &= " AND JAHR='" & SqlText(pErhebungsjahr) & "'"
		Else
			sql &= " AND JAHR='" & (CInt(pErhebungsjahr) - 1).ToString & "'"
		End If
		sql &= " AND MONAT='12'"
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		arrList = Db.LoadDataArray(sql, connectString)
		If Not arrList Is Nothing AndAlso arrList.Count Then result = True
		' Return
		Return result
	End Function
	''' <summary>
	''' Returns the BUCHDT of the first SZ booking of the case, sorted by DATSORT descending, or ""
	''' if there is none. An empty pAdressID or pJahr drops that filter, but neither may be Nothing
	''' because .Length is read directly.
	''' </summary>
	Public Shared Function OrdentlicheZahlungAm(ByVal pJahr As String, ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal pAdressID As String, ByVal pAreaID As String, ByVal connectString As String) As String
		Dim result As String = ""
		Dim sql As String
		Dim datarow As DataRow
		sql = ""
		sql = "SELECT BUCHDT"
		sql &= " FROM FibuBuchung"
		sql &= " WHERE TYP='SZ'"
		sql &= " AND GEBEREICH='" & SqlText(pFallBereichID) & "'"
		sql &= " AND GENR='" & SqlText(pFallID) & "'"
		sql &= " AND GEZNR='" & SqlText(pFallZNR) & "'"
		' A non-zero Length acts as True, so only a non-empty address ID adds the filter.
		If pAdressID.Length Then
			sql &= " AND ADRESSID='" & SqlText(pAdressID) & "'"
		End If
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		If pJahr.Length Then
			sql &= " AND JAHR='" & SqlText(pJahr) & "'"
		End If
		sql &= " ORDER BY DATSORT Desc"
		datarow = Db.GetDataRow(sql, connectString, Db.ConnectionType.Missing)
		If Not datarow Is Nothing Then
			result = Check.IsVar(datarow("BUCHDT"))
		End If
		' Return
		Return result
	End Function
	''' <summary>
	''' Builds an array with the applicant's address at index 0, followed by the address of every UE
	''' person in the case's dossiers.
	''' </summary>
	Public Shared Function GetSubAdressen(ByVal pFallBereichID As String, ByVal pFallID As String, ByVal pFallZNR As String, ByVal pAdressIdAntragsteller As String, ByVal connectString As String) As String()
		Dim result() As String = {pAdressIdAntragsteller}
		Dim arrList As ArrayList
		Dim sql As String
		sql = "SELECT sh_Personen.ADRESSID"
		sql &= " FROM sh_Personen,sh_Dossier"
		sql &= " WHERE (sh_Personen.ID=sh_Dossier.ID)"
		sql &= " AND sh_Dossier.BEREICH='" & SqlText(pFallBereichID) & "'"
		sql &= " AND sh_Dossier.FALLID='" & SqlText(pFallID) & "'"
		sql &= " AND sh_Dossier.ZNR='" & SqlText(pFallZNR) & "'"
		sql &= " AND sh_Personen.PERSON_TYP='UE'"
		arrList = Db.LoadDataArray(sql, connectString)
		If Not arrList Is Nothing AndAlso arrList.Count Then
			' ReDim Preserve to arrList.Count gives Count + 1 slots and keeps index 0, for example
			' two UE rows give an array of three with the UE addresses at indexes 1 and 2.
			ReDim Preserve result(arrList.Count)
			For i As Integer = 0 To arrList.Count - 1
				result(i + 1) = Check.IsVar(arrList(i))
			Next
		End If
		Return result
	End Function
	''' <summary>
	''' Moves every ledger booking from the old dossier ID to the new one, with no LC or area
	''' filter. It returns whatever DbsExecuteNoneQuery returns; elsewhere in this class a non-empty
	''' result from it is treated as an error message.
	''' </summary>
	Public Shared Function SetNewDossierID(ByVal pDossierID_Alt As String, ByVal pDossierID_Neu As String, ByVal connectString As String) As String
		Dim result As String
		Dim sql_Update As String = "UPDATE FibuBuchung"
		sql_Update &= " SET DOSSIER_ID='" & SqlText(pDossierID_Neu) & "'"
		sql_Update &= " WHERE DOSSIER_ID='" & SqlText(pDossierID_Alt) & "'"
		result = Db.DbsExecuteNoneQuery(sql_Update, connectString)
		' Return
		Return result
	End Function
	''' <summary>
	''' Date of the latest SZ payment of a dossier; empty case fields make GetDatumLetzteZahlung
	''' filter on the dossier.
	''' </summary>
	Public Shared ReadOnly Property LetzteZahlungAm(ByVal pDossierID As String, ByVal pAreaID As String, ByVal connectString As String) As String
		Get
			Return GetDatumLetzteZahlung(pDossierID, "", "", "", pAreaID, connectString)
		End Get
	End Property
	''' <summary>
	''' Date of the latest SZ payment of a case across all its dossiers; the empty dossier ID
	''' selects the case filter in GetDatumLetzteZahlung.
	''' </summary>
	Public Shared ReadOnly Property LetzteZahlungAm(ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal pAreaID As String, ByVal connectString As String) As String
		Get
			Return GetDatumLetzteZahlung("", fallBereichID, fallID, fallZNR, pAreaID, connectString)
		End Get
	End Property
	''' <summary>
	''' Filters on the case triple when dossierID is empty, otherwise on DOSSIER_ID alone. The rows
	''' are sorted by DATSORT descending, so the first is the latest, and it is returned only if
	''' Check.IsDate accepts it; otherwise the result is "".
	''' </summary>
	Private Shared Function GetDatumLetzteZahlung(ByVal dossierID As String, ByVal fallBereichID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal pAreaID As String, ByVal connectString As String) As String
		Dim result As String = ""
		Dim arrList As ArrayList
		Dim sql As String
		sql = ""
		sql = "SELECT BUCHDT"
		sql &= " FROM FibuBuchung"
		sql &= " WHERE TYP='SZ'"
		If dossierID.Length = 0 Then
			sql &= " AND GEBEREICH='" & SqlText(fallBereichID) & "'"
			sql &= " AND GENR='" & SqlText(fallID) & "'"
			sql &= " AND GEZNR='" & SqlText(fallZNR) & "'"
		Else
			sql &= " AND DOSSIER_ID='" & SqlText(dossierID) & "'"
		End If
		sql &= " AND AREAID='" & SqlText(pAreaID) & "'"
		sql &= " AND LC<>'J'"
		sql &= " Order By DATSORT Desc"
		arrList = Db.LoadDataArray(sql, connectString)
		If Not arrList Is Nothing AndAlso arrList.Count Then
			Dim datum As String = Check.IsVar(arrList(0))
			If Check.IsDate(datum) Then
				result = datum
			End If
		End If
		' Return
		Return result
	End Function
#End Region '"Public - Properties"
#Region "Public - Methods"
	''' <summary>
	''' Creates the four base code groups and then seven default finance accounts, stopping at the
	''' first non-empty message from Create or Save. It returns that message, or "" when everything
	''' was saved.
	''' </summary>
	Public Shared Function CreateStandardDefinitionen(ByVal userLogin As String, ByVal connectString As String) As String
		Dim msg As String
		Dim codeNames() As String = {"ASTATUS", "ZIVILSTAND", "VERWANDT", "KTOZUORD"}
		Dim kontonummern As String()
		Dim bezeichnungen As String()
		Dim referenzen As String()

		msg = ""
		Dim item As New gecko.Lib.Karteien.InternCode.Basiscodes(userLogin, connectString)
		Dim j As Integer = 0
		For j = 0 To codeNames.Length - 1
			msg = item.Create(codeNames(j), "")
			If msg.Length Then Exit For
		Next
		If msg.Length = 0 Then
			' The three arrays are parallel: index j of each describes the same account, so they
			' must keep the same length and order.
			kontonummern = {"1041", "3660.00", "366.01", "366.02", "366.03", "366.04", "4360.00"}
			bezeichnungen = {"Abrechnungskonto", "Zahlungen", "Unterstützung Ortsbürger", "Unterstützung Kantonsbürger", "Unterstützung ausserkantonale Bürger", "Unterstützung Ausländer", "Rückerstattungen"}
			referenzen = {"", "sh_zahlung", "", "", "", "", "sh_einnahme"}
			Dim obj As gecko.Lib.Karteien.Finanzkonto.Item
			For j = 0 To kontonummern.Length - 1
				obj = New gecko.Lib.Karteien.Finanzkonto.Item
				obj.ID = kontonummern(j)
				obj.Bezeichnung = bezeichnungen(j)
				obj.SollHaben = "S"
				' Accounts whose number starts with 4 (here only the refund account) are set to H,
				' all others to S.
				If kontonummern(j).StartsWith("4") Then obj.SollHaben = "H"
				obj.Rechnungskreis = "ER"
				obj.Gegenkonto = "1041"
				' The first entry is the clearing account: it gets Rechnungskreis B and no counter
				' account, while all others point to it as their counter account (1041).
				If j = 0 Then
					obj.Rechnungskreis = "B"
					obj.Gegenkonto = ""
				End If
				obj.KontoBereich = "PEKO"
				obj.KontoReferenz = referenzen(j)
				msg = obj.Save(userLogin, connectString)
				If msg.Length Then Exit For
			Next
		End If
		Return msg
	End Function
	''' <summary>
	''' Carries forward a case's bookings from one year into the next year's dossier, using the
	''' area, login and connection given to the constructor.
	''' </summary>
	Public Class Vortrag
		Private mAreaID As String = ""
		Private mConnectString As String = ""
		Private mUserLogin As String = ""
		Public Sub New(ByVal userLogin As String, ByVal areaID As String, ByVal connectString As String)
			mUserLogin = userLogin
			mAreaID = areaID
			mConnectString = connectString
		End Sub
		''' <summary>
		''' Runs its checks in order and stops at the first failure, returning a German message: the
		''' target year must be before last year, the target dossier must be found, and the target
		''' year must have no bookings yet. It then copies every booking of fromYear and saves each
		''' copy, stopping at the first save error. It returns "" on success.
		''' </summary>
		Public Function Vortragen(ByVal fromYear As Integer, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBereich As String) As String
			Dim msg As String
			' validate
			Dim toYear As Integer = fromYear + 1
			' Because toYear is fromYear + 1, fromYear must be at most the current year minus 2;
			' for current year Y, fromYear Y-2 is accepted and Y-1 is rejected.
			If toYear >= Date.Today.Year Then
				msg = "Wähle ein Jahr vor " & (Date.Today.Year - 1).ToString & "."
				Return msg
			End If
			' modify
			Dim toDossierID As String
			toDossierID = Dossier.DossierID_Stichtag(fallBereich, fallID, fallZNR, toYear.ToString, mConnectString)
			If toDossierID.Length = 0 Then
				msg = "Dossier ID Stichjahr konnte nicht eindeutig ermittelt werden. Aktion abgebrochen."
				Return msg
			End If
			' check - ob schon Buchungen vorhanden sind
			Dim arrList As ArrayList
			Dim sql_Where As String
			sql_Where = "SELECT LC"
			sql_Where &= " FROM FibuBuchung"
			sql_Where &= " WHERE GEBEREICH='" & SqlText(fallBereich) & "'"
			sql_Where &= " AND GENR='" & SqlText(fallID) & "'"
			sql_Where &= " AND GEZNR='" & SqlText(fallZNR) & "'"
			sql_Where &= " AND JAHR='" & toYear.ToString & "'"
			sql_Where &= " AND AREAID='" & SqlText(mAreaID) & "'"
			sql_Where &= " AND LC<>'J'"
			' This check keeps a second run from duplicating the carried-forward bookings: any
			' non-J booking in the target year for this case aborts the action.
			arrList = Db.LoadDataArray(sql_Where, mConnectString)
			If Not arrList Is Nothing AndAlso arrList.Count Then
				msg = "Für das Jahr " & toYear.ToString & " sind schon Buchungen vorhanden. Aktion abgebrochen."
				Return msg
			End If
			' select
			Dim items As Finanzbuchhaltung.Buchung.Items
			Dim item As Finanzbuchhaltung.Buchung.Item
			' This WHERE clause does not exclude LC 'J' rows, unlike the check above, so all
			' bookings of the source year are copied.
			sql_Where = "FibuBuchung.AREAID='" & SqlText(mAreaID) & "'"
			sql_Where &= " AND FibuBuchung.GEBEREICH='" & SqlText(fallBereich) & "'"
			sql_Where &= " AND FibuBuchung.GENR='" & SqlText(fallID) & "'"
			sql_Where &= " AND FibuBuchung.GEZNR='" & SqlText(fallZNR) & "'"
			sql_Where &= " AND FibuBuchung.JAHR='" & fromYear.ToString & "'"
			items = New Finanzbuchhaltung.Buchung.Items
			items.Read(sql_Where, "", mConnectString)
			If Not items Is Nothing Then
				Dim neueItem As Finanzbuchhaltung.Buchung.Item
				Dim buchdt As Date
				Dim errMsg As String
				For Each item In items.items
					neueItem = New Finanzbuchhaltung.Buchung.Item
					neueItem = item
					buchdt = item.BuchungsDatum
					' zurücksetzen
					neueItem.BuchungsID = ""
					neueItem.BelegNr = ""
					' The same day and month are moved into the target year, with the day capped
					' at the month's length, for example 29 February becomes 28 February when the
					' target year is not a leap year.
					neueItem.BuchungsDatum = New Date(toYear, buchdt.Month, Math.Min(buchdt.Day, Date.DaysInMonth(toYear, buchdt.Month))).ToString("dd.MM.yyyy")
					' übrige 
					neueItem.BuchungsText = "Vortrag Buchung aus Jahr " & fromYear.ToString
					neueItem.DossierID = toDossierID
					errMsg = neueItem.Save(mUserLogin, mConnectString, True)
					If errMsg.Length Then
						Return errMsg
					End If
				Next
			End If
			Return ""
		End Function
	End Class
	''' <summary>
	''' Writes one booking for a case. The public case and dossier fields must be set before
	''' CreateBuchung is called, because it rejects empty ones.
	''' </summary>
	Public Class Buchung
		Public pFallBereichID As String = ""
		Public pFallID As String = ""
		Public pFallZNR As String = ""
		Public pDossierID As String = ""
		Private mAreaID As String = ""
		Private mConnectString As String = ""
		Private mUserLogin As String = ""
		Public Sub New(ByVal areaID As String, ByVal userLogin As String, ByVal connectString As String)
			mAreaID = areaID
			mConnectString = connectString
			mUserLogin = userLogin
		End Sub
		''' <summary>
		''' Validates its inputs and returns a message for the first missing value. If no equal
		''' booking exists it saves a new one and, when asked, marks the matching sh_FibuImport rows
		''' as booked. It returns "" both after saving and when an equal booking already existed, so
		''' a duplicate is skipped without a message.
		''' </summary>
		Public Function CreateBuchung(ByVal pBuchungsTyp As String, ByVal pKontoID As String, ByVal pGegenkonto As String, ByVal pDatum As String, ByVal pBetrag As Double, ByVal pBuchText As String, ByVal pKlientenKonto_AdressID As String, ByVal pUpdateShFibuImport As Boolean, Optional ByVal pBuchungIsSplitted As Boolean = False, Optional ByVal pAdressID_Antragsteller As String = "") As String
			' errMsg
			If pFallBereichID.Length = 0 Then Return "GEBEREICH nicht bekannt."
			If pFallID.Length = 0 Then Return "GENR nicht bekannt."
			If pFallZNR.Length = 0 Then Return "GEZNR nicht bekannt."
			If pDossierID.Length = 0 Then Return "DOSSIER_ID nicht bekannt."
			If pKlientenKonto_AdressID.Length = 0 Then Return "Klientenkonto (ADRESSID) nicht bekannt."
			If pBuchungsTyp.Length = 0 Then Return "TYP Buchung nicht bekannt."
			' A split booking is matched against the applicant's import rows further down, so the
			' applicant's address is required only in that case.
			If pBuchungIsSplitted AndAlso pAdressID_Antragsteller.Length = 0 Then Return "ADRESSID Antragsteller nicht bekannt."
			' allgemeine Parameter
			Dim msg As String
			Dim isBuchungsartWZ As Boolean
			' Both the account and its counter account are needed; the message names the counter
			' account when that one is missing, otherwise the account.
			If pKontoID.Length = 0 Or pGegenkonto.Length = 0 Then
				msg = "Es ist kein Aufwandkonto bekannt."
				If pGegenkonto.Length = 0 Then msg = "Es ist kein Gegenkonto zum Aufwandkonto bekannt."
				msg &= " Um Zahlungen oder Rückerstattungen (WSH, ALBV) zu übernehmen, muss das Finanzkonto bekannt sein."
				msg &= " Wähle hierzu «Sozialhilfe|Finanzkonten» und hinterlege bei max. einem Konto im Eingabeldfeld «Zuordnung»"
				msg &= " ob es sich um das Zahlungs- resp. Rückerstattungskonto (WSH, ALBV) handelt."
				Return msg
			End If
			' neue Flags:
			' FALL_BEREICH, FALL_ID, FALL_ZNR muss je einzeln erfasst werden,
			' da sich nun die Debitorennummer bzw. die damit verbundenen Personendaten innerhalb eines zeitabschnittes ändern kann
			Dim isExisting As Boolean
			' Only type SR counts as a refund; every other type is passed to IsExisting as a
			' payment-type booking.
			isBuchungsartWZ = True
			If pBuchungsTyp = "SR" Then isBuchungsartWZ = False
			isExisting = Finanzbuchhaltung.Buchung.IsExisting(pFallBereichID, pFallID, pFallZNR, pBuchungsTyp, pKlientenKonto_AdressID, pKontoID, isBuchungsartWZ, pDatum, mAreaID, mConnectString)
			If Not isExisting Then
				Dim newID As String = Db.GetNewID
				' Instanz der buchung hydrieren
				Dim fibuItem As New Finanzbuchhaltung.Buchung.Item
				fibuItem.AreaID = mAreaID
				fibuItem.BuchungsID = newID
				fibuItem.BuchungsTYP = pBuchungsTyp
				fibuItem.BuchungsDatum = pDatum
				fibuItem.Betrag = pBetrag
				fibuItem.BuchungsText = pBuchText
				' SR puts the counter account on the debit side and the account on the credit
				' side; all other types book the other way round.
				If pBuchungsTyp = "SR" Then
					fibuItem.KontoSoll = pGegenkonto
					fibuItem.KontoHaben = pKontoID
				Else
					fibuItem.KontoSoll = pKontoID
					fibuItem.KontoHaben = pGegenkonto
				End If
				' Flags
				fibuItem.FallBereichID = pFallBereichID
				fibuItem.FallID = pFallID
				fibuItem.FallZNR = pFallZNR
				fibuItem.DossierID = pDossierID
				fibuItem.AdressID = pKlientenKonto_AdressID
				' Speichern
				msg = fibuItem.Save(mUserLogin, mConnectString, True)
				If msg.Length Then Return msg
				' Status sh_FibuImport anpassen
				If pUpdateShFibuImport Then
					Dim sql_Update As String
					sql_Update = "UPDATE sh_FibuImport"
					sql_Update &= " SET VERBUCHT='1'"
					sql_Update &= ", FIBU_ID='" & newID & "'"
					sql_Update &= " WHERE DOSSIER_ID='" & SqlText(pDossierID) & "'"
					If pBuchungIsSplitted Then
						sql_Update &= " AND ADRESSID='" & SqlText(pAdressID_Antragsteller) & "'"
					Else
						sql_Update &= " AND ADRESSID='" & SqlText(pKlientenKonto_AdressID) & "'"
					End If
					sql_Update &= " AND TYP='" & SqlText(pBuchungsTyp) & "'"
					sql_Update &= " AND KONTO='" & SqlText(pKontoID) & "'"
					sql_Update &= " AND JAHR='" & CDate(pDatum).Year.ToString & "'"
					' The month is zero-padded to two digits to match MONAT as stored, so month 3
					' is written as '03'.
					sql_Update &= " AND MONAT='" & CDate(pDatum).Month.ToString.PadLeft(2, "0"c) & "'"
					msg = Db.DbsExecuteNoneQuery(sql_Update, mConnectString)
					If msg.Length Then Return msg
				End If
			End If
			Return ""
		End Function
	End Class
#End Region '"Public - Methods"
End Class
End Namespace
