' Reads, totals and edits the assignments of contacts (Adresse rows) to apartments (Wohnung rows)
' of buildings, keyed by building, entrance and apartment ids plus a numeric role code from
' Kennung. Items.Read runs one SQL join, turns each result row into an Item through the Friend
' constructor and CollectData, and appends it to an ItemsCollection, so callers create Items and
' then call Read. Kostenmieten and ErfassungslisteSteueramt run Read over apartments whose
' KOSTENMIETE is 1, 2 or 3 and reshape the items into report DataTables. The shared lookups and
' updates query single assignment rows directly with concatenated SQL, doubling single quotes in
' the values they pass, while Save, Delete and DeleteUntermieter go through the Db record helpers.
' Read and the Kostenmieten query both leave out rows whose LC is 'J'.
Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Karteien
Public Class GebZuweisung

	''' <summary>
	''' Name der Tabelle
	''' </summary>
	Private Const cTableName As String = "GwrZuweisung"

	''' <summary>
	''' Kennungen Untermiete
	''' </summary>
	Public Const InRangeUntermiete As String = "('2','3')"

	''' <summary>
	''' Zuweisungskennung
	''' </summary>
	Public Enum Kennung
        ''' <summary>
        ''' Values are stored as their numeric text, "0" to "3", in KENNUNG by Save, SetMieter and
        ''' SetPersonenKennung; CollectData also accepts the member names when reading back.
        ''' </summary>
        Bewohner = 0
        Mieter = 1
		''' <summary>
		''' Untermiete and UntermieteBewilligt are the two codes listed in InRangeUntermiete;
		''' Kostenmieten counts both as subletting and the latter also as approved.
		''' </summary>
		Untermiete = 2
		UntermieteBewilligt = 3
    End Enum

	''' <summary>
	''' Tabellendefinition
	''' </summary>
	Public Structure DefTbl
		''' <summary>
		''' Column names of GwrZuweisung; DeleteUntermieter builds its delete criteria from EGID,
		''' EWID and ADRNREXT here, while the SQL in the other methods spells the names out, so a
		''' renamed column has to be changed in both places.
		''' </summary>
		Public Const ID1 As String = "ID"
		Public Const GEBID As String = "GEBID"
		Public Const ADRESSID As String = "ADRESSID"
		Public Const EGID As String = "EGID"
		Public Const EDID As String = "EDID"
		Public Const EWID As String = "EWID"
		Public Const ADRNREXT As String = "ADRNREXT"
		Public Const KENNUNG As String = "KENNUNG"
		Public Const NOTIZ As String = "NOTIZ"
		Public Const SORTWHG As String = "SORTWHG"
		Public Const BENUTZER As String = "BENUTZER"
		Public Const MDATUM As String = "MDATUM"
	End Structure

	''' <summary>
	''' Kennung - Bezeichnung lesen
	''' </summary>
	Public Shared ReadOnly Property KennungName(pKennung As Kennung) As String
		Get
			' Bewohner and any value outside the enum fall through to Case Else, so an unknown
			' code is labelled as a resident rather than raising an error.
			Select Case pKennung
				Case Kennung.Mieter
					Return "MieterIn"
				Case Kennung.Untermiete
					Return "Untermiete"
				Case Kennung.UntermieteBewilligt
					Return "Bewilligt"
				Case Else
					Return "Bewohner"
			End Select
		End Get
	End Property

    ''' <summary>
    ''' Kostenmietbewohner lesen
    ''' </summary>
    Public Shared Function Kostenmieten(pCreateFehlerlliste As Boolean, params As Mandant.CurrentParameter, connectString As String) As DataTable
        ' Builds one row per cost-rent apartment with counted occupants and summed income and
        ' wealth; with pCreateFehlerlliste set, only apartments that break at least one rule are
        ' returned and the extra Hinweis column holds the reasons, each ended by a line feed.
        Dim ldt As New DataTable
        Dim adt1 As DataTable
        Dim strSql As String
        Dim strWhere As String
        Dim lItems As Items
        Dim itm As Item
        Dim currentWohnungKey As String
        Dim lWohnungKey As String
        Dim lGebID As String
        Dim lEWID As String
        ' Per-apartment totals, reset whenever the apartment key changes.
        Dim wohnungsTotalBewohner As Integer
        Dim wohnungsTotalKinder As Integer
        Dim wohnungsTotalMieter As Integer
        Dim wohnungsTotal As Integer
        Dim wohnungsTotalUntermiete As Integer
        Dim wohnungsTotalBewilligt As Integer
        Dim wohnungsTotalEinkommen As Long
        Dim wohnungsTotalVermögen As Long

        Dim datum As String
        Dim codeStr As String
        Dim value As String
        Dim lRow As DataRow
        Dim lErrorMessage As String
        Dim lPersonen As Integer
        Dim lWohnungsGrössen As Integer
        Dim lKinder As Integer
        Dim lKostenMiete As Long
        Dim lAddToCollection As Boolean

        'Tabelle erstellen
        With ldt
            ' Column order matters: rows are filled by index 0 to 13 further down, so inserting a
            ' column here shifts every later value.
            .Columns.Add("Adresse", System.Type.GetType("System.String"))
            .Columns.Add("Wohnung", System.Type.GetType("System.String"))
            .Columns.Add("Code", System.Type.GetType("System.String"))
            .Columns.Add("Zimmer", System.Type.GetType("System.Int32"))
            .Columns.Add("Fläche m2", System.Type.GetType("System.Int32"))
            .Columns.Add("Mietzins", System.Type.GetType("System.Double"))
            .Columns.Add("Personen HH", System.Type.GetType("System.Int16"))
            .Columns.Add("Kinder HH", System.Type.GetType("System.Int16"))
            .Columns.Add("Mieter", System.Type.GetType("System.Int16"))
            .Columns.Add("Untermiete", System.Type.GetType("System.Int16"))
            .Columns.Add("Bewilligt", System.Type.GetType("System.Int16"))
            .Columns.Add("Einkommen", System.Type.GetType("System.Double"))
            .Columns.Add("Vermögen", System.Type.GetType("System.Double"))
            ' Hinweis becomes index 13 and exists only in error-list mode, which is why lRow(13)
            ' is written under the same condition.
            If pCreateFehlerlliste Then
                .Columns.Add("Hinweis", System.Type.GetType("System.String"))
            End If
        End With

        'Zuweisung lesen
        strSql = "SELECT "
        ' One query loads every occupant of every cost-rent apartment at once and is filtered in
        ' memory per apartment below. GwrZuweisung.KENNUNG is aliased to BewohnerCd because
        ' Adresse.KENNUNG is selected under its own name.
        strSql &= "GwrZuweisung.GEBID, GwrZuweisung.EWID, "
        strSql &= "GwrZuweisung.KENNUNG As BewohnerCd, "
        strSql &= "Adresse.GEBDATUM, "
        strSql &= "Adresse.KENNUNG, "
        strSql &= "Adresse.STEINKOMMEN, "
        strSql &= "Adresse.STVERMOEGEN"
        strSql &= " FROM GwrZuweisung,Wohnung,Adresse"
        strSql &= " WHERE (GwrZuweisung.GEBID=Wohnung.GEBID)"
        strSql &= " And (GwrZuweisung.EDID=Wohnung.EDID)"
        strSql &= " And (GwrZuweisung.EWID=Wohnung.EWID)"
        strSql &= " And (GwrZuweisung.ADRESSID=Adresse.ID)"
        ' Skips assignments marked LC='J', the same rule Items.Read adds, so the totals cover the
        ' same rows as the item list.
        strSql &= " And GwrZuweisung.LC<>'J'"
        strSql &= " And Wohnung.KOSTENMIETE IN ('1','2','3')"
        adt1 = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)

        'Objekte lesen
        strWhere = "Wohnung.KOSTENMIETE IN ('1','2','3')"
        lItems = New Items
        ' Non-detail Read groups by apartment and KENNUNG, so one apartment can yield several
        ' consecutive items, one per distinct role code.
        lItems.Read(False, strWhere, "", connectString)

        If lItems IsNot Nothing Then

            ' An empty start key makes the first item open a new apartment unless both its ids are
            ' empty.
            currentWohnungKey = ""

            ' Work is done only for the first item of each apartment and later items with the same
            ' key are skipped. This depends on Read's default order (parcel, SORTWHG, GEBID,
            ' EWID), which keeps the items of one apartment next to each other.
            For Each itm In lItems.List
                lGebID = itm.GebäudeID
                lEWID = itm.EWID
                lWohnungKey = lGebID & lEWID
                'Neue Wohnung?
                If lWohnungKey <> currentWohnungKey Then

                    wohnungsTotal = 0
                    wohnungsTotalBewohner = 0
                    wohnungsTotalKinder = 0
                    wohnungsTotalMieter = 0
                    wohnungsTotalUntermiete = 0
                    wohnungsTotalBewilligt = 0
                    wohnungsTotalEinkommen = 0
                    wohnungsTotalVermögen = 0

                    'Summieren
                    If adt1 IsNot Nothing Then
                        ' Selects this apartment's occupants from the preloaded table by building
                        ' and apartment id.
                        strWhere = "GEBID='" & lGebID & "'"
                        strWhere &= " And EWID='" & lEWID & "'"

                        For Each adr As DataRow In adt1.Select(strWhere)

                            ' Address KENNUNG "2" counts as two persons, any other value as one;
                            ' for example codes "2", "1" and empty give four residents.
                            codeStr = Check.IsVar(adr.Item("KENNUNG"))
                            Select Case codeStr
                                Case "2"
                                    wohnungsTotalBewohner += 2
                                Case Else
                                    wohnungsTotalBewohner += 1
                            End Select

                            ' Age is the difference of calendar years only, ignoring month and
                            ' day. A difference up to 18 counts as a child; 19 to 25 counts only
                            ' when the address KENNUNG is "1". Rows without a valid date add to no
                            ' child total.
                            datum = Check.IsVar(adr.Item("GEBDATUM"))
                            If Check.IsDate(datum) Then
                                If (Date.Today.Year - CDate(datum).Year) <= 18 Then
                                    wohnungsTotalKinder += 1
                                ElseIf (Date.Today.Year - CDate(datum).Year) <= 25 _
                                AndAlso codeStr = "1" Then
                                    wohnungsTotalKinder += 1
                                End If
                            End If

                            ' BewohnerCd is the assignment role: "1" tenant, "2" sublet, "3"
                            ' approved sublet, which counts in both the sublet and the approved
                            ' total; "0" or anything else adds to neither.
                            value = Check.IsVar(adr.Item("BewohnerCd"))
                            If value = "1" Then
                                wohnungsTotalMieter += 1
                            ElseIf value = "2" Or value = "3" Then
                                wohnungsTotalUntermiete += 1
                                If value = "3" Then
                                    wohnungsTotalBewilligt += 1
                                End If
                            End If

                            ' Non-numeric or empty values are skipped; CLng rounds fractional
                            ' amounts to whole numbers before adding.
                            value = Check.IsVar(adr.Item("STEINKOMMEN"))
                            If Check.IsNumeric(value) Then
                                wohnungsTotalEinkommen += CLng(value)
                            End If
                            value = Check.IsVar(adr.Item("STVERMOEGEN"))
                            If Check.IsNumeric(value) Then
                                wohnungsTotalVermögen += CLng(value)
                            End If
                        Next
                    End If

                    'Fehler
                    lAddToCollection = False
                    ' Each message is appended with a trailing line feed, so a message that is
                    ' still empty at the end means no rule was broken.
                    lErrorMessage = ""
                    If pCreateFehlerlliste Then

                        ' Residents must be at least rooms minus one: 5 rooms with 3 residents
                        ' gives 4 > 3 and a message. Only when this passes is the child rule
                        ' checked, and only for four rooms or more.
                        If itm.ObjektWhgZimmer - 1 > wohnungsTotalBewohner Then
                            lErrorMessage &= "- Anzahl der Bewohner ist kleiner als die erlaubte Wohnungsgrösse." & vbLf
                        ElseIf itm.ObjektWhgZimmer >= 4 Then
                            ' Only the pass where lWhgI equals the room count does anything, so
                            ' the loop amounts to one check requiring rooms minus three children.
                            ' Example: 5 rooms need 2 children, so 1 child adds the message and 2
                            ' or more do not; 4 rooms need 1.
                            For lWhgI As Integer = 4 To itm.ObjektWhgZimmer
                                If lWhgI = itm.ObjektWhgZimmer Then
                                    lWohnungsGrössen = itm.ObjektWhgZimmer - 1
                                    lKinder = lWohnungsGrössen - 2
                                    If wohnungsTotalKinder >= lKinder Then
                                        Exit For
                                    End If
                                    lErrorMessage &= "- Verhältnis Bewohner-Kinder für diese Wohnung nicht erlaubt." & vbLf
                                    Exit For
                                End If
                            Next
                        End If

                        If wohnungsTotalMieter = 0 Then
                            lErrorMessage &= "- Kein Mieter für diese Wohnung festgelegt." & vbLf
                        End If

                        ' Approved sublets are a subset of all sublets, so this difference is the
                        ' number of code "2" occupants and is never negative.
                        lPersonen = wohnungsTotalUntermiete - wohnungsTotalBewilligt
                        If lPersonen <> 0 Then
							lErrorMessage &= "- Wohnung enthält " & lPersonen.ToString
							lErrorMessage &= " unbewilligte Untermieter." & vbLf
						End If

						' With either the factor or the rent at zero, this branch is skipped and
						' the fixed maximum income applies instead, if set; a zero setting turns
						' the respective check off.
						If params.KostemieteFaktorMietzinse <> 0 And itm.Mietzins <> 0 Then
							'Mietzins vorhanden, Vergleich: Brutto-Mietzins * 12 Monate * Faktor mit steuerbarem Einkommen
							lKostenMiete = CLng((itm.Mietzins * 12) * params.KostemieteFaktorMietzinse)
							' Example: rent 1500 and factor 3 give a limit of 54000; an income of
							' 54001 or more is reported, an income equal to the limit is not.
							If wohnungsTotalEinkommen > lKostenMiete Then
								lErrorMessage &= "- Das steuerbare Gesamteinkommen liegt über der"
                                lErrorMessage &= " Einkommenslimite von " & lKostenMiete.ToString & vbLf
                            End If
						ElseIf params.KostemieteMaxEinkommen <> 0 Then
							'Kein Mietzins, Vergleich steuerbares Einkommen mit Max-Kostenmieteneinkommen
							If wohnungsTotalEinkommen > params.KostemieteMaxEinkommen Then
								lErrorMessage &= "- Das steuerbare Gesamteinkommen liegt über der"
                                lErrorMessage &= " Einkommenslimite von " & params.KostemieteMaxEinkommen.ToString & vbLf
                            End If
                        End If
						' A zero maximum turns the wealth check off.
						If params.KostenmieteMaxVermögen <> 0 Then
							If wohnungsTotalVermögen > params.KostenmieteMaxVermögen Then
								lErrorMessage &= "- Das steuerbare Gesamtvermögen liegt über der"
                                lErrorMessage &= " Limite von " & params.KostenmieteMaxVermögen.ToString & vbLf
                            End If
                        End If
                        If lErrorMessage.Length <> 0 Then
                            lAddToCollection = True
                        End If
                    Else
                        ' Without the error list every apartment is reported.
                        lAddToCollection = True
                    End If

                    If lAddToCollection Then
                        lRow = ldt.NewRow
                        lRow(0) = itm.ObjektAdresse
                        lRow(1) = itm.ObjektWhgName
                        'Kostenmietcode
                        lRow(2) = "KoM"
                        ' Cost-rent code 1 keeps "KoM"; only 2 and 3 are mapped to other labels.
                        If itm.Kostenmiete = "2" Then
                            lRow(2) = "WEG"
                        ElseIf itm.Kostenmiete = "3" Then
                            lRow(2) = "WFG"
                        End If
                        lRow(3) = itm.ObjektWhgZimmer
                        lRow(4) = itm.ObjektWhgFläche
                        lRow(5) = itm.Mietzins
                        lRow(6) = wohnungsTotalBewohner
                        lRow(7) = wohnungsTotalKinder
                        lRow(8) = wohnungsTotalMieter
                        lRow(9) = wohnungsTotalUntermiete
                        lRow(10) = wohnungsTotalBewilligt
                        ' The Long totals are widened into the Double columns Einkommen and
                        ' Vermögen.
                        lRow(11) = wohnungsTotalEinkommen
                        lRow(12) = wohnungsTotalVermögen
                        If pCreateFehlerlliste Then
                            lRow(13) = lErrorMessage
                        End If
                        ldt.Rows.Add(lRow)
                    End If
                End If
                ' Updated on every item, including skipped ones, so the comparison above always
                ' refers to the previous item's apartment.
                currentWohnungKey = lWohnungKey
            Next
        End If

        ' When Read finds no items the table comes back with its columns but no rows.
        Return ldt

    End Function

    ''' <summary>
    ''' Steuerliste lesen
    ''' </summary>
    Public Shared Function ErfassungslisteSteueramt(connectString As String) As DataTable
        ' Produces one row per assignment, because the detail Read is not grouped, so each person
        ' in a cost-rent apartment gets a row; Einkommen and Vermögen are written as zero and are
        ' not taken from the database.
        Dim ldt As New DataTable
        Dim strWhere As String
        Dim lItems As Items
        Dim row As DataRow
        Dim itm As Item

        'Tabelle erstellen
        With ldt
            .Columns.Add("Adresse", System.Type.GetType("System.String"))
            .Columns.Add("EWID", System.Type.GetType("System.String"))
            .Columns.Add("EwkNr", System.Type.GetType("System.String"))
            .Columns.Add("VersichertenNr", System.Type.GetType("System.String"))
            .Columns.Add("GebDatum", System.Type.GetType("System.DateTime"))
            .Columns.Add("ErstAusb", System.Type.GetType("System.String"))
            .Columns.Add("AlleinE", System.Type.GetType("System.String"))
            .Columns.Add("Einkommen", System.Type.GetType("System.Int64"))
            .Columns.Add("Vermögen", System.Type.GetType("System.Int64"))
            .Columns.Add("GeckoID", System.Type.GetType("System.String"))
        End With

        'Objekte lesen
        strWhere = "Wohnung.KOSTENMIETE IN ('1','2','3')"
        lItems = New Items
        ' Detail mode is needed because EwkNr, VersichertenNr, birth date, contact code and
        ' AdressID are only filled when pCreateDetail is True.
        lItems.Read(True, strWhere, "", connectString)

        'Steuerliste
        For Each itm In lItems.List
            row = ldt.NewRow
            row("Adresse") = itm.ObjektAdresse
            row("EWID") = itm.EWID
            row("EwkNr") = itm.EwkNr
            row("VersichertenNr") = itm.PersonVersichertenNr
            ' A missing or invalid birth date is replaced by a fixed placeholder date because the
            ' column is typed DateTime and is always set.
            If Check.IsDate(itm.PersonGebDatum) Then
                row("GebDatum") = itm.PersonGebDatum
            Else
                row("GebDatum") = New Date(1900, 1, 1)
            End If
            ' The contact's KENNUNG "1" marks ErstAusb and "2" marks AlleinE; the two are
            ' exclusive and any other code leaves both blank.
            If itm.PersonKennung = "1" Then
                row("ErstAusb") = "X"
            Else
                row("ErstAusb") = ""
            End If
            If itm.PersonKennung = "2" Then
                row("AlleinE") = "X"
            Else
                row("AlleinE") = ""
            End If
            row("Einkommen") = 0
            row("Vermögen") = 0
            row("GeckoID") = itm.AdressID

            ldt.Rows.Add(row)
        Next

        Return ldt
    End Function

	''' <summary>
	''' Schliessplan ID lesen durch Angabe der Adress ID
	''' </summary>
	Public Shared ReadOnly Property SchliessplanID(pAdressID As String, connectString As String) As String
        Get
            ' Finds the plan through the building of the address's assignment. A value is returned
            ' only when exactly one row comes back; no row, or several rows from several buildings
            ' or plans, give an empty string.
            Dim alArray As ArrayList
            Dim strSql As String
            Dim ret As String = ""

            strSql = "SELECT "
            strSql &= "KeyPlanGebRel.PLANID"
            strSql &= " FROM GwrZuweisung,KeyPlanGebRel"
            strSql &= " WHERE (GwrZuweisung.GEBID=KeyPlanGebRel.GEBID)"
            strSql &= " And GwrZuweisung.ADRESSID='" & Replace(pAdressID, "'", "''") & "'"

            alArray = Db.LoadDataArray(strSql, connectString)
            If alArray IsNot Nothing Then
                If alArray.Count = 1 Then
                    ret = Check.IsVar(alArray.Item(0))
                End If
            End If

            Return ret
        End Get

    End Property

	''' <summary>
	''' Adress ID lesen durch Angabe der ID
	''' </summary>
	Public Shared ReadOnly Property AdressID(itemID As String, connectString As String) As String
		Get
			' Returns the ADRESSID of the assignment row with this ID, or an empty string when no
			' row or more than one row matches.
			Dim alArray As ArrayList
			Dim strSql As String
			Dim ret As String = ""

			strSql = "SELECT ADRESSID"
			strSql &= " FROM GwrZuweisung"
			strSql &= " WHERE ID='" & Replace(itemID, "'", "''") & "'"

			alArray = Db.LoadDataArray(strSql, connectString)
			If alArray IsNot Nothing Then
				If alArray.Count = 1 Then
					ret = Check.IsVar(alArray.Item(0))
				End If
			End If

			Return ret
		End Get

	End Property

	''' <summary>
	''' Kennung setzen durch Angabe des Schlüsselnummern ID
	''' </summary>
	Public Shared Function SetMieter(pAdressID As String, pSchlüsselID As String, pBenutzerLogin As String, connectString As String) As String
        Dim alArray As ArrayList
        Dim strSql As String
        Dim gebID As String
        Dim errorMessage As String

        ' An empty key ID returns a message without touching the database; pAdressID is not
        ' checked for empty.
        If pSchlüsselID.Length = 0 Then Return "ID Schlüssel nicht definiert"

        ' Finds the building where the address is assigned and which KeyPlanGebRel links to the
        ' plan of the given key number.
        strSql = "SELECT GwrZuweisung.GEBID"
        strSql &= " FROM GwrZuweisung,KeyPlanGebRel,KeyNr"
        strSql &= " WHERE (KeyPlanGebRel.PLANID=KeyNr.PLANID)"
        strSql &= " And (GwrZuweisung.GEBID=KeyPlanGebRel.GEBID)"
        strSql &= " And KeyNr.ID='" & Replace(pSchlüsselID, "'", "''") & "'"
        strSql &= " And GwrZuweisung.ADRESSID='" & Replace(pAdressID, "'", "''") & "'"

        alArray = Db.LoadDataArray(strSql, connectString)
        If alArray IsNot Nothing Then
            ' Only an unambiguous match updates; no match or several matches return an empty
            ' string, the same as success, so callers cannot tell that nothing changed.
            If alArray.Count = 1 Then
                gebID = Check.IsVar(alArray.Item(0))
                ' Every assignment row of this address in that building becomes tenant, written as
                ' the numeric text "1".
                strSql = "UPDATE GwrZuweisung"
                strSql &= " SET KENNUNG='" & CStr(Kennung.Mieter) & "'"
                strSql &= " WHERE ADRESSID='" & Replace(pAdressID, "'", "''") & "'"
                strSql &= " And GEBID='" & Replace(gebID, "'", "''") & "'"

                errorMessage = Db.DbsExecuteNoneQuery(strSql, connectString)
                If errorMessage.Length <> 0 Then Return errorMessage

            End If
        End If
        Return String.Empty

    End Function

	''' <summary>
	''' Kennung setzen durch Angabe des Itemsnummern ID
	''' </summary>
	Public Shared Function SetPersonenKennung(pItemID As String, pKennung As Kennung, connectString As String) As String
        Dim errorMessage As String
        Dim strSql As String

        ' Writes the numeric code of pKennung, e.g. UntermieteBewilligt as "3", and returns the
        ' message from Db.DbsExecuteNoneQuery unchanged; the other methods here treat an empty
        ' message as success.
        strSql = "UPDATE GwrZuweisung"
        strSql &= " SET KENNUNG='" & CStr(pKennung) & "'"
        strSql &= " WHERE ID='" & Replace(pItemID, "'", "''") & "'"

        errorMessage = Db.DbsExecuteNoneQuery(strSql, connectString)

        Return errorMessage
    End Function

	''' <summary>
	''' Adresse, nicht gelöscht?
	''' </summary>
	Public Shared ReadOnly Property IsExisting(gebäudeID As String, adressID As String, connectString As String) As Boolean
        Get
            Dim alArray As ArrayList
            Dim strSql As String
            Dim ret As Boolean = False

            ' Selects LC but does not evaluate it: any matching row, including one marked LC='J',
            ' makes the result True.
            strSql = "SELECT GwrZuweisung.LC"
            strSql &= " FROM GwrZuweisung"
            strSql &= " WHERE GwrZuweisung.GEBID='" & Replace(gebäudeID, "'", "''") & "'"
            strSql &= " And GwrZuweisung.ADRESSID='" & Replace(adressID, "'", "''") & "'"

            alArray = Db.LoadDataArray(strSql, connectString)
            If alArray IsNot Nothing Then
                ' Count is converted to Boolean, so any non-zero count gives True.
                If alArray.Count Then ret = True
            End If

            Return ret
        End Get

    End Property

	''' <summary>
	''' Liste lesen
	''' </summary>
	Public Shared Function GetItems(connectString As String) As DataTable
		Dim dt As DataTable
		Dim strSql As String

		' Loads all building/address pairs, with no LC filter, for the DataTable overload of
		' IsExisting, which then answers many lookups from memory instead of one query each.
		strSql = "SELECT GEBID, ADRESSID"
		strSql &= " FROM GwrZuweisung"

		dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)

		Return dt

	End Function

	''' <summary>
	''' Adresse, nicht gelöscht?
	''' </summary>
	Public Shared ReadOnly Property IsExisting(gebäudeID As String, adressID As String, dt As DataTable) As Boolean
		Get
			Dim strFilter As String

			' dt must hold GEBID and ADRESSID columns as GetItems returns them and must not be
			' Nothing; the result is True if at least one row matches.
			strFilter = "GEBID='" & gebäudeID & "'"
			strFilter &= " And ADRESSID='" & adressID & "'"


			Return dt.Select(strFilter).Length <> 0

		End Get
	End Property

	''' <summary>
	''' Datensatz löschen
	''' </summary>
	''' <param name="pItemID">
	''' Datensatz ID
	''' </param>
	''' <returns>
	''' Leere Zeichenfolgen wenn kein Fehler
	''' </returns>
	Public Shared Function Delete(pItemID As String, connectString As String) As String()
		Dim errorMessage As String
		Dim fields As String()
		Dim values As String()
		' Element 0 holds a message for the user and element 1 the database detail; both stay
		' empty on success. An empty ID fills only element 0 and skips the database.
		Dim ret As String() = New String() {"", ""}

		If pItemID.Length = 0 Then
			ret(0) = "ID nicht definiert."
			Return ret
        End If

        fields = New String() {"ID"}
		values = New String() {pItemID}

		' Deletes the rows whose ID equals pItemID through the Db helper; a non-empty return is
		' taken as failure.
		errorMessage = Db.RecDel(cTableName, fields, values, connectString)
		If errorMessage.Length <> 0 Then
			ret(0) = "Datensatz konnte in der Tabelle GwrZuweisung nicht gelöscht werden."
			ret(1) = errorMessage
		End If

		Return ret
	End Function

	''' <summary>
	''' Untermieter löschen
	''' </summary>
	''' <param name="pEGID">
	''' Gebäude EGID
	''' </param>
	''' <returns>
	''' Leere Zeichenfolge wenn kein Fehler
	''' </returns>
	Public Shared Function DeleteUntermieter(pEGID As String, pEWID As String, pFremdAdressID As String, connectString As String) As String
		Dim errorMessage As String
		Dim fields As String()
		Dim values As String()

		' The three inputs are checked in order and the first empty one returns its message, so no
		' delete runs with a partial key.
		If pEGID.Length = 0 Then Return "EGID nicht definiert."

		If pEWID.Length = 0 Then Return "EWID nicht definiert."

		If pFremdAdressID.Length = 0 Then Return "Subjekt ID nicht definiert."

		' pFremdAdressID is compared with ADRNREXT, the column Item exposes as EwkNr, not with
		' ADRESSID; every row matching building EGID, apartment EWID and that value is deleted.
		fields = New String() {DefTbl.EGID, DefTbl.EWID, DefTbl.ADRNREXT}
		values = New String() {pEGID, pEWID, pFremdAdressID}

		errorMessage = Db.RecDel(cTableName, fields, values, connectString)

		Return errorMessage
	End Function

#Region "Teilklasse Zuweisung.Item (GwrZuweisung.Item)"
	''' <summary>
	''' GwrZuweisung Item
	''' </summary>
	Public Class Item

		''' <summary>
		''' Both constructors set every backing field to empty text, zero or Bewohner before
		''' CollectData runs, so no property returns Nothing for an unfilled item.
		''' </summary>
		Private _itemID As String
		Private _gebäudeID As String
		Private _adressID As String
		Private _kennung As Kennung
		Private _egid As String
		Private _edid As String
		Private _ewid As String
		Private _ewkNr As String
		Private _notizen As String
		''' <summary>
		''' Kept as text; defaults to "0" and CollectData also stores "0" for an empty column, so
		''' Kostenmieten's checks for "2" and "3" never compare against an empty value.
		''' </summary>
		Private _kostenMiete As String
		''' <summary>
		''' Filled from NETTOMIETZINS and stays 0 when that value is not numeric; Kostenmieten
		''' treats 0 as no rent.
		''' </summary>
		Private _mietzins As Double
		Private _mutiertAm As String
		Private _mutiertDurch As String
		Private _personName As String
		Private _personGebDatum1 As String
		Private _personVersichertenNr As String
		Private _personKennung As String

		Private _objAdresse As String
		Private _objWohnungName As String
		Private _objWohnungZimmer As Integer
		Private _objWohnungFläche As Integer
		Private _objGebNr As String
		Private _objParzNr As String

		''' <summary>
		''' ID lesen/schreiben
		''' </summary>
		Public Property ID() As String
			Get
				Return _itemID
			End Get
			Set(Value As String)
				_itemID = Value
			End Set
		End Property

		''' <summary>
		''' ID GEBID lesen/schreiben
		''' </summary>
		Public Property GebäudeID() As String
			Get
				Return _gebäudeID
			End Get
			Set(Value As String)
				_gebäudeID = Value
			End Set
		End Property

		''' <summary>
		''' Kennung lesen/schreiben
		''' </summary>
		Public Property KennungCd() As Kennung
			Get
				Return _kennung
			End Get
			Set(Value As Kennung)
				_kennung = Value
			End Set
		End Property

		''' <summary>
		''' ID ADRESSID lesen/schreiben
		''' </summary>
		Public Property AdressID() As String
			Get
				Return _adressID
			End Get
			Set(Value As String)
				_adressID = Value
			End Set
		End Property

		''' <summary>
		''' _egid lesen/schreiben
		''' </summary>
		Public Property EGID() As String
			Get
				Return _egid
			End Get
			Set(Value As String)
				_egid = Value
			End Set
		End Property

		''' <summary>
		''' _edid lesen/schreiben
		''' </summary>
		Public Property EDID() As String
			Get
				Return _edid
			End Get
			Set(Value As String)
				_edid = Value
			End Set
		End Property

		''' <summary>
		''' _ewid lesen/schreiben
		''' </summary>
		Public Property EWID() As String
			Get
				Return _ewid
			End Get
			Set(Value As String)
				_ewid = Value
			End Set
		End Property

		''' <summary>
		''' _ewkNr lesen/schreiben
		''' </summary>
		Public Property EwkNr() As String
			Get
				Return _ewkNr
			End Get
			Set(Value As String)
				_ewkNr = Value
			End Set
		End Property

		''' <summary>
		''' Notizen lesen/schreiben
		''' </summary>
		Public Property Notizen() As String
			Get
				Return _notizen
			End Get
			Set(Value As String)
				_notizen = Value
			End Set
		End Property

		''' <summary>
		''' Mutation lesen
		''' </summary>
		Public ReadOnly Property MutiertAm() As String
			Get
				' Read-only: the change date and user come from MDATUM and BENUTZER in detail
				' mode; Save does not write them and passes benutzerID to the Db helpers instead.
				Return _mutiertAm
			End Get
		End Property

		''' <summary>
		''' Mutation lesen
		''' </summary>
		Public ReadOnly Property MutiertDurch() As String
			Get
				Return _mutiertDurch
			End Get
		End Property

		''' <summary>
		''' _personName lesen
		''' </summary>
		Public ReadOnly Property PersonName() As String
			Get
				Return _personName
			End Get
		End Property

		''' <summary>
		''' _personGebDatum lesen
		''' </summary>
		Public ReadOnly Property PersonGebDatum() As String
			Get
				' Raw text of Adresse.GEBDATUM; ErfassungslisteSteueramt validates it with
				' Check.IsDate before use.
				Return _personGebDatum1
			End Get
		End Property

		''' <summary>
		''' _personVersichertenNr lesen
		''' </summary>
		Public ReadOnly Property PersonVersichertenNr() As String
			Get
				Return _personVersichertenNr
			End Get
		End Property

		''' <summary>
		''' _personKennung lesen
		''' </summary>
		Public ReadOnly Property PersonKennung() As String
			Get
				Return _personKennung
			End Get
		End Property

		''' <summary>
		''' Kostenmiete Kennung lesen
		''' </summary>
		Public ReadOnly Property Kostenmiete() As String
			Get
				Return _kostenMiete
			End Get
		End Property

		''' <summary>
		''' Mietzins lesen
		''' </summary>
		Public ReadOnly Property Mietzins() As Double
			Get
				Return _mietzins
			End Get
		End Property

		''' <summary>
		''' Objekt Adresse lesen
		''' </summary>
		Public ReadOnly Property ObjektAdresse() As String
			Get
				' Built from the building's entrances, or from parcel street and house number when
				' no entrance is known in non-detail mode; can be empty in detail mode.
				Return _objAdresse
			End Get
		End Property
		''' <summary>
		''' Objekt Wohnung lesen
		''' Bezeichnung Wohngeschoss und Wohnungsbezeichnung
		''' </summary>
		Public ReadOnly Property ObjektWhgName() As String
			Get
				Return _objWohnungName
			End Get
		End Property

		''' <summary>
		''' Objekt Wohnung lesen
		''' Anzahl Zimmer
		''' </summary>
		Public ReadOnly Property ObjektWhgZimmer() As Integer
			Get
				Return _objWohnungZimmer
			End Get
		End Property

		''' <summary>
		''' Objekt Wohnung lesen
		''' Wohnungsfläche
		''' </summary>
		Public ReadOnly Property ObjektWhgFläche() As Integer
			Get
				Return _objWohnungFläche
			End Get
		End Property

		''' <summary>
		''' Objekt Gebäudenummer lesen
		''' </summary>
		Public ReadOnly Property ObjektGebäudeNr() As String
			Get
				Return _objGebNr
			End Get
		End Property

		''' <summary>
		''' Objekt Parzellennummer lesen
		''' Parzellennummer
		''' </summary>
		Public ReadOnly Property ObjektParzellenNr() As String
			Get
				Return _objParzNr
			End Get
		End Property

		''' <summary>
		''' Initialisieren
		''' </summary>
		Public Sub New()
			' Creates an empty item for a new assignment; Save assigns an ID from Db.GetNewID
			' because ID stays empty.
			_itemID = ""
			_gebäudeID = ""
			_adressID = ""
			_kennung = Kennung.Bewohner
			_egid = ""
			_edid = ""
			_ewid = ""
			_ewkNr = ""
			_notizen = ""
			_kostenMiete = "0"
            _mietzins = 0
            _mutiertAm = ""
			_mutiertDurch = ""
			_personName = ""
			_personGebDatum1 = ""
			_personVersichertenNr = ""
			_personKennung = ""
			_objAdresse = ""
			_objWohnungName = ""
			_objWohnungZimmer = 0
			_objWohnungFläche = 0
			_objGebNr = ""
			_objParzNr = ""
		End Sub

		''' <summary>
		''' Initialisieren und Datensatz lesen
		''' </summary>
		Friend Sub New(pCreateDetail As Boolean, dr As DataRow, dtGebäudeEingänge As DataTable)
			' Same defaults as the public constructor, then filled from the row; CollectData only
			' overwrites fields whose columns it reads, so the others keep these defaults.
			_itemID = ""
			_gebäudeID = ""
			_adressID = ""
			_kennung = Kennung.Bewohner
			_egid = ""
			_edid = ""
			_ewid = ""
			_ewkNr = ""
			_notizen = ""
			_kostenMiete = "0"
			_mietzins = 0
			_mutiertAm = ""
			_mutiertDurch = ""
			_personName = ""
			_personGebDatum1 = ""
			_personVersichertenNr = ""
			_personKennung = ""
			_objAdresse = ""
			_objWohnungName = ""
			_objWohnungZimmer = 0
			_objWohnungFläche = 0
			_objGebNr = ""
			_objParzNr = ""
			CollectData(pCreateDetail, dr, dtGebäudeEingänge)
		End Sub

		''' <summary>
		''' Daten einfüllen
		''' </summary>
		Private Sub CollectData(pCreateDetail As Boolean, dr As DataRow, dtGebäudeEingänge As DataTable)
			Dim str As String
			Dim strKnd As String
			' Columns common to both Read queries are read first; those read under pCreateDetail
			' exist only in the detail query, which selects the whole assignment row plus contact
			' data.
			_gebäudeID = Check.IsVar(dr.Item("GEBID"))
			_ewid = Check.IsVar(dr.Item("EWID"))

			strKnd = Check.IsVar(dr.Item("KENNUNG"))
			' Accepts the stored numeric code or the enum member name, e.g. "1" or "Mieter"; "0",
			' empty or unknown text becomes Bewohner.
			If strKnd = "1" Or strKnd = Kennung.Mieter.ToString Then
				_kennung = Kennung.Mieter
			ElseIf strKnd = "2" Or strKnd = Kennung.Untermiete.ToString Then
				_kennung = Kennung.Untermiete
			ElseIf strKnd = "3" Or strKnd = Kennung.UntermieteBewilligt.ToString Then
				_kennung = Kennung.UntermieteBewilligt
			Else
				_kennung = Kennung.Bewohner
			End If

			str = Check.IsVar(dr.Item("KOSTENMIETE"))
			If str.Length = 0 Then
				_kostenMiete = "0"
			Else
				_kostenMiete = str
			End If

			str = Check.IsVar(dr.Item("NETTOMIETZINS"))
			If Check.IsNumeric(str) Then
				_mietzins = CDbl(str)
			End If

			Dim gebDrr As DataRow()
			Dim gebDr As DataRow
			Dim eingänge As String
			eingänge = ""
			If dtGebäudeEingänge IsNot Nothing Then
				' Every entrance row of the building is taken; the street comes from the first row
				' and each row adds its number and a comma. Example: street "Bahnweg" with numbers
				' 3 and 5 gives "Bahnweg 3, 5," and cutting the last character leaves "Bahnweg 3,
				' 5".
				gebDrr = dtGebäudeEingänge.Select("GEBID='" & _gebäudeID & "'")
				' Length is converted to Boolean, so any entrance row enters this block; the loop
				' then adds at least one comma, so the trim below always has one to remove.
				If gebDrr.Length Then
					gebDr = gebDrr(0)
					eingänge = Check.IsVar(gebDr.Item("GSTR"))
					For Each gebDr In gebDrr
						eingänge &= " " & Check.IsVar(gebDr.Item("GEINR")) & ","
					Next
					eingänge = eingänge.Substring(0, eingänge.Length - 1)
				End If
			End If

			' ObjStrasse and ObjHausNr exist only in the non-detail query, hence the pCreateDetail
			' test; in detail mode a building without entrances leaves the address empty.
			If eingänge.Length = 0 And Not pCreateDetail Then
				_objAdresse = Check.IsVar(dr.Item("ObjStrasse")) & " " & Check.IsVar(dr.Item("ObjHausNr"))
			Else
				_objAdresse = eingänge
			End If
			' The name is the EWID, a colon, the floor name from Wohnung.StockwerksName and WBEZ,
			' separated by spaces.
			_objWohnungName = Check.IsVar(dr.Item("EWID")) & ": "
			_objWohnungName &= Wohnung.StockwerksName(Check.IsVar(dr.Item("WSTWK")))
			_objWohnungName &= " " & Check.IsVar(dr.Item("WBEZ"))

			' Room count and area stay 0 when not numeric; a room count of 0 passes Kostenmieten's
			' resident check, since -1 is never greater than a resident total.
			str = Check.IsVar(dr.Item("WAZIM"))
			If Check.IsNumeric(str) Then
				_objWohnungZimmer = CInt(str)
			End If
			str = Check.IsVar(dr.Item("WAREA"))
			If Check.IsNumeric(str) Then
				_objWohnungFläche = CInt(str)
			End If

			'ID lesen
			If pCreateDetail Then
				' Without detail mode ID and AdressID stay empty, so Save refuses such an item for
				' lack of a contact ID.
				_itemID = Check.IsVar(dr.Item("ID"))
				_adressID = Check.IsVar(dr.Item("ADRESSID"))
				_notizen = Check.IsVar(dr.Item("NOTIZ"))
				_egid = Check.IsVar(dr.Item("EGID"))
				_edid = Check.IsVar(dr.Item("EDID"))
				_ewkNr = Check.IsVar(dr.Item("ADRNREXT"))
				_personName = Check.IsVar(dr.Item("BEZ1"))
				_personGebDatum1 = Check.IsVar(dr.Item("GEBDATUM"))
				_personVersichertenNr = Check.IsVar(dr.Item("VERSICHERTENNR"))
				' KontaktKennung is the contact's own KENNUNG, aliased in the query so it does not
				' clash with the assignment's KENNUNG read above.
				_personKennung = Check.IsVar(dr.Item("KontaktKennung"))
				'Mutation
				_mutiertAm = Check.IsVar(dr.Item("MDATUM"))
				_mutiertDurch = Check.IsVar(dr.Item("BENUTZER"))

			End If

		End Sub

		''' <summary>
		''' Datensatz speichern
		''' </summary>
		''' <param name="benutzerID">Benutzer-ID</param>
		''' <param name="connectString">Connect-String</param>
		Public Function Save(benutzerID As String, connectString As String) As String
			Dim errorMessage As String
			Dim nFields As String()
			Dim nValues As String()
			Dim fields As String()
			Dim values As String()
			Dim sortwhg As Integer
			Dim newRecord As Boolean

			' Building and contact are required; each missing one returns its message before
			' anything is written.
			If _gebäudeID.Length = 0 Then Return "ID Gebäude nicht definiert."
			If _adressID.Length = 0 Then Return "ID Kontakt nicht definiert."

			sortwhg = 0
			' SORTWHG is the EWID as a number when it is an integer, else 0: EWID "12" sorts as
			' 12, "1a" as 0. Read's default order relies on it.
			If Check.IsInteger(_ewid) Then sortwhg = CInt(_ewid)

			newRecord = False
			' An empty ID marks a new record; the ID is kept even if RecAdd fails, so a later Save
			' goes through the RecIsAdded check, finds no row and adds again.
			If _itemID.Length = 0 Then
				_itemID = Db.GetNewID
				newRecord = True
			End If

			nFields = New String() {"ID"}
			nValues = New String() {_itemID}
			' Only these ten columns are written.
			ReDim fields(9)
			ReDim values(9)
			fields(0) = "ID"
			fields(1) = "GEBID"
			fields(2) = "ADRESSID"
			fields(3) = "KENNUNG"
			fields(4) = "EGID"
			fields(5) = "EDID"
			fields(6) = "EWID"
			fields(7) = "ADRNREXT"
			fields(8) = "SORTWHG"
			fields(9) = "NOTIZ"
			values(0) = _itemID
			values(1) = _gebäudeID
			values(2) = _adressID
			' The role is written as its numeric text, which CollectData accepts when reading
			' back.
			values(3) = CStr(_kennung)
			values(4) = _egid
			values(5) = _edid
			values(6) = _ewid
			values(7) = _ewkNr
			values(8) = sortwhg.ToString
			values(9) = _notizen

			If newRecord Then
				errorMessage = Db.RecAdd(cTableName, fields, values, benutzerID, connectString, False)
			ElseIf Db.RecIsAdded(cTableName, nFields, nValues, connectString, Nothing) Then
				errorMessage = Db.RecEdit(cTableName, fields, values, nFields, nValues, benutzerID, connectString, False)
			Else
				errorMessage = Db.RecAdd(cTableName, fields, values, benutzerID, connectString, False)
			End If

			Return errorMessage
		End Function

	End Class
#End Region

#Region "Teilklasse Zuweisung.Items (GwrZuweisung.Items)"
	''' <summary>
	''' GwrZuweisung Collection
	''' </summary>
	Public Class Items
		''' <summary>
		''' The list is created in the constructor and Read only appends to it, so calling Read
		''' twice on the same Items adds the rows twice.
		''' </summary>
		Private _items As ItemsCollection
		Public Property List() As ItemsCollection
			Get
				Return _items
			End Get
			Set(Value As ItemsCollection)
				_items = Value
			End Set
		End Property

		''' <summary>
		''' Initialisieren.
		''' </summary>
		Public Sub New()
			_items = New ItemsCollection
		End Sub

		''' <summary>
		''' Datensätze lesen
		''' </summary>
		''' <param name="pCreateDetail">
		''' Details lesen
		''' </param>
		Public Sub Read(pCreateDetail As Boolean, filterExpression As String, sortExpression As String, connectString As String)
			Dim strSql As String
			Dim dt As DataTable
			Dim itm As Item

			'Gebäude
			Dim tableName As String = cTableName
			Dim gebäude As String = "Gebaeude"
			Dim wohnungTbl As String = "Wohnung"
			Dim parzelle As String = "Parzelle"
			Dim adresse As String = "Adresse"
			' Entrances of all buildings are loaded once per Read and shared by every Item to
			' build its address.
			Dim dtGebäudeEingänge As DataTable = GebEingang.GetItems("", "", False, connectString)

			Dim strSort As String
			strSort = sortExpression
			' A caller's sort replaces the default entirely. The non-detail default sorts by
			' parcel, SORTWHG, GEBID and EWID, which keeps the rows of one apartment together for
			' Kostenmieten.
			If strSort.Length = 0 Then
				If pCreateDetail Then
					strSort &= tableName & ".SORTWHG, "
					strSort &= tableName & ".KENNUNG, "
					strSort &= adresse & ".BEZ"
				Else
					strSort &= parzelle & ".BEZ, "
					strSort &= tableName & ".SORTWHG, "
					strSort &= tableName & ".GEBID, "
					strSort &= tableName & ".EWID"
				End If
			End If

			'SQL
			strSql = "SELECT "
			' Detail mode returns one row per assignment with contact data; the other mode joins
			' building and parcel for the street instead of contact columns.
			If pCreateDetail Then
				strSql &= tableName & ".*, "
				strSql &= wohnungTbl & ".KOSTENMIETE, "
				strSql &= wohnungTbl & ".NETTOMIETZINS, "
				strSql &= wohnungTbl & ".WSTWK, "
				strSql &= wohnungTbl & ".WBEZ, "
				strSql &= wohnungTbl & ".WAZIM, "
				strSql &= wohnungTbl & ".WAREA, "
				strSql &= adresse & ".BEZ1, "
				strSql &= adresse & ".STRASSE, "
				strSql &= adresse & ".PLZ, "
				strSql &= adresse & ".ORT, "
				strSql &= adresse & ".GEBDATUM, "
				strSql &= adresse & ".VERSICHERTENNR, "
				strSql &= adresse & ".KENNUNG As KontaktKennung"
				strSql &= " FROM " & tableName & "," & wohnungTbl & "," & adresse
				strSql &= " WHERE (" & tableName & ".GEBID=" & wohnungTbl & ".GEBID)"
				strSql &= " And (" & tableName & ".EDID=" & wohnungTbl & ".EDID)"
				strSql &= " And (" & tableName & ".EWID=" & wohnungTbl & ".EWID)"
				strSql &= " And (" & tableName & ".ADRESSID=" & adresse & ".ID)"
			Else
				strSql &= tableName & ".GEBID, "
				strSql &= tableName & ".EWID, "
				strSql &= tableName & ".KENNUNG, "
				strSql &= wohnungTbl & ".KOSTENMIETE, "
				strSql &= wohnungTbl & ".NETTOMIETZINS, "
				strSql &= wohnungTbl & ".WSTWK, "
				strSql &= wohnungTbl & ".WBEZ, "
				strSql &= wohnungTbl & ".WAZIM, "
				strSql &= wohnungTbl & ".WAREA, "
				strSql &= parzelle & ".BEZ As ObjStrasse, "
				strSql &= parzelle & ".HAUSNR As ObjHausNr"
				strSql &= " FROM " & wohnungTbl & ", " & gebäude & ", " & parzelle & ", " & tableName
				strSql &= " WHERE (" & wohnungTbl & ".GEBID=" & gebäude & ".ID)"
				strSql &= " AND (" & gebäude & ".PARZNR=" & parzelle & ".ID)"
				strSql &= " AND (" & wohnungTbl & ".GEBID=" & tableName & ".GEBID"
				strSql &= " And " & wohnungTbl & ".EDID=" & tableName & ".EDID"
				strSql &= " And " & wohnungTbl & ".EWID=" & tableName & ".EWID)"
			End If
			' filterExpression is appended after And in both modes, so it must be a plain
			' condition; it may refer to any table joined in the chosen mode, and Wohnung is
			' joined in both.
			strSql &= " And " & tableName & ".LC<>'J'"
			If filterExpression.Length Then
				strSql &= " And " & filterExpression
			End If
			' Non-detail rows are grouped, so several occupants of one apartment with the same
			' role collapse into one item; SORTWHG is in the list because the default ORDER BY
			' uses it.
			If pCreateDetail = False Then
				strSql &= " GROUP By " & tableName & ".GEBID, " & tableName & ".EWID, "
				strSql &= tableName & ".KENNUNG, " & tableName & ".SORTWHG, "
				strSql &= wohnungTbl & ".KOSTENMIETE, " & wohnungTbl & ".NETTOMIETZINS, " & wohnungTbl & ".WSTWK, "
				strSql &= wohnungTbl & ".WBEZ, "
				strSql &= wohnungTbl & ".WAZIM, "
				strSql &= wohnungTbl & ".WAREA, "
				strSql &= parzelle & ".BEZ, " & parzelle & ".HAUSNR"
			End If
			strSql &= " ORDER By " & strSort
			dt = Db.GetDataTable(strSql, connectString, Db.ConnectionType.Missing)

			' When the query returns no table the list is left as it was and no error is raised.
			If dt IsNot Nothing Then
				For Each dr As DataRow In dt.Rows
					itm = New Item(pCreateDetail, dr, dtGebäudeEingänge)
					List.Add(itm)
				Next
			End If
		End Sub

    End Class
#End Region

#Region "Teilklasse Zuweisung.ItemsCollection (GwrZuweisung.ItemsCollection)"
	''' <summary>
	''' GwrZuweisung Collection
	''' </summary>
	Public Class ItemsCollection
		Inherits CollectionBase

		''' <summary>
		''' Liste der Objekte lesen/schreiben
		''' </summary>
		Default Public Overloads Property Item(index As Integer) As Item
			Get
				' Reads through CollectionBase's inner list; an out-of-range index raises
				' ArgumentOutOfRangeException.
				Return CType(List.Item(index), Item)
			End Get
			Set(Value As Item)
				List.Item(index) = Value
			End Set
		End Property

		''' <summary>
		''' Friend, so only code in this assembly, such as Items.Read, can add entries; returns the
		''' index of the new entry.
		''' </summary>
		Friend Function Add(value As Item) As Integer
			Return List.Add(value)
		End Function


    End Class
#End Region

End Class
End Namespace
