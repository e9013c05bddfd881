' Imports a tab-separated text export from another system into the Gecko address data, and
' converts a bookkeeping export into booking rows. Start loads the reference tables, reads the
' file and cleans its text values. It then hands every row to UpdateAdressen, which calls
' SaveRecordAdresse once per row with an external number and stops at the first error.
' SaveRecordAdresse matches or creates an address, fills it from the row's columns and saves it;
' for residents it also saves origin data. The nested BuchungenFIBU class reads its own file and
' turns debit and credit amounts into one signed amount per row.
Imports gecko.lib.Karteien
Imports gecko.lib.Runtime
Imports gecko.lib.Data

Namespace Umsystem
    ''' <summary>
    ''' The constructor only stores the register choice, the file path and the connection string.
    ''' The lookup tables are filled in Start, so Start has to run before any row is saved.
    ''' </summary>
    Public Class NewSystemPublic
        ''' <summary>
        ''' Returned for any file that does not end in ".txt". The nested BuchungenFIBU class
        ''' returns it too.
        ''' </summary>
        Const cMessage As String = "Speichern Sie die XML Kalkulationstabelle im Format Text (Tabstopp-getrennt)(.txt). Alle anderen Formate werden nicht unterstützt."
        Dim m_ConnectGecko As String = ""
        Dim m_ConnectFileExtern As String = ""
        ''' <summary>
        ''' Passed as the user ID to every Save and UpdateHerkunft call made by this class.
        ''' </summary>
        Dim m_BenutzerID As String = "IMPORT"

        ''' <summary>
        ''' Filled in Start and extended with a row for each new address, so later rows in the same
        ''' run are looked up against an up-to-date table.
        ''' </summary>
        Dim m_dtAdressReferenzen As DataTable
        Dim m_dtNationalitäten As DataTable
        Dim m_dtAufenthaltsstatus As DataTable
        Dim m_dtGemeinden As DataTable

        Dim m_ArrayParzelleID As ArrayList
        Dim m_InRangeParzelleID As String = ""

        ' Constructors / Destructor

        Dim m_strDoRegister As String = String.Empty

        ''' <summary>
        ''' The two register values decide which ID column is required, which name columns are read
        ''' and which address type a new record gets.
        ''' </summary>
        Const registerEINWOHNER As String = "einwohner"
        Const registerKONTAKTE As String = "kontakte"
        ''' <summary>
        ''' pIsKontakte True selects the contacts register; otherwise the residents register stays
        ''' in effect.
        ''' </summary>
        Public Sub New(ByVal pIsKontakte As Boolean, ByVal pImportFileNSP As String, ByVal connectStringGecko As String)
            m_strDoRegister = registerEINWOHNER
            If pIsKontakte Then
                m_strDoRegister = registerKONTAKTE
            End If
            m_ConnectFileExtern = pImportFileNSP
            m_ConnectGecko = connectStringGecko
        End Sub
        ''' <summary>
        ''' Returns an empty string on success and a German message on the first failure. An empty
        ''' file path also returns an empty string, after the lookup tables have been loaded.
        ''' </summary>
        Public Function Start() As String
            ' All four tables are loaded before the file name is checked, so they are fetched even
            ' when the file is later rejected.
            m_dtAdressReferenzen = Import.GetAdressReferenzen("", m_ConnectGecko, "", True)
            m_dtAufenthaltsstatus = gecko.lib.Karteien.InternCode.LoadCodes("ASTATUS", True, m_ConnectGecko, "", False)
            m_dtGemeinden = gecko.lib.Karteien.Gemeinde.LoadCodes(m_ConnectGecko)
            m_dtNationalitäten = gecko.lib.Karteien.Land.ToQueryTableUmsysteme(m_ConnectGecko)

            Dim returnMsg As String = ""
            ' Length is used as a Boolean here, so 0 counts as False and any longer path as True.
            If m_ConnectFileExtern.Length Then
                ' EndsWith is case-sensitive here, so a file ending in ".TXT" falls through to the
                ' error message.
                If m_ConnectFileExtern.EndsWith(".txt") Then
                    Dim dt As DataTable = Umgebung.ReadFromTextFileToDataTable(m_ConnectFileExtern, True, "", "")
                    If dt Is Nothing Then
                        returnMsg = "DataTable konnte nicht erstellt werden."
                    Else
                        Dim cols As DataColumnCollection = dt.Columns
                        ' Residents are keyed by the "Nummer" column and contacts by "Nr.".
                        ' Without that column, nothing is deleted or saved.
                        Dim colname As String = "Nummer"
                        If m_strDoRegister = registerKONTAKTE Then
                            colname = "Nr."
                        End If
                        If Not cols.Contains(colname) Then
                            returnMsg = "Tabelle enthält keine Spalte '" & colname & "'. Aktion abgebrochen."
                            Return returnMsg
                        End If
                        ' For contacts, the existing "Kontakt" data is removed through
                        ' Data.Import.Delete before any row is imported. A non-empty message from
                        ' the delete stops the import.
                        If m_strDoRegister = registerKONTAKTE Then
                            returnMsg = Data.Import.Delete("Kontakt", m_ConnectGecko)
                            If returnMsg.Length Then
                                Return returnMsg
                            End If
                        End If
                        ' Every non-empty string cell gets its straight apostrophes replaced by
                        ' "´" before any lookup or save. For example, O'Neill becomes O´Neill.
                        For Each dr As DataRow In dt.Rows
                            For Each dc As DataColumn In dt.Columns
                                If dc.DataType Is Type.GetType("System.String") Then
                                    Dim value As String = IsVar(dr(dc.ColumnName))
                                    If value.Length Then
                                        dr(dc.ColumnName) = value.Replace("'", "´")
                                    End If
                                End If
                            Next
                        Next
                        ' Select with no filter returns all rows as an array, in table order.
                        Dim drs() As DataRow = dt.Select()

                        returnMsg = UpdateAdressen(drs, cols, colname)
                    End If
                ElseIf m_ConnectFileExtern.EndsWith(".xml") Then
                    returnMsg = cMessage
                    If returnMsg.Length Then
                        Return returnMsg
                    End If
                Else
                    returnMsg = cMessage
                    Return returnMsg
                End If

            End If
            Return returnMsg

        End Function

        ' Private Methoden

        Private Function UpdateAdressen(ByVal rows() As DataRow, ByVal columns As DataColumnCollection, ByVal colNameSubjektID As String) As String
            ' Rows are handled in order. A row whose ID cell is empty is skipped without a
            ' message.
            For Each dr As DataRow In rows


                Dim SubjektNo As String = IsVar(dr(colNameSubjektID))
                Dim SubjektNoAlt As String = ""
                ' The old-system number is read only for residents, and only if the file has that
                ' column. Otherwise it stays empty for the lookup.
                If m_strDoRegister = registerEINWOHNER Then
                    If columns.Contains(colsEinwohner.SubjektID_Alt) Then

                        SubjektNoAlt = IsVar(dr(colsEinwohner.SubjektID_Alt))
                    End If
                End If

                If SubjektNo.Length Then
                    Dim result As Import.resultAdrSave = SaveRecordAdresse(SubjektNo, SubjektNoAlt, dr, columns)
                    ' The first error ends the whole import. Rows saved before it are not touched
                    ' again here.
                    If result.ErrMsg.Length Then
                        Return result.ErrMsg
                    End If

                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns the error text, empty on success, together with the Gecko address ID that was
        ''' used or created.
        ''' </summary>
        Private Function SaveRecordAdresse(ByVal pAdressNrExtern As String, ByVal pAdressNrExternAlt As String, ByVal dr As DataRow, ByVal columns As DataColumnCollection) As Import.resultAdrSave

            Dim result As New Import.resultAdrSave
            result.ErrMsg = ""
            result.AdressID = ""
            Dim IDGecko As String = ""
            Dim isNewAdress As Boolean = False
            ' The lookup uses the external number, the cached reference table and the old-system
            ' number. The special result "none" is reported as a duplicate external number.
            IDGecko = Import.AdressIDGecko(pAdressNrExtern, m_dtAdressReferenzen, pAdressNrExternAlt)
            If IDGecko = "none" Then
                result.ErrMsg = "Subjekt " & pAdressNrExtern & " doppelt vorhanden."
                Return result
            End If
            Dim isEinbeziehung As Boolean = True
            Dim Vorname As String
            Dim Nachname As String
            Dim FullName As String


            Vorname = ""
            Nachname = ""
            FullName = ""

            ' For contacts with an empty first name, the last name is cleared and isEinbeziehung
            ' is set to False. Only the full name is then written, both as the name and as the
            ' search term. Residents always get the full name built as first name, a space, then
            ' last name.
            If m_strDoRegister = registerKONTAKTE Then
                Nachname = IsVar(dr("Nachname"))
                Vorname = IsVar(dr("Vorname"))
                FullName = IsVar(dr("Name"))


                If Vorname.Length = 0 Then
                    Nachname = ""
                    isEinbeziehung = False


                End If
            Else
                Nachname = IsVar(dr("Adressname"))
                Vorname = IsVar(dr("Rufname"))

                FullName = Vorname & " " & Nachname

            End If

            ' Only contacts get a second match attempt, by name and postal code. If that also
            ' finds nothing, a "Kontakt" record is saved through Data.Import.Save before the
            ' address itself is created below.
            If IDGecko.Length = 0 And m_strDoRegister = registerKONTAKTE Then

                Dim plz As String = IsVar(dr("PLZ"))
                IDGecko = Import.FindAdresse(FullName, Nachname, Vorname, plz, m_dtAdressReferenzen)
                If IDGecko.Length = 0 Then
                    Dim kontaktDaten As New Data.Import.dataToSave
                    With kontaktDaten
                        .Nummer = pAdressNrExtern
                        .Name = FullName
                        .Nachname = Nachname
                        .Vorname = Vorname
                        .Strasse = IsVar(dr("Adresse"))
                        If columns.Contains("Adresse 2") Then
                            .AdressZusatzzeile = IsVar(dr("Adresse 2"))
                        End If
                        .PLZ = IsVar(dr("PLZ"))
                        .Ort = IsVar(dr("Ort"))
                    End With

                    Dim errMessage As String = Data.Import.Save("Kontakt", kontaktDaten, m_ConnectGecko)

                    If errMessage.Length Then
                        result.ErrMsg = errMessage
                        Return result
                    End If
                    result.ErrMsg = ""
                End If
            End If
            Dim saadr As New Karteien.Adresse.Item
            ' If GetItem returns Nothing, the blank item created above is kept with the ID found.
            ' It is still flagged as an update further down, because isNewAdress stays False.
            If IDGecko.Length Then
                Dim tmp As Karteien.Adresse.Item = Karteien.Adresse.GetItem(IDGecko, m_ConnectGecko)
                If tmp IsNot Nothing Then
                    saadr = tmp
                    IDGecko = saadr.ID
                End If

            Else


                ' A new ID is drawn and a reference row with the external number is added to the
                ' cache. A later row carrying the same number in this run can then be matched
                ' against it.
                IDGecko = Data.Db.GetNewID
                isNewAdress = True


                Dim row As DataRow = m_dtAdressReferenzen.NewRow
                row("ID") = IDGecko
                row("AdrNrExt") = pAdressNrExtern
                m_dtAdressReferenzen.Rows.Add(row)

            End If

            saadr.ID = IDGecko
            saadr.AdressNrFremd = pAdressNrExtern

            ' Type and dispatch flag are set only on new addresses, so existing records keep
            ' theirs. A contact becomes "Z" and a resident "S".
            If isNewAdress Then
                If m_strDoRegister = registerKONTAKTE Then
                    saadr.TYP = "Z"
                Else
                    saadr.TYP = "S"
                End If

                saadr.Versand = True

            End If

            ' The search term puts the last name first: Nachname "Muster" with Vorname "Anna"
            ' gives "Muster Anna".
            If isEinbeziehung Then
                saadr.Rufname = Vorname
                saadr.Vornamen = Vorname
                saadr.Nachname = Nachname
                saadr.FullName = FullName
                saadr.Suchbegriff = Nachname & " " & Vorname

            Else
                saadr.FullName = FullName
                saadr.Suchbegriff = FullName

            End If


            Dim strAHVNrNeu As String
            Dim strGesch As String
            Dim strKathKons As String
            Dim strZivilstand As String
            Dim strHeimat As String
            Dim arrHeimatort() As String
            Dim intCounterHeimatort As Integer

            Dim k As Karteien.Adresse.Item.ClassHerkunft
            ' The residents branch reads "Strasse", "PLZ" and "Ort" without a Contains check, so
            ' the DataRow indexer throws if the file lacks one of them. The other resident columns
            ' are optional.
            If m_strDoRegister = registerEINWOHNER Then
                If columns.Contains("Adresszeile 1") Then

                    saadr.Zusatz1 = IsVar(dr("Adresszeile 1"))
                End If
                If columns.Contains("Adresszeile 2") Then

                    saadr.Zusatz2 = IsVar(dr("Adresszeile 2"))
                End If

                Dim strStrasse As String = IsVar(dr("Strasse"))
                If strStrasse.Length Then
                    saadr.Strasse = strStrasse
                    ' The house number is added only when a street is present. "Dorfstrasse" with
                    ' "12" becomes "Dorfstrasse 12", while a house number alone is dropped.
                    Dim strStrName As String = IsVar(dr("Hausnummer"))
                    If strStrName.Length Then
                        saadr.Strasse = strStrasse & " " & strStrName
                    End If
                End If

                saadr.PLZ = IsVar(dr("PLZ"))
                saadr.Ort = IsVar(dr("Ort"))


                strAHVNrNeu = ""
                If columns.Contains("AHVN13") Then
                    strAHVNrNeu = IsVar(dr("AHVN13"))
                End If
                ' Optional values such as AHVN13 and the birth date are written only when
                ' non-empty, so a blank cell keeps whatever the record already holds.
                If Not strAHVNrNeu.Length = 0 Then
                    saadr.AhvNr_Neu = strAHVNrNeu

                End If
                Dim strGebDatum As String = ""
                If columns.Contains("Geburtsdatum") Then
                    strGebDatum = IsVar(dr("Geburtsdatum"))
                End If
                If Not strGebDatum.Length = 0 Then
                    saadr.Geburtsdatum = gFormat.FormatDate(strGebDatum, "")
                End If

                strGesch = ""

                If columns.Contains("Geschlecht") Then
                    strGesch = IsVar(dr("Geschlecht"))
                End If
                ' The comparison ignores case. "männlich" maps to "1", "weiblich" to "2", and any
                ' other text leaves Geschlecht unchanged.
                If strGesch.ToLower = "männlich" Then
                    saadr.Geschlecht = "1"
                ElseIf strGesch.ToLower = "weiblich" Then
                    saadr.Geschlecht = "2"
                End If

                strHeimat = ""
                If columns.Contains("Heimatorte") Then
                    strHeimat = IsVar(dr("Heimatorte"))
                End If

                ' The places of origin are split on commas, trimmed, and the first three are
                ' stored. For "Bern, Thun, Biel, Chur" the last one is dropped.
                If strHeimat.Length Then
                    arrHeimatort = strHeimat.Split(","c)
                    If arrHeimatort.Length Then

                        For intCounterHeimatort = 0 To arrHeimatort.Length - 1
                            If intCounterHeimatort = 0 Then
                                saadr.Heimatort1 = arrHeimatort(intCounterHeimatort).Trim()
                            ElseIf intCounterHeimatort = 1 Then
                                saadr.Heimatort2 = arrHeimatort(intCounterHeimatort).Trim()
                            ElseIf intCounterHeimatort = 2 Then
                                saadr.Heimatort3 = arrHeimatort(intCounterHeimatort).Trim()
                            End If

                        Next

                    End If
                End If
                strKathKons = ""
                If columns.Contains("Konfessionscode") Then
                    strKathKons = IsVar(dr("Konfessionscode"))
                End If

                ' The religion codes are compared in upper case and mapped to display text. An
                ' unknown code leaves Konfession unchanged.
                If strKathKons.Length Then
                    If strKathKons.ToUpper = "RK" Then


                        saadr.Konfession = "Römisch Kath."

                    ElseIf strKathKons.ToUpper = "EV" Then


                        saadr.Konfession = "Evang Refomiert"

                    ElseIf strKathKons.ToUpper = "KL" Then


                        saadr.Konfession = "Konfessionslos"

                    ElseIf strKathKons.ToUpper = "MV" Then


                        saadr.Konfession = "Muslimisch"

                    ElseIf strKathKons.ToUpper = "BV" Then


                        saadr.Konfession = "Buddhistisch"

                    ElseIf strKathKons.ToUpper = "OK" Then


                        saadr.Konfession = "Orthodox"

                    ElseIf strKathKons.ToUpper = "AN" Then


                        saadr.Konfession = "Andere"

                    End If
                End If

                strZivilstand = ""
                If columns.Contains("Zivilstandscode") Then
                    strZivilstand = IsVar(dr("Zivilstandscode"))
                End If
                If strZivilstand.Length Then
                    ' The marital status codes map to numbers that do not follow the order of the
                    ' code list: L→1, VH→2, VW→4, GS→5, EP→6. Any other code is ignored.
                    If strZivilstand.ToUpper = "L" Then


                        saadr.Zivilstand = "1"

                    ElseIf strZivilstand.ToUpper = "VH" Then


                        saadr.Zivilstand = "2"

                    ElseIf strZivilstand.ToUpper = "GS" Then


                        saadr.Zivilstand = "5"

                    ElseIf strZivilstand.ToUpper = "VW" Then


                        saadr.Zivilstand = "4"

                    ElseIf strZivilstand.ToUpper = "EP" Then


                        saadr.Zivilstand = "6"

                    End If



                End If

            Else

                ' In the contacts branch, "Adresse 2" goes to Zusatz1, and "Adresse", "PLZ" and
                ' "Ort" are required columns.
                If columns.Contains("Adresse 2") Then

                    saadr.Zusatz1 = IsVar(dr("Adresse 2"))
                End If
                saadr.Strasse = IsVar(dr("Adresse"))
                saadr.PLZ = IsVar(dr("PLZ"))
                saadr.Ort = IsVar(dr("Ort"))

            End If

            ' Exactly one of the two flags is set, and it decides how Save writes the record.
            If isNewAdress Then
                saadr.RecordAdd = True
            Else
                saadr.RecordUpdate = True
            End If
            Dim errMsg As String = saadr.Save(m_BenutzerID, m_ConnectGecko)

            ' Origin data is written only for residents, and only after the address save returned
            ' no error. Otherwise that error is returned as is.
            If m_strDoRegister = registerEINWOHNER And errMsg.Length = 0 Then
                k = New Karteien.Adresse.Item.ClassHerkunft
                If m_dtNationalitäten IsNot Nothing Then

                    Dim EinwohnerNationalität As String = ""
                    If columns.Contains("Staatsangehörigkeit") Then
                        EinwohnerNationalität = IsVar(dr("Staatsangehörigkeit"))
                    End If
                    If Not EinwohnerNationalität.Length = 0 Then
                        ' Each code is translated through its lookup table. An empty translation
                        ' leaves the field unset, and a missing table skips the field completely.
                        Dim Nationalität As String = Vars.GetGeckoCode(EinwohnerNationalität, m_dtNationalitäten, Vars.InternCodeCd.Nationalität)
                        If Nationalität.Length Then
                            k.Nationalität = Nationalität
                        End If
                    End If
                End If

                If m_dtAufenthaltsstatus IsNot Nothing Then
                    Dim sAufenhaltsstatus As String = ""
                    If columns.Contains("Ausländerkategorie") Then
                        sAufenhaltsstatus = IsVar(dr("Ausländerkategorie"))
                    End If
                    If sAufenhaltsstatus.Length Then

                        Dim Aufenthaltsstatus As String = Vars.GetGeckoCode(sAufenhaltsstatus, m_dtAufenthaltsstatus, Vars.InternCodeCd.Standard)
                        If Aufenthaltsstatus.Length Then
                            k.Aufenthaltsstatus = Aufenthaltsstatus
                        End If

                    End If
                End If
                Dim strZuzugsDatum As String = ""
                If columns.Contains("Zuzugsdatum") Then
                    strZuzugsDatum = IsVar(dr("Zuzugsdatum"))
                End If
                ' The date is stored as dd.MM.yyyy and then parsed back with CDate, so the
                ' two-year check depends on the current culture reading that format. A move-in
                ' exactly two years before today counts as True, one day later as False.
                If Check.IsDate(strZuzugsDatum) Then
                    k.WohnhaftInGemeindeSeit = CDate(strZuzugsDatum).ToString("dd.MM.yyyy")
                    ' Two full years must have passed since the move-in date.
                    If CDate(k.WohnhaftInGemeindeSeit).AddYears(2) <= DateTime.Today Then
                        k.WohnhaftInGemeinde2Jahre = True
                    Else
                        k.WohnhaftInGemeinde2Jahre = False
                    End If
                Else
                    ' When the move-in date is missing or not a date, the two-year flag is set to
                    ' True.
                    k.WohnhaftInGemeinde2Jahre = True
                End If

                If m_dtGemeinden IsNot Nothing Then
                    Dim EinwohnerHerkunftGemeinde As String = ""
                    If columns.Contains("Herkunftsgemeinde") Then
                        EinwohnerHerkunftGemeinde = IsVar(dr("Herkunftsgemeinde"))
                    End If
                    If Not EinwohnerHerkunftGemeinde.Length = 0 Then
                        Dim Herkunftsgemeinde As String = Vars.GetGeckoCode(EinwohnerHerkunftGemeinde, m_dtGemeinden, Vars.InternCodeCd.Gemeinde)
                        If Herkunftsgemeinde.Length Then
                            k.ZuzugInGemeindeAusGemeinde = Herkunftsgemeinde
                        End If
                    End If
                End If

                If m_dtNationalitäten IsNot Nothing Then
                    Dim EinwohnerHerkunftsstaat As String = ""
                    If columns.Contains("Herkunftsort Ausland") Then
                        EinwohnerHerkunftsstaat = IsVar(dr("Herkunftsort Ausland"))
                    End If
                    If Not EinwohnerHerkunftsstaat.Length = 0 Then
                        ' The foreign place of origin is looked up in the nationality table, using
                        ' the origin-country code kind.
                        Dim Herkunftsstaat As String = Vars.GetGeckoCode(EinwohnerHerkunftsstaat, m_dtNationalitäten, Vars.InternCodeCd.Herkunftsstaat)
                        If Herkunftsstaat.Length Then
                            k.ZuzugInGemeindeAusLand = Herkunftsstaat
                        End If
                    End If
                End If

                ' The result of UpdateHerkunft replaces the message from the address save, which
                ' was empty at this point.
                errMsg = saadr.UpdateHerkunft(IDGecko, k, m_BenutzerID, m_ConnectGecko)


            End If
            result.ErrMsg = errMsg
            result.AdressID = IDGecko
            Return result

        End Function

        ''' <summary>
        ''' Reads a tab-separated bookkeeping export and appends its rows to the Buchungen table of
        ''' the ImportResult passed in.
        ''' </summary>
        Public Class BuchungenFIBU

            ' Membervariablen

            Dim m_ConnectFileExtern As String = ""

            ' Constructors / Destructor

            Friend Sub New(ByVal pImportFile As String)
                m_ConnectFileExtern = pImportFile

            End Sub

            ' Öffentliche Methoden

            Friend Function GetData(ByVal pFallBereichID As String, ByVal pRückgabe As gecko.lib.Umsystem.BuchungenFIBU.ImportResult) As gecko.lib.Umsystem.BuchungenFIBU.ImportResult

                ' Only ".txt" is accepted, checked case-sensitively. Every problem is reported
                ' through ErrorMessage on the same result object, which is always returned.
                If m_ConnectFileExtern.EndsWith(".txt") Then

                    Dim dt As DataTable = Umgebung.ReadFromTextFileToDataTable(m_ConnectFileExtern, True, "", "")
                    If dt Is Nothing Then
                        pRückgabe.ErrorMessage = "DataTable konnte nicht erstellt werden."
                    Else
                        pRückgabe = VerarbeiteSourceFile(dt, pRückgabe)
                    End If

                Else
                    pRückgabe.ErrorMessage = NewSystemPublic.cMessage
                End If

                Return pRückgabe
            End Function

            ' Private Methoden

            Private Function VerarbeiteSourceFile(ByVal dtSource As DataTable, ByVal pRückgabe As gecko.lib.Umsystem.BuchungenFIBU.ImportResult) As gecko.lib.Umsystem.BuchungenFIBU.ImportResult
                ' SOLL and HABEN are temporary Double columns used only to compute Betrag. They
                ' are removed again before each normal return, so a later call can add them again.
                Dim dtBuchungen As DataTable = pRückgabe.Buchungen

                'Spalte für Soll-/Haben-Berechnung
                dtBuchungen.Columns.Add("SOLL", Type.GetType("System.Double"))
                dtBuchungen.Columns.Add("HABEN", Type.GetType("System.Double"))

                ' The order of this array matters: the mapping below addresses the columns by
                ' index 0 to 5.
                Dim required() As String = New String() {"Analyseansichtscode" _
                                                         , "Kontonr." _
                                                         , "Dimensionswertcode 1" _
                                                         , "Buchungsdatum" _
                                                         , "Sollbetrag" _
                                                         , "Habenbetrag"}
                Dim input As String = ""
                ' Only the first missing column is reported. For example, a file without
                ' "Kontonr." and without "Sollbetrag" names only "Kontonr.".
                For i As Integer = 0 To required.Length - 1
                    If Not dtSource.Columns.Contains(required(i)) Then
                        input = required(i)
                        Exit For
                    End If
                Next
                If input.Length Then
                    pRückgabe.ErrorMessage = "Stelle sicher, dass die Exportdatei die Spalte '" & input & "' enthält."
                    dtBuchungen.Columns.Remove("SOLL")
                    dtBuchungen.Columns.Remove("HABEN")
                    Return pRückgabe
                End If
                Dim row As DataRow
                For Each dr As DataRow In dtSource.Rows

                    row = pRückgabe.Buchungen.NewRow()

                    row("Kostenart") = IsVar(dr(required(0)))
                    row("Soll_Konto") = IsVar(dr(required(1)))
                    row("Einzelkonto") = IsVar(dr(required(2)))
                    row("Datum") = IsVar(dr(required(3)))
                    ' An empty amount cell is stored as "0", so the CDbl checks below never see an
                    ' empty value from these rows.
                    row("SOLL") = If(IsVar(dr(required(4))).Length > 0, IsVar(dr(required(4))), "0")
                    row("HABEN") = If(IsVar(dr(required(5))).Length > 0, IsVar(dr(required(5))), "0")
                    row("Buchungstext") = ""
                    pRückgabe.Buchungen.Rows.Add(row)

                Next


                Dim sollKonto As String
                ' This pass covers every row in the table. Betrag is set only for accounts
                ' starting with "3" or "4"; other accounts keep their Betrag.
                For Each dr As DataRow In dtBuchungen.Rows
                    sollKonto = IsVar(dr("Soll_Konto"))
                    ' For "3" accounts the debit is used, and if it is 0 the negated credit: SOLL
                    ' 0 with HABEN 150 gives Betrag -150.
                    If sollKonto.StartsWith("3") Then

                        dr("Betrag") = dr("SOLL")
                        If CDbl(dr("SOLL")) = 0 Then dr("Betrag") = CDbl(dr("HABEN")) * -1
                    ElseIf sollKonto.StartsWith("4") Then

                        dr("Betrag") = dr("HABEN")
                        ' For "4" accounts it works the other way round: HABEN 0 with SOLL 80
                        ' gives Betrag -80.
                        If CDbl(dr("HABEN")) = 0 Then dr("Betrag") = CDbl(dr("SOLL")) * -1

                    End If


                Next

                pRückgabe.Buchungen.Columns.Remove("SOLL")
                pRückgabe.Buchungen.Columns.Remove("HABEN")
                ' AcceptChanges marks the new rows as unchanged after the temporary columns are
                ' removed.
                pRückgabe.Buchungen.AcceptChanges()

                Return pRückgabe

            End Function


        End Class

        ''' <summary>
        ''' Holds the column names of the residents file. The save code uses the same texts as
        ''' literals and reads only SubjektID_Alt from here, so a renamed column has to be changed
        ''' in both places.
        ''' </summary>
        Private Structure colsEinwohner
            ''' <summary>
            ''' A Visual Basic Structure needs at least one instance field, which this field
            ''' provides next to the constants.
            ''' </summary>
            Dim dummy As String
            Const SubjektID As String = "Nummer"
            Const SubjektID_Alt As String = "Altsystem 1 Nr."
            Const Name As String = "Adressname"
            Const Vorname As String = "Rufname"
            Const AdressZeile1 As String = "Adresszeile 1"
            Const AdressZeile2 As String = "Adresszeile 2"
            Const Strasse As String = "Strasse"
            Const StrassenNr As String = "Hausnummer"
            Const Plz As String = "PLZ"
            Const Ort As String = "Ort"
            Const AHVNr_Neu As String = "AHVN13"
            Const GebDatum As String = "Geburtsdatum"
            Const Heimatorte As String = "Heimatorte"
            Const Konfession As String = "Konfessionscode"
            Const Nationalität As String = "Staatsangehörigkeit"
            Const Zivilstand As String = "Zivilstandscode"
            Const Aufenthaltsstatus As String = "Ausländerkategorie"
            Const Geschlecht As String = "Geschlecht"
            Const ZuzugInGemeindeAm As String = "Zuzugsdatum"
            Const ZuzugInGemeindeAusGemeinde As String = "Herkunftsgemeinde"
            Const ZuzugInGemeindeAusLand As String = "Herkunftsort Ausland"
        End Structure

        ''' <summary>
        ''' Holds the column names of the contacts file, which match the literals read in
        ''' SaveRecordAdresse for that register.
        ''' </summary>
        Private Structure colsKontakte
            Dim dummy As String
            Const SubjektID As String = "Nr."
            Const Name As String = "Name"
            Const Nachname As String = "Nachname"
            Const Vorname As String = "Vorname"
            Const Strasse As String = "Adresse"
            Const Adresse2 As String = "Adresse 2"

            Const Plz As String = "PLZ"
            Const Ort As String = "Ort"
        End Structure

    End Class

End Namespace
