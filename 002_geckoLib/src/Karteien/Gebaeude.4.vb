Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Karteien



	Partial Public Class Gebäude

		Partial Public Class Item

			Public Enum SaveRequestVersion2
				None = 0
				ImportBfsExportFile = 1
				SaveFromBfsWebservice = 2
			End Enum

			Public Enum SaveRequestVersion4
				None = 0
				SaveFromBfsWebservice = 1
			End Enum

			''' <summary>
			''' Changes on this method should be ported to BTO (controllers.GebaeudeController.update).
			''' </summary>
			''' <returns>A list of warning messages. If empty then saving was successful.</returns>
			Public Function SaveVersion2(request As SaveRequestVersion2, benutzerID As String, connectString As String, _
			 Optional updateJahreDwellings As Boolean = False, _
			 Optional updateStatusDwellings As Boolean = False, _
			 Optional updateStatusAufgehobenDwellings As Boolean = False) As String

				If _gebäudeID.Length = 0 Then _gebäudeID = FormatValue.NewGUID

				If _quelle.Length = 0 Then _quelle = "MAN"

				If _jahrBau = Nothing Then _jahrBau = ""
				' Year normalisation: an empty value becomes "0" and a value of up to four
				' characters is kept. A ten-character value is read as a date string and its last
				' four characters are taken, e.g. "15.03.1987" gives Substring(6, 4) = "1987". Any
				' other longer value becomes "0".
				If _jahrBau.Length = 0 Then
					_jahrBau = "0"
				ElseIf _jahrBau.Length > 4 Then
					If _jahrBau.Length = 10 Then
						_jahrBau = _jahrBau.Substring(6, 4)
					Else
						_jahrBau = "0"
					End If
				End If

				' The month is stored as at least two characters: "3" becomes "03" and empty
				' becomes "00". PadLeft leaves values of two or more characters unchanged.
				If _bauMonat.Length = 0 Then
					_bauMonat = "00"
				Else
					_bauMonat = CStr(_bauMonat).PadLeft(2, CChar("0"))
				End If

				' The renovation and demolition years follow the same empty / ten-character /
				' otherwise "0" rule as the construction year.
				If _jahrRenovation.Length = 0 Then
					_jahrRenovation = "0"
				ElseIf _jahrRenovation.Length > 4 Then
					If _jahrRenovation.Length = 10 Then
						_jahrRenovation = _jahrRenovation.Substring(6, 4)
					Else
						_jahrRenovation = "0"
					End If
				End If

				If _jahrAbbruch.Length = 0 Then
					_jahrAbbruch = "0"
				ElseIf _jahrAbbruch.Length > 4 Then
					If _jahrAbbruch.Length = 10 Then
						_jahrAbbruch = _jahrAbbruch.Substring(6, 4)
					Else
						_jahrAbbruch = "0"
					End If
				End If

				' E and N are derived only when both are zero and both X and Y parse as positive
				' whole numbers. Then E = X + 2000000 and N = Y + 1000000, e.g. X "600000", Y
				' "200000" gives E 2600000 and N 1200000. If either E or N already holds a value,
				' neither is touched. AndAlso keeps CLng from running before both strings have
				' passed IsLong.
				If _koordinateE = 0 And _koordinateN = 0 Then
					If (Validation.IsLong(_koordinateX) And Validation.IsLong(_koordinateY)) AndAlso (CLng(_koordinateX) > 0 And CLng(_koordinateY) > 0) Then
						If _koordinateE = 0 Then _koordinateE = CDbl(_koordinateX) + 2000000
						If _koordinateN = 0 Then _koordinateN = CDbl(_koordinateY) + 1000000
					End If
				End If

				' An empty heating type becomes "7100". Whenever the type is "7100", the carrier
				' is forced to "7200", whatever value was set before.
				If _heizungArtVersion2.Length = 0 Then
					_heizungArtVersion2 = "7100"
				End If
				If _heizungEnergieträgerVersion2.Length = 0 Or _heizungArtVersion2 = "7100" Then
					_heizungEnergieträgerVersion2 = "7200"
				End If

				' Fills the two heat-generator slots. Slot 0 defaults to generator "7400" and
				' source "7500"; slot 1 defaults both to "-". An empty generator overwrites the
				' source as well. The second check catches a generator that is set while its
				' source is still empty.
				For i As Integer = 0 To 1
					If _heizungWärmeerzeuger(i).Length = 0 Then
						If i = 0 Then
							_heizungWärmeerzeuger(i) = "7400"
							_heizungEnergiequelle(i) = "7500"
						Else
							_heizungWärmeerzeuger(i) = "-"
							_heizungEnergiequelle(i) = "-"
						End If
					End If
					If _heizungEnergiequelle(i).Length = 0 Then
						If i = 0 Then
							_heizungEnergiequelle(i) = "7500"
						Else
							_heizungEnergiequelle(i) = "-"
						End If
					End If
				Next

				' Gebaeude updaten oder insert
				Dim vals() As String
				' cols and vals are parallel arrays: cols(i) names the database column that
				' receives vals(i). Both must be sized and filled to the same upper bound.
				Dim cols() As String
				Dim keysToCheck() As String = {"ID"}
				Dim keyVals() As String = {_gebäudeID}
				' The None layout has 42 entries (upper bound 41), the import layout 28 and the
				' webservice layout 25. ReDim without Preserve simply reallocates to the smaller
				' size.
				ReDim cols(41)
				ReDim vals(41)
				If request = SaveRequestVersion2.ImportBfsExportFile Then
					ReDim cols(27)
					ReDim vals(27)
				ElseIf request = SaveRequestVersion2.SaveFromBfsWebservice Then
					ReDim cols(24)
					ReDim vals(24)
				End If

				' Indexes 0 to 19 are the same for every request kind; the layouts diverge from
				' index 20.
				cols(0) = "GEBNR"
				cols(1) = "EGID"
				cols(2) = "GBEZ"
				cols(3) = "GASTW"
				cols(4) = "GAREA"
				cols(5) = "GAZZI"
				cols(6) = "GKAT"
				cols(7) = "GKLASSE"
				cols(8) = "GBAUJ"
				cols(9) = "GBAUM"
				cols(10) = "GABBJ"
				cols(11) = "PARZNR"
				cols(12) = "GSTAT"
				cols(13) = "GKODX"
				cols(14) = "GKODY"
				cols(15) = "GKODE"
				cols(16) = "GKODN"
				cols(17) = "GANZDOM"
				cols(18) = "GANZWHG"
				cols(19) = "QUELLE"
				If request = SaveRequestVersion2.ImportBfsExportFile Then
					cols(20) = "GRENJ"
					cols(21) = "GHEIZ"
					cols(22) = "GENHZ"
					cols(23) = "GENWW"
					cols(24) = "GWWV"
					cols(25) = "GDENR"
					cols(26) = "GEGRID"
					cols(27) = "EPROID"
				ElseIf request = SaveRequestVersion2.SaveFromBfsWebservice Then
					cols(20) = "GRENJ"
					cols(21) = "GHEIZ"
					cols(22) = "GENHZ"
					cols(23) = "GENWW"
					cols(24) = "GWWV"
				Else
					' The None layout moves GRENJ to the last slot and adds volume, civil
					' protection, energy area and both heat-generator slots.
					cols(20) = "GHEIZ"
					cols(21) = "GENHZ"
					cols(22) = "GENWW"
					cols(23) = "GWWV"
					cols(24) = "GVOL"
					cols(25) = "GVOLNORM"
					cols(26) = "GVOLSCE"
					cols(27) = "GSCHUTZZR"
					cols(28) = "GEBF"
					cols(29) = "GWAERZ1"
					cols(30) = "GHEN1"
					cols(31) = "GWAERZW1"
					cols(32) = "GENW1"
					cols(33) = "GHEIZ1"
					cols(34) = "GWW1"
					cols(35) = "GWAERZ2"
					cols(36) = "GHEN2"
					cols(37) = "GWAERZW2"
					cols(38) = "GENW2"
					cols(39) = "GHEIZ2"
					cols(40) = "GWW2"
					cols(41) = "GRENJ"
				End If

				vals(0) = _gebäudeNR
				vals(1) = _eidgGebID
				vals(2) = _gebäudeBez
				vals(3) = _geschosse.ToString
				vals(4) = _fläche.ToString
				vals(5) = _separateWohnräume.ToString
				vals(6) = _kategorie
				vals(7) = _klasse
				vals(8) = _jahrBau
				vals(9) = _bauMonat
				vals(10) = _jahrAbbruch
				vals(11) = _parzelleID
				vals(12) = _status
				vals(13) = _koordinateX
				vals(14) = _koordinateY
				vals(15) = _koordinateE.ToString
				vals(16) = _koordinateN.ToString
				vals(17) = _anzahlGebäudeEingänge.ToString
				vals(18) = _anzahlWohnungen.ToString
				vals(19) = _quelle
				' The hot-water carrier and flag default to "7200" and "0". Only when _warmWasser
				' is set are the stored carrier and "1" written.
				If request = SaveRequestVersion2.ImportBfsExportFile Then
					vals(20) = _jahrRenovation
					vals(21) = _heizungArtVersion2
					vals(22) = _heizungEnergieträgerVersion2
					vals(23) = "7200"
					vals(24) = "0"
					If _warmWasser Then
						vals(23) = _warmWasserEnergieträgerVersion2
						vals(24) = "1"
					End If
					vals(25) = _gemeindeNr
					vals(26) = _eidgParzelleID
					vals(27) = _eproid
				ElseIf request = SaveRequestVersion2.SaveFromBfsWebservice Then
					vals(20) = _jahrRenovation
					vals(21) = _heizungArtVersion2
					vals(22) = _heizungEnergieträgerVersion2
					vals(23) = "7200"
					vals(24) = "0"
					If _warmWasser Then
						vals(23) = _warmWasserEnergieträgerVersion2
						vals(24) = "1"
					End If
				Else
					' In the None layout the old-style carrier columns are derived from the new
					' per-slot sources through ResolveEnergieträgerNewToOld1. An empty heating
					' type or "7400" writes "7200" instead.
					vals(20) = _heizungArtVersion2
					If _heizungArtVersion2.Length = 0 Or _heizungArtVersion2 = "7400" Then
						vals(21) = "7200"
					Else
						vals(21) = ResolveEnergieträgerNewToOld1(_heizungEnergiequelle(0))
					End If
					vals(22) = "7200"
					vals(23) = "0"
					' The hot-water source comes from slot 1 when slot 1 is flagged for hot water,
					' otherwise from slot 0. For example, flags (True, True) pick index 1.
					If _wärmeUsedForWarmwasser(0) Or _wärmeUsedForWarmwasser(1) Then
						Dim index As Integer = 0
						If _wärmeUsedForWarmwasser(1) Then index = 1
						If _heizungArtVersion2.Length = 0 Or _heizungArtVersion2 = "7400" Then
							vals(22) = "7200"
						Else
							vals(22) = ResolveEnergieträgerNewToOld1(_warmwasserEnergiequelle(index))
						End If
						vals(23) = "1"
					End If
					vals(24) = _volumen.ToString
					vals(25) = _volumenNorm
					vals(26) = _volumenQuelle
					vals(27) = "0"
					If _zivilschutz Then vals(27) = "1"
					vals(28) = _energieBezugsfläche.ToString
					vals(29) = _heizungWärmeerzeuger(0)
					vals(30) = _heizungEnergiequelle(0)
					vals(31) = _warmwasserWärmeerzeuger(0)
					vals(32) = _warmwasserEnergiequelle(0)
					' The slot-0 hot-water generator and source are blanked when they match the
					' heating ones, so only differing values are stored. Generators are compared
					' through IsSameWärmeerzeuger, sources by plain string equality.
					If IsSameWärmeerzeuger(_warmwasserWärmeerzeuger(0), _heizungWärmeerzeuger(0)) Then vals(31) = ""
					If _warmwasserEnergiequelle(0) = _heizungEnergiequelle(0) Then vals(32) = ""
					vals(33) = "0"
					If _wärmeUsedForHeizung(0) Then vals(33) = "1"
					vals(34) = "0"
					If _wärmeUsedForWarmwasser(0) Then vals(34) = "1"
					vals(35) = _heizungWärmeerzeuger(1)
					vals(36) = _heizungEnergiequelle(1)
					vals(37) = _warmwasserWärmeerzeuger(1)
					vals(38) = _warmwasserEnergiequelle(1)
					vals(39) = "0"
					If _wärmeUsedForHeizung(1) Then vals(39) = "1"
					vals(40) = "0"
					If _wärmeUsedForWarmwasser(1) Then vals(40) = "1"
					vals(41) = _jahrRenovation
				End If

				' RowIsAdded is called before UpdateRow writes the row. Its answer decides whether
				' entrances and dwellings are updated afterwards.
				Dim isNew As Boolean = RowIsAdded(mTableName, keysToCheck, keyVals, connectString, pt, True)
				Dim result As DbOperationResult = UpdateRow(mTableName, keysToCheck, keyVals, cols, vals, benutzerID, connectString, pt, False, False)
				' A database error is returned at once, so entrances and dwellings are left alone
				' after a failed write.
				If result.ErrorMessage.Length <> 0 Then
					Return result.ErrorMessage
				End If

				Dim message As String = ""
				If isNew Then
					' The message from UpdateEntranceAndDwellings is empty on success and becomes
					' the return value.
					message = UpdateEntranceAndDwellings(updateJahreDwellings, updateStatusDwellings, updateStatusAufgehobenDwellings, connectString)
				End If

				Return message
			End Function


			''' <summary>
			''' This function is implementing the same behaviour like in BTO:
			''' controllers.building.GebaeudeController.update.
			''' </summary>
			''' <returns>A list of warning messages. If empty then saving was successful.</returns>
			Public Function SaveVersion4(request As SaveRequestVersion4, benutzerID As String, connectString As String, _
			 Optional updateJahreDwellings As Boolean = False, _
			 Optional updateStatusDwellings As Boolean = False, _
			 Optional updateStatusAufgehobenDwellings As Boolean = False) As String

				' The normalisation of ID, source, years, month, coordinates and heating defaults
				' repeats SaveVersion2 step for step, so a change to one usually belongs in both.
				If _gebäudeID.Length = 0 Then _gebäudeID = FormatValue.NewGUID

				If _quelle.Length = 0 Then _quelle = "MAN"

				If _jahrBau = Nothing Then _jahrBau = ""
				If _jahrBau.Length = 0 Then
					_jahrBau = "0"
				ElseIf _jahrBau.Length > 4 Then
					If _jahrBau.Length = 10 Then
						_jahrBau = _jahrBau.Substring(6, 4)
					Else
						_jahrBau = "0"
					End If
				End If

				If _bauMonat.Length = 0 Then
					_bauMonat = "00"
				Else
					_bauMonat = CStr(_bauMonat).PadLeft(2, CChar("0"))
				End If

				If _jahrRenovation.Length = 0 Then
					_jahrRenovation = "0"
				ElseIf _jahrRenovation.Length > 4 Then
					If _jahrRenovation.Length = 10 Then
						_jahrRenovation = _jahrRenovation.Substring(6, 4)
					Else
						_jahrRenovation = "0"
					End If
				End If

				If _jahrAbbruch.Length = 0 Then
					_jahrAbbruch = "0"
				ElseIf _jahrAbbruch.Length > 4 Then
					If _jahrAbbruch.Length = 10 Then
						_jahrAbbruch = _jahrAbbruch.Substring(6, 4)
					Else
						_jahrAbbruch = "0"
					End If
				End If

				If _koordinateE = 0 And _koordinateN = 0 Then
					If (Validation.IsLong(_koordinateX) And Validation.IsLong(_koordinateY)) AndAlso (CLng(_koordinateX) > 0 And CLng(_koordinateY) > 0) Then
						If _koordinateE = 0 Then _koordinateE = CDbl(_koordinateX) + 2000000
						If _koordinateN = 0 Then _koordinateN = CDbl(_koordinateY) + 1000000
					End If
				End If

				If _heizungArtVersion2.Length = 0 Then
					_heizungArtVersion2 = "7100"
				End If
				If _heizungEnergieträgerVersion2.Length = 0 Or _heizungArtVersion2 = "7100" Then
					_heizungEnergieträgerVersion2 = "7200"
				End If

				For i As Integer = 0 To 1
					If _heizungWärmeerzeuger(i).Length = 0 Then
						If i = 0 Then
							_heizungWärmeerzeuger(i) = "7400"
							_heizungEnergiequelle(i) = "7500"
						Else
							_heizungWärmeerzeuger(i) = "-"
							_heizungEnergiequelle(i) = "-"
						End If
					End If

					If _heizungEnergiequelle(i).Length = 0 Then
						If i = 0 Then
							_heizungEnergiequelle(i) = "7500"
						Else
							_heizungEnergiequelle(i) = "-"
						End If
					End If
				Next

				Dim keysToCheck() As String = {"ID"}
				Dim keyVals() As String = {_gebäudeID}

				' Every request writes indexes 0 to 40. The slot for GRENJ at index 41 exists only
				' when the request is not SaveFromBfsWebservice.
				Dim cols(41) As String
				Dim vals(41) As String
				If request = SaveRequestVersion4.SaveFromBfsWebservice Then
					ReDim cols(40)
					ReDim vals(40)
				End If

				cols(0) = "GEBNR"
				cols(1) = "EGID"
				cols(2) = "GBEZ"
				cols(3) = "GASTW"
				cols(4) = "GAREA"
				cols(5) = "GAZZI"
				cols(6) = "GKAT"
				cols(7) = "GKLASSE"
				cols(8) = "GBAUJ"
				cols(9) = "GBAUM"
				cols(10) = "GABBJ"
				cols(11) = "PARZNR"
				cols(12) = "GSTAT"
				cols(13) = "GKODX"
				cols(14) = "GKODY"
				cols(15) = "GKODE"
				cols(16) = "GKODN"
				cols(17) = "GANZDOM"
				cols(18) = "GANZWHG"
				cols(19) = "QUELLE"
				cols(20) = "GVOL"
				cols(21) = "GVOLNORM"
				cols(22) = "GVOLSCE"
				cols(23) = "GSCHUTZZR"
				cols(24) = "GEBF"
				cols(25) = "GWAERZ1"
				cols(26) = "GHEN1"
				' Each slot carries four fields per purpose: generator, source, information source
				' and update date, first for heating and then for hot water.
				cols(27) = "GWAERSCEH1"
				cols(28) = "GWAERDATH1"
				cols(29) = "GWAERZW1"
				cols(30) = "GENW1"
				cols(31) = "GWAERSCEW1"
				cols(32) = "GWAERDATW1"
				cols(33) = "GWAERZ2"
				cols(34) = "GHEN2"
				cols(35) = "GWAERSCEH2"
				cols(36) = "GWAERDATH2"
				cols(37) = "GWAERZW2"
				cols(38) = "GENW2"
				cols(39) = "GWAERSCEW2"
				cols(40) = "GWAERDATW2"
				' This check must stay in step with the ReDim above. Index 41 does not exist in
				' the 41-element arrays used for SaveFromBfsWebservice.
				If request <> SaveRequestVersion4.SaveFromBfsWebservice Then
					cols(41) = "GRENJ"
				End If
				vals(0) = _gebäudeNR
				vals(1) = _eidgGebID
				vals(2) = _gebäudeBez
				vals(3) = _geschosse.ToString
				vals(4) = _fläche.ToString
				vals(5) = _separateWohnräume.ToString
				vals(6) = _kategorie
				vals(7) = _klasse
				vals(8) = _jahrBau
				vals(9) = _bauMonat
				vals(10) = _jahrAbbruch
				vals(11) = _parzelleID
				vals(12) = _status
				vals(13) = _koordinateX
				vals(14) = _koordinateY
				vals(15) = _koordinateE.ToString
				vals(16) = _koordinateN.ToString
				vals(17) = _anzahlGebäudeEingänge.ToString
				vals(18) = _anzahlWohnungen.ToString
				vals(19) = _quelle
				vals(20) = _volumen.ToString
				vals(21) = _volumenNorm
				vals(22) = _volumenQuelle
				vals(23) = "0"
				If _zivilschutz Then vals(23) = "1"
				vals(24) = _energieBezugsfläche.ToString
				vals(25) = _heizungWärmeerzeuger(0)
				vals(26) = _heizungEnergiequelle(0)
				vals(27) = _heizungInformationsQuelle(0)
				vals(28) = _heizungAktualisierungsdatum(0)
				vals(29) = _warmwasserWärmeerzeuger(0)
				vals(30) = _warmwasserEnergiequelle(0)
				vals(31) = _warmwasserInformationsQuelle(0)
				vals(32) = _warmwasserAktualisierungsdatum(0)
				vals(33) = _heizungWärmeerzeuger(1)
				vals(34) = _heizungEnergiequelle(1)
				vals(35) = _heizungInformationsQuelle(1)
				vals(36) = _heizungAktualisierungsdatum(1)
				vals(37) = _warmwasserWärmeerzeuger(1)
				vals(38) = _warmwasserEnergiequelle(1)
				vals(39) = _warmwasserInformationsQuelle(1)
				vals(40) = _warmwasserAktualisierungsdatum(1)
				If request <> SaveRequestVersion4.SaveFromBfsWebservice Then
					vals(41) = _jahrRenovation
				End If

				' As in SaveVersion2, RowIsAdded is asked before the write, and the dwelling
				' update below depends on its answer.
				Dim isNew As Boolean = RowIsAdded(mTableName, keysToCheck, keyVals, connectString, pt, True)
				Dim result As DbOperationResult = UpdateRow(mTableName, keysToCheck, keyVals, cols, vals, benutzerID, connectString, pt, False, False)
				If result.ErrorMessage.Length <> 0 Then
					Return result.ErrorMessage
				End If

				Dim message As String = ""

				' Anstoss Riegelnachführung
				If isNew Then
					message = UpdateEntranceAndDwellings(updateJahreDwellings, updateStatusDwellings, updateStatusAufgehobenDwellings, connectString)
				End If

				' The coordinate origin is written by a separate UPDATE after the main row. Its
				' error is returned only when the dwelling step produced no message, so an earlier
				' message takes precedence.
				If request = SaveRequestVersion4.SaveFromBfsWebservice Then
					Dim koordinatenMessage As String = UpdateKoordinatenherkunft(_koordinatenHerkunft, connectString)
					If message.Length = 0 Then message = koordinatenMessage
				End If

				Return message
			End Function

			''' <summary>
			''' Maps a new-style energy source code onto the old-style carrier code used by the None
			''' layout of SaveVersion2. Several new codes collapse onto one old code, e.g. "7541"
			''' and "7543" both give "7205". Any unlisted value, including "-" or empty, yields
			''' "7209".
			''' </summary>
			Private Function ResolveEnergieträgerNewToOld1(energieTrägerNeu As String) As String
				If energieTrägerNeu = "7500" Then
					Return "7200"
				ElseIf energieTrägerNeu = "7530" Then
					Return "7201"
				ElseIf energieTrägerNeu = "7520" Then
					Return "7203"
				ElseIf energieTrägerNeu = "7560" Then
					Return "7204"
				ElseIf energieTrägerNeu = "7540" Or energieTrägerNeu = "7542" Or energieTrägerNeu = "7543" Or energieTrägerNeu = "7541" Then
					Return "7205"
				ElseIf energieTrägerNeu = "7510" Or energieTrägerNeu = "7511" Or energieTrägerNeu = "7512" Or energieTrägerNeu = "7501" Or energieTrägerNeu = "7513" Then
					Return "7206"
				ElseIf energieTrägerNeu = "7570" Then
					Return "7207"
				ElseIf energieTrägerNeu = "7580" Or energieTrägerNeu = "7581" Or energieTrägerNeu = "7582" Then
					Return "7208"
				Else
					Return "7209"
				End If
			End Function

			''' <summary>
			''' Works in the opposite direction: each old code maps to a single new code. For
			''' example, "7205" returns "7540" even though four new codes map onto "7205". Unlisted
			''' codes give "7599".
			''' </summary>
			Private Function ResolveEnergieträgerOldToNew1(energieTrägerOld As String) As String
				If energieTrägerOld = "7200" Then
					Return "7500"
				ElseIf energieTrägerOld = "7201" Then
					Return "7530"
				ElseIf energieTrägerOld = "7203" Then
					Return "7520"
				ElseIf energieTrägerOld = "7204" Then
					Return "7560"
				ElseIf energieTrägerOld = "7205" Then
					Return "7540"
				ElseIf energieTrägerOld = "7206" Then
					Return "7510"
				ElseIf energieTrägerOld = "7207" Then
					Return "7570"
				ElseIf energieTrägerOld = "7208" Then
					Return "7580"
				Else
					Return "7599"
				End If
			End Function

			''' <summary>
			''' Doubles each single quote so the value can be placed inside a quoted SQL literal,
			''' e.g. "d'Or" becomes "d''Or". Nothing becomes an empty string.
			''' </summary>
			Private Shared Function SqlText(value As String) As String
				If value Is Nothing Then Return ""
				Return value.Replace("'", "''")
			End Function

			''' <summary>
			''' Passes the building status on to its entrances and, when any flag is set, to its
			''' dwellings, using direct UPDATE statements keyed by GEBID. Returns the first database
			''' error, or an empty string.
			''' </summary>
			Private Function UpdateEntranceAndDwellings(updateJahreDwellings As Boolean, updateStatusDwellings As Boolean, updateStatusAufgehobenDwellings As Boolean, connectString As String) As String
				' Eingang nachführen
				Dim statusCd As String = GebEingang.StatusCd(_status)
				' An empty code from GebEingang.StatusCd skips the entrance update entirely.
				If statusCd.Length <> 0 Then
					Dim sql As String
					sql = "UPDATE GebEingang"
					sql &= " SET DSTAT='" & SqlText(statusCd) & "'"
					sql &= " WHERE GEBID='" & SqlText(_gebäudeID) & "'"
					' Rows whose LC is 'J' are excluded, matching the LC<>'J' filter used
					' elsewhere in this class.
					sql &= " And LC<>'J'"
					' For building statuses "1007" and "1009", every matching entrance is
					' overwritten. For any other status, entrances already at "2007" or "2009"
					' keep their status.
					If _status = "1007" Or _status = "1009" Then
						' Status aufgehoben/nicht realisiert
					Else
						' Nur aktive Status überschreiben
						sql &= " And DSTAT Not In ('2007','2009')"
					End If

					Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
					If result.ErrorMessage.Length <> 0 Then
						Return result.ErrorMessage
					End If
				End If

				' Wohnung nachführen
				If updateStatusAufgehobenDwellings Or updateStatusDwellings Or updateJahreDwellings Then
					Dim sql As String
					Dim wstatCd As String = Wohnung.StatusCd(_status, False)
					If wstatCd.Length <> 0 Then
						sql = "UPDATE Wohnung"
						sql &= " SET "
						' updateStatusAufgehobenDwellings takes precedence: it sets the status and
						' demolition year and ignores the other two flags. Otherwise years and
						' status are combined; both flags give "WBAUJ=..., WABBJ=..., WSTAT=...".
						' The comma is added only when both flags are set, so the SET list stays
						' well formed.
						If updateStatusAufgehobenDwellings Then
							sql &= "WSTAT='" & SqlText(wstatCd) & "'"
							sql &= ", WABBJ='" & SqlText(_jahrAbbruch) & "'"
						Else
							If updateJahreDwellings Then
								sql &= "WBAUJ='" & SqlText(_jahrBau) & "'"
								sql &= ", WABBJ='" & SqlText(_jahrAbbruch) & "'"
							End If
							If updateStatusDwellings Then
								If updateJahreDwellings Then sql &= ", "
								sql &= "WSTAT='" & SqlText(wstatCd) & "'"
							End If
						End If
						sql &= " WHERE GEBID='" & SqlText(_gebäudeID) & "'"
						sql &= " AND LC<>'J'"
						' Same rule as for entrances: statuses "1007" and "1009" overwrite every
						' dwelling. Otherwise dwellings at "3007", "3008" or "3009" are kept.
						If _status = "1007" Or _status = "1009" Then
							' Status aufgehoben/nicht realisiert
						Else
							' Nur aktive Status überschreiben
							sql &= " And WSTAT NOT IN ('3007', '3008', '3009')"
						End If

						Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
						If result.ErrorMessage.Length <> 0 Then
							Return result.ErrorMessage
						End If
					End If
				End If

				' The empty result also covers the case where no status code resolved and nothing
				' was written.
				Return ""
			End Function

			''' <summary>
			''' An empty origin is stored as "904". The method returns the error message from the
			''' single UPDATE of GKSCE.
			''' </summary>
			Private Function UpdateKoordinatenherkunft(value As String, connectString As String) As String
				If value.Length = 0 Then
					value = "904"
				End If

				Dim sql As String
				sql = "UPDATE Gebaeude"
				sql &= " SET GKSCE='" & SqlText(value) & "'"
				sql &= " WHERE ID='" & SqlText(_gebäudeID) & "'"

				Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
				Return result.ErrorMessage
			End Function

			''' <summary>
			''' Reads GKSCE for one building. An empty lookup result is reported as "909".
			''' </summary>
			Public Shared Function KoordinatenherkunftEN(gebäudeId As String, connectString As String) As String

				Dim sql As String
				sql = "SELECT GKSCE"
				sql &= " FROM Gebaeude"
				sql &= " WHERE ID='" & SqlText(gebäudeId) & "'"

				Dim result As String = GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
				If result.Length = 0 Then
					result = "909"
				End If

				Return result
			End Function

			''' <summary>
			''' Writes the EGID to the building row and then to the BauBuilding rows linked through
			''' GEBID. If the first update reports an error, the second is skipped.
			''' </summary>
			Public Shared Function UpdateEGID(gebäudeId As String, egid As String, connectString As String) As String
				Dim sql As String
				sql = "UPDATE Gebaeude"
				sql &= " SET EGID='" & SqlText(egid) & "'"
				sql &= " WHERE ID='" & SqlText(gebäudeId) & "'"
				sql &= " AND LC<>'J'"
				Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
				If result.ErrorMessage.Length <> 0 Then
					Return result.ErrorMessage
				End If

				sql = "UPDATE BauBuilding"
				sql &= " SET EGID='" & SqlText(egid) & "'"
				sql &= " WHERE GEBID='" & SqlText(gebäudeId) & "'"
				sql &= " AND LC<>'J'"
				result = ExecuteSqlCommand(sql, connectString, pt)
				Return result.ErrorMessage
			End Function

			''' <summary>
			''' Sets GSTAT directly. Unlike the save methods for new rows, it does not pass the
			''' status on to entrances or dwellings.
			''' </summary>
			Public Shared Function UpdateStatus(gebäudeId As String, status As String, connectString As String) As String
				Dim sql As String
				sql = "UPDATE Gebaeude"
				sql &= " SET GSTAT='" & SqlText(status) & "'"
				sql &= " WHERE ID='" & SqlText(gebäudeId) & "'"
				sql &= " AND LC<>'J'"
				Dim result As DbOperationResult = ExecuteSqlCommand(sql, connectString, pt)
				Return result.ErrorMessage
			End Function

		End Class

		''' <summary>
		''' Loads buildings into an ItemsCollection. Read appends to the current List without
		''' clearing it, so repeated calls accumulate items.
		''' </summary>
		Public Class Items
			Private _items As New ItemsCollection()

			Public Property List() As ItemsCollection
				Get
					Return _items
				End Get
				Set(value As ItemsCollection)
					_items = value
				End Set
			End Property

			''' <summary>
			''' Sorts by building number by default. filterExpression is appended after "And" as it
			''' stands, so it must be a complete SQL condition over Gebaeude or Parzelle columns.
			''' </summary>
			Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
				Dim sort As String = sortExpression
				If sort.Length = 0 Then
					sort = "Gebaeude.GEBNR"
				End If

				Dim sql As String
				sql = "SELECT Gebaeude.*"
				sql &= ", Parzelle.PARZNR As KATASTERNR"
				sql &= ", Parzelle.GBKREISNR"
				sql &= ", Parzelle.EGRID"
				sql &= " FROM Gebaeude"
				' The LEFT JOIN keeps buildings that have no matching parcel. The alias KATASTERNR
				' keeps Parzelle.PARZNR apart from Gebaeude.PARZNR, which holds the parcel ID.
				sql &= " LEFT JOIN Parzelle"
				sql &= " ON (Gebaeude.PARZNR=Parzelle.ID)"
				sql &= " WHERE Gebaeude.LC<>'J'"
				If filterExpression.Length <> 0 Then
					sql &= " And " & filterExpression
				End If
				sql &= " ORDER BY " & sort

				Dim table As DataTable = GetData(sql, Nothing, connectString, pt, "", Nothing)
				' When GetData returns Nothing, the list is left as it was.
				If (table IsNot Nothing) Then
					For Each row As DataRow In table.Rows
						Dim item As New Item(row)
						List.Add(item)
					Next
				End If
			End Sub

		End Class

		''' <summary>
		''' A typed wrapper over CollectionBase; the indexer casts stored objects back to Item. Add
		''' is Friend, so only code in the same assembly can append.
		''' </summary>
		Public Class ItemsCollection
			Inherits CollectionBase

			Default Public Property Item(index As Integer) As Item
				Get
					Return CType(List(index), Item)
				End Get
				Set(value As Item)
					List(index) = value
				End Set
			End Property

			Friend Function Add(value As Item) As Integer
				Return (List.Add(value))
			End Function

		End Class

#Region "Import"

		Partial Public Class Import
			''' <summary>
			''' The default login "IMPORT" is replaced by the constructor argument.
			''' </summary>
			Private _userLogin As String = "IMPORT"
			Private _connectString As String = ""

			''' <summary>
			''' Stores the parameters and connection for an import run and starts a fresh, empty
			''' error list for each instance. queryTablePLZ may be left as Nothing.
			''' </summary>
			Public Sub New(pParams As Mandant.CurrentParameter, userLogin As String, connectString As String, Optional queryTablePLZ As DataTable = Nothing)
				_params = pParams
				_userLogin = userLogin
				_connectString = connectString
				_queryTablePLZ = queryTablePLZ
				_gebäudeListeWithError = New ArrayList
			End Sub

			''' <summary>
			''' Returns the list instance itself, so callers see entries added during the import.
			''' </summary>
			Public ReadOnly Property GebäudeListeWithError() As ArrayList
				Get
					Return _gebäudeListeWithError
				End Get
			End Property

		End Class

#End Region

	End Class


End Namespace
