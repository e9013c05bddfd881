Imports System.Data
Imports System.Data.OleDb

Imports gecko.runtime
Imports gecko.runtime.FormatValue
Imports gecko.runtime.DataLayer
Imports gecko.runtime.Validation

Namespace Karteien

	''' <summary>
	''' Builds and runs SQL against the Besitzer, ParzRechte, Adresse and Parzelle tables to list,
	''' change, end, reopen and delete ownership of parcels, and maps ownership-type codes to
	''' display text. A Besitzer row ties a parcel (ID) to an address (ID2); a GULTIGBIS of '-' or
	''' '--' marks the current row, a date marks an ended one, and rows with LC 'J' are left out of
	''' most reads. Statements are assembled as text, with values passed through SqlText, and run
	''' through gecko.runtime.DataLayer with the shared provider pt. Owner changes close the
	''' seller's row before saving the buyer through Eigentümer.Item.Save, and owner deletes first
	''' remove the matching ParzRechte rows.
	''' </summary>
	Public Class Grundeigentümer

		''' <summary>
		''' Address ID that the code keeps apart from real owners: SqlSelectCommand leaves it out of
		''' the right-based query, and Item blanks the name and the share for rows that carry it.
		''' </summary>
		Public Const DefKontaktID As String = "Eigentumsverhaeltnis.RechtGrundstueck"
		''' <summary>
		''' Provider handed to every DataLayer call in this class; the generated text, such as TOP
		''' (n), follows SQL Server syntax.
		''' </summary>
		Private Shared pt As gecko.runtime.DataLayer.ProviderType = ProviderType.SqlServer

		''' <summary>
		''' Doubles each single quote so that a value can sit inside a '...' literal, e.g. a'b
		''' becomes a''b. Nothing is returned unchanged, and String.Concat then adds an empty piece.
		''' </summary>
		Private Shared Function SqlText(ByVal value As String) As String
			If value Is Nothing Then
				Return value
			End If
			Return value.Replace("'", "''")
		End Function

		''' <summary>
		''' Builds the selection list of ownership types. The key is the stored ART code (e.g.
		''' "Gesamteigentum1") and the value is the label from EigentumsartBezeichnung. The entries
		''' come in a fixed order, and Ansprechpartner is not offered.
		''' </summary>
		Public Shared Function EigentumsartenToList() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
			Dim l As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
			' An empty key with the prompt text comes first, so the list starts with a prompt
			' rather than a real type.
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)("", "Selektioniere..."))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Alleineigentum, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Alleineigentum)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Stockwerkeigentum, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Stockwerkeigentum)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.EinfacheGesellschaft, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.EinfacheGesellschaft)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Erbengemeinschaft, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Erbengemeinschaft)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Gütergemeinschaft, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Gütergemeinschaft)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Gesamteigentum, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Gesamteigentum)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.GesamteigentumEhepartner, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.GesamteigentumEhepartner)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.GesamteigentumImMiteigentum, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.GesamteigentumImMiteigentum)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Miteigentum, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Miteigentum)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.MiteigentumEhepartner, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.MiteigentumEhepartner)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.MiteigentumSubjektDinglich, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.MiteigentumSubjektDinglich)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Nutzniesser, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Nutzniesser)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Pächter, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Pächter)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Wohnrecht, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Wohnrecht)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Rechtsgeber, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Rechtsgeber)))
			l.Add(New System.Collections.Generic.KeyValuePair(Of String, String)(Karteien.Grundeigentümer.Eigentumsart.Rechtsnehmer, Karteien.Grundeigentümer.EigentumsartBezeichnung(Karteien.Grundeigentümer.Eigentumsart.Rechtsnehmer)))
			Return l
		End Function

		''' <summary>
		''' Translates a stored ART code to display text. Codes without a suffix return the constant
		''' itself, while suffixed codes such as "Gesamteigentum2" get a readable label
		''' ("Gesamteigentum Ehe-/LebenspartnerIn"). Ansprechpartner yields " (VERWALTUNG)" with a
		''' leading space, and any unknown or empty code yields "".
		''' </summary>
		Public Shared ReadOnly Property EigentumsartBezeichnung(ByVal eigentumsCd As String) As String
			Get
				Select Case eigentumsCd
					Case Eigentumsart.Alleineigentum
						Return Eigentumsart.Alleineigentum
					Case Eigentumsart.Stockwerkeigentum
						Return Eigentumsart.Stockwerkeigentum
					Case Eigentumsart.EinfacheGesellschaft
						Return "Einfache Gesellschaft"
					Case Eigentumsart.Erbengemeinschaft
						Return Eigentumsart.Erbengemeinschaft
					Case Eigentumsart.Gütergemeinschaft
						Return Eigentumsart.Gütergemeinschaft
					Case Eigentumsart.Gesamteigentum
						Return "Gesamteigentum"
					Case Eigentumsart.GesamteigentumEhepartner
						Return "Gesamteigentum Ehe-/LebenspartnerIn"
					Case Eigentumsart.GesamteigentumImMiteigentum
						Return "Gesamteigentum im Miteigentum"
					Case Eigentumsart.Miteigentum
						Return "Miteigentum"
					Case Eigentumsart.MiteigentumEhepartner
						Return "Miteigentum Ehe-/LebenspartnerIn"
					Case Eigentumsart.MiteigentumSubjektDinglich
						Return "subj. dingl. Miteigentum"
					Case Eigentumsart.Nutzniesser
						Return "NutzniesserIn"
					Case Eigentumsart.Pächter
						Return "PächterIn"
					Case Eigentumsart.Wohnrecht
						Return "Wohnrecht"
					Case Eigentumsart.Rechtsnehmer
						Return "RechtsnehmerIn"
					Case Eigentumsart.Rechtsgeber
						Return "RechtsgeberIn"
					Case Eigentumsart.Ansprechpartner
						Return " (VERWALTUNG)"
					Case Else
						Return ""
				End Select
			End Get
		End Property
		''' <summary>
		''' Converts a code from the source system named in UmsystemCd into an Eigentumsart
		''' constant. For "NEST", numeric codes are mapped, and pairs such as "30"/"50" and
		''' "33"/"53" share one type; for "NSP", three text codes are mapped. An unknown system or
		''' code gives String.Empty, which callers must read as no mapping. Example: ("NEST", "21")
		''' returns "Miteigentum2".
		''' </summary>
		Public Shared Function GetEigentumsart(ByVal UmsystemCd As String, ByVal code As String) As String
			Select Case UmsystemCd
				Case "NEST"
					' Codes are compared as exact strings, so "010" or " 10" do not match "10" and
					' end in String.Empty.
					If code = "10" Then
						Return Eigentumsart.Alleineigentum
					ElseIf code = "15" Then
						Return Eigentumsart.Stockwerkeigentum
					ElseIf code = "20" Then
						Return Eigentumsart.Miteigentum
					ElseIf code = "21" Then
						Return Eigentumsart.MiteigentumEhepartner
					ElseIf code = "25" Then
						Return Eigentumsart.MiteigentumSubjektDinglich
					ElseIf code = "30" Or code = "50" Then
						Return Eigentumsart.Gesamteigentum
					ElseIf code = "31" Or code = "51" Then
						Return Eigentumsart.GesamteigentumEhepartner
					ElseIf code = "32" Or code = "52" Then
						Return Eigentumsart.EinfacheGesellschaft
					ElseIf code = "33" Or code = "53" Then
						Return Eigentumsart.Erbengemeinschaft
					ElseIf code = "34" Then
						Return Eigentumsart.Gütergemeinschaft
					ElseIf code = "40" Then
						Return Eigentumsart.GesamteigentumImMiteigentum
					ElseIf code = "51" Then
						Return Eigentumsart.GesamteigentumEhepartner
					ElseIf code = "81" Then
						Return Eigentumsart.Nutzniesser
					ElseIf code = "82" Then
						Return Eigentumsart.Pächter
					ElseIf code = "83" Then
						Return Eigentumsart.Wohnrecht
					Else
						Return String.Empty
					End If
				' NSP delivers named codes. Only GesamtEigentum, AlleinEigentum and MitEigentum
				' are known; anything else returns String.Empty.
				Case "NSP"
					If code = "GesamtEigentum" Then
						Return Eigentumsart.Gesamteigentum
					ElseIf code = "AlleinEigentum" Then
						Return Eigentumsart.Alleineigentum
					ElseIf code = "MitEigentum" Then
						Return Eigentumsart.Miteigentum
					Else
						Return String.Empty
					End If
				Case Else
					Return String.Empty
			End Select
		End Function

		''' <summary>
		''' Formats a share as "Zähler/Nenner", e.g. ("1", "4") gives "1/4". A literal "0" in either
		''' part yields "", so a zero share shows blank. The test is on the text, so "00" passes and
		''' gives "00/4".
		''' </summary>
		Public Shared Function FormatAnteil(ByVal pAnteilZähler As String, ByVal pAnteilNenner As String) As String
			If pAnteilZähler = "0" Or pAnteilNenner = "0" Then
				Return ""
			Else
				Dim anteil As String = pAnteilZähler & "/" & pAnteilNenner
				Return anteil
			End If
		End Function

		''' <summary>
		''' Groups the Besitzer-table operations: search SQL, lookups of current owners, owner
		''' change, share edits, ending and reopening of rows, deletes, and the Item and Items types
		''' used to read and save rows.
		''' </summary>
		Public Class Eigentümer

			''' <summary>
			''' Table name handed to DataLayer.DeleteRow by Delete and to DataLayer.UpdateRow by
			''' Item.Save.
			''' </summary>
			Private Const cTableName As String = "Besitzer"
			''' ----------------------------------------------------------------------------------- 
			''' <summary> 
			''' Gibt die Select Command zurück, welcher aus der Datenbank alle Eigentümer holt, 
			''' die pro Parzelle aktuell oder früher verbucht sind. 
			''' </summary> 
			''' <param name="f"><see cref="Grundeigentümer.Eigentümer.SelectFilter">SelectFilter-Objekt</see></param> 
			''' <returns></returns>
			''' <param name="selectSubjektDinglicheEigentümer">
			''' Definiert, ob der Select alle Eigentümer oder nur die Subjektdinglichen Eigentümer holen soll (d.h. alle Parzellen, die das Recht mit Buchung haben)
			''' </param>
			''' -----------------------------------------------------------------------------------
			Public Shared Function SqlSelectCommand(ByVal f As SelectFilter, ByVal selectSubjektDinglicheEigentümer As Boolean) As String
				' Builds the search statement in three steps: the column list, then one of two
				' FROM/WHERE bases chosen by selectSubjektDinglicheEigentümer, then one AND clause
				' per filter field that is set. topElements stays 0, meaning no TOP clause, unless
				' the filter is entirely empty.
				Dim topElements As Integer = 0

				' All eleven filter fields are tested, and only when none is set does the query
				' get TOP (1000), so an unfiltered search returns at most 1000 rows. Every string
				' field must hold a value other than Nothing, because .Length is read on it.
				If f.ParzelleID.Length = 0 And _
					f.KatasterNr = 0 And _
					f.GrundbuchNr.Length = 0 And _
					f.ParzelleStrasse.Length = 0 And _
					f.ParzelleHausNr.Length = 0 And _
					f.Status.Length = 0 And _
					f.Name.Length = 0 And _
					f.Nachname.Length = 0 And _
					f.Vorname.Length = 0 And _
					f.MutiertAm.Length = 0 And _
					f.MutiertDurch.Length = 0 Then

					topElements = 1000
				End If

				Dim cmd As String = "SELECT "

				' With topElements at 1000, the text begins "SELECT TOP (1000) Besitzer.ID AS
				' PARZID, ...".
				If topElements.Equals(0) = False Then
					cmd = String.Concat(cmd, "TOP (", topElements.ToString, ") ")
				End If

				' Besitzer.ID comes back under the alias PARZID and Adresse.BEZ1 as BEZ, so
				' readers of this result must use those names.
				cmd = String.Concat(cmd, "Besitzer.ID AS PARZID")
				cmd = String.Concat(cmd, ", Besitzer.ART")
				cmd = String.Concat(cmd, ", Besitzer.ANTEILNENNER")
				cmd = String.Concat(cmd, ", Besitzer.ANTEILZAEHLER")
				cmd = String.Concat(cmd, ", Besitzer.GULTIGVON")
				cmd = String.Concat(cmd, ", Besitzer.GULTIGBIS")
				cmd = String.Concat(cmd, ", Besitzer.MDATUM")
				cmd = String.Concat(cmd, ", Besitzer.BENUTZER")
				cmd = String.Concat(cmd, ", Parzelle.PARZNR")
				cmd = String.Concat(cmd, ", Parzelle.GBKREISNR")
				cmd = String.Concat(cmd, ", Adresse.ID")
				cmd = String.Concat(cmd, ", Adresse.TYP")
				cmd = String.Concat(cmd, ", Adresse.BEZ1 AS BEZ")
				cmd = String.Concat(cmd, ", Adresse.VERSAND")
				cmd = String.Concat(cmd, ", Adresse.STRASSE")
				cmd = String.Concat(cmd, ", Adresse.PLZ")
				cmd = String.Concat(cmd, ", Adresse.ORT")
				cmd = String.Concat(cmd, ", Adresse.ADRNREXT")

				' In right mode the rows start from ParzRechte, and each right is joined to the
				' Besitzer row of its UNTER_ID parcel and ADRESSE_ID owner. The result lists the
				' owners through whom f.ParzelleID holds a right. f.ParzelleID becomes the
				' PARZELLE_ID condition, so an empty value matches PARZELLE_ID=''. Rows for
				' DefKontaktID are excluded.
				If selectSubjektDinglicheEigentümer Then
					cmd = String.Concat(cmd, " FROM ParzRechte")
					cmd = String.Concat(cmd, " INNER JOIN Besitzer ON (ParzRechte.UNTER_ID=Besitzer.ID")
					cmd = String.Concat(cmd, " AND ParzRechte.ADRESSE_ID=Besitzer.ID2)")
					cmd = String.Concat(cmd, " INNER JOIN Parzelle ON (Besitzer.ID=Parzelle.ID)")
					cmd = String.Concat(cmd, " INNER JOIN Adresse ON (Besitzer.ID2=Adresse.ID)")
					cmd = String.Concat(cmd, " WHERE Besitzer.LC<>'J'")
					cmd = String.Concat(cmd, " AND ParzRechte.PARZELLE_ID='", SqlText(f.ParzelleID), "'")
					cmd = String.Concat(cmd, " AND ParzRechte.ADRESSE_ID<>'", DefKontaktID, "'")
				Else
					' Plain mode reads every Besitzer row without LC 'J', current or ended, with
					' its parcel and address, narrowed only by the filters below.
					cmd = String.Concat(cmd, " FROM Besitzer")
					cmd = String.Concat(cmd, " INNER JOIN Parzelle ON (Besitzer.ID=Parzelle.ID)")
					cmd = String.Concat(cmd, " INNER JOIN Adresse ON (Besitzer.ID2=Adresse.ID)")
					cmd = String.Concat(cmd, " WHERE Besitzer.LC<>'J'")
				End If

				' An Integer Length converts to Boolean, so any non-empty value adds the clause.
				' Name matches anywhere in BEZ1 ('%x%'), Nachname only as a prefix ('x%'), and
				' Vorname only exactly.
				If f.Name.Length Then
					cmd = String.Concat(cmd, " AND Adresse.BEZ1 LIKE '%", SqlText(f.Name), "%'")
				End If

				If f.Vorname.Length Then
					cmd = String.Concat(cmd, " AND Adresse.RUFNAME='", SqlText(f.Vorname), "'")
				End If

				If f.Nachname.Length Then
					cmd = String.Concat(cmd, " AND Adresse.NACHNAME LIKE '", SqlText(f.Nachname), "%'")
				End If

				' In right mode ParzelleID already filters ParzRechte.PARZELLE_ID, so it is not
				' applied to Parzelle.ID a second time.
				If f.ParzelleID.Length > 0 AndAlso Not selectSubjektDinglicheEigentümer Then
					cmd = String.Concat(cmd, " AND Parzelle.ID='", SqlText(f.ParzelleID), "'")
				End If

				' A Long of 0 counts as False, so a KatasterNr of 0 means no filter. The number is
				' inserted without quotes, e.g. 123 gives " AND Parzelle.PARZNR=123".
				If f.KatasterNr Then
					cmd = String.Concat(cmd, " AND Parzelle.PARZNR=", f.KatasterNr.ToString)
				End If

				If f.GrundbuchNr.Length Then
					cmd = String.Concat(cmd, " AND Parzelle.GBKREISNR='", SqlText(f.GrundbuchNr), "'")
				End If

				If f.ParzelleStrasse.Length Then
					cmd = String.Concat(cmd, " AND Parzelle.BEZ LIKE '", SqlText(f.ParzelleStrasse), "%'")
				End If

				If f.ParzelleHausNr.Length Then
					cmd = String.Concat(cmd, " AND Parzelle.HAUSNR='", SqlText(f.ParzelleHausNr), "'")
				End If

				' MutiertAm and MutiertDurch are compared as exact text with MDATUM and BENUTZER,
				' so the value must be written exactly as it is stored.
				If f.MutiertAm.Length Then
					cmd = String.Concat(cmd, " AND Besitzer.MDATUM='", SqlText(f.MutiertAm), "'")
				End If

				If f.MutiertDurch.Length Then
					cmd = String.Concat(cmd, " AND Besitzer.BENUTZER='", SqlText(f.MutiertDurch), "'")
				End If

				' Status is a three-way text: "true" in any case keeps only current rows, "false"
				' keeps only ended ones, and any other value adds no condition.
				If f.Status.Length Then
					If f.Status.ToLower = "true" Then
						cmd = String.Concat(cmd, " AND Besitzer.GULTIGBIS IN ('-','--')")
					ElseIf f.Status.ToLower = "false" Then
						cmd = String.Concat(cmd, " AND Besitzer.GULTIGBIS NOT IN ('-','--')")
					End If
				End If

				' Sorting by parcel first keeps all rows of one parcel together, ordered by their
				' end-date text and then by address name.
				cmd = String.Concat(cmd, " ORDER BY Besitzer.ID")
				cmd = String.Concat(cmd, ", Besitzer.GULTIGBIS")
				cmd = String.Concat(cmd, ", Adresse.BEZ")

				Return cmd
			End Function


			''' <summary>
			''' Returns ID, ID2 and ADRNREXT of the current rows without LC 'J', either for one
			''' parcel or for a list of parcels. pInRangeParzelleID is inserted verbatim after IN,
			''' so the caller supplies a complete parenthesised list of quoted IDs such as
			''' ('a','b'). When both arguments are empty, every current owner row comes back. Within
			''' a parcel, rows are ordered by SORTBIS descending.
			''' </summary>
			Public Shared Function GetEigentümer(ByVal pParzelleID As String, ByVal connectString As String, Optional ByVal pInRangeParzelleID As String = "") As DataTable
				Dim cmd As String = "SELECT "
				cmd = String.Concat(cmd, "Besitzer.ID")
				cmd = String.Concat(cmd, ", Besitzer.ID2")
				cmd = String.Concat(cmd, ", Adresse.ADRNREXT")
				cmd = String.Concat(cmd, " FROM Besitzer")
				cmd = String.Concat(cmd, " INNER JOIN Adresse ON (Besitzer.ID2=Adresse.ID)")
				cmd = String.Concat(cmd, " WHERE Besitzer.GULTIGBIS IN ('-', '--')")

				' pParzelleID takes precedence; the range is used only when pParzelleID is empty.
				If pParzelleID.Length Then
					cmd = String.Concat(cmd, " AND Besitzer.ID='", SqlText(pParzelleID), "'")
				ElseIf pInRangeParzelleID.Length Then
					cmd = String.Concat(cmd, " AND Besitzer.ID IN ", pInRangeParzelleID)
				End If

				cmd = String.Concat(cmd, " And Besitzer.LC<>'J'")
				cmd = String.Concat(cmd, " Order By Besitzer.ID, Besitzer.SORTBIS Desc")

				Dim dt As DataTable = GetData(cmd, Nothing, connectString, pt)
				Return dt
			End Function


			''' <summary>
			''' Returns ID2 of the current owner row of a parcel as one string. With several current
			''' co-owners, only one of them is reported.
			''' </summary>
			Public Shared ReadOnly Property CurrentEigentümerID(ByVal parzelleID As String, ByVal connectString As String) As String
				Get
					Dim cmd As String = "SELECT ID2 FROM Besitzer"
					cmd = String.Concat(cmd, " WHERE ID='", SqlText(parzelleID), "'")
					cmd = String.Concat(cmd, " AND GULTIGBIS IN ('-', '--')")
					cmd = String.Concat(cmd, " AND LC<>'J'")
					Dim id As String = GetSingleStringValue(cmd, Nothing, connectString, pt)
					Return id
				End Get
			End Property

			''' ----------------------------------------------------------------------------------- 
			''' <summary> 
			''' Wechselt die Eigentümer auf den angegebenen Parzellen. 
			''' </summary> 
			''' <param name="alParzelle">Die betroffenen Parzellen.</param>
			''' <param name="käuferAdressID">Der neue Eigentümer. Kann auch leer sein.</param>
			''' <param name="verkäuferAdressID">
			''' Der alte Eigentümer. Stimmt diese AdressID nicht mit der momentanen EigentümerID in 
			''' der Besitzer-Tabelle überein, so wird nur ein neuen Eigentümer hinzugefügt. 
			''' </param>
			''' <param name="fallID">Die Fall-ID welches den Wechsel bewirkt</param>
			''' <param name="fallZNR">Die Fall-ZNR welches den Wechsel bewirkt</param>
			''' <param name="perDatum">gültig ab</param>
			''' <param name="anteilNenner">MiteigentümerInnen Nenner</param>
			''' <param name="anteilZähler">MiteigentümerInnen Zähler</param>
			''' <param name="benutzerLogin">abmeldename des Benutzers</param>
			''' <param name="connectString">Verbindungstring zur Datenbank</param>
			''' <returns>Fehler als Text</returns>
			''' -----------------------------------------------------------------------------------
			Public Shared Function ChangeEigentümer(ByVal alParzelle() As String, ByVal käuferAdressID As String, ByVal verkäuferAdressID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal perDatum As String, ByVal anteilNenner As Integer, ByVal anteilZähler As Integer, ByVal eigentumsArt As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
				' Applies the single-parcel overload to each entry of alParzelle in array order,
				' skipping Nothing and empty IDs. The first error stops the loop and is returned,
				' while parcels processed before it keep their change. An empty result means every
				' parcel went through.
				Dim i As Integer
				For i = 0 To alParzelle.Length - 1
					Dim parzID As String = alParzelle(i)
					If parzID IsNot Nothing Then
						If parzID.Length Then
							Dim err As String = ChangeEigentümer(parzID, käuferAdressID, verkäuferAdressID, fallID, fallZNR, perDatum, anteilNenner, anteilZähler, eigentumsArt, benutzerLogin, connectString)
							If err.Length Then
								Return err
							End If
						End If
					End If
				Next i
				Return String.Empty
			End Function

			Public Shared Function ChangeEigentümer(ByVal strParzelleID As String, ByVal käuferAdressID As String, ByVal verkäuferAdressID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal perDatum As String, ByVal anteilNenner As Integer, ByVal anteilZähler As Integer, ByVal eigentumsArt As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
				' An empty strParzelleID skips everything and returns String.Empty. Otherwise a
				' non-date perDatum becomes today's date, so that the later CDate calls always
				' receive a valid date.
				If strParzelleID.Length Then
					If Not IsDate(perDatum) Then
						perDatum = Date.Today.ToString("dd.MM.yyyy")
					End If

					Dim result As DbOperationResult

					' An empty seller skips the closing step and only the buyer is added; an empty
					' buyer skips the adding step and only the seller is closed.
					If verkäuferAdressID.Length Then
						If IsExisting(strParzelleID, verkäuferAdressID, connectString) Then
							Dim cmd As String = "UPDATE Besitzer"
							' GULTIGBIS gets the date as dd.MM.yyyy and SORTBIS gets the same date
							' as yyyy.MM.dd, whose text order matches date order. FALLID, ZNR and
							' BEREICH 'HSV' record the case that ended the row.
							cmd = String.Concat(cmd, " SET GULTIGBIS='", CDate(perDatum).ToString("dd.MM.yyyy"), "'")
							cmd = String.Concat(cmd, ", SORTBIS='", CDate(perDatum).ToString("yyyy.MM.dd"), "'")
							cmd = String.Concat(cmd, ", FALLID='", SqlText(fallID), "'")
							' fallZNR is padded on the left to two characters with '0', e.g. "5"
							' becomes "05"; a value of two or more characters stays as it is.
							cmd = String.Concat(cmd, ", ZNR='", SqlText(fallZNR.PadLeft(2, "0")), "'")
							cmd = String.Concat(cmd, ", BEREICH='", "HSV", "'")
							cmd = String.Concat(cmd, " WHERE ID='", SqlText(strParzelleID), "'")
							cmd = String.Concat(cmd, " And ID2='", SqlText(verkäuferAdressID), "'")
							' Only the seller's current row is closed; earlier ended rows of the
							' same pair are left alone.
							cmd = String.Concat(cmd, " And GULTIGBIS In ('-', '--')")
							' The seller's row is already closed when the buyer step below runs,
							' so an error returned from Save comes after this update has taken
							' effect.
							result = ExecuteSqlCommand(cmd, connectString, pt)
							If result.ErrorMessage.Length Then
								Return result.ErrorMessage
							End If
						End If
					End If

					If käuferAdressID.Length Then
						' The buyer step is skipped when the buyer already has a current row, so
						' repeating the same change does not add a second current row.
						If Not IsExisting(strParzelleID, käuferAdressID, connectString) Then
							Dim lEigentümer As New Grundeigentümer.Eigentümer.Item
							lEigentümer.ParzelleID = strParzelleID
							lEigentümer.EigentümerID = käuferAdressID
							lEigentümer.EigentumsArt = eigentumsArt
							lEigentümer.GültigAb = CDate(perDatum).ToString("dd.MM.yyyy")
							lEigentümer.FallID = fallID
							lEigentümer.FallZNR = fallZNR.PadLeft(2, "0")

							' Zero shares are not copied and leave the Item default of 0; Save
							' later clears a Zähler that is above the Nenner to 0/0.
							If anteilNenner Then
								lEigentümer.AnteilNenner = anteilNenner
							End If
							If anteilZähler Then
								lEigentümer.AnteilZähler = anteilZähler
							End If
							Dim err As String = lEigentümer.Save(benutzerLogin, connectString)
							If err.Length Then
								Return err
							End If
						End If
					End If
				End If

				Return String.Empty
			End Function

			''' ----------------------------------------------------------------------------------- 
			''' <summary> 
			''' Ändert die Anteile und Eigentumsart der angegebenen Parzelle für die angegebene AdressID
			''' </summary> 
			''' <param name="strParzelleID">Die betroffene Parzelle.</param>
			''' <param name="strAdressID">Der betroffene Eigentümer.</param>
			''' <param name="fallID">Die Fall-ID welches den Wechsel bewirkt</param>
			''' <param name="fallZNR">Die Fall-ZNR welches den Wechsel bewirkt</param>
			''' <param name="anteilNenner">MiteigentümerInnen Nenner</param>
			''' <param name="anteilZähler">MiteigentümerInnen Zähler</param>
			''' <param name="eigentumsArt">Eigentumsart</param>
			''' <param name="benutzerLogin">abmeldename des Benutzers</param>
			''' <param name="connectString">Verbindungstring zur Datenbank</param>
			''' -----------------------------------------------------------------------------------
			Public Shared Function ChangeEigentum(ByVal strParzelleID As String, ByVal strAdressID As String, ByVal fallID As String, ByVal fallZNR As String, ByVal anteilNenner As Integer, ByVal anteilZähler As Integer, ByVal eigentumsArt As String, ByVal benutzerLogin As String, ByVal connectString As String) As String
				' Rewrites share, ART and case data of the current row of one parcel/address pair.
				' Empty IDs or a missing current row return String.Empty without touching the
				' database, so the caller cannot tell "nothing to change" from success. Shares are
				' written as quoted text, e.g. a Nenner of 2 gives ANTEILNENNER='2'.
				If strParzelleID.Length = 0 Or strAdressID.Length = 0 Then
					Return String.Empty
				End If

				If IsExisting(strParzelleID, strAdressID, connectString) = False Then
					Return String.Empty
				End If

				Dim cmd As String = "Update Besitzer"
				cmd = String.Concat(cmd, " SET ANTEILNENNER='", anteilNenner.ToString, "'")
				cmd = String.Concat(cmd, ", ANTEILZAEHLER='", anteilZähler.ToString, "'")
				cmd = String.Concat(cmd, ", ART='", SqlText(eigentumsArt), "'")
				cmd = String.Concat(cmd, ", FALLID='", SqlText(fallID), "'")
				cmd = String.Concat(cmd, ", ZNR='", SqlText(fallZNR.PadLeft(2, "0")), "'")
				cmd = String.Concat(cmd, ", BEREICH='", "HSV", "'")
				cmd = String.Concat(cmd, " WHERE ID='", SqlText(strParzelleID), "'")
				cmd = String.Concat(cmd, " AND ID2='", SqlText(strAdressID), "'")
				cmd = String.Concat(cmd, " AND GULTIGBIS IN ('-', '--')")
				Dim result As DbOperationResult = ExecuteSqlCommand(cmd, connectString, pt)
				If result.ErrorMessage.Length Then
					Return result.ErrorMessage
				End If
				Return String.Empty
			End Function

			''' <summary>
			''' Ends the current row of a parcel/address pair at pGültigBis, which becomes today's
			''' date when it is not a date. Nothing happens for empty IDs or when no current row
			''' exists. GULTIGBIS stores pGültigBis exactly as passed, while SORTBIS is recomputed
			''' as yyyy.MM.dd.
			''' </summary>
			Public Shared Function SetInaktiv(ByVal pParzelleID As String, ByVal pAdressID As String, ByVal pGültigBis As String, ByVal connectString As String) As String
				If pParzelleID.Length = 0 Or pAdressID.Length = 0 Then
					Return String.Empty
				End If

				If IsExisting(pParzelleID, pAdressID, connectString) = False Then
					Return String.Empty
				End If

				If IsDate(pGültigBis) = False Then
					'Setzt GültigBis auf heute
					pGültigBis = Date.Today.ToString("dd.MM.yyyy")
				End If

				Dim cmd As String = "UPDATE Besitzer"
				cmd = String.Concat(cmd, " SET GULTIGBIS='", SqlText(pGültigBis), "'")
				cmd = String.Concat(cmd, ", SORTBIS='", CDate(pGültigBis).ToString("yyyy.MM.dd"), "'")
				cmd = String.Concat(cmd, " WHERE ID='", SqlText(pParzelleID), "'")
				cmd = String.Concat(cmd, " And ID2='", SqlText(pAdressID), "'")
				cmd = String.Concat(cmd, " And GULTIGBIS In ('-', '--')")
				Dim result As DbOperationResult = ExecuteSqlCommand(cmd, connectString, pt)
				If result.ErrorMessage.Length Then
					Return result.ErrorMessage
				End If
				Return String.Empty
			End Function

			''' <summary>
			''' Reopens an ended row identified by its exact GULTIGBIS text. If the pair already has
			''' a current row, the ended row is deleted instead, so the pair keeps a single current
			''' row. Otherwise that row gets '-' in both GULTIGBIS and SORTBIS. A pGültigBis that
			''' differs from the stored text matches no row in either branch.
			''' </summary>
			Public Shared Function SetAktiv(ByVal pParzelleID As String, ByVal pAdressID As String, ByVal pGültigBis As String, ByVal connectString As String) As String
				If pParzelleID.Length = 0 Or pAdressID.Length = 0 Then
					Return String.Empty
				End If

				If IsExisting(pParzelleID, pAdressID, connectString) Then
					Dim cmd As String = "DELETE FROM Besitzer"
					cmd = String.Concat(cmd, " WHERE ID='", SqlText(pParzelleID), "'")
					cmd = String.Concat(cmd, " And ID2='", SqlText(pAdressID), "'")
					cmd = String.Concat(cmd, " And GULTIGBIS='", SqlText(pGültigBis), "'")
					Dim result As DbOperationResult = ExecuteSqlCommand(cmd, connectString, pt)
					If result.ErrorMessage.Length Then
						Return result.ErrorMessage
					End If
				Else
					Dim cmd As String = "UPDATE Besitzer"
					cmd = String.Concat(cmd, " SET GULTIGBIS='-', SORTBIS='-'")
					cmd = String.Concat(cmd, " WHERE ID='", SqlText(pParzelleID), "'")
					cmd = String.Concat(cmd, " And ID2='", SqlText(pAdressID), "'")
					cmd = String.Concat(cmd, " And GULTIGBIS='", SqlText(pGültigBis), "'")
					Dim result As DbOperationResult = ExecuteSqlCommand(cmd, connectString, pt)
					If result.ErrorMessage.Length Then
						Return result.ErrorMessage
					End If
				End If

				Return String.Empty
			End Function


			''' <summary>
			''' Checks whether Besitzer holds a row for the parcel and address. By default only a
			''' current row counts; with pIncludeBisherigeEigentümer, ended rows count too. Rows
			''' with LC 'J' never count. The result is True when the query returns a non-empty LC
			''' value. This check guards ChangeEigentümer, ChangeEigentum, SetInaktiv and SetAktiv.
			''' </summary>
			Public Shared ReadOnly Property IsExisting(ByVal parzelleID As String, ByVal besitzerID As String, ByVal connectString As String, Optional ByVal pIncludeBisherigeEigentümer As Boolean = False) As Boolean
				Get
					Dim cmd As String = "SELECT LC FROM Besitzer"
					cmd = String.Concat(cmd, " WHERE ID='", SqlText(parzelleID), "'")
					cmd = String.Concat(cmd, " AND ID2='", SqlText(besitzerID), "'")

					If pIncludeBisherigeEigentümer = False Then
						cmd = String.Concat(cmd, " And GULTIGBIS In ('-', '--')")
					End If

					cmd = String.Concat(cmd, " And LC<>'J'")

					Dim lc As String = GetSingleStringValue(cmd, Nothing, connectString, pt)

					If lc.Length Then
						Return True
					Else
						Return False
					End If
				End Get
			End Property

			''' <summary>
			''' Removes all owner rows of a parcel, or only those of one address, current and ended
			''' alike. ParzRechte rows with the parcel as UNTER_ID, and with the address if one is
			''' given, are deleted first, and an error there stops before Besitzer is touched. The
			''' result is the DataLayer error text, empty on success.
			''' </summary>
			Public Shared Function DeleteItems(ByVal parzelleID As String, ByVal connectString As String, Optional ByVal pAdressID As String = "", Optional ByVal pDeleteAnprechperson As Boolean = False) As String
				Dim res() As String = Karteien.Grundeigentümer.Rechte.Delete(parzelleID, pAdressID, connectString)
				' Rechte.Delete puts its message for the user in element 0; a non-empty one
				' becomes the whole result.
				If res(0).Length Then
					Return res(0)
				End If

				Dim cmd As String = "DELETE FROM Besitzer"
				cmd = String.Concat(cmd, " WHERE ID='", SqlText(parzelleID), "'")

				' With no address, every owner row of the parcel is removed, except rows with ART
				' 'Ansprechpartner' when pDeleteAnprechperson is False. With an address, the flag
				' has no effect.
				If pAdressID.Length = 0 Then
					'den Ansprechpartner nur löschen, wenn ausdrücklich verlangt
					If pDeleteAnprechperson = False Then
						cmd = String.Concat(cmd, " AND ART<>'Ansprechpartner'")
					End If
				Else
					cmd = String.Concat(cmd, " AND ID2='", SqlText(pAdressID), "'")
				End If

				Dim result As DbOperationResult = ExecuteSqlCommand(cmd, connectString, pt)
				Return result.ErrorMessage
			End Function

			''' <summary>
			''' Deletes the single Besitzer row identified by parcel, address and GULTIGBIS, after
			''' removing the ParzRechte rows of that pair. The result has two elements: element 0
			''' holds a message for the user and element 1 the database error, and both stay empty
			''' on success.
			''' </summary>
			Public Shared Function Delete(ByVal pParzelleID As String, ByVal pAdresseID As String, ByVal pGültigBis As String, ByVal connectString As String) As String()
				Dim errMsg() As String = {"", ""}

				If pParzelleID.Length = 0 Then
					errMsg(0) = "Besitzer: Parzelle ID nicht definiert."
					Return errMsg
				End If

				If pAdresseID.Length = 0 Then
					errMsg(0) = "Besitzer: ID2 für Parzelle " & pParzelleID & " nicht definiert."
					Return errMsg
				End If

				errMsg = Karteien.Grundeigentümer.Rechte.Delete(pParzelleID, pAdresseID, connectString)
				If errMsg(0).Length Then
					Return errMsg
				End If

				' A pGültigBis that is not a date becomes "-", so the call targets the current row
				' of the pair.
				If IsDate(pGültigBis) = False Then
					pGültigBis = "-"
				End If

				' The key columns match those that Item.Save uses, so the same three values
				' address the same row in both methods.
				Dim selectColumnNames() As String = New String() {"ID", "ID2", "GULTIGBIS"}
				Dim selectColumnValues() As String = New String() {pParzelleID, pAdresseID, pGültigBis}
				Dim result As gecko.runtime.DataLayer.DbOperationResult = gecko.runtime.DataLayer.DeleteRow(cTableName, selectColumnNames, selectColumnValues, connectString, pt)
				If result.ErrorMessage.Length Then
					errMsg(0) = "Grundeigentümer auf Parzelle " & pParzelleID & " konnte in der Datenbank nicht gelöscht werden."
					errMsg(1) = result.ErrorMessage
				End If

				Return errMsg
			End Function

			''' <summary>
			''' Holds the criteria for SqlSelectCommand. Each string defaults to "" and KatasterNr
			''' to 0, and these defaults mean "not set". A filter left entirely at its defaults
			''' triggers the TOP (1000) cap. No field may be set to Nothing, because its .Length is
			''' read.
			''' </summary>
			Public Class SelectFilter

				Public Name As String = ""
				Public Vorname As String = ""
				Public Nachname As String = ""
				''' <summary>
				''' Nothing assigned to a Long is 0, the value that SqlSelectCommand treats as no
				''' cadastral filter.
				''' </summary>
				Public KatasterNr As Long = Nothing
				Public GrundbuchNr As String = ""
				Public ParzelleID As String = ""
				Public ParzelleStrasse As String = ""
				Public ParzelleHausNr As String = ""
				Public Status As String = ""
				Public MutiertAm As String = ""
				Public MutiertDurch As String = ""

			End Class
			''' <summary>
			''' Represents one Besitzer row with owner and parcel address data for display, plus the
			''' writable fields that Save stores back. An Item built from a DataRow expects the
			''' column set produced by Items.Read. The read-only address and mutation fields are
			''' filled only that way.
			''' </summary>
			Public Class Item

				Private _parzelleID As String = ""
				Private _adresseID As String = ""
				''' <summary>
				''' Nothing on an Integer is 0, and 0 is what Save and the display helpers treat as
				''' no share.
				''' </summary>
				Private _anteilZähler As Integer = Nothing
				Private _anteilNenner As Integer = Nothing

				Private _eigentumsArt As String = ""
				Private _gültigAb As String = ""
				Private _gültigBis As String = ""

				Private _objektAdresse As String = ""
				Private _eigentümerName As String = ""
				Private _eigentümerNameZusatz As String = ""
				Private _eigentümerStrasse As String = ""
				Private _eigentümerPLZ As String = ""
				Private _eigentümerOrt As String = ""

				Private _fallID As String = ""
				Private _fallZNR As String = ""
				Private _fallBEREICH As String = "HSV"

				Property ParzelleID() As String
					Get
						Return _parzelleID
					End Get
					Set(ByVal value As String)
						_parzelleID = value
					End Set
				End Property

				Property EigentümerID() As String
					Get
						Return _adresseID
					End Get
					Set(ByVal value As String)
						_adresseID = value
					End Set
				End Property

				Property AnteilZähler() As Integer
					Get
						Return _anteilZähler
					End Get
					Set(ByVal value As Integer)
						_anteilZähler = value
					End Set
				End Property

				Property AnteilNenner() As Integer
					Get
						Return _anteilNenner
					End Get
					Set(ByVal value As Integer)
						_anteilNenner = value
					End Set
				End Property

				Property EigentumsArt() As String
					Get
						Return _eigentumsArt
					End Get
					Set(ByVal value As String)
						_eigentumsArt = value
					End Set
				End Property


				Property GültigBis() As String
					Get
						Return _gültigBis
					End Get
					Set(ByVal value As String)
						_gültigBis = value
					End Set
				End Property

				Property GültigAb() As String
					Get
						Return _gültigAb
					End Get
					Set(ByVal value As String)
						_gültigAb = value
					End Set
				End Property

				ReadOnly Property ObjektAdresse() As String
					Get
						Return _objektAdresse
					End Get
				End Property

				ReadOnly Property EigentümerName() As String
					Get
						Return _eigentümerName
					End Get
				End Property

				ReadOnly Property EigentümerNameZusatz() As String
					Get
						Return _eigentümerNameZusatz
					End Get
				End Property

				ReadOnly Property EigentümerStrasse() As String
					Get
						Return _eigentümerStrasse
					End Get
				End Property

				ReadOnly Property EigentümerPLZ() As String
					Get
						Return _eigentümerPLZ
					End Get
				End Property

				ReadOnly Property EigentümerOrt() As String
					Get
						Return _eigentümerOrt
					End Get
				End Property

				Property FallID() As String
					Get
						Return _fallID
					End Get
					Set(ByVal value As String)
						_fallID = value
					End Set
				End Property

				Property FallZNR() As String
					Get
						Return _fallZNR
					End Get
					Set(ByVal value As String)
						_fallZNR = value
					End Set
				End Property

				Private _mutiertAm As String = ""
				ReadOnly Property MutiertAm() As String
					Get
						Return _mutiertAm
					End Get
				End Property
				Private _mutiertDurch As String = ""
				ReadOnly Property MutiertDurch() As String
					Get
						Return _mutiertDurch
					End Get
				End Property

				Sub New()

				End Sub

				Sub New(ByVal dr As DataRow)
					' Every column is read at once, and a column missing from the row makes the
					' DataRow indexer throw.
					CollectData(dr)
				End Sub

				Private Sub CollectData(ByVal dr As DataRow)
					Me._parzelleID = Format.ToString(dr("ID"))
					Me._adresseID = Format.ToString(dr("ID2"))

					Me._gültigAb = Format.ToString(dr("GULTIGVON"))
					Me._gültigBis = Format.ToString(dr("GULTIGBIS"))

					Me._eigentumsArt = Format.ToString(dr("ART"))

					Me._anteilZähler = Validation.ToInteger(dr("ANTEILZAEHLER"))
					Me._anteilNenner = Validation.ToInteger(dr("ANTEILNENNER"))

					' Parcel street and house number are joined with one space, e.g. "S" and "3"
					' become "S 3"; without a house number the text ends in a space.
					Me._objektAdresse = Format.ToString(dr("OBJEKTADRESSE")) & " " & Format.ToString(dr("HAUSNR"))
					Me._eigentümerName = Format.ToString(dr("BEZ1"))
					Me._eigentümerNameZusatz = Format.ToString(dr("BEZ2"))

					Me._eigentümerStrasse = Format.ToString(dr("STRASSE"))
					Me._eigentümerPLZ = Format.ToString(dr("PLZ"))
					Me._eigentümerOrt = Format.ToString(dr("ORT"))

					Me._mutiertAm = Format.ToString(dr("MDATUM"))
					Me._mutiertDurch = Format.ToString(dr("BENUTZER"))

				End Sub

				''' <summary>
				''' Writes this item to Besitzer through DataLayer.UpdateRow, keyed on ID, ID2 and
				''' GULTIGBIS and stamped with benutzerID; ChangeEigentümer relies on it to record a
				''' buyer who has no current row yet. An empty ParzelleID or EigentümerID returns a
				''' message without writing; otherwise the DataLayer error text comes back, empty on
				''' success. Save also normalises the item's own fields (ZNR, shares, GültigBis), so
				''' the object differs afterwards.
				''' </summary>
				Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
					If Me._parzelleID.Length = 0 Then
						Return "Besitzer: ID Parzelle nicht definiert"
					End If

					If Me._adresseID.Length = 0 Then
						Return "Besitzer: ID2 bei Parzelle " & Me._parzelleID & " nicht definiert"
					End If

					' A missing case line number is stored as "00", the same two-digit form that
					' ChangeEigentümer produces by padding.
					If Me._fallZNR.Length = 0 Then
						Me._fallZNR = "00"
					End If

					' A share such as 3/2 is not rejected: both parts become 0, so the row is
					' stored without a share.
					If Me._anteilZähler > Me._anteilNenner Then
						'Was ist wenn der Client falsch rechnet?
						Me._anteilZähler = Nothing
						Me._anteilNenner = Nothing
					End If

					Dim selectColumnNames(), selectColumnValues(), updateColumnNames(), updateColumnValues(), dbSortBis As String
					Dim result As gecko.runtime.DataLayer.DbOperationResult

					dbSortBis = ""

					' An empty or non-date GültigBis becomes "-", which makes the row a current
					' one with an empty SORTBIS. A real date is kept, and SORTBIS gets it as
					' yyyy.MM.dd.
					If Me._gültigBis.Length = 0 Then
						Me._gültigBis = "-"
					Else
						If IsDate(Me._gültigBis) = False Then
							Me._gültigBis = "-"
						Else
							Dim d As Date = CDate(Me._gültigBis)
							dbSortBis = d.ToString("yyyy.MM.dd")
						End If
					End If

					' GULTIGBIS belongs to the key, so a current row ("-") and an ended row of the
					' same pair are different rows.
					selectColumnNames = New String() {"ID", "ID2", "GULTIGBIS"}
					selectColumnValues = New String() {Me._parzelleID, Me._adresseID, Me._gültigBis}

					Dim i As Integer
					updateColumnNames = New String() {}
					updateColumnValues = New String() {}
					' The array size follows FallID. With a case ID, i is 3 and ReDim(3 + 4) gives
					' indexes 0 to 7, for the five base columns plus FALLID, ZNR and BEREICH.
					' Without one, i is -1 and ReDim(-1 + 5) gives 0 to 4, for the base columns
					' only. Names and values must keep the same index order.
					If Me.FallID.Length Then
						i = 3
						ReDim updateColumnNames(i + 4)
						ReDim updateColumnValues(i + 4)
					Else
						i = -1
						ReDim updateColumnNames(i + 5)
						ReDim updateColumnValues(i + 5)
					End If

					updateColumnNames(0) = "ANTEILZAEHLER"
					updateColumnNames(1) = "ANTEILNENNER"
					updateColumnNames(2) = "GULTIGVON"
					updateColumnNames(3) = "ART"
					updateColumnNames(4) = "SORTBIS"

					If Me._fallID.Length Then
						updateColumnNames(5) = "FALLID"
						updateColumnNames(6) = "ZNR"
						updateColumnNames(7) = "BEREICH"
					End If

					updateColumnValues(0) = Me._anteilZähler.ToString
					updateColumnValues(1) = Me._anteilNenner.ToString
					updateColumnValues(2) = Me._gültigAb
					updateColumnValues(3) = Me._eigentumsArt
					updateColumnValues(4) = dbSortBis

					If Me._fallID.Length Then
						updateColumnValues(5) = Me._fallID
						updateColumnValues(6) = Me._fallZNR
						' BEREICH is always written as the literal "HSV" whenever case data is
						' present.
						updateColumnValues(7) = "HSV"
					End If

					result = gecko.runtime.DataLayer.UpdateRow(cTableName, _
															   selectColumnNames, _
															   selectColumnValues, _
															   updateColumnNames, _
															   updateColumnValues, _
															   benutzerID, _
															   connectString, pt)
					Return result.ErrorMessage
				End Function

			End Class
			''' -----------------------------------------------------------------------------------
			''' <summary>
			''' Auflistung von Eigentumsrechte
			''' </summary>
			''' -----------------------------------------------------------------------------------
			Public Class Items

				''' <summary>
				''' Backing collection, created empty by the constructor; Read appends to it, and
				''' List can replace it.
				''' </summary>
				Private _items As ItemsCollection

				Sub New()
					Me._items = New ItemsCollection
				End Sub

				Property List() As ItemsCollection
					Get
						Return Me._items
					End Get
					Set(ByVal value As ItemsCollection)
						Me._items = value
					End Set
				End Property

				''' <summary>
				''' Loads Besitzer rows without LC 'J', joined to their address and parcel, and
				''' appends one Item per row to List. With onlyAktive, only current rows are loaded.
				''' filter is appended verbatim after AND, so it must be a complete SQL condition
				''' over Besitzer, Adresse or Parzelle columns, with its own quoting. The list is
				''' not cleared first, so repeated calls accumulate rows.
				''' </summary>
				Public Sub Read(ByVal onlyAktive As Boolean, _
					 ByVal filter As String, _
					 ByVal connectString As String)

					Dim dt As DataTable
					Dim orderBy As String
					orderBy = "Besitzer.ID, Besitzer.SORTBIS Desc"

					' These columns are exactly the ones that Item.CollectData reads, so a change
					' to the SELECT needs a matching change there.
					Dim cmd As String = "SELECT Besitzer.*, "
					cmd = String.Concat(cmd, "Adresse.BEZ1, Adresse.BEZ2, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, ")
					cmd = String.Concat(cmd, "Parzelle.BEZ As OBJEKTADRESSE, Parzelle.HAUSNR")
					cmd = String.Concat(cmd, " FROM Besitzer")
					cmd = String.Concat(cmd, " INNER JOIN Adresse ON (Besitzer.ID2=Adresse.ID)")
					cmd = String.Concat(cmd, " INNER JOIN Parzelle ON (Besitzer.ID=Parzelle.ID)")
					cmd = String.Concat(cmd, " WHERE Besitzer.LC<>'J'")

					If onlyAktive Then
						cmd = String.Concat(cmd, " AND Besitzer.GULTIGBIS IN ('-', '--')")
					End If

					If filter.Length Then
						cmd = String.Concat(cmd, " AND ", filter)
					End If

					cmd = String.Concat(cmd, " Order By ", orderBy)

					dt = gecko.runtime.DataLayer.GetData(cmd, Nothing, connectString, pt)
					' When GetData delivers no table, the list stays as it was.
					If dt IsNot Nothing Then
						Dim dr As DataRow
						For Each dr In dt.Rows
							Dim item As New Grundeigentümer.Eigentümer.Item(dr)
							Me.List.Add(item)
						Next dr
					End If

				End Sub


			End Class
			''' -----------------------------------------------------------------------------------
			''' <summary>
			''' Auflistung von Eigentumsrechte
			''' </summary>
			''' -----------------------------------------------------------------------------------
			Public Class ItemsCollection

				Inherits CollectionBase

				''' <summary>
				''' Typed indexer over the CollectionBase list; stored elements come back as
				''' Eigentümer.Item.
				''' </summary>
				Default Public Property Item(ByVal index As Integer) As Eigentümer.Item
					Get
						Return MyBase.List.Item(index)
					End Get
					Set(ByVal value As Eigentümer.Item)
						MyBase.List.Item(index) = value
					End Set
				End Property

				''' <summary>
				''' Add is Friend, so only code in this assembly can add items. It returns the index
				''' of the new element.
				''' </summary>
				Friend Function Add(ByVal value As Eigentümer.Item) As Integer
					Return MyBase.List.Add(value)
				End Function

			End Class

			''' <summary>
			''' Column names of Besitzer as constants. The private Dummy field exists because a VB
			''' Structure must declare at least one instance member.
			''' </summary>
			Structure DefTbl
				Private Dummy As String
				Const ParzID As String = "ID"
				Const AdressID As String = "ID2"
				Const SubjektID As String = "ADRNREXT"
				Const ART As String = "ART"
				Const ANTEILZAEHLER As String = "ANTEILZAEHLER"
				Const ANTEILNENNER As String = "ANTEILNENNER"
				Const FALLID As String = "FALLID"
				Const ZNR As String = "ZNR"
				Const BEREICH As String = "BEREICH"
				Const GULTIGVON As String = "GULTIGVON"
				Const GULTIGBIS As String = "GULTIGBIS"
				Const MDATUM As String = "MDATUM"
				Const BENUTZER As String = "BENUTZER"
			End Structure

		End Class

		''' <summary>
		''' Works on ParzRechte, where a row links the parcel that holds a right (PARZELLE_ID) to an
		''' owner row: UNTER_ID and ADRESSE_ID match Besitzer.ID and Besitzer.ID2, and UEBER_ID
		''' holds a further parcel ID that is shown in paths and share texts.
		''' </summary>
		Public Class Rechte

			Private Const cTableName As String = "ParzRechte"

			''' <summary>
			''' Returns True when the query on rows with this PARZELLE_ID yields a non-empty LC
			''' value. Unlike the other reads here, rows with LC 'J' are not excluded.
			''' </summary>
			Public Shared Function HasItems(ByVal pParzelleID As String, ByVal connectString As String) As Boolean
				Dim cmd As String = "SELECT LC FROM ParzRechte"
				cmd = String.Concat(cmd, " WHERE PARZELLE_ID='", SqlText(pParzelleID), "'")

				Dim lc As String = GetSingleStringValue(cmd, Nothing, connectString, pt)

				If lc.Length Then
					Return True
				Else
					Return False
				End If
			End Function


			''' <summary>
			''' Describes, as a text path, how parzelleID relates to kontaktID's right. For each row
			''' with UNTER_ID parzelleID and ADRESSE_ID kontaktID, it builds
			''' PARZELLE_ID-&gt;UEBER_ID-&gt;parzelleID and collapses equal neighbours. For parcel
			''' "C", a row ("A", "B") gives "A-&gt;B-&gt;C" and a row ("C", "C") gives "C". Each row
			''' overwrites the previous text, so the last row wins. With no row, the result comes
			''' from Karteien.Parzelle.ResolveParzelleUndGrundbuchNr.
			''' </summary>
			Public Shared Function GetRechteStruktur1(ByVal parzelleID As String, _
			  ByVal kontaktID As String, _
			  ByVal connectString As String, _
			  Optional ByVal params As Mandant.CurrentParameter = Nothing, _
			  Optional ByVal grundbuchKreise As DataTable = Nothing) As String

				Dim sParzGesucht As String = ""
				Dim cmd As String
				Dim dt As DataTable
				Dim dr As DataRow
				Dim parzOben As String
				Dim parzUnten As String

				'Definiere hier die Suchkriterien
				cmd = "SELECT PARZELLE_ID, UEBER_ID FROM ParzRechte"
				cmd = String.Concat(cmd, " WHERE UNTER_ID='", SqlText(parzelleID), "'")
				cmd = String.Concat(cmd, " And ADRESSE_ID='", SqlText(kontaktID), "'")
				dt = GetData(cmd, Nothing, connectString, pt)
				If dt IsNot Nothing Then
					For Each dr In dt.Rows
						parzOben = Format.ToString(dr("PARZELLE_ID"))
						parzUnten = Format.ToString(dr("UEBER_ID"))
						If parzOben = parzUnten Then
							sParzGesucht = parzUnten
						Else
							sParzGesucht = parzOben & "->" & parzUnten
						End If

						If parzUnten <> parzelleID Then
							sParzGesucht = String.Concat(sParzGesucht, "->", parzelleID)
						End If
					Next dr
				End If

				If sParzGesucht.Length Then
					Return sParzGesucht
				Else
					Return Karteien.Parzelle.ResolveParzelleUndGrundbuchNr(parzelleID, params, grundbuchKreise)
				End If

			End Function


			''' <summary>
			''' Deletes the rights that a parcel holds, matched on PARZELLE_ID, whereas Delete
			''' matches the UNTER_ID side.
			''' </summary>
			Public Shared Function DeleteItems(ByVal parzelleID As String, ByVal connectString As String) As String
				Dim cmd As String = "DELETE FROM ParzRechte"
				cmd = String.Concat(cmd, " WHERE PARZELLE_ID='", SqlText(parzelleID), "'")
				Dim result As DbOperationResult = ExecuteSqlCommand(cmd, connectString, pt)
				Return result.ErrorMessage
			End Function

			''' <summary>
			''' Removes right rows whose UNTER_ID is the given parcel, either for one ADRESSE_ID or,
			''' when pAdressID is empty, for all addresses. The result is a two-element array:
			''' element 0 holds a message for the user and element 1 the database error, both empty
			''' on success. Eigentümer.DeleteItems and Eigentümer.Delete call this before they touch
			''' Besitzer.
			''' </summary>
			Public Shared Function Delete(ByVal pParzelleUnterID As String, ByVal pAdressID As String, ByVal connectString As String) As String()
				Dim errMsg() As String = {"", ""}

				If pParzelleUnterID.Length = 0 Then
					errMsg(0) = "Miteigentum: UNTER_ID nicht definiert."
					Return errMsg
				End If

				Dim selectColumnNames(), selectColumnValues() As String
				selectColumnNames = New String() {"UNTER_ID", "ADRESSE_ID"}
				selectColumnValues = New String() {pParzelleUnterID, pAdressID}
				' The two-column key narrows the delete to one address; the one-column key removes
				' every right with this UNTER_ID.
				If pAdressID.Length = 0 Then
					'Löscht alle Miteigentümer gleichzeitig
					selectColumnNames = New String() {"UNTER_ID"}
					selectColumnValues = New String() {pParzelleUnterID}
				End If

				Dim result As gecko.runtime.DataLayer.DbOperationResult =
				gecko.runtime.DataLayer.DeleteRow(
					cTableName,
					selectColumnNames,
					selectColumnValues,
					connectString, pt
				)
				If result.ErrorMessage.Length Then
					errMsg(0) = "Miteigentum konnte in der Datenbank nicht gelöscht werden."
					errMsg(1) = result.ErrorMessage
				End If

				Return errMsg
			End Function

			''' <summary>
			''' Represents one ParzRechte row. Save keys it on PARZELLE_ID, UEBER_ID, UNTER_ID and
			''' ADRESSE_ID, so these four identify a right, while ID, type and shares are the values
			''' that get updated.
			''' </summary>
			Public Class Item

				Private _id As String = ""
				Private _parzelleID As String = ""
				Private _überID As String = ""
				Private _unterID As String = ""
				Private _adresseID As String = ""

				Private _eigentumsArt As String = ""
				Private _anteilZähler As Integer = Nothing
				Private _anteilNenner As Integer = Nothing

				Property ID() As String
					Get
						Return _id
					End Get
					Set(ByVal value As String)
						_id = value
					End Set
				End Property

				Property ParzelleID() As String
					Get
						Return _parzelleID
					End Get
					Set(ByVal value As String)
						_parzelleID = value
					End Set
				End Property

				Property ParzelleÜber_ID() As String
					Get
						Return _überID
					End Get
					Set(ByVal value As String)
						_überID = value
					End Set
				End Property

				Property ParzelleUnter_ID() As String
					Get
						Return _unterID
					End Get
					Set(ByVal value As String)
						_unterID = value
					End Set
				End Property

				Property AdressID() As String
					Get
						Return _adresseID
					End Get
					Set(ByVal value As String)
						_adresseID = value
					End Set
				End Property

				Property EigentumsArt() As String
					Get
						Return _eigentumsArt
					End Get
					Set(ByVal value As String)
						_eigentumsArt = value
					End Set
				End Property

				Property AnteilZähler() As Integer
					Get
						Return _anteilZähler
					End Get
					Set(ByVal value As Integer)
						_anteilZähler = value
					End Set
				End Property

				Property AnteilNenner() As Integer
					Get
						Return _anteilNenner
					End Get
					Set(ByVal value As Integer)
						_anteilNenner = value
					End Set
				End Property

				Sub New()
				End Sub

				''' <summary>
				''' Built from an IDataReader positioned on a row; the reader must expose every
				''' column that CollectData reads.
				''' </summary>
				Sub New(ByVal dr As IDataReader)
					CollectData(dr)
				End Sub

				Private Sub CollectData(ByVal dr As IDataReader)
					Me._id = Format.ToString(dr("ID"))
					Me._parzelleID = Format.ToString(dr("PARZELLE_ID"))
					Me._überID = Format.ToString(dr("UEBER_ID"))
					Me._unterID = Format.ToString(dr("UNTER_ID"))
					Me._adresseID = Format.ToString(dr("ADRESSE_ID"))
					Me._eigentumsArt = Format.ToString(dr("EIGENTUMSART"))
					Me._anteilZähler = Validation.ToInteger(dr("ANTEILZAEHLER"))
					Me._anteilNenner = Validation.ToInteger(dr("ANTEILNENNER"))

				End Sub

				''' <summary>
				''' Rejects a missing PARZELLE_ID, UEBER_ID or UNTER_ID, and a Zähler above the
				''' Nenner (e.g. 3/2), with a message instead of adjusting the share as
				''' Eigentümer.Item.Save does. Both shares at 0 pass, since 0 &gt; 0 is False. The
				''' DataLayer error text is returned, empty on success.
				''' </summary>
				Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
					If Me._parzelleID.Length = 0 Then
						Return "ParzRechte: ID nicht definiert"
					End If

					If Me._überID.Length = 0 Then
						Return "ParzRechte: UEBER_ID nicht definiert"
					End If

					If Me._unterID.Length = 0 Then
						Return "ParzRechte: UNTER_ID nicht definiert"
					End If

					If Me._anteilZähler > Me._anteilNenner Then
						Return "Eigentumsanteil: Zähler grösser als Nenner [Grundstück: " & Me._parzelleID & ", Kontakt: " & Me._adresseID & "]"
					End If

					' An empty ID is filled with a new GUID before writing, and the object keeps
					' that ID afterwards.
					If Me._id.Length = 0 Then
						Me._id = gecko.runtime.FormatValue.NewGUID()
					End If

					Dim selectColumnNames(), selectColumnValues(), updateColumnNames(), updateColumnValues() As String

					'SelectionRow
					selectColumnNames = New String() {"PARZELLE_ID", "UEBER_ID", "UNTER_ID", "ADRESSE_ID"}
					selectColumnValues = New String() {Me._parzelleID, Me._überID, Me._unterID, Me._adresseID}

					updateColumnNames = New String() {"ID", "EIGENTUMSART", "ANTEILZAEHLER", "ANTEILNENNER"}
					updateColumnValues = New String() {Me._id, Me._eigentumsArt, Me._anteilZähler.ToString, Me._anteilNenner.ToString}

					Dim result As gecko.runtime.DataLayer.DbOperationResult
					result = gecko.runtime.DataLayer.UpdateRow(cTableName, _
															   selectColumnNames, _
															   selectColumnValues, _
															   updateColumnNames, _
															   updateColumnValues, _
															   benutzerID, _
															   connectString, pt)
					Return result.ErrorMessage
				End Function

			End Class

			Structure DefTbl
				Private Dummy As String
				Const ID As String = "ID"
				Const PARZELLE_ID As String = "PARZELLE_ID"
				Const UEBER_ID As String = "UEBER_ID"
				Const UNTER_ID As String = "UNTER_ID"
				Const ADRESSE_ID As String = "ADRESSE_ID"

				Const EIGENTUMSART As String = "EIGENTUMSART"
				Const ANTEILZAEHLER As String = "ANTEILZAEHLER"
				Const ANTEILNENNER As String = "ANTEILNENNER"
			End Structure

		End Class

		''' <summary>
		''' Represents one display row for either a Besitzer row (direct owner) or a ParzRechte row
		''' (ownership by way of a right), chosen by the constructor flag. Properties format shares
		''' and addresses and hide name and share for DefKontaktID. Only the Besitzer form fills
		''' GültigAb and GültigBis; only the ParzRechte form fills the parcel share and
		''' HatGrundstückRechte.
		''' </summary>
		Public Class Item

			Private _hatGrundstückRechte As Boolean = False
			Private _parzelleID As String = ""
			Private _objektAdresse As String = ""
			Private _adresseID As String = ""

			Private _eigentumsArt As String = ""

			''' <summary>
			''' 0 stands for no share, and the share properties return "" when either part is 0.
			''' </summary>
			Private _eigentümerAnteilZähler As Integer = Nothing
			Private _eigentümerAnteilNenner As Integer = Nothing
			Private _eigentümerName As String = ""
			Private _eigentümerNameZusatz As String = ""
			Private _eigentümerStrasse As String = ""
			Private _eigentümerPLZ As String = ""
			Private _eigentümerOrt As String = ""

			Private _gültigAb As String = ""
			Private _gültigBis As String = ""

			Private _fallID As String = ""
			Private _fallZNR As String = ""
			Private _fallBEREICH As String = "HSV"

			Private _überID As String = ""
			Private _unterID As String = ""
			''' <summary>
			''' The right's own share from ParzRechte, kept apart from the owner's share in
			''' Besitzer.
			''' </summary>
			Private _anteilGrundstückAnZähler As Integer = Nothing
			Private _anteilGrundstückAnNenner As Integer = Nothing

			ReadOnly Property HatGrundstückRechte() As Boolean
				Get
					Return _hatGrundstückRechte
				End Get
			End Property

			ReadOnly Property ParzelleID() As String
				Get
					Return _parzelleID
				End Get
			End Property

			ReadOnly Property ObjektAdresse() As String
				Get
					Return _objektAdresse
				End Get
			End Property

			ReadOnly Property EigentümerID() As String
				Get
					Return _adresseID
				End Get
			End Property

			ReadOnly Property EigentumsArt() As String
				Get
					Return _eigentumsArt
				End Get
			End Property

			ReadOnly Property EigentümerAnteilZähler() As Integer
				Get
					Return _eigentümerAnteilZähler
				End Get
			End Property

			ReadOnly Property EigentümerAnteilNenner() As Integer
				Get
					Return _eigentümerAnteilNenner
				End Get
			End Property

			''' <summary>
			''' Gives the owner share as "Zähler/Nenner", e.g. 1 and 4 give "1/4". It is "" for
			''' DefKontaktID or when either part is 0; Nothing compares as 0 for an Integer.
			''' </summary>
			ReadOnly Property EigentümerAnteil() As String
				Get
					Dim anteil As String = ""

					If _adresseID <> DefKontaktID And _
					   _eigentümerAnteilZähler <> Nothing And _
					   _eigentümerAnteilNenner <> Nothing Then
						anteil = String.Concat(_eigentümerAnteilZähler.ToString, _
											   "/", _
											   _eigentümerAnteilNenner.ToString)
					End If

					Return anteil
				End Get
			End Property

			ReadOnly Property EigentümerName() As String
				Get
					' The name is hidden for the DefKontaktID address; the other address
					' properties still return its data.
					If Me._adresseID = DefKontaktID Then
						Return ""
					Else
						Return _eigentümerName
					End If
				End Get
			End Property

			ReadOnly Property EigentümerNameZusatz() As String
				Get
					Return _eigentümerNameZusatz
				End Get
			End Property

			''' <summary>
			''' Joins street, postcode and place. With a postcode the result is "S, P O", with only
			''' a place "S, O", and otherwise just the street. An empty street still leaves the
			''' leading ", ".
			''' </summary>
			ReadOnly Property EigentümerAdresse() As String
				Get
					Dim adr As String
					adr = Me._eigentümerStrasse
					If Me._eigentümerPLZ.Length Then
						adr = String.Concat(adr, ", ", _eigentümerPLZ, " ", _eigentümerOrt)
					ElseIf Me._eigentümerOrt.Length Then
						adr = String.Concat(adr, ", ", _eigentümerOrt)
					End If
					Return adr
				End Get
			End Property

			ReadOnly Property EigentümerAdresseStrasse() As String
				Get
					Return _eigentümerStrasse
				End Get
			End Property

			ReadOnly Property EigentümerAdressePLZ() As String
				Get
					Return _eigentümerPLZ
				End Get
			End Property

			ReadOnly Property EigentümerAdresseOrt() As String
				Get
					Return _eigentümerOrt
				End Get
			End Property

			ReadOnly Property GültigBis() As String
				Get
					Return _gültigBis
				End Get
			End Property

			ReadOnly Property GültigAb() As String
				Get
					Return _gültigAb
				End Get
			End Property

			ReadOnly Property FallID() As String
				Get
					Return _fallID
				End Get
			End Property

			ReadOnly Property FallZNR() As String
				Get
					Return _fallZNR
				End Get
			End Property


			ReadOnly Property ParzelleÜber_ID() As String
				Get
					Return _überID
				End Get
			End Property

			ReadOnly Property ParzelleUnter_ID() As String
				Get
					Return _unterID
				End Get
			End Property

			''' <summary>
			''' Gives the right's parcel share as "Zähler/Nenner", or "" if either part is 0. It
			''' stays "" for Besitzer-based items, which never set these fields.
			''' </summary>
			ReadOnly Property AnteilGrundstück() As String
				Get
					If _anteilGrundstückAnZähler = Nothing Or _
					   _anteilGrundstückAnNenner = Nothing Then
						Return ""
					End If

					Dim anteil As String = String.Concat(_anteilGrundstückAnZähler.ToString, _
														 "/", _
														 _anteilGrundstückAnNenner.ToString)
					Return anteil
				End Get
			End Property

			''' <summary>
			''' Gives the same share followed by the über parcel, e.g. 1/3 with UEBER_ID "X" gives
			''' "1/3 an Nr. X".
			''' </summary>
			ReadOnly Property AnteilGrundstückAn() As String
				Get
					If _anteilGrundstückAnZähler = Nothing Or _
					   _anteilGrundstückAnNenner = Nothing Then
						Return ""
					End If

					Dim anteil As String = String.Concat(_anteilGrundstückAnZähler.ToString, _
														 "/", _
														 _anteilGrundstückAnNenner.ToString)
					anteil = String.Concat(anteil, " an Nr. ", _überID)
					Return anteil
				End Get
			End Property


			Sub New()

			End Sub

			Sub New(ByVal istPersonRecht As Boolean, ByVal dr As DataRow)
				' istPersonRecht must match the query the row came from, since each form reads
				' different column names.
				CollectData(istPersonRecht, dr)
			End Sub

			''' <summary>
			''' istPersonRecht selects the column set. Besitzer rows use ID and ID2, and über and
			''' unter are set to the parcel itself. ParzRechte rows use PARZELLE_ID, UEBER_ID,
			''' UNTER_ID and ADRESSE_ID plus the aliased right shares. The shared part below reads
			''' columns that both queries in Items.Read provide, so both SELECTs must keep them.
			''' </summary>
			Private Sub CollectData(ByVal istPersonRecht As Boolean, ByVal dr As DataRow)
				Dim dbGültigBis As String = ""

				If istPersonRecht Then
					Me._parzelleID = Format.ToString(dr("ID"))
					Me._überID = Me._parzelleID
					Me._unterID = Me._parzelleID
					Me._adresseID = Format.ToString(dr("ID2"))
					Me._gültigAb = Format.ToString(dr("GULTIGVON"))
					Me._gültigBis = Format.ToString(dr("GULTIGBIS"))
				Else
					Me._hatGrundstückRechte = True
					Me._parzelleID = Format.ToString(dr("PARZELLE_ID"))
					Me._überID = Format.ToString(dr("UEBER_ID"))
					Me._unterID = Format.ToString(dr("UNTER_ID"))
					Me._adresseID = Format.ToString(dr("ADRESSE_ID"))
					Me._anteilGrundstückAnZähler = Validation.ToInteger(dr("ZaehlerGrundstueck"))
					Me._anteilGrundstückAnNenner = Validation.ToInteger(dr("NennerGrundstueck"))
				End If

				Me._objektAdresse = Format.ToString(dr("OBJEKTADRESSE")) & " " & Format.ToString(dr("HAUSNR"))
				Me._eigentümerAnteilZähler = Validation.ToInteger(dr("ANTEILZAEHLER"))
				Me._eigentümerAnteilNenner = Validation.ToInteger(dr("ANTEILNENNER"))
				Me._eigentumsArt = Format.ToString(dr("ART"))

				Me._eigentümerName = Format.ToString(dr("BEZ1"))
				Me._eigentümerNameZusatz = Format.ToString(dr("BEZ2"))

				Me._eigentümerStrasse = Format.ToString(dr("STRASSE"))
				Me._eigentümerPLZ = Format.ToString(dr("PLZ"))
				Me._eigentümerOrt = Format.ToString(dr("ORT"))
			End Sub

		End Class
		''' -----------------------------------------------------------------------------------
		''' <summary>
		''' Auflistung von Eigentumsrechte
		''' </summary>
		''' -----------------------------------------------------------------------------------
		Public Class Items

			''' <summary>
			''' Backing collection, created empty by the constructor; Read appends to it.
			''' </summary>
			Private _items As ItemsCollection

			Sub New()
				Me._items = New ItemsCollection
			End Sub

			Property List() As ItemsCollection
				Get
					Return Me._items
				End Get
				Set(ByVal value As ItemsCollection)
					Me._items = value
				End Set
			End Property

			''' <summary>
			''' Runs two queries and appends their rows to List: first the current Besitzer rows of
			''' the parcels, then the ParzRechte rows of rights those parcels hold. Direct owners
			''' therefore always come before right-based ones. With pParzelleIdIsInRange,
			''' pParzelleID is a verbatim IN list such as ('a','b'); otherwise it is a single ID.
			''' pKontaktID, if set, limits both passes to one address. The list is not cleared
			''' first.
			''' </summary>
			Public Sub Read(ByVal pParzelleID As String, _
							ByVal pParzelleIdIsInRange As Boolean, _
							ByVal pKontaktID As String, _
							ByVal connectString As String)

				Dim dt As DataTable
				Dim orderBy As String
				Dim cmd As String

				'Muss 2-Mal durchlaufen werden (einmal für Besitzer, das 2. Mal für ParzRechte)
				Dim tableName() As String = New String() {"Besitzer", "ParzRechte"}
				Dim i As Integer

				For i = 0 To tableName.Length - 1
					cmd = ""
					' Tells the Item constructor which column set this pass delivers.
					Dim istIstPersonRecht As Boolean = False

					If tableName(i) = "Besitzer" Then
						istIstPersonRecht = True
						' Within a parcel, rows come in order of SORTBIS descending, then NACHNAME
						' and BEZ of the address.
						orderBy = "Besitzer.ID, Besitzer.SORTBIS Desc, Adresse.NACHNAME, Adresse.BEZ"

						cmd = "SELECT Besitzer.*, "
						cmd = String.Concat(cmd, "Adresse.BEZ1, Adresse.BEZ2, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, ")
						cmd = String.Concat(cmd, "Parzelle.BEZ As OBJEKTADRESSE, Parzelle.HAUSNR")
						cmd = String.Concat(cmd, " FROM Besitzer")
						cmd = String.Concat(cmd, " INNER JOIN Adresse ON (Besitzer.ID2=Adresse.ID)")
						cmd = String.Concat(cmd, " INNER JOIN Parzelle ON (Besitzer.ID=Parzelle.ID)")

						If pParzelleIdIsInRange Then
							cmd = String.Concat(cmd, " WHERE Besitzer.ID IN ", pParzelleID)
						Else
							cmd = String.Concat(cmd, " WHERE Besitzer.ID='", SqlText(pParzelleID), "'")
						End If

						If pKontaktID.Length Then
							cmd = String.Concat(cmd, " AND Besitzer.ID2='", SqlText(pKontaktID), "'")
						End If

						cmd = String.Concat(cmd, " And Besitzer.GULTIGBIS In ('-', '--')")
						cmd = String.Concat(cmd, " And Besitzer.LC<>'J'")

						cmd = String.Concat(cmd, " Order By ", orderBy)
					Else
						' Right rows are grouped by holding parcel, then ordered by UEBER_ID
						' descending, UNTER_ID and owner name.
						orderBy = "ParzRechte.PARZELLE_ID, ParzRechte.UEBER_ID Desc, ParzRechte.UNTER_ID, "
						orderBy = String.Concat(orderBy, "Adresse.NACHNAME, Adresse.BEZ")

						cmd = "SELECT ParzRechte.PARZELLE_ID, ParzRechte.UEBER_ID, "
						cmd = String.Concat(cmd, "ParzRechte.UNTER_ID, ParzRechte.ADRESSE_ID, ")
						' The right's shares are aliased ZaehlerGrundstueck and NennerGrundstueck
						' so they do not collide with the owner shares from Besitzer, which Item
						' reads as ANTEILZAEHLER and ANTEILNENNER.
						cmd = String.Concat(cmd, "ParzRechte.ANTEILZAEHLER As ZaehlerGrundstueck, ParzRechte.ANTEILNENNER As NennerGrundstueck, ")
						cmd = String.Concat(cmd, "Besitzer.ART, Besitzer.ANTEILZAEHLER, Besitzer.ANTEILNENNER, ")
						cmd = String.Concat(cmd, "Adresse.BEZ1, Adresse.BEZ2, Adresse.STRASSE, Adresse.PLZ, Adresse.ORT, ")
						cmd = String.Concat(cmd, "Parzelle.BEZ As OBJEKTADRESSE, Parzelle.HAUSNR")
						cmd = String.Concat(cmd, " FROM ParzRechte")
						cmd = String.Concat(cmd, " INNER JOIN Besitzer ON (ParzRechte.UNTER_ID=Besitzer.ID")
						' The GULTIGBIS test sits inside the join, so only rights whose owner row
						' is current appear.
						cmd = String.Concat(cmd, " AND ParzRechte.ADRESSE_ID=Besitzer.ID2 AND Besitzer.GULTIGBIS IN ('-', '--'))")
						cmd = String.Concat(cmd, " INNER JOIN Adresse ON (ParzRechte.ADRESSE_ID=Adresse.ID)")
						cmd = String.Concat(cmd, " INNER JOIN Parzelle ON (ParzRechte.PARZELLE_ID=Parzelle.ID)")

						If pParzelleIdIsInRange Then
							cmd = String.Concat(cmd, " WHERE ParzRechte.PARZELLE_ID IN ", pParzelleID)
						Else
							cmd = String.Concat(cmd, " WHERE ParzRechte.PARZELLE_ID='", SqlText(pParzelleID), "'")
						End If

						If pKontaktID.Length Then
							cmd = String.Concat(cmd, " AND ParzRechte.ADRESSE_ID='", SqlText(pKontaktID), "'")
						End If

						' In this pass LC is tested on ParzRechte; the LC of the joined Besitzer
						' row is not checked.
						cmd = String.Concat(cmd, " AND ParzRechte.LC<>'J'")

						cmd = String.Concat(cmd, " Order By ", orderBy)
					End If

					' Each pass creates its own table, and a pass that delivers none adds no items
					' but does not stop the other pass.
					dt = gecko.runtime.DataLayer.GetData(cmd, Nothing, connectString, pt)
					If dt IsNot Nothing Then
						Dim dr As DataRow
						For Each dr In dt.Rows
							Dim item As New Grundeigentümer.Item(istIstPersonRecht, dr)
							Me.List.Add(item)
						Next dr
					End If
				Next
			End Sub


		End Class
		''' -----------------------------------------------------------------------------------
		''' <summary>
		''' Auflistung von Eigentumsrechte
		''' </summary>
		''' -----------------------------------------------------------------------------------
		Public Class ItemsCollection

			Inherits CollectionBase

			''' <summary>
			''' Typed indexer over the CollectionBase list; stored elements come back as
			''' Grundeigentümer.Item.
			''' </summary>
			Default Public Property Item(ByVal index As Integer) As Grundeigentümer.Item
				Get
					Return MyBase.List.Item(index)
				End Get
				Set(ByVal value As Grundeigentümer.Item)
					MyBase.List.Item(index) = value
				End Set
			End Property

			''' <summary>
			''' Add is Friend, so only code in this assembly can add items. It returns the index of
			''' the new element.
			''' </summary>
			Friend Function Add(ByVal value As Grundeigentümer.Item) As Integer
				Return MyBase.List.Add(value)
			End Function

		End Class

		''' <summary>
		''' Holds the codes stored in Besitzer.ART. Several codes differ from their member names
		''' (Gesamteigentum is "Gesamteigentum1", Miteigentum is "Miteigentum1"), so comparisons
		''' must use these constants, not display text. dummy satisfies the VB rule that a Structure
		''' declares an instance member.
		''' </summary>
		Public Structure Eigentumsart
			Dim dummy As String
			Const Ansprechpartner As String = "Ansprechpartner"
			Const Alleineigentum As String = "Alleineigentum"
			Const Stockwerkeigentum As String = "Stockwerkeigentum"
			Const EinfacheGesellschaft As String = "EinfacheGesellschaft"
			Const Erbengemeinschaft As String = "Erbengemeinschaft"
			Const Gütergemeinschaft As String = "Gütergemeinschaft"
			''' <summary>
			''' Numbered suffixes separate variants of one type; EigentumsartBezeichnung supplies
			''' the readable label for each.
			''' </summary>
			Const Gesamteigentum As String = "Gesamteigentum1"
			Const GesamteigentumEhepartner As String = "Gesamteigentum2"
			Const GesamteigentumImMiteigentum As String = "Gesamteigentum3"
			Const Miteigentum As String = "Miteigentum1"
			Const MiteigentumEhepartner As String = "Miteigentum2"
			Const MiteigentumSubjektDinglich As String = "MiteigentumSubjDingl"
			Const Nutzniesser As String = "Nutzniesser"
			Const Pächter As String = "Pächter"
			Const Wohnrecht As String = "Wohnrecht"
			Const Rechtsnehmer As String = "Rechtsnehmer"
			Const Rechtsgeber As String = "Rechtsgeber"
		End Structure


	End Class

End Namespace
