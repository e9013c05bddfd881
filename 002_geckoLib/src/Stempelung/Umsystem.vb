' Imports one employee's stamp records for one month from a semicolon-separated text file into the
' target database. GetStempelungen stores the personnel number, connection and user in shared
' fields and calls DoImport. DoImport resolves the source file path from configuration and loads
' the code-to-account table from an XML definition. It then keeps only this employee's text rows,
' deletes the month's ZeitKarte rows, pairs arrive stamps with leave stamps to save time entries,
' and passes absence codes to VerarbeiteAbwesenheit, which books target hours to the mapped
' account. All state is in shared fields, so every instance shares it and each call overwrites it.
Imports System.String
Imports gecko.lib.Data
Imports gecko.lib.Karteien
Imports gecko.lib.Rapport
Imports gecko.lib.Runtime

Namespace Stempelung

    ''' <summary>
    ''' Import von Stempelungen aus einer Textdatei
    ''' </summary>
    Public Class Umsystem

#Region "Member Variable"
        ''' <summary>
        ''' Table mapping absence CODE to KONTO, reloaded by SetObjektDef on every import; while it
        ''' is Nothing, VerarbeiteAbwesenheit books nothing.
        ''' </summary>
        Private Shared m_dtKontierung As DataTable
        ''' <summary>
        ''' Path of the source text file; once it is set, DoImport skips SetConnectString, so later
        ''' calls keep using the cached path.
        ''' </summary>
        Private Shared m_strConnectSrcFile As String = ""
        Private Shared m_strBenutzerID As String = "SYSTEM"
        Private Shared m_strConnectDest As String = String.Empty
        ''' <summary>
        ''' When non-empty, SetObjektDef reads this file directly and skips the configuration
        ''' lookup.
        ''' </summary>
        Private Shared m_strFileNameObjektDef As String = ""
        Private Shared m_strMitarbeiterID As String = String.Empty
        ''' <summary>
        ''' Organisational unit of the employee; while it is empty, VerarbeiteAbwesenheit books
        ''' nothing.
        ''' </summary>
        Private Shared m_strBereichID As String = String.Empty
        ''' <summary>
        ''' Matched exactly against column 0 of the text file; when empty, DoImport looks it up from
        ''' the employee.
        ''' </summary>
        Private Shared m_strPersonalNrGecko As String = String.Empty
#End Region

#Region "Firma-Enumeration"
        Enum FirmaID
            Presento = 0
            Krutec = 1
        End Enum
#End Region

#Region "Shared Methods"
        ''' <summary>
        ''' Gibt die Firmen-ID anhand eines Firmen-Namens als Enumeration zurück.
        ''' </summary>
        Public Shared Function GetFirmaID(pFirma As String) As Umsystem.FirmaID
            ' ToUpper makes the match case-insensitive; every other name, including an empty one,
            ' yields Presento, and Nothing throws a NullReferenceException.
            If pFirma.ToUpper = "KRUTEC" Then
                Return FirmaID.Krutec
            Else
                Return FirmaID.Presento
            End If
        End Function

        ''' <summary>
        ''' Returns an empty string on success or an error message, and sets m_strConnectSrcFile
        ''' only when the configured file exists.
        ''' </summary>
        Private Shared Function SetConnectString() As String
            Dim strConnectSrc As String
            Dim strError = "Konfigurationsabschnitt [RAPP] pConnectExtPZ:"
            strError &= " Verbindungsparameter nicht hinterlegt."
            ' Despite the key name, the value is used as a file path and checked with FileExists.
            strConnectSrc = Umgebung.GetPrivateINIString("RAPP", "pConnectExtPZ", String.Empty, "")
            If strConnectSrc.Length = 0 Then
                Return strError
            End If
            If Not Umgebung.FileExists(strConnectSrc) Then
                Return "Datei '" & strConnectSrc & "' nicht vorhanden oder keine Leseberechtigung."
            Else
                m_strConnectSrcFile = strConnectSrc
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' File lookup order: the shared field, then key pPathObjektDef in section SYSTEM of the
        ''' current config file, then ObjektDef.xml in the application path.
        ''' </summary>
        Private Shared Function SetObjektDef() As String
            Dim strFile = m_strFileNameObjektDef
            If strFile.Length = 0 Then
                Dim _xCurrentConfigFile = WinClient.CurrentConfigFile          'merken
                strFile = Umgebung.GetPrivateINIString("SYSTEM", "pPathObjektDef", "", _xCurrentConfigFile)
                If Not Umgebung.FileExists(strFile) Then
                    strFile = Umgebung.MyAppPath & "ObjektDef.xml"
                    If Not Umgebung.FileExists(strFile) Then
                        strFile = Umgebung.MyAppPath & "ObjektDef.xml"
                        If Not Umgebung.FileExists(strFile) Then
                            Return "Datei " & strFile & " nicht gefunden."
                        End If
                    End If
                End If
            End If
            Dim _dsObjektDef = New DataSet()
            _dsObjektDef.ReadXml(strFile)
            If _dsObjektDef IsNot Nothing Then
                m_dtKontierung = New DataTable()
                ' Table "stempelung" is preferred and "presento" is the fallback; the import stops
                ' with an error if neither exists.
                m_dtKontierung = _dsObjektDef.Tables("stempelung")
                If m_dtKontierung Is Nothing Then
                    m_dtKontierung = _dsObjektDef.Tables("presento")
                    If m_dtKontierung Is Nothing Then
                        Return "ObjektDef.xml: Weder Tabelle 'stempelung' noch 'presento' vorhanden."
                    End If
                End If
            Else
                Return "ObjektDef.xml konnte nicht geladen werden."
            End If

            Return String.Empty
        End Function

