' Reads and writes booking rows in the Buchung table. A shared query sums payment amounts for one
' order line. The nested Item class collects one booking's fields, validates them, and then either
' edits the matching row or adds a new one. For some modules it then marks the source row in
' Stunden or Faktura as booked. The delete functions remove rows by key, and type "L" rows are
' keyed by RESSOURCE as well. DeleteRechnung first resets the booking code on the source rows of
' an invoice, then deletes the invoice and finally its Buchung rows, stopping at the first error.
Namespace Basis
	Public Class Buchung
		Private Const cTableName As String = "Buchung"

		''' <summary>
		''' Holds the two values of a booked flag, 'J' and 'N'; the dummy field is there because a
		''' VB Structure must declare at least one instance member.
		''' </summary>
		Public Structure Flag
			Dim dummy As String
			Public Const Verbucht As String = "J"
			Public Const NichtVerbucht As String = "N"
		End Structure

		''' <summary>
		''' Sums BETRAG over payment rows (TYP 'ZA') of one module, order and ZNR. Every argument is
		''' embedded as a quoted literal with single quotes doubled, so O'Neil becomes 'O''Neil'.
		''' </summary>
		Public Shared ReadOnly Property Zahlungen(ByVal modulID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal fallBEREICH As String, ByVal connectString As String) As Double
			Get
				' Stays 0 when the query returns nothing or a non-numeric first value; SUM over
				' zero matching rows yields NULL in SQL, which ends up here as 0.
				Dim value As Double = 0
				''*** Abfrage bauen ***'''
				Dim s As String = "SELECT SUM(BETRAG) As TOTAL"
				s &= " FROM Buchung"
				s &= " WHERE TYP='ZA'"
				s &= " And MODUL='" & Replace(modulID, "'", "''") & "'"
				s &= " And AUFTRAG='" & Replace(fallID, "'", "''") & "'"
				s &= " And ZNR='" & Replace(fallZNR, "'", "''") & "'"
				' Length is used as a Boolean, so the BEREICH filter is added only for a non-empty
				' area; an empty area sums across all areas.
				If fallBEREICH.Length Then s &= " And BEREICH='" & Replace(fallBEREICH, "'", "''") & "'"
				''*** Query Data ***'''
				Dim arrT As ArrayList = Data.Db.LoadDataArray(s, connectString)

				' Only the first element is read, which is the single TOTAL column of the one
				' aggregate row.
				If arrT IsNot Nothing AndAlso arrT.Count Then
					If Runtime.Check.IsDouble(arrT.Item(0)) Then
						value = CDbl(arrT.Item(0))
					End If
				End If
				Return value
			End Get
		End Property

		''' <summary>
		''' One booking row held in memory; Save turns its properties into column values and writes
		''' them under a key built from MODUL, TYP and ID.
		''' </summary>
		Public Class Item
			''' <summary>
			''' Shadows the outer constant with the same table name, so RecIsAdded, RecEdit and
			''' RecAdd in Save address the same table as the shared functions.
			''' </summary>
			Private Const cTableName As String = "Buchung"

			Private _modulID As String
			Private _bereichID As String
			Public Property ModulID() As String
				Get
					Return _modulID
				End Get
				Set(value As String)
					_modulID = value
				End Set
			End Property

			Public Property BereichID() As String
				Get
					Return _bereichID
				End Get
				Set(value As String)
					_bereichID = value
				End Set
			End Property

			Private _belegTYP As String
			Public Property BelegTYP() As String
				Get
					Return _belegTYP
				End Get
				Set(value As String)
					_belegTYP = value
				End Set
			End Property

			Private _buchungsID As String
			Public Property BuchungsID() As String
				Get
					Return _buchungsID
				End Get
				Set(value As String)
					_buchungsID = value
				End Set
			End Property

			Private _beleg As String
			Public Property Beleg() As String
				Get
					Return _beleg
				End Get
				Set(value As String)
					_beleg = value
				End Set
			End Property

			Private _ressourceID As String
			Public Property RessourceID() As String
				Get
					Return _ressourceID
				End Get
				Set(value As String)
					_ressourceID = value
				End Set
			End Property

			Private _auftragID As String
			Public Property AuftragID() As String
				Get
					Return _auftragID
				End Get
				Set(value As String)
					_auftragID = value
				End Set
			End Property

			Private _auftragZNR As String
			Public Property AuftragZNR() As String
				Get
					Return _auftragZNR
				End Get
				Set(value As String)
					_auftragZNR = value
				End Set
			End Property

			''' <summary>
			''' Kept as a date string; Save derives DATSORT, JAHR and MONAT from it and fills it
			''' from BelegDatum when empty.
			''' </summary>
			Private _buchDatum As String
			Public Property BuchDatum() As String
				Get
					Return _buchDatum
				End Get
				Set(value As String)
					_buchDatum = value
				End Set
			End Property

			Private _belegDatum As String
			Public Property BelegDatum() As String
				Get
					Return _belegDatum
				End Get
				Set(value As String)
					_belegDatum = value
				End Set
			End Property

			''' <summary>
			''' Written to column KONTO and required by Save; KontoHaben goes to HKTO and may stay
			''' empty.
			''' </summary>
			Private _kontoSoll As String
			Public Property KontoSoll() As String
				Get
					Return _kontoSoll
				End Get
				Set(value As String)
					_kontoSoll = value
				End Set
			End Property

			Private _kontoHaben As String
			Public Property KontoHaben() As String
				Get
					Return _kontoHaben
				End Get
				Set(value As String)
					_kontoHaben = value
				End Set
			End Property

			Private _betrag As Double
			Public Property Betrag() As Double
				Get
					Return _betrag
				End Get
				Set(value As Double)
					_betrag = value
				End Set
			End Property

			Private _menge As Single
			Public Property Menge() As Single
				Get
					Return _menge
				End Get
				Set(value As Single)
					_menge = value
				End Set
			End Property

			Private _einheit As String
			Public Property MengenEinheit() As String
				Get
					Return _einheit
				End Get
				Set(value As String)
					_einheit = value
				End Set
			End Property

			Private _buchungsText As String
			Public Property BuchungsText() As String
				Get
					Return _buchungsText
				End Get
				Set(value As String)
					_buchungsText = value
				End Set
			End Property

			Private _kostenstelle As String
			Public Property Kostenstelle() As String
				Get
					Return _kostenstelle
				End Get
				Set(value As String)
					_kostenstelle = value
				End Set
			End Property

			Private _kostenträger As String
			Public Property Kostenträger() As String
				Get
					Return _kostenträger
				End Get
				Set(value As String)
					_kostenträger = value
				End Set
			End Property

			Private _zahlungscode As String
			Public Property Zahlungscode() As String
				Get
					Return _zahlungscode
				End Get
				Set(value As String)
					_zahlungscode = value
				End Set
			End Property

			Private _zahlungsart As String
			Public Property Zahlungsart() As String
				Get
					Return _zahlungsart
				End Get
				Set(value As String)
					_zahlungsart = value
				End Set
			End Property

			Private _debitorID As String
			Public Property DebitorID() As String
				Get
					Return _debitorID
				End Get
				Set(value As String)
					_debitorID = value
				End Set
			End Property

			Private _rechnungsNr As String
			Public Property RechnungsNr() As String
				Get
					Return _rechnungsNr
				End Get
				Set(value As String)
					_rechnungsNr = value
				End Set
			End Property

			Private _taxID As String
			Public Property TaxID() As String
				Get
					Return _taxID
				End Get
				Set(value As String)
					_taxID = value
				End Set
			End Property

			Private _mwst As Double
			Public Property MWST() As Double
				Get
					Return _mwst
				End Get
				Set(value As Double)
					_mwst = value
				End Set
			End Property

			''' <summary>
			''' Starts every string as String.Empty rather than Nothing, because Save tests .Length
			''' on these fields and would throw on Nothing.
			''' </summary>
			Public Sub New()
				_modulID = String.Empty
				_bereichID = String.Empty
				_belegTYP = String.Empty
				_buchungsID = String.Empty
				_beleg = String.Empty
				_ressourceID = String.Empty
				_auftragID = String.Empty
				_auftragZNR = String.Empty
				_buchDatum = String.Empty
				_belegDatum = String.Empty
				_kontoSoll = String.Empty
				_kontoHaben = String.Empty
				_betrag = 0
				_menge = 0
				_einheit = String.Empty
				_buchungsText = String.Empty
				_kostenstelle = String.Empty
				_kostenträger = String.Empty
				_zahlungscode = String.Empty
				_zahlungsart = String.Empty
				_debitorID = String.Empty
				_rechnungsNr = String.Empty
				_taxID = String.Empty
				_mwst = 0
			End Sub

			''' <summary>
			''' Returns a two-element array: element 0 is a user message, element 1 the database
			''' error text; both are empty on success. Checks run in the order MODUL, TYP, ID,
			''' KONTO, BELEGDT, and the first missing value returns at once.
			''' </summary>
			Public Function Save(benutzerID As String, connectString As String) As String()
				Dim arrErr(1) As String
				arrErr(0) = "" : arrErr(1) = ""
				''*** Lade Wert ***'''
				If _modulID.Length = 0 Then
					arrErr(0) = "MODUL Buchung nicht definiert."
					Return arrErr
				End If
				If _belegTYP.Length = 0 Then
					arrErr(0) = "TYP Buchung nicht definiert."
					Return arrErr
				End If
				If _buchungsID.Length = 0 Then
					arrErr(0) = "ID Buchung nicht definiert."
					Return arrErr
				End If
				If _kontoSoll.Length = 0 Then
					arrErr(0) = "KONTO Buchung nicht definiert."
					Return arrErr
				End If
				If _belegDatum.Length = 0 Then
					arrErr(0) = "BELEGDT Buchung nicht definiert."
					Return arrErr
				End If
				' These defaults are written back into the fields, so after Save the instance
				' itself reports the filled BuchDatum, Zahlungscode and Zahlungsart.
				If _buchDatum.Length = 0 Then _buchDatum = _belegDatum
				If _zahlungscode.Length = 0 Then _zahlungscode = "0"
				If _zahlungsart.Length = 0 Then _zahlungsart = "0"

				''*** Tabellen-Key ***'''
				Dim strTableKeys As String() = New String(2) {}
				Dim strTableKeyValues As String() = New String(2) {}
				' Type "L" rows add RESSOURCE to the key, so one ID can hold a row per resource;
				' for example, ID 100 booked for resources A and B gives two rows, while other
				' types allow one row per MODUL, TYP and ID.
				If _belegTYP = "L" Then
					''*** Stunden Key ***'''
					strTableKeys = New String(3) {}
					strTableKeyValues = New String(3) {}

					strTableKeys(0) = "MODUL"
					strTableKeys(1) = "TYP"
					strTableKeys(2) = "ID"
					strTableKeys(3) = "RESSOURCE"

					strTableKeyValues(0) = _modulID
					strTableKeyValues(1) = _belegTYP
					strTableKeyValues(2) = _buchungsID
					strTableKeyValues(3) = _ressourceID
				Else
					strTableKeys(0) = "MODUL"
					strTableKeys(1) = "TYP"
					strTableKeys(2) = "ID"

					strTableKeyValues(0) = _modulID
					strTableKeyValues(1) = _belegTYP
					strTableKeyValues(2) = _buchungsID
				End If

				' Upper bound 27 gives 28 slots; names and values are parallel arrays matched by
				' index, so a new column needs both bounds raised and one more index pair.
				Dim arrColName As String() = New String(27) {}
				Dim arrColValue As String() = New String(27) {}
				''*** Assign Fields ***'''
				arrColName(0) = "MODUL" : arrColValue(0) = _modulID
				arrColName(1) = "TYP" : arrColValue(1) = _belegTYP
				arrColName(2) = "ID" : arrColValue(2) = _buchungsID
				arrColName(3) = "BEREICH" : arrColValue(3) = _bereichID
				arrColName(4) = "RESSOURCE" : arrColValue(4) = _ressourceID
				arrColName(5) = "AUFTRAG" : arrColValue(5) = _auftragID
				arrColName(6) = "ZNR" : arrColValue(6) = _auftragZNR
				arrColName(7) = "BUCHDT" : arrColValue(7) = _buchDatum
				arrColName(8) = "BELEGDT" : arrColValue(8) = _belegDatum
				arrColName(9) = "KONTO" : arrColValue(9) = _kontoSoll
				arrColName(10) = "HKTO" : arrColValue(10) = _kontoHaben
				' Double.ToString and Single.ToString format with the thread's current culture, so
				' the decimal separator written here follows that culture.
				arrColName(11) = "BETRAG" : arrColValue(11) = _betrag.ToString
				arrColName(12) = "MENGE" : arrColValue(12) = _menge.ToString
				arrColName(13) = "ME" : arrColValue(13) = _einheit
				arrColName(14) = "BUCHTXT" : arrColValue(14) = _buchungsText
				arrColName(15) = "KOST" : arrColValue(15) = _kostenstelle
				arrColName(16) = "KTR" : arrColValue(16) = _kostenträger
				arrColName(17) = "ZAHLCODE" : arrColValue(17) = _zahlungscode
				arrColName(18) = "ART" : arrColValue(18) = _zahlungsart
				arrColName(19) = "BELEG" : arrColValue(19) = _beleg
				arrColName(20) = "RECHNR" : arrColValue(20) = _rechnungsNr
				arrColName(21) = "DEBITOR" : arrColValue(21) = _debitorID
				arrColName(22) = "MWST" : arrColValue(22) = _mwst.ToString
				arrColName(23) = "TAXID" : arrColValue(23) = _taxID
				' Sort keys come from the date strings; JAHR and MONAT are taken from BuchDatum,
				' which step 329 has already filled from BelegDatum when it was empty.
				arrColName(24) = "DATSORT" : arrColValue(24) = Runtime.gFormat.ConvDatum(_buchDatum, True)
				arrColName(25) = "JAHR" : arrColValue(25) = Runtime.Extrakt.Datum(_buchDatum, "y")
				arrColName(26) = "MONAT" : arrColValue(26) = Runtime.Extrakt.Datum(_buchDatum, "m")
				arrColName(27) = "BELEGSORT" : arrColValue(27) = Runtime.gFormat.ConvDatum(_belegDatum, True)

				''*** Aufpassen, dass ein Flag hier nicht resetted wird bei den Autokorrekturen. ***'''
				Dim strErr As String
				''*** checken, ob der Datensatz existiert. ***'''
				If Data.Db.RecIsAdded(cTableName, strTableKeys, strTableKeyValues, connectString, Nothing) Then
					''*** Record in der DB ergänzen: ***'''
					strErr = (Data.Db.RecEdit(cTableName, arrColName, arrColValue, strTableKeys, strTableKeyValues, benutzerID, connectString, False))
				Else
					''*** neu: ***'''
					strErr = Data.Db.RecAdd(cTableName, arrColName, arrColValue, benutzerID, connectString, False)
				End If
				' A non-empty string from RecEdit or RecAdd means failure; the VERBUCHT update
				' below is then skipped.
				If strErr.Length Then
					arrErr(0) = "Buchung konnte nicht gespeichert werden."
					arrErr(1) = strErr
					Return arrErr
				End If

				''*** Update Table Rapport/Baser-Stunden ***'''
				If ModulID = "RAPP" Or ModulID = "BAKO" Then
					''*** Update Stunden ***'''
					Dim strS As String
					' For RAPP and BAKO, the source row is marked booked with 'J', the same value
					' as Flag.Verbucht. Type "L" hours are matched by ID and resource, and
					' invoices in Faktura by ID alone. The booking row is already saved at this
					' point, so a failure here leaves it written while the source stays unmarked.
					If BelegTYP = "L" Then
						strS = "UPDATE Stunden"
						strS &= " Set VERBUCHT='J'"
						strS &= " Where ID='" & Replace(_buchungsID, "'", "''") & "'"
						strS &= " And RESSOURCE='" & Replace(RessourceID, "'", "''") & "'"
					Else
						strS = "UPDATE Faktura"
						strS &= " Set VERBUCHT='J'"
						strS &= " Where ID='" & Replace(_buchungsID, "'", "''") & "'"
					End If
					strErr = Data.Db.DbsExecuteNoneQuery(strS, connectString)
					If strErr.Length Then
						arrErr(0) = "Spalte VERBUCHT konnte nicht aktualisiert werden."
						arrErr(1) = strErr
						Return arrErr
					End If
				ElseIf ModulID = "GPIS" Then
				End If

				' Reached on success with both elements still empty; GPIS and all other modules
				' skip the VERBUCHT update.
				Return arrErr
			End Function
		End Class

		''' <summary>
		''' Refuses type "L" by returning "Fehlbuchung" as its error text, because those rows also
		''' need RESSOURCE in the key; DeleteStunden handles them. Otherwise it deletes by MODUL,
		''' TYP and ID and passes RecDel's result through.
		''' </summary>
		Public Shared Function Delete(modulID As String, buchungsTYP As String, buchungsID As String, connectString As String) As String
			If buchungsTYP = "L" Then Return "Fehlbuchung"

			Dim aF(2) As String
			Dim aFV(2) As String
			aF(0) = "MODUL" : aFV(0) = modulID
			aF(1) = "TYP" : aFV(1) = buchungsTYP
			aF(2) = "ID" : aFV(2) = buchungsID

			Dim strErr = Data.Db.RecDel(cTableName, aF, aFV, connectString)
			Return strErr
		End Function

		''' <summary>
		''' TYP is fixed to "L" and the resource is part of the key, so only that one resource's
		''' hours booking for the ID is removed.
		''' </summary>
		Public Shared Function DeleteStunden(modulID As String, buchungsID As String, mitarbeiterID As String, connectString As String) As String
			Dim aF(3) As String
			Dim aFV(3) As String
			aF(0) = "MODUL" : aFV(0) = modulID
			aF(1) = "TYP" : aFV(1) = "L"
			aF(2) = "ID" : aFV(2) = buchungsID
			aF(3) = "RESSOURCE" : aFV(3) = mitarbeiterID

			Dim strErr = Data.Db.RecDel(cTableName, aF, aFV, connectString)

			Return strErr
		End Function

		''' <summary>
		''' Returns the same two-element message and detail array as Save. A "-" for debtor or
		''' invoice number counts as empty and stops with a message before anything is changed.
		''' </summary>
		Public Shared Function DeleteRechnung(strDebitorAdressID As String, strRechnungsNr As String, modulID As String, areaID As String, connectString As String) As String()
			Dim arrRes(1) As String : arrRes(0) = "" : arrRes(1) = ""
			''*** Parameter error Identification ***'''
			If strDebitorAdressID = "-" Then strDebitorAdressID = String.Empty
			If strDebitorAdressID.Length = 0 Then
				arrRes(0) = "Debitor AdressID Buchung nicht definiert."
				Return arrRes
			End If
			If strRechnungsNr = "-" Then strRechnungsNr = String.Empty
			If strRechnungsNr.Length = 0 Then
				arrRes(0) = "Rechnungs-Nr. Buchung nicht definiert."
				Return arrRes
			End If

			''*** Alle Buchungen suchen, die in Faktura stehen, die auf die Rechnung gehen. ***'''
			Dim s As String = "Select ID, TYP, RESSOURCE From Buchung"
			s &= " Where DEBITOR='" & Replace(strDebitorAdressID, "'", "''") & "'"
			s &= " And RECHNR='" & Replace(strRechnungsNr, "'", "''") & "'"
			' Rows whose LC is 'J' are left out; under SQL comparison rules, rows with LC NULL are
			' left out too, since NULL<>'J' is not true.
			s &= " And LC<>'J'"

			' When no table comes back, the loop is skipped and deletion goes ahead with arrRes
			' still empty.
			Dim dt As DataTable = Data.Db.GetDataTable(s, connectString, Data.Db.ConnectionType.Missing)
			If dt IsNot Nothing Then
				Dim strTyp As String
				Dim strStundenID As String
				Dim strErr As String
				Dim strRessource As String
				For Each r As DataRow In dt.Rows
					strTyp = Runtime.Check.IsVar(r.Item("TYP"))
					strStundenID = Runtime.Check.IsVar(r.Item("ID"))
					' Hours rows reset their code through Rapport.Stunden with ID and resource,
					' and all other types through Faktura with ID and type, both passing True. The
					' first failure ends the loop, and codes already reset for earlier rows stay
					' reset.
					If strTyp = "L" Then
						''*** Stunden korrigieren ***'''
						strRessource = Runtime.Check.IsVar(r.Item("RESSOURCE"))
						strErr = Rapport.Stunden.SetBuchungsCode(strStundenID, strRessource, True, connectString)
						If strErr.Length Then
							arrRes(0) = "Buchungscode konnte in der Tabelle Stunden nicht aktualisiert werden."
							arrRes(1) = strErr
							Exit For
						End If
					Else
						''*** Fakturen ***'''
						strErr = Faktura.SetBuchungsCode(strStundenID, strTyp, True, connectString)
						If strErr.Length Then
							arrRes(0) = "Buchungscode konnte in der Tabelle Faktura nicht aktualisiert werden."
							arrRes(1) = strErr
							Exit For
						End If
					End If
				Next
			End If

			' Continues only if every reset succeeded. arrRes is then replaced by
			' Rechnung.Delete's result, so its message decides whether the Buchung rows are
			' removed.
			If arrRes(0).Length = 0 Then
				''*** Alle Buchungs-Zeilen löschen ***'''
				arrRes = Rechnung.Delete(modulID, strRechnungsNr, False, areaID, connectString)
				''*** Jetzt die Buchungen verarbeiten ***'''
				If arrRes(0).Length = 0 Then
					''*** Alle Buchungen löschen ***'''
					Dim aF(1) As String
					Dim aFV(1) As String
					aF(0) = "MODUL" : aFV(0) = modulID
					aF(1) = "RECHNR" : aFV(1) = strRechnungsNr

					' Deletes by MODUL and RECHNR, not by DEBITOR or LC, so every row of this
					' module with this invoice number goes. If it fails, the invoice has already
					' been deleted by Rechnung.Delete.
					Dim sErr = Data.Db.RecDel(cTableName, aF, aFV, connectString)
					If sErr.Length Then
						arrRes(0) = "Rechnung konnte in der Tabelle Buchung nicht gelöscht werden."
						arrRes(1) = sErr
					End If
				End If
			End If

			Return arrRes
		End Function
	End Class
End Namespace