#End Region

#Region "Methoden via Interface"
        ''' <summary>
        ''' Gibt die Stempelungen als gefilterte Datatable zurück
        ''' </summary>
        Function GetStempelungen(ByVal mitarbeiterID As String, pPersonalNr As String,
                                 ByVal jahr As String, monat As String,
                                 ByVal benutzerID As String, ByVal connectStringGecko As String) As String
            ' DoImport and VerarbeiteAbwesenheit read these shared values; an empty pPersonalNr
            ' makes DoImport look up the number from the employee.
            m_strPersonalNrGecko = pPersonalNr
            m_strConnectDest = connectStringGecko
            m_strBenutzerID = benutzerID
            Dim strResult = DoImport(mitarbeiterID, jahr, monat)
            Return strResult
        End Function
#End Region

#Region "Methoden"
#End Region

        ''' <summary>
        ''' Import der Stempelungen
        ''' </summary>
        Private Function DoImport(ByVal mitarbeiterID As String,
                                  ByVal pJahr As String, pMonat As String) As String
            ' The unit is resolved before any configuration checks, and absence booking depends on
            ' it later.
            m_strMitarbeiterID = mitarbeiterID
            m_strBereichID = Mitarbeiter.OrganisationsEinheit(m_strMitarbeiterID, m_strConnectDest)

            Dim strError As String = ""

            If m_strConnectSrcFile.Length = 0 Then
                strError = SetConnectString()
                If strError.Length <> 0 Then
                    Return strError
                End If
            End If

            strError = SetObjektDef()
            If strError.Length <> 0 Then
                Return strError
            End If

            If m_strPersonalNrGecko.Length = 0 Then
                m_strPersonalNrGecko = Mitarbeiter.PersonalNrPZ(m_strMitarbeiterID, m_strConnectDest)
                If m_strPersonalNrGecko.Length = 0 Then
                    Return "Gecko: Personal-Nr. PZ für Mitarbeiter " & m_strMitarbeiterID & " nicht hinterlegt."
                End If
            End If

            ' The file has no header row, and columns are read by position: 0 personnel number, 1
            ' date, 2 time, 3 code, 4 absence.
            Dim _dtStempelTextdatei As DataTable = Umgebung.ReadFromTextFileToDataTable(m_strConnectSrcFile, False, ";", "")
            If _dtStempelTextdatei Is Nothing Then
                Return "DataTable aus Textdatei konnte nicht erstellt werden."
            End If

            Dim _dtStempelung = New DataTable()
            With _dtStempelung.Columns
                .Add("PERSONALNR", Type.GetType("System.String"))
                .Add("DATUM", Type.GetType("System.DateTime"))
                .Add("ZEIT", Type.GetType("System.String"))
                .Add("CODE", Type.GetType("System.String"))
                .Add("ABW", Type.GetType("System.String"))
            End With

            For Each _row As DataRow In _dtStempelTextdatei.Rows
                Dim _strPNrTextdatei = IsVar(_row(0))
                ' This is an exact string comparison, so values differing only in leading zeros or
                ' spaces are dropped.
                If _strPNrTextdatei = m_strPersonalNrGecko Then
                    'Passt, dann übertragen
                    Dim _newrow = _dtStempelung.NewRow()
                    _newrow("PERSONALNR") = _strPNrTextdatei
                    _newrow("DATUM") = IsVar(_row(1))
                    _newrow("ZEIT") = IsVar(_row(2))
                    _newrow("CODE") = IsVar(_row(3))
                    _newrow("ABW") = IsVar(_row(4))
                    _dtStempelung.Rows.Add(_newrow)
                End If
            Next

            ' Builds the month's bounds. For month "2", the value becomes "02", and DaysInMonth
            ' gives 28 or 29, so the end is "28.02." or "29.02." followed by the year. A
            ' non-numeric year or month fails in the implicit conversion.
            pMonat = pMonat.PadLeft(2, "0")
            Dim strVonDatum = "01" & "." & pMonat & "." & pJahr
            ' The sortable forms are compared with DATSORT as strings, so they must match that
            ' column's format.
            Dim strVonSort = gFormat.ConvDatum(strVonDatum, True)
            Dim iDaysInMonth = Date.DaysInMonth(pJahr, pMonat)
            Dim strTag = iDaysInMonth.ToString.PadLeft(2, "0")
            Dim strBisDatum = strTag & "." & pMonat & "." & pJahr
            Dim strBisSort = gFormat.ConvDatum(strBisDatum, True)

            'Stempelung Intervall löschen
            Dim strSQL = "DELETE FROM ZeitKarte"
            ' Clears the employee's entries for the whole month before re-import so repeated runs
            ' do not duplicate them. An error later in the run leaves the month only partly
            ' rebuilt.
            strSQL &= " Where RESSOURCE='" & m_strMitarbeiterID.Replace("'", "''") & "'"
            strSQL &= " And DATSORT>='" & strVonSort & "'"
            strSQL &= " And DATSORT<='" & strBisSort & "'"
            strError = Db.DbsExecuteNoneQuery(strSQL, m_strConnectDest)
            If strError.Length <> 0 Then
                Return strError
            End If

            Dim _dv As DataView
            'Stempelungen verarbeiten
            _dv = New DataView(_dtStempelung)
            _dv.Sort = "Datum"
            ' Only arrive stamps drive the pairing; leave stamps are looked up per arrive row.
            _dv.RowFilter = "CODE In ('K', 'Kommt')"
            For i = 0 To _dv.Count - 1
                Dim _rowKommt = _dv(i).Row
                Dim _strPNr = IsVar(_rowKommt("PERSONALNR"))
                Dim _strDatumKommt = IsVar(_rowKommt("DATUM"))
                _strDatumKommt = gFormat.FormatDate(_strDatumKommt, "")
                If Not Check.IsDate(_strDatumKommt) Then
                    Continue For
                End If
                ' Rows with unparseable dates or dates outside the month are skipped; CDate parses
                ' with the current culture.
                If CDate(_strDatumKommt) < CDate(strVonDatum) Or CDate(_strDatumKommt) > CDate(strBisDatum) Then
                    Continue For
                End If
                Dim _strKommt = IsVar(_rowKommt("ZEIT"))
                Dim strABW = IsVar(_rowKommt("ABW"))
                ' The filter matches leave stamps for the same person and date, and also the same
                ' absence value when the arrive row has one.
                Dim _strFilterGeht = "PERSONALNR='" & _strPNr & "'"
                _strFilterGeht &= " And DATUM='" & _strDatumKommt & "'"
                _strFilterGeht &= " And CODE In ('G', 'Geht')"
                If strABW.Length <> 0 Then
                    _strFilterGeht &= " And ABW='" & strABW & "'"
                End If
                ' ZEIT is a string, so the ascending sort is lexical, which orders "HH:MM" times
                ' correctly.
                Dim _rowsGeht = _dtStempelung.Select(_strFilterGeht, "ZEIT Asc")
                For Each _rowGeht As DataRow In _rowsGeht
                    'Wenn keine Abwesenheit, dann für die Kommt-/Geht-Zeit einen Eintrag erzeugen
                    If strABW.Length = 0 Or strABW.EndsWith("1/2") Then
                        Dim _strGehtsTemp = IsVar(_rowGeht("ZEIT"))
                        ' A lexical comparison: arrive "12:00" against leave "08:00" is skipped,
                        ' and the next leave row is tried.
                        If _strKommt >= _strGehtsTemp Then
                            Continue For
                        End If
                        Dim strACC_ID = "N"
                        ' The hour prefix picks the block: "09:30" gives "09" <= "11", so V;
                        ' "13:00" gives N. Times shorter than two characters make Substring throw.
                        If _strKommt.Substring(0, 2) <= "11" Then
                            strACC_ID = "V"
                        End If
                        Dim _oItem = New Rapport.Stempelung.Item()
                        With _oItem
                            .StempelID = String.Empty
                            .Mitarbeiter = m_strMitarbeiterID
                            .BuchungsDatum = _strDatumKommt
                            .BuchungsCode = "I"
                            .Kommt = _strKommt
                            .Geht = _strGehtsTemp
                            .BlockID = strACC_ID
                        End With
                        ' Only the first leave later than the arrive time is saved, because the
                        ' loop exits after it.
                        strError = _oItem.Save(m_strBenutzerID, m_strConnectDest, False)
                        If strError.Length <> 0 Then
                            Return strError
                        End If

                        ' A half-day absence is also booked, and passing both times halves the
                        ' target hours.
                        If strABW.EndsWith("1/2") Then
                            strError = VerarbeiteAbwesenheit(m_strMitarbeiterID, _strDatumKommt, strABW,
                                                             _strKommt, _strGehtsTemp)
                            If strError.Length <> 0 Then
                                Return strError
                            End If
                        End If

                        'Nächster Kommt-Eintrag wenn 1 x Geht gefunden
                        Exit For
                    End If

                    'Wenn Abwesenheit, dann immer den Eintrag ausführen und Geht-Zeit übergeben.
                    Dim strGeht = IsVar(_rowGeht("ZEIT"))
                    ' For full absences, every matching leave row calls the booking; after the
                    ' first, it finds one record and overwrites its quantity rather than adding to
                    ' it.
                    strError = VerarbeiteAbwesenheit(m_strMitarbeiterID, _strDatumKommt, strABW, _strKommt, strGeht)
                    If strError.Length <> 0 Then
                        Return strError
                    End If

                Next

            Next

            'Abwesenheiten verarbeiten
            _dv = New DataView(_dtStempelung)
            _dv.Sort = "Datum"
            ' Every code other than arrive or leave is treated as a full-day absence row.
            _dv.RowFilter = "CODE Not In ('K', 'Kommt', 'G', 'Geht')"
            For i = 0 To _dv.Count - 1
                Dim row = _dv(i).Row
                Dim strDatum = IsVar(row("DATUM"))
                strDatum = gFormat.FormatDate(strDatum, "")
                If Not Check.IsDate(strDatum) Then
                    Continue For
                End If
                If CDate(strDatum) < CDate(strVonDatum) Or CDate(strDatum) > CDate(strBisDatum) Then
                    Continue For
                End If
                Dim strABW = IsVar(row("ABW"))
                ' The ABW column, not CODE, is the key looked up in the account mapping.
                strError = VerarbeiteAbwesenheit(m_strMitarbeiterID, strDatum, strABW)
                If strError.Length <> 0 Then
                    Return strError
                End If
            Next

            Return ""
        End Function

        ''' <summary>
        ''' Returns an empty string and books nothing when the mapping or unit is missing, the code
        ''' matches no row or several rows, or the account is empty.
        ''' </summary>
        Private Shared Function VerarbeiteAbwesenheit(ByVal pMitarbeiterID As String, ByVal strDatum As String,
                                               ByVal strSTM_Code As String,
                                               Optional ByVal pKommt As String = "",
                                               Optional ByVal pGeht As String = "") As String
            If m_dtKontierung Is Nothing Then
                Return String.Empty
            End If

            If m_strBereichID.Length = 0 Then
                Return String.Empty
            End If

            Dim _filter = "CODE='" & strSTM_Code & "'"
            Dim _rows = m_dtKontierung.Select(_filter)
            Dim strKonto As String
            If _rows.Length = 1 Then
                strKonto = IsVar(_rows(0)("KONTO"))
                If strKonto.Length = 0 Then
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If

            _filter = "RESSOURCE='" & pMitarbeiterID.Replace("'", "''") & "'"
            _filter &= " And DATUM='" & strDatum.Replace("'", "''") & "'"
            _filter &= " And KONTO='" & strKonto.Replace("'", "''") & "'"
            Dim _items As New Stunden.Items()
            _items.Read(_filter, String.Empty, m_strConnectDest)
            Dim blnAdd As Boolean = False
            Dim _oItem As Stunden.Item = New Stunden.Item()
            ' No record means a new item, one record means updating its quantity, and more than
            ' one returns an error.
            If _items.List.Count = 0 Then
                blnAdd = True
            ElseIf _items.List.Count = 1 Then
                _oItem = _items.List(0)
            Else
                Return "Mehr als 1 Datensatz am " & strDatum & " auf Konto  " & strKonto & " vorhanden."
            End If

            Dim sngMenge = CType(0, Single)
            ' The full daily target is booked unless both times are given, in which case half is
            ' booked; a target of 8 books 4.
            If pKommt.Length = 0 Or pGeht.Length = 0 Then
                sngMenge = Mitarbeiter.TagesSoll(pMitarbeiterID, strDatum, m_strConnectDest)
            Else
                sngMenge = Mitarbeiter.TagesSoll(pMitarbeiterID, strDatum, m_strConnectDest) / 2
            End If

            If blnAdd = True Then
                _oItem.BelegID = String.Empty
                _oItem.RessourceID = pMitarbeiterID
                _oItem.BereichID = m_strBereichID
                _oItem.BuchDatum = strDatum
                _oItem.KontoID = strKonto
                _oItem.BuchText = "Import Abwesenheit " & strSTM_Code
                ' Format "#.##" turns 4 into "4" and 8.25 into "8.25", and gives an empty string
                ' for 0; the decimal separator follows the current culture.
                _oItem.Menge = sngMenge.ToString("#.##")
            Else
                _oItem.Menge = sngMenge.ToString("#.##")
            End If
            ' The Save result is returned unchanged, and DoImport treats any non-empty value as an
            ' error that stops the import.
            Dim _cZeit As String = _oItem.Save(m_strBenutzerID, m_strConnectDest, "")
            Return _cZeit
        End Function


    End Class

End Namespace
