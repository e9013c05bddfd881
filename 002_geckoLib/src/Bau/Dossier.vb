' Reads, checks and changes building-permit files stored in PenKopf and many dependent tables,
' each file keyed by a file ID plus a two-digit sub-number ZNR. Shared readers fetch single header
' columns or build display text, lists and mail bodies by composing SQL text with SqlText-escaped
' values and running it through the gecko.runtime data layer with the shared provider type pt.
' Maintenance methods (Rename, Delete, Kopieren, Teilen, ChangeLeitverfahren) run a fixed sequence
' of statements table by table and return at the first error, leaving earlier statements applied.
' Statuskontrolle validates a status transition, writes the one-letter code into PenKopf.ABSCHLUSS
' and mirrors a numeric code into BauPRO.KONTROLLE, while Item, Items and ItemsCollection load and
' save whole header rows.
Imports gecko.runtime
Imports gecko.runtime.DataLayer
Imports gecko.runtime.Validation
Imports gecko.runtime.Extract

Namespace Bau
    ''' <summary>
    ''' Apart from the nested Statuskontrolle class, every member is Shared and receives the
    ''' connection string per call; the only shared state is the provider type pt and the constants,
    ''' so the methods can be called in any order and from separate callers without setup.
    ''' </summary>
    Public Class Dossier
        '
        Private Const cTableName As String = "PenKopf"
        ''' <summary>
        ''' Default sub-number: Kopieren always creates the copy under it, Item.Save puts it into an
        ''' empty ZNR, and Teilen reads the status of this sub-number when none is passed.
        ''' </summary>
        Public Const gDefZNR As String = "00"
        '
        Private Const ACODETXT1 As String = "Baugesuch eingegangen, aber noch nicht bewilligt"
        Private Const ACODETXT2 As String = "Baugesuch bewilligt oder abgelehnt"
        Private Const ACODETXT3 As String = "Baubewilligung verlängert, aber noch nicht baubegonnen"
        Private Const ACODETXT4 As String = "Mit Bauprojekt begonnen (Beginn Bauphase)"
        Private Const ACODETXT5 As String = "Bauprojekt fertigerstellt (Ende Bauphase)"
        Private Const ACODETXT6 As String = "Gesuch, Projekt sistiert / zurückgestellt"
        Private Const ACODETXT7 As String = "Bauprojekt annulliert / zurückgezogen"
        Private Const ACODETXT8 As String = "Bauprojekt abgeschlossen (bereit zum Archivieren)"
        Private Const ACODETXT9 As String = "Dossier archiviert"
        '
        Private Shared pt As ProviderType = ProviderType.SqlServer
        '
        Private Shared Function SqlText(value As String) As String
            ' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. Rue
            ' d'Or becomes Rue d''Or. Nothing is passed through unchanged, and because the VB &
            ' operator treats Nothing as empty text, the SQL then compares against the empty
            ' literal ''.
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function
        '
        Public Shared Function GetItem(fallID As String, fallZNR As String, connectString As String) As Item
            '
            Dim strFilter As String = "PenKopf.ID='" & SqlText(fallID) & "'"
            ' Both key parts are escaped with SqlText before they reach the filter; Items.Read
            ' appends the BauPRO join and the default ID, ZNR order to this WHERE text.
            strFilter &= " AND PenKopf.ZNR='" & SqlText(fallZNR) & "'"
            '
            Dim bb As New Items
            ' Read appends to the fresh Items list, so the list holds only the rows of this query.
            bb.Read(strFilter, "", connectString)
            '
            If bb IsNot Nothing Then
                ' Count is used as a Boolean, so any non-zero count returns the first item in ID,
                ' ZNR order; with no matching header row the function falls through to Nothing.
                If bb.List.Count Then
                    Return bb.List.Item(0)
                End If
            End If
            '
            Return Nothing
            '
        End Function
        '
        Public Shared Function AdressIdMainBauherr(fallID As String, fallZNR As String, connectString As String) As String
            '
            Dim strSql As String = "SELECT ID"
            ' Looks up an address ID among the file's PenAdr rows of TYP 'H', the group
            ' CreateMailBodyMain lists under Bauherrschaft; the single-value helper turns the
            ' result into text.
            strSql &= " FROM PenAdr"
            strSql &= " Where FALLID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " And TYP='H'"
            ' The descending DEFADR order decides which row comes first when the file has several
            ' rows of type H.
            strSql &= " Order By DEFADR Desc"
            '
            Dim strId As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            Return strId
            '
        End Function
        ''' <summary>
        ''' Each of these parameterised read-only properties runs one GetValue query per access, so
        ''' reading several of them for the same file costs one database round trip each; GetItem
        ''' loads the whole row at once instead.
        ''' </summary>
        Public Shared ReadOnly Property Bezeichnung(strFallID As String, strFallZNR As String,
                                                    connectString As String) As String
            Get
                Dim con As String = GetValue("BEZ", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property Bauvorhaben(strFallID As String, strFallZNR As String,
                                                    connectString As String) As String
            Get
                Dim con As String = GetValue("BEZ2", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property Leitverfahren(strFallID As String, strFallZNR As String,
                                                      connectString As String) As String
            Get
                ' BEREICH holds the lead procedure of the file; ChangeLeitverfahren rewrites this
                ' column and Reaktivieren falls back to this property when it is given no area.
                Dim con As String = GetValue("BEREICH", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property StatusAktuell(strFallID As String, strFallZNR As String,
                                                      connectString As String) As String
            Get
                ' ABSCHLUSS holds the one-letter status code that StatusBezeichnung translates and
                ' Statuskontrolle.Update writes.
                Dim con As String = GetValue("ABSCHLUSS", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property Bausumme(strFallID As String, strFallZNR As String,
                                                 connectString As String) As Double
            Get
                Dim con As String = GetValue("SUMME1", strFallID, strFallZNR, connectString)
                Return ToDouble(con)
            End Get
        End Property
        Public Shared ReadOnly Property Objektadresse(strFallID As String, strFallZNR As String,
                                                      connectString As String) As String
            Get
                Dim con As String = GetValue("OBJADR", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property Hauptparzelle(strFallID As String, strFallZNR As String,
                                                      connectString As String) As String
            Get
                ' PARZSTR1 is a single text column of the header, separate from the parcel rows in
                ' PenParz that GetBauParzellen and Bauparzellen read.
                Dim con As String = GetValue("PARZSTR1", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property HasBaustatistik(strFallID As String, strFallZNR As String,
                                                      connectString As String) As Boolean
            Get
                Dim con As String = GetValue("BAUSTAT", strFallID, strFallZNR, connectString)
                ' Only J, in either case, gives True; N, empty text and any other value give
                ' False, the same rule CollectData applies to the Item flag.
                If con.ToUpper = "J" Then Return True
                '
                Return False
            End Get
        End Property
        '
        Public Shared ReadOnly Property ArtBauwerk(strFallID As String, strFallZNR As String, connectString As String) As String
            Get
                ' BFSART and, in the next property, BFSOBJEKT are the same header columns
                ' AddBaustatProject1 copies into a new statistics project as type and kind of
                ' building.
                Dim con As String = GetValue("BFSART", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property TypBauwerk(strFallID As String, strFallZNR As String, connectString As String) As String
            Get
                Dim con As String = GetValue("BFSOBJEKT", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property Anstösserplan(strFallID As String, strFallZNR As String, connectString As String) As String
            Get
                Dim con As String = GetValue("ANSTOSSPLAN", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        Public Shared ReadOnly Property RegistraturNrDms(strFallID As String, strFallZNR As String, connectString As String) As String
            Get
                Dim con As String = GetValue("REGNR", strFallID, strFallZNR, connectString)
                Return con
            End Get
        End Property
        ''' <summary>
        ''' strColumnBEZ is put into the SELECT as it stands, without escaping, so callers pass
        ''' fixed PenKopf column names; only the key values go through SqlText. The single-value
        ''' helper turns the result into text for the public properties above and for Teilen.
        ''' </summary>
        Private Shared Function GetValue(strColumnBEZ As String, strFallID As String, strFallZNR As String,
                              connectString As String) As String
            '
            Dim strSql As String = "Select " & strColumnBEZ & " From PenKopf"
            strSql &= " Where ID='" & SqlText(strFallID) & "'"
            strSql &= " And ZNR='" & SqlText(strFallZNR) & "'"
            '
            Dim strReturn As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            '
            Return strReturn
            '
        End Function
        '
        Public Shared ReadOnly Property DatumBaukontrolle(fallID As String, fallZNR As String,
                                                          forStatus As String, currentParameter As Karteien.Mandant.CurrentParameter, connectString As String) As String
            Get
                ' Returns the DATUM of the PenPos step that marks the given status: N uses the
                ' entry step, E the permit step, B the construction start and A the construction
                ' end, each step number taken from the client parameters.
                Dim strReturn As String
                '
                Dim strSql As String = "Select DATUM From PenPos"
                ' PenPos names the file column FALLID, unlike the header, which uses ID.
                strSql &= " Where FALLID='" & SqlText(fallID) & "'"
                strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                '
                If forStatus = "N" Then strSql &= " And FOLGE='" & SqlText(currentParameter.BakoBauEingang) & "'"
                ' Any forStatus other than N, E, B or A adds no FOLGE condition, so the query then
                ' covers every PenPos row of the file and the result depends on which row comes
                ' first.
                If forStatus = "E" Then strSql &= " And FOLGE='" & SqlText(currentParameter.BakoBauBewilligung) & "'"
                If forStatus = "B" Then strSql &= " And FOLGE='" & SqlText(currentParameter.BakoBauBeginn) & "'"
                If forStatus = "A" Then strSql &= " And FOLGE='" & SqlText(currentParameter.BakoBauEnde) & "'"
                '
                strReturn = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                '
                Return strReturn
                '
            End Get
        End Property
        '
        Public Shared Function StatusBezeichnung(ByVal vCodeID As String, Optional vBFS As Boolean = False) As String
            '
            Dim strReturn As String = String.Empty
            '
            If vCodeID.Length Then
                ' vBFS selects the numeric code set that Statuskontrolle.Update writes to
                ' BauPRO.KONTROLLE; codes outside the chosen set, and an empty code, return an
                ' empty string. Example: "6703" with vBFS True and "B" with vBFS False both give
                ' the fourth text.
                If vBFS Then
                    Select Case vCodeID
                        Case "6701"
                            strReturn = ACODETXT1
                        Case "6702"
                            strReturn = ACODETXT2
                        Case "6703"
                            strReturn = ACODETXT4
                        Case "6704"
                            strReturn = ACODETXT5
                        Case "6706"
                            strReturn = ACODETXT6
                        Case "6700"
                            strReturn = ACODETXT7
                    End Select
                Else
                    Select Case vCodeID
                        Case "N"
                            strReturn = ACODETXT1
                        Case "E"
                            strReturn = ACODETXT2
                        Case "V"
                            strReturn = ACODETXT3
                        Case "B"
                            strReturn = ACODETXT4
                        Case "A"
                            strReturn = ACODETXT5
                        Case "S"
                            strReturn = ACODETXT6
                        Case "Z"
                            strReturn = ACODETXT7
                        Case "F"
                            strReturn = ACODETXT8
                        Case "Y"
                            strReturn = ACODETXT9
                    End Select
                End If
            End If
            '
            Return strReturn
            '
        End Function
        '
        Public Shared ReadOnly Property AnzahlEinsprachen(vFallID As String, vFallZNR As String,
                                                      connectString As String) As Integer
            Get
                ' Counts the objection rows of the file by loading them and taking the row count;
                ' under SQL comparison rules a row whose STNAHME is NULL fails the <> '1' test and
                ' is not counted either.
                Dim strSql As String = "SELECT LC FROM PenEins"
                strSql &= " Where FALLID='" & SqlText(vFallID) & "'"
                strSql &= " And ZNR='" & SqlText(vFallZNR) & "'"
                strSql &= " And STNAHME<>'1'"
                '
                Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
                ' Nothing from GetData is reported as zero objections rather than as an error.
                If dt Is Nothing Then Return 0
                '
                Return dt.Rows.Count
                '
            End Get
        End Property
        '
        Public Shared ReadOnly Property Auflagen_UNUSED(vFallID As String, vFallZNR As String,
                                                  OnlyPendenteAuflagen As Boolean, bInsertBreakLines As Boolean,
                                                  connectString As String) As String
            Get
                Dim strRes As String = ""
                '
                Dim strSql As String = "Select Stamm.BEZ, PenAufl.NOTIZ, PenAufl.VERSANDT, "
                ' Builds the condition text of one file from PenAufl joined to its Stamm entries
                ' of TYP 'O', ordered by Stamm.VIEWORDER and then ID; InsertAuflagen produces the
                ' same text for many files with one query.
                strSql &= "PenAufl.ERLEDIGTDT"
                strSql &= " From PenAufl, Stamm"
                strSql &= " Where (PenAufl.ID=Stamm.ID)"
                strSql &= " And Stamm.TYP='O'"
                strSql &= " And PenAufl.FALLID='" & SqlText(vFallID) & "'"
                strSql &= " And PenAufl.ZNR='" & SqlText(vFallZNR) & "'"
                ' With OnlyPendenteAuflagen only rows with ERLEDIGT 'N' are read, and the received
                ' date is then left out of the text.
                If OnlyPendenteAuflagen Then strSql &= " And PenAufl.ERLEDIGT='N'"
                strSql &= " Order By Stamm.VIEWORDER, Stamm.ID"
                '
                Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
                If dt Is Nothing Then Return strRes
                '
                Dim dr As DataRow
                Dim strValue As String
                '
                For Each dr In dt.Rows
                    ' Per condition: the name, then if a sent date exists a newline or a space and
                    ' '(Ausgang am: d1' closed by ')' or by '  Erhalten am: d2)', then the note
                    ' framed by newlines, then an empty line. Example: name X, sent d1, received
                    ' d2, no note, break lines off gives 'X (Ausgang am: d1  Erhalten am: d2)'
                    ' followed by a newline.
                    strRes &= Format.ToString(dr.Item("BEZ"))
                    strValue = Format.ToString(dr.Item("VERSANDT"))
                    If strValue.Length Then
                        If bInsertBreakLines Then
                            strRes &= Environment.NewLine()
                        Else
                            strRes &= " "
                        End If
                        '
                        strRes &= "(Ausgang am: " & strValue
                        ' For pending-only output the bracket closes right after the sent date.
                        If OnlyPendenteAuflagen Then
                            strRes &= ")"
                        Else
                            strValue = Format.ToString(dr.Item("ERLEDIGTDT"))
                            If strValue.Length Then
                                strRes &= "  Erhalten am: " & strValue & ")"
                            Else
                                strRes &= ")"
                            End If
                        End If
                    End If
                    ' A note is set off by a newline before and after it, so it starts on its own
                    ' line below the dates.
                    strValue = Format.ToString(dr.Item("NOTIZ"))
                    If strValue.Length Then
                        strRes &= Environment.NewLine & strValue & Environment.NewLine
                    End If
                    ' Every condition ends with a newline, which separates one entry from the
                    ' next.
                    strRes &= Environment.NewLine
                Next
                '
                Return strRes
                '
            End Get
        End Property
        ''' <summary>
        ''' Fills colNAME of every non-deleted row in dt with the condition text of that row's
        ''' FALLID and ZNR, loading the conditions of all files in arFallID with one query instead
        ''' of one per row. dt must carry FALLID, ZNR and colNAME columns; it is changed in place
        ''' and also returned.
        ''' </summary>
        Public Shared Function InsertAuflagen(dt As DataTable, arFallID As ArrayList, colNAME As String,
                                              OnlyPendenteAuflagen As Boolean, bInsertBreakLines As Boolean,
                                              connectString As String) As DataTable
            '
            If dt Is Nothing Then Return dt
            '
            Dim strFallIDs As String = Format.ArrayList(arFallID, True, ",")
            ' Format.ArrayList builds the list text for the IN clause; when it is empty no query
            ' runs and dt comes back untouched, as it does when dt is Nothing or the query yields
            ' Nothing.
            If strFallIDs.Length = 0 Then Return dt
            '
            Dim strSql As String = "SELECT "
            strSql &= "PenAufl.FALLID"
            strSql &= ", PenAufl.ZNR"
            strSql &= ", PenAufl.NOTIZ"
            strSql &= ", PenAufl.VERSANDT"
            strSql &= ", PenAufl.ERLEDIGTDT"
            strSql &= ", Stamm.BEZ"
            strSql &= " FROM PenAufl"
            strSql &= " INNER JOIN Stamm ON PenAufl.ID=Stamm.ID"
            ' The SQL filters by FALLID only; the ZNR match happens per target row in the
            ' DataTable.Select below, so one query serves all sub-numbers of the listed files.
            strSql &= " WHERE PenAufl.FALLID IN " & strFallIDs
            strSql &= " And Stamm.TYP='O'"
            If OnlyPendenteAuflagen Then strSql &= " And PenAufl.ERLEDIGT='N'"
            strSql &= " ORDER BY Stamm.VIEWORDER, Stamm.ID"
            '
            Dim dtData As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            ' From here on the data stays in memory; dtData is only read, and only dt is written.
            If dtData Is Nothing Then Return dt
            '
            Dim dr As DataRow
            Dim strSort As String
            Dim drData() As DataRow
            Dim strID As String
            Dim strZNR As String
            Dim strRes As String
            Dim drDat As DataRow
            Dim strVALUE As String
            '
            For Each dr In dt.Rows
                ' Reading a field of a row marked Deleted throws, so such rows are skipped and
                ' keep their old colNAME value.
                If dr.RowState <> DataRowState.Deleted Then
                    strID = Format.ToString(dr.Item("FALLID"))
                    strZNR = Format.ToString(dr.Item("ZNR"))
                    ' ID and ZNR go into the Select expression without quote escaping, so they are
                    ' expected to hold no single quote. A target row with no matching conditions
                    ' gets an empty string, which clears any earlier value in colNAME.
                    strSort = "FALLID='" & strID & "'"
                    strSort &= " And ZNR='" & strZNR & "'"
                    drData = dtData.Select(strSort)
                    strRes = ""
                    ' The text layout per matched condition is the same as in Auflagen_UNUSED,
                    ' including the pending-only handling of the received date.
                    For Each drDat In drData
                        strRes &= Format.ToString(drDat.Item("BEZ"))
                        strVALUE = Format.ToString(drDat.Item("VERSANDT"))
                        If strVALUE.Length Then
                            If bInsertBreakLines Then
                                strRes &= Environment.NewLine()
                            Else
                                strRes &= " "
                            End If
                            '
                            strRes &= "(Ausgang am: " & strVALUE
                            If OnlyPendenteAuflagen Then
                                strRes &= ")"
                            Else
                                strVALUE = Format.ToString(drDat.Item("ERLEDIGTDT"))
                                If strVALUE.Length Then
                                    strRes &= "  Erhalten am: " & strVALUE & ")"
                                Else
                                    strRes &= ")"
                                End If
                            End If
                        End If
                        strVALUE = Format.ToString(drDat.Item("NOTIZ"))
                        If strVALUE.Length Then
                            strRes &= Environment.NewLine & strVALUE & Environment.NewLine
                        End If
                        strRes &= Environment.NewLine
                    Next
                    '
                    dr.Item(colNAME) = strRes
                End If
            Next
            '
            Return dt
            '
        End Function
        '
        Public Shared Function InsertAmtsstellen(dt As DataTable, arFallID As ArrayList, colNAME As String, bInsertBreakLines As Boolean,
                                                 connectString As String) As DataTable
            '
            If dt Is Nothing Then Return dt
            '
            Dim strFallIDs As String = Format.ArrayList(arFallID, True, ",")
            ' Works like InsertAuflagen but with the consultation rows of PenVern of TYP 'E', the
            ' same type AddAmtsstellen creates, and their sent and returned dates; target rows
            ' marked Deleted are skipped.
            If strFallIDs.Length = 0 Then Return dt
            '
            Dim strSql As String = "SELECT FALLID, ZNR, BEZ, VERSANDT, RETOURDT From PenVern"
            ' As in InsertAuflagen, only FALLID is filtered in SQL and the ZNR match happens in
            ' memory per target row.
            strSql &= " WHERE FALLID IN " & strFallIDs
            strSql &= " And TYP='E'"
            '
            Dim dtData As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dtData Is Nothing Then Return dt
            '
            Dim dr As DataRow
            Dim strSort As String
            Dim drData() As DataRow
            Dim strID As String
            Dim strZNR As String
            Dim strRes As String
            Dim drDat As DataRow
            Dim strDateAusgang As String
            Dim strDateEingang As String
            '
            For Each dr In dt.Rows
                If dr.RowState <> DataRowState.Deleted Then
                    strID = Format.ToString(dr.Item("FALLID"))
                    strZNR = Format.ToString(dr.Item("ZNR"))
                    strSort = "FALLID='" & strID & "'"
                    strSort &= " And ZNR='" & strZNR & "'"
                    ' Matches are sorted by BEZ ascending in memory, since the SQL has no ORDER
                    ' BY.
                    drData = dtData.Select(strSort, "BEZ Asc")
                    strRes = ""
                    For Each drDat In drData
                        ' Per authority: '- name', then, if either date exists, an optional
                        ' newline and '(Versand: d1 / Erhalten: d2)', the slash only when both
                        ' exist, then a newline. Example: name X with only a returned date d2 and
                        ' break lines off gives '- X(Erhalten: d2)'.
                        strRes &= "- " & Format.ToString(drDat.Item("BEZ"))
                        '
                        strDateAusgang = Format.ToString(drDat.Item("VERSANDT"))
                        strDateEingang = Format.ToString(drDat.Item("RETOURDT"))
                        ' Or evaluates both sides, which is fine here since both values are plain
                        ' strings already read.
                        If (strDateAusgang.Length <> 0) Or (strDateEingang.Length <> 0) Then
                            If bInsertBreakLines Then
                                strRes &= Environment.NewLine()
                            End If
                            '
                            strRes &= "("
                            If strDateAusgang.Length Then
                                strRes &= "Versand: " & strDateAusgang
                            End If
                            If strDateEingang.Length Then
                                If strDateAusgang.Length Then strRes &= " / "
                                strRes &= "Erhalten: " & strDateEingang
                            End If
                            strRes &= ")"
                        End If
                        strRes &= Environment.NewLine()
                    Next
                    '
                    dr.Item(colNAME) = strRes
                End If
            Next
            '
            Return dt
            '
        End Function
        '
        Public Shared Function Adressen(fallID As String, fallZNR As String, dtMain As DataTable,
                                      connectString As String) As DataTable
            '
            Dim strCOLNAMES As String = "SELECT "
            ' Collects the addresses involved in a file into dtMain in three passes: objectors
            ' from PenEins whose STNAHME is not '1', consulted authorities from PenVern and the
            ' file's own rows from PenAdr. dtMain must have ID and BEZ columns, and BEZ is built
            ' as 'BEZ1, STRASSE, ORT'.
            strCOLNAMES &= "Adresse.ID"
            strCOLNAMES &= ", Adresse.BEZ1"
            strCOLNAMES &= ", Adresse.BEZ2"
            strCOLNAMES &= ", Adresse.STRASSE"
            strCOLNAMES &= ", Adresse.ORT"
            '
            Dim strSql As String = strCOLNAMES
            '
            strSql &= " FROM PenEins"
            ' Addresses come from the Adresse table joined by ID, so an entry whose ID has no
            ' Adresse row is not listed.
            strSql &= " INNER JOIN Adresse ON (PenEins.ID=Adresse.ID)"
            strSql &= " WHERE PenEins.FALLID='" & SqlText(fallID) & "'"
            strSql &= " And PenEins.ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " And PenEins.STNAHME<>'1'"
            '
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim drRow As DataRow
                ' The first pass adds every row without looking at dtMain, so an ID already
                ' present in the caller's table or an address with several objections is added
                ' each time; only the later passes skip IDs already present.
                For Each dr In dt.Rows
                    drRow = dtMain.NewRow
                    drRow.Item("ID") = dr.Item("ID")
                    drRow.Item("BEZ") = Format.ToString(dr.Item("BEZ1")) & ", " &
                        Format.ToString(dr.Item("STRASSE")) & ", " &
                        Format.ToString(dr.Item("ORT"))
                    dtMain.Rows.Add(drRow)
                Next
                ' AcceptChanges after each pass leaves dtMain with no pending changes for the
                ' caller; the ID lookups in the next pass would find the added rows either way.
                dtMain.AcceptChanges()
            End If
            '
            strSql = strCOLNAMES
            strSql &= " FROM PenVern"
            ' Unlike AnzahlEinsprachen-style filters, the consultation pass reads every PenVern
            ' type for the file.
            strSql &= " INNER JOIN Adresse ON (PenVern.ID=Adresse.ID)"
            strSql &= " WHERE PenVern.FALLID='" & SqlText(fallID) & "'"
            strSql &= " And PenVern.ZNR='" & SqlText(fallZNR) & "'"
            '
            dt = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim strID As String
                Dim strSort As String
                Dim drSel() As DataRow
                Dim drAdd As DataRow
                For Each dr In dt.Rows
                    strID = Format.ToString(dr.Item("ID"))
                    ' The ID goes into the Select expression unescaped; a match means an earlier
                    ' pass or row already listed this address, so it is not added twice.
                    strSort = "ID='" & strID & "'"
                    drSel = dtMain.Select(strSort)
                    If drSel.Length = 0 Then
                        drAdd = dtMain.NewRow
                        drAdd.Item("ID") = strID
                        drAdd.Item("BEZ") = Format.ToString(dr.Item("BEZ1")) & ", " &
                            Format.ToString(dr.Item("STRASSE")) & ", " &
                            Format.ToString(dr.Item("ORT"))
                        dtMain.Rows.Add(drAdd)
                    End If
                Next
                dtMain.AcceptChanges()
            End If
            '
            strSql = strCOLNAMES
            strSql &= " FROM PenAdr"
            strSql &= " INNER JOIN Adresse ON (PenAdr.ID=Adresse.ID)"
            ' The file filter sits in the join condition rather than in a WHERE clause; for an
            ' inner join the rows returned are the same.
            strSql &= " And PenAdr.FALLID='" & SqlText(fallID) & "'"
            strSql &= " And PenAdr.ZNR='" & SqlText(fallZNR) & "'"
            '
            dt = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim strID As String
                Dim strSort As String
                Dim drSel() As DataRow
                Dim drAdd As DataRow
                For Each dr In dt.Rows
                    strID = Format.ToString(dr.Item("ID"))
                    strSort = "ID='" & strID & "'"
                    drSel = dtMain.Select(strSort)
                    If drSel.Length = 0 Then
                        drAdd = dtMain.NewRow
                        ' Unlike the consultation pass, the raw ID value is copied rather than its
                        ' text form; both end in the same ID column.
                        drAdd.Item("ID") = dr.Item("ID")
                        drAdd.Item("BEZ") = Format.ToString(dr.Item("BEZ1")) & ", " &
                            Format.ToString(dr.Item("STRASSE")) & ", " &
                            Format.ToString(dr.Item("ORT"))
                        dtMain.Rows.Add(drAdd)
                    End If
                Next
                dtMain.AcceptChanges()
            End If
            '
            Return dtMain
            '
        End Function
        '
        Public Shared Function GebäudeVersNr(connectString As String) As DataTable
            '
            Dim strSql As String = "SELECT FALLID"
            ' Loads building insurance numbers of all files, sorted by file, sub-number and
            ' number, leaving out LC 'J'. A row whose file, sub-number and GEBNR equal the
            ' preceding row of the sorted set is removed.
            strSql &= ", ZNR"
            strSql &= ", GEBNR"
            strSql &= " FROM PenParzGeb"
            ' Rows with LC 'J' are excluded here, as in GebäudeNrn.
            strSql &= " WHERE LC<>'J'"
            strSql &= " ORDER BY FALLID"
            strSql &= ", ZNR"
            strSql &= ", GEBNR ASC"
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            '
            Dim dr As DataRow
            Dim strGebnrAlt As String
            Dim strGebnr As String
            '
            If dt IsNot Nothing Then
                strGebnrAlt = ""
                For Each dr In dt.Rows
                    ' Joining the three fields with tabs builds one comparison key, and because
                    ' the query sorts on all three, equal keys are adjacent, so comparing with the
                    ' previous row is enough to drop repeats. The tab keeps '1'+'23' apart from
                    ' '12'+'3'.
                    strGebnr = Format.ToString(dr.Item("FALLID")) & vbTab & Format.ToString(dr.Item("ZNR")) & vbTab & Format.ToString(dr.Item("GEBNR"))
                    If strGebnr = strGebnrAlt Then
                        ' strGebnrAlt is updated for deleted rows too, so a run of three equal
                        ' rows keeps only the first.
                        dr.Delete()
                    End If
                    strGebnrAlt = strGebnr
                Next
                ' AcceptChanges commits the deletions, so callers such as GebäudeVersNrFall see
                ' one row per distinct key; with Nothing from GetData, Nothing is returned.
                dt.AcceptChanges()
            End If
            Return dt
            '
        End Function
        '
        Public Shared ReadOnly Property GebäudeVersNrFall(strFallID As String, strFallZNR As String, dt As DataTable) As String
            Get
                '
                Dim strReturn As String = ""
                '
                If dt IsNot Nothing Then
                    ' Meant to be fed the table from GebäudeVersNr, loaded once, so per-file
                    ' lookups run in memory; returns that file's GEBNR values comma-separated,
                    ' skipping empty ones. Example: rows 12, empty and 15 give '12,15'. The key
                    ' values go into the Select expression unescaped.
                    Dim strSort As String = "FALLID='" & strFallID & "'"
                    strSort &= " And ZNR='" & strFallZNR & "'"
                    '
                    Dim drSel() As DataRow = dt.Select(strSort)
                    ' Length used as a Boolean: with no matching rows the empty string is
                    ' returned.
                    If drSel.Length Then
                        Dim dr As DataRow
                        Dim strValue As String
                        For Each dr In drSel
                            strValue = Format.ToString(dr.Item("GEBNR"))
                            If strValue.Length Then
                                strReturn &= strValue & ","
                            End If
                        Next
                        If strReturn.Length Then
                            ' Removes the one trailing comma the loop leaves behind.
                            strReturn = strReturn.Substring(0, strReturn.Length - 1)
                        End If
                    End If
                End If
                '
                Return strReturn
                '
            End Get
        End Property
        '
        Public Shared Function GebäudeNrn(fallID As String, fallZNR As String, AsInRange As Boolean,
                                        connectString As String) As String
            '
            Dim strRes As String = ""
            '
            Dim strSql As String = "SELECT GEBNR"
            ' Reads one file's building numbers sorted ascending, drops repeats and hands the list
            ' to Format.ArrayList, which receives AsInRange and the comma separator; the result
            ' stays empty when the query yields Nothing.
            strSql &= " FROM PenParzGeb"
            strSql &= " WHERE FALLID='" & SqlText(fallID) & "'"
            strSql &= " AND ZNR='" & SqlText(fallZNR) & "'"
            strSql &= " AND LC<>'J'"
            strSql &= " ORDER BY GEBNR ASC"
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If dt IsNot Nothing Then
                Dim ar As New ArrayList
                Dim dr As DataRow
                Dim gebNrOld As String = ""
                Dim strGebNr As String
                For Each dr In dt.Rows
                    strGebNr = Format.ToString(dr.Item("GEBNR"))
                    ' The sort makes equal numbers adjacent, so comparing with the previous value
                    ' removes every repeat. Example: 3, 3, 7 gives the list 3, 7.
                    If strGebNr <> gebNrOld Then ar.Add(strGebNr)
                    gebNrOld = strGebNr
                Next
                strRes = Format.ArrayList(ar, AsInRange, ",")
            End If
            '
            Return strRes
            '
        End Function
        '
        Public Shared Function GutschriftAuflage(fallID As String, fallZNr As String, datumEinspracheFristVon As String, datumEinspracheFristBis As String,
                                                 connectString As String) As Long
            '
            Dim lngResult As Long = 0
            ' Computes a working-day credit from completed conditions: for each with both dates
            ' valid it counts working days from sending to completion with Kalender.Arbeitstage
            ' over the calendar table loaded once, keeps the largest count and that row's
            ' completion date, then compares that date with the objection period to choose the
            ' credit.
            Dim dtData As DataTable
            '
            Dim dt As DataTable = Karteien.Kalender.GetKalenderTage("", connectString)
            '
            Dim strSql As String = "Select VERSANDT, ERLEDIGTDT From PenAufl"
            strSql &= " Where FALLID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNr) & "'"
            ' Only conditions with ACODE 'E' that are marked completed take part.
            strSql &= " And ACODE='E'"
            strSql &= " And ERLEDIGT='J'"
            dtData = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            '
            ' Nur das grösste Delta eines Auflagen-Bearbeitungsintervalls zählt zur Fristen-Gutschrift!
            ' ------------------------------------------------------------------------------------------
            '
            If dtData IsNot Nothing Then
                ' lngDatumMAX holds the largest count so far and strDatumMAXERLEDIGT the
                ' completion date of that row; both stay at their start values if no row
                ' qualifies.
                Dim lngDatumMAX As Long = 0
                Dim strDatumMAXERLEDIGT As String = ""
                Dim dr As DataRow
                Dim dateVERSANDT As String
                Dim dateERLEDIGT As String
                Dim lngDatePunkt As Long
                For Each dr In dtData.Rows
                    dateVERSANDT = Format.ToString(dr.Item("VERSANDT"))
                    dateERLEDIGT = Format.ToString(dr.Item("ERLEDIGTDT"))
                    ' Rows whose sent or completion date is missing or not parseable are skipped.
                    If IsDate(dateVERSANDT) And IsDate(dateERLEDIGT) Then
                        ' The same calendar table is reused for every row and for the final
                        ' comparison below.
                        lngDatePunkt = Karteien.Kalender.Arbeitstage(dateVERSANDT, dateERLEDIGT, dt)
                        ' Counts above 3650 are treated as 0, so such a row can never become the
                        ' maximum.
                        If lngDatePunkt > 3650 Then lngDatePunkt = 0
                        ' Strictly greater: on a tie the earlier row keeps its completion date,
                        ' and a count of 0 never sets the maximum, so if every count is 0 the
                        ' completion date stays empty and no credit results.
                        If lngDatePunkt > lngDatumMAX Then
                            lngDatumMAX = lngDatePunkt
                            strDatumMAXERLEDIGT = dateERLEDIGT
                        End If
                    End If
                Next
                '
                If IsDate(strDatumMAXERLEDIGT) Then
                    If IsDate(datumEinspracheFristBis) Then
                        ' Completion after the period end: the credit is the working days from the
                        ' period end to that completion date, not the maximum count. Example: a
                        ' largest count of 12 whose completion lies two working days after
                        ' datumEinspracheFristBis gives 2.
                        If CDate(strDatumMAXERLEDIGT) > CDate(datumEinspracheFristBis) Then
                            lngResult = Karteien.Kalender.Arbeitstage(datumEinspracheFristBis, strDatumMAXERLEDIGT, dt)
                            'Einmaliges delta ERLEDIGTDT-FristAuflage grösser als Einsprachefrist
                        Else
                            '
                            ' Im Rahmen der Einspracheverfahrens-Frist
                            ' ----------------------------------------
                            If IsDate(datumEinspracheFristVon) AndAlso
                                CDate(strDatumMAXERLEDIGT) < CDate(datumEinspracheFristVon) Then
                                ' Completion on or before the period end: the maximum count is
                                ' credited only when that completion came before the period start;
                                ' completion inside the period gives 0.
                                lngResult = lngDatumMAX
                            End If
                        End If
                    ElseIf IsDate(datumEinspracheFristVon) Then
                        ' Without a valid period end the period start alone decides, with the same
                        ' before-start rule.
                        If CDate(strDatumMAXERLEDIGT) < CDate(datumEinspracheFristVon) Then
                            lngResult = lngDatumMAX
                        End If
                    Else
                        ' With neither period date valid the maximum count is credited in full.
                        lngResult = lngDatumMAX
                    End If
                End If
                '
            End If
            '
            Return lngResult
            '
        End Function
        '
        Public Shared Function GutschriftVernehmlassung(fallID As String, fallZNR As String, datumEinspracheFristBis As String, boolEinspracheverfahren As Boolean,
                                                        connectString As String) As Long
            '
            Dim lngResult As Long = 0
            ' The credit is the working days from the objection-period end to the latest relevant
            ' date; it stays 0 when either date is missing or not parseable, or when the latest
            ' date is not after the period end.
            Dim strDatum As String = ""
            '
            'wenn Einspracheverfahren:
            '- Datum der letzten erledigten Einsprache (lastEinspracheDateERLEDIGT)
            'wenn Baubewilligungsverfahren:
            '- Datum der letzten erledigten Vernehmlassung (lastVernehmlassungDateRETOUR)
            '---------------------------------------------------------------------------
            If boolEinspracheverfahren Then
                ' For an objection procedure the latest completion date of objections counts;
                ' otherwise the latest return date of consultations.
                strDatum = GetLastDateEinsprachen(fallID, fallZNR, connectString)
            Else
                strDatum = GetLastDateVernehmlassung(fallID, fallZNR, connectString)
            End If
            '
            ' strDatum: Nur das grösste Delta eines Verfahrens(Vernehmlassung; Einspracheverfahren)-Bearbeitungsintervalls zählt zur Fristen-Gutschrift!
            ' ------------------------------------------------------------------
            If IsDate(strDatum) AndAlso IsDate(datumEinspracheFristBis) Then
                ' Both dates must parse before they are compared.
                If CDate(strDatum) > CDate(datumEinspracheFristBis) Then
                    ' The calendar table is loaded only when a credit is actually computed.
                    Dim dt As DataTable = Karteien.Kalender.GetKalenderTage("", connectString)
                    lngResult = Karteien.Kalender.Arbeitstage(datumEinspracheFristBis, strDatum, dt)
                End If
            End If
            '
            Return lngResult
            '
        End Function
        '
        Private Shared Function GetLastDateVernehmlassung(vFallID As String, vFallZNR As String, connectString As String) As String
            '
            Dim strRES As String = ""
            '
            'Letzte Vernehmlassung errechnen
            '-------------------------------
            Dim strSql As String = "Select RETOURDT From PenVern"
            ' Returns the latest RETOURDT of returned consultations of TYP 'E' as dd.MM.yyyy, or
            ' an empty string when no row holds a valid date.
            strSql &= " Where FALLID='" & SqlText(vFallID) & "'"
            strSql &= " And ZNR='" & SqlText(vFallZNR) & "'"
            strSql &= " And TYP='E'"
            ' Only consultations flagged returned take part, so outstanding ones never move the
            ' latest date.
            strSql &= " And RETOUR='J'"
            strSql &= " Order By RETOURDT"
            '
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim strREtd As String
                For Each dr In dt.Rows
                    ' The loop compares parsed dates itself, so the result does not depend on the
                    ' ORDER BY; the running maximum is held as yyyy.MM.dd text between rows.
                    strREtd = Format.ToString(dr.Item("RETOURDT"))
                    If IsDate(strREtd) Then
                        If strRES.Length = 0 Then
                            strRES = CDate(strREtd).ToString("yyyy.MM.dd")
                        ElseIf CDate(strREtd) > CDate(strRES) Then
                            strRES = CDate(strREtd).ToString("yyyy.MM.dd")
                        End If
                    End If
                Next
            End If
            '
            If IsDate(strRES) Then
                ' The maximum is reformatted to dd.MM.yyyy, the date format used throughout this
                ' class.
                strRES = Convert.ToDateTime(strRES).ToString("dd.MM.yyyy")
            End If
            Return strRES
            '
        End Function
        '
        Private Shared Function GetLastDateEinsprachen(vFallID As String, vFallZNR As String, connectString As String) As String
            '
            Dim strRES As String = ""
            '
            'Letzte Einsprache errechnen
            '-------------------------------
            Dim strSql As String = "Select ERLEDIGTDT From PenEins"
            ' Same procedure as GetLastDateVernehmlassung, over completed objections whose STNAHME
            ' is not '1' and their ERLEDIGTDT.
            strSql &= " Where FALLID='" & SqlText(vFallID) & "'"
            strSql &= " And ZNR='" & SqlText(vFallZNR) & "'"
            strSql &= " And ERLEDIGT='J'"
            ' The same STNAHME exclusion as in AnzahlEinsprachen and Adressen.
            strSql &= " And STNAHME<>'1'"
            strSql &= " Order By ERLEDIGTDT"
            '
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim strREtd As String
                For Each dr In dt.Rows
                    strREtd = Format.ToString(dr.Item("ERLEDIGTDT"))
                    If IsDate(strREtd) Then
                        If strRES.Length = 0 Then
                            strRES = CDate(strREtd).ToString("yyyy.MM.dd")
                        ElseIf CDate(strREtd) > CDate(strRES) Then
                            strRES = CDate(strREtd).ToString("yyyy.MM.dd")
                        End If
                    End If
                Next
            End If
            '
            If IsDate(strRES) Then
                strRES = Convert.ToDateTime(strRES).ToString("dd.MM.yyyy")
            End If
            Return strRES
            '
        End Function
        '
        Public Shared Function Bauparzellen(connectString As String) As DataTable
            '
            Dim strSql As String = "Select FALLID, ZNR, ID From PenParz"
            ' Loads every parcel row of every file in one query, for repeated in-memory lookups
            ' through BauparzellenFall; the result is whatever GetData returns, Nothing included.
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            '
            Return dt
            '
        End Function
        '
        Public Shared ReadOnly Property BauparzellenFall(strFallID As String, strFallZNR As String, dt As DataTable) As String
            Get
                '
                Dim strReturn As String = ""
                '
                If dt IsNot Nothing Then
                    ' Same pattern as GebäudeVersNrFall: returns the parcel IDs of one file
                    ' comma-separated, without a trailing comma, and empty when dt is Nothing or
                    ' has no match.
                    Dim strSort As String = "FALLID='" & strFallID & "'"
                    strSort &= " And ZNR='" & strFallZNR & "'"
                    '
                    Dim drSel() As DataRow = dt.Select(strSort)
                    If drSel.Length Then
                        Dim dr As DataRow
                        Dim strValue As String
                        For Each dr In drSel
                            strValue = Format.ToString(dr.Item("ID"))
                            If strValue.Length Then
                                strReturn &= strValue & ","
                            End If
                        Next
                        If strReturn.Length Then
                            strReturn = strReturn.Substring(0, strReturn.Length - 1)
                        End If
                    End If
                End If
                '
                Return strReturn
                '
            End Get
        End Property
        '
        Private Shared Function ReadBauParzellen(fallID As String, fallZNR As String, connectString As String,
                                               Optional stripOffGrundbuchNr As Boolean = False,
                                               Optional params As Karteien.Mandant.CurrentParameter = Nothing,
                                               Optional grundbuchKreise As DataTable = Nothing) As List(Of String)
            '
            Dim ar As New List(Of String)
            '
            Dim strSql As String = "Select ID From PenParz"
            ' Returns the parcel IDs of one file as a list that is empty, never Nothing, when
            ' there are none or the query yields Nothing.
            strSql &= " Where FALLID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            '
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If dt IsNot Nothing Then
                ' Both conditions are evaluated; only with stripOffGrundbuchNr True and params
                ' given is each ID passed through Karteien.Parzelle.ResolveParzelleUndGrundbuchNr
                ' together with grundbuchKreise, otherwise the IDs are returned as stored.
                If stripOffGrundbuchNr And params IsNot Nothing Then
                    Dim dr As DataRow
                    Dim strPARZ As String
                    Dim strRes As String
                    '
                    For Each dr In dt.Rows
                        strPARZ = Format.ToString(dr.Item("ID"))
                        ' The resolved text replaces the stored ID in the list, one entry per
                        ' parcel row.
                        strRes = Karteien.Parzelle.ResolveParzelleUndGrundbuchNr(strPARZ, params, grundbuchKreise)
                        ar.Add(strRes)
                    Next
                Else
                    Dim dr As DataRow
                    Dim strPARZ As String
                    '
                    For Each dr In dt.Rows
                        strPARZ = Format.ToString(dr.Item("ID"))
                        ar.Add(strPARZ)
                    Next
                End If
            End If
            '
            Return ar
            '
        End Function
        ''' <summary>
        ''' Array form of the parcel list for callers that need String().
        ''' </summary>
        Public Shared Function GetBauParzellen(fallID As String, fallZNR As String, connectString As String) As String()
            '
            Dim ar As List(Of String) = ReadBauParzellen(fallID, fallZNR, connectString)
            ' With no parcels a one-element array holding an empty string is returned instead of
            ' an empty array, so callers can read element 0 without a length check.
            If ar.Count Then
                ' The upper bound Count - 1 gives exactly Count slots, copied in list order.
                Dim strARR(ar.Count - 1) As String
                Dim i As Integer
                For i = 0 To ar.Count - 1
                    strARR(i) = ar.Item(i)
                Next
                Return strARR
            End If
            '
            Dim strEmpty(0) As String
            strEmpty(0) = String.Empty
            Return strEmpty
            '
        End Function
        ''' <summary>
        ''' Text form of the parcel list; the optional parameters are passed straight to
        ''' ReadBauParzellen, and CreateMailBodyMain calls this with stripOffGrundbuchNr True and
        ''' the GRDBUCHNR codes.
        ''' </summary>
        Public Shared Function GetBauParzellen1(fallID As String, fallZNR As String, AsInRange As Boolean,
                                              connectString As String,
                                               Optional stripOffGrundbuchNr As Boolean = False,
                                               Optional params As Karteien.Mandant.CurrentParameter = Nothing,
                                               Optional grundbuchKreise As DataTable = Nothing) As String
            '
            Dim ar As List(Of String) = ReadBauParzellen(fallID, fallZNR, connectString, stripOffGrundbuchNr,
                                                         params, grundbuchKreise)
            '
            If ar IsNot Nothing Then
                Dim strRes As String
                If AsInRange Then
                    ' AsInRange chooses Format.SqlInRange, whose output format is decided by that
                    ' helper.
                    strRes = Format.SqlInRange(ar)
                    Return strRes
                End If
                '
                strRes = Format.ToSeparatedString(ar, ",")
                Return strRes
            End If
            '
            Return String.Empty
            '
        End Function
        '
        Public Shared Function IsExisting(fallID As String, fallZNR As String, connectString As String) As Boolean
            '
            Dim strKeyColums() As String = {"ID", "ZNR"}
            ' True when a PenKopf row with this ID and ZNR exists, checked through RowIsAdded on
            ' the two key columns; Kopieren uses it to refuse writing over an existing file.
            Dim strKeyValues() As String = {fallID, fallZNR}
            Dim pIsExisting As Boolean = RowIsAdded(cTableName, strKeyColums, strKeyValues, connectString, pt, True)
            Return pIsExisting
            '
        End Function
        '
        Public Shared Function AddAmtsstellen(fallID As String, fallZNR As String, bereichID As String,
                                            benutzerID As String, connectString As String) As String
            ' Creates a consultation row in PenVern with TYP 'E' for each authority configured as
            ' Baurecht Amtsstelle for the area, keyed by file, sub-number, type and authority ID,
            ' with today's date and both sent and returned flags 'N'.
            Dim strMSG As String = ""
            '
            Dim dt As DataTable = Karteien.Baurecht.GetItems("BAKO",
                bereichID, Karteien.Baurecht.BaurechtCd.Amtsstelle, connectString)
            '
            If dt IsNot Nothing Then
                ' Four key fields and eight value columns, filled once and reused for every
                ' authority.
                Dim strKeyFields(3) As String
                Dim strKeyValues(3) As String
                Dim strColumns() As String
                Dim strValues() As String
                '
                Dim dr As DataRow
                Dim strID As String
                '
                strKeyFields(0) = "FALLID"
                strKeyFields(1) = "ZNR"
                strKeyFields(2) = "TYP"
                strKeyFields(3) = "ID"
                '
                ReDim strColumns(7)
                ReDim strValues(7)
                strColumns(0) = "BEZ"
                strColumns(1) = "BEZ1"
                strColumns(2) = "STRASSE"
                strColumns(3) = "PLZ"
                strColumns(4) = "ORT"
                strColumns(5) = "EDATUM"
                strColumns(6) = "VERSAND"
                strColumns(7) = "RETOUR"
                '
                For Each dr In dt.Rows
                    strID = Format.ToString(dr.Item("ID"))
                    '
                    strKeyValues(0) = fallID
                    strKeyValues(1) = fallZNR
                    ' TYP 'E' is the type InsertAmtsstellen, GetLastDateVernehmlassung and the
                    ' PenVern checks read back.
                    strKeyValues(2) = "E"
                    strKeyValues(3) = strID
                    '
                    strValues(0) = Format.ToString(dr.Item("BEZ"))
                    ' The authority's BEZ2 goes into the consultation's BEZ1 column, one position
                    ' shifted from the source names.
                    strValues(1) = Format.ToString(dr.Item("BEZ2"))
                    strValues(2) = Format.ToString(dr.Item("STRASSE"))
                    strValues(3) = Format.ToString(dr.Item("PLZ"))
                    strValues(4) = Format.ToString(dr.Item("ORT"))
                    ' EDATUM is written as dd.MM.yyyy text of the day of the call.
                    strValues(5) = Date.Today.ToString("dd.MM.yyyy")
                    strValues(6) = "N"
                    strValues(7) = "N"
                    '
                    Dim oc As DbOperationResult
                    ' A consultation already present for this authority is left as it is, so
                    ' calling this again only adds authorities newly configured for the area.
                    If RowIsAdded("PenVern", strKeyFields, strKeyValues, connectString, pt, False) Then
                        ' in diesem Fall liegt bereits ein Datansatz vor,
                        ' der überlassen werden muss
                    Else
                        ' UpdateRow receives the full key, so the new row carries file,
                        ' sub-number, type and authority ID.
                        oc = UpdateRow("PenVern", strKeyFields, strKeyValues, strColumns, strValues, benutzerID,
                                       connectString, pt, False, False)
                        ' The first failed write ends the loop; rows written before it stay.
                        If oc.ErrorMessage.Length Then
                            Exit For
                        End If
                    End If
                Next
            End If
            '
            Return strMSG
            '
        End Function
        '
        Public Shared Function AddGebührenpositionen(fallID As String, fallZNR As String, bereichID As String,
                                                   benutzerID As String, connectString As String) As String
            ' Creates one Aufgaben.Ausführung item per Baurecht Aufgabe configured for the area,
            ' linked to the file, and saves each; the first non-empty save message ends the loop
            ' and is returned, so an empty result means every item saved or none was configured.
            Dim strMSG As String = ""
            '
            Dim dt As DataTable = Karteien.Baurecht.GetItems("BAKO",
                bereichID, Karteien.Baurecht.BaurechtCd.Aufgabe, connectString)
            '
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim oGebühr As Aufgaben.Ausführung.Item
                '
                For Each dr In dt.Rows
                    ' A fresh item per configured entry, so no values carry over between saves.
                    oGebühr = New Aufgaben.Ausführung.Item("BAKO")
                    '
                    oGebühr.FallID = fallID
                    oGebühr.FallZNR = fallZNR
                    oGebühr.FallBereich = bereichID
                    '
                    oGebühr.ID = Format.ToString(dr.Item("ID"))
                    '
                    strMSG = oGebühr.Save(False, benutzerID, connectString)
                    '
                    If strMSG.Length Then
                        Exit For
                    End If
                Next
            End If
            '
            Return strMSG
            '
        End Function
        '
        Public Shared Function AddTermin(fallID As String, fallZNR As String, bereichID As String, folgeNr As String,
                                                           datum As String, notizen As String, benutzerID As String,
                                                           connectString As String) As String
            ' Adds a dated task for procedure step folgeNr of the area: the step definition is
            ' looked up by BEREICH and FOLGE and must be unique, and its ID, name and responsible
            ' person are copied onto the new Aufgaben.Termin item before saving.
            Dim strMSG As String
            '
            Dim oSchritte As New Karteien.Verfahrensschritt.Items("BAKO")
            Dim strSort As String = "BEREICH='" & SqlText(bereichID) & "'"
            strSort &= " And FOLGE='" & SqlText(folgeNr) & "'"
            ' The escaped area and step number form the WHERE text for the step definitions.
            oSchritte.Read(strSort, "", connectString)
            If oSchritte Is Nothing Then Return "DataReader konnte nicht erstellt werden."
            ' Zero or several matching step definitions both give this message and nothing is
            ' saved.
            If oSchritte.List.Count <> 1 Then Return "Verfahrensschritt nicht hinterlegt."
            '
            Dim oStep As Karteien.Verfahrensschritt.Item = oSchritte.List.Item(0)
            '
            Dim oAufgabe As New Aufgaben.Termin.Item("BAKO")
            oAufgabe.FALLID = fallID
            oAufgabe.ZNR = fallZNR
            oAufgabe.Bereich = bereichID
            oAufgabe.FolgeNr = folgeNr
            '
            oAufgabe.ID = oStep.ID
            ' Name and responsible person come from the step definition, not from the caller; only
            ' date and notes come from the parameters.
            oAufgabe.Bezeichnung = oStep.Bezeichnung
            oAufgabe.Datum = datum
            oAufgabe.Verantwortlich = oStep.Verantwortlich
            oAufgabe.Notizen = notizen
            '
            strMSG = oAufgabe.Save(benutzerID, connectString)
            ' Returns the save message unchanged on failure, otherwise an empty string.
            If strMSG.Length Then Return strMSG
            '
            Return String.Empty
            '
        End Function
        ' -------------------------------------------------------------------------------------
        '  Statistikflag in den Kopfdaten lt. Artikel Art. 3 (1) 
        '  des Kantonalen Ausführungserlasses vom 6. September 2000 
        '  für die eidgenössische Gebäudeversicherung
        ' -------------------------------------------------------------------------------------
        Public Shared Function AddBaustatProject1(fallID As String, fallZNR As String, artDerArbeit As String,
                                                 params As Karteien.Mandant.CurrentParameter,
                                                 benutzerID As String, connectString As String,
                                                 Optional eproid As String = "", Optional typeOfPermit As String = "") As String
            ' Creates or refreshes the statistics project record of a file from its header: an
            ' existing booked record (VERBUCHT '1') is reloaded and only its file keys, entry date
            ' and name are refreshed, while a new record also gets type of work, client and
            ' building classes, costs and the optional project ID and permit category.
            Dim objSTAT As Statistik8.Projekt.Item = New Statistik8.Projekt.Item
            Dim pIsUpdated As Boolean = False
            Dim vWhere As String = "BauPRO.FALLID='" & SqlText(fallID) & "'"
            vWhere &= " And BauPRO.ZNR='" & SqlText(fallZNR) & "'"
            ' Only booked records are looked for; an unbooked one is not found here, so a new
            ' record object is saved in that case.
            vWhere &= " And BauPRO.VERBUCHT='1'"
            '
            Dim dbs As Statistik8.Projekt.Items = New Statistik8.Projekt.Items
            dbs.Read(vWhere, "", params, connectString)
            ' Count used as Boolean: the first booked record replaces the empty object and marks
            ' the save as an update.
            If dbs.List.Count Then
                objSTAT = dbs.List.Item(0)
                pIsUpdated = True
            End If
            '
            Dim pProjektBEZ As String = ""
            Dim pKosten As Double = 0
            Dim pAgebScheid As String = ""
            Dim pAgebBAK As String = ""
            Dim pBwTYP As String = ""
            Dim pBwART As String = ""
            Dim vDateEingang As String = ""
            '
            Dim strSQL As String = "Select BEZ, EINGANG, SUMME1, SUMME2,"
            strSQL &= " BFSAGEBER, BFSOBJEKT, BFSART, BFSKLASSE"
            strSQL &= " FROM PenKopf"
            ' The key values are trimmed for the header query but not in the BauPRO filter above.
            strSQL &= " WHERE ID='" & SqlText(fallID.Trim) & "'"
            strSQL &= " AND ZNR='" & SqlText(fallZNR.Trim) & "'"
            '
            Dim dr As DataRow = GetDataRow(strSQL, Nothing, connectString, pt, True, "", Nothing)
            '
            If dr IsNot Nothing Then
                Dim strBEZ As String = Format.ToString(dr.Item("BEZ"))
                ' Empty header values leave the defaults, an empty string for the texts.
                If strBEZ.Length Then pProjektBEZ = strBEZ
                '
                vDateEingang = Format.ToString(dr.Item("EINGANG"))
                '
                ' wenn SUMME2 nicht erfasst, die geschätzte Bausumme verwenden
                '
                If IsDouble(dr.Item("SUMME2")) Then pKosten = CDbl(dr.Item("SUMME2"))
                ' SUMME2 wins when it is a number other than 0; otherwise SUMME1 is used if
                ' numeric, and pKosten stays 0 when neither is. Example: SUMME2 empty and SUMME1
                ' 450000 give 450000.
                If pKosten = 0 AndAlso IsDouble(dr.Item("SUMME1")) Then pKosten = CDbl(dr.Item("SUMME1"))
                '
                strBEZ = Format.ToString(dr.Item("BFSAGEBER"))
                ' BFSAGEBER, BFSKLASSE, BFSOBJEKT and BFSART feed the client type, client kind,
                ' building type and building kind below.
                If strBEZ.Length Then pAgebScheid = strBEZ
                '
                strBEZ = Format.ToString(dr.Item("BFSKLASSE"))
                If strBEZ.Length Then pAgebBAK = strBEZ
                '
                strBEZ = Format.ToString(dr.Item("BFSOBJEKT"))
                If strBEZ.Length Then pBwTYP = strBEZ
                '
                strBEZ = Format.ToString(dr.Item("BFSART"))
                If strBEZ.Length Then pBwART = strBEZ
            End If
            '
            objSTAT.FallID = fallID
            objSTAT.FallZNR = fallZNR
            objSTAT.DatumEingang = vDateEingang
            objSTAT.Bezeichnung = pProjektBEZ
            '
            If pIsUpdated Then
                ' For a booked record the classification fields read above are not applied; the
                ' record keeps the values it was loaded with and is marked J.
                objSTAT.Verbucht = "J"
                '
            Else
                objSTAT.Verbucht = "N"
                ' For a new record the type of work comes from the caller, not from the header.
                objSTAT.ArtDerArbeit = artDerArbeit
                '
                objSTAT.TypOfAuftraggeber = pAgebScheid
                objSTAT.ArtOfAuftraggeber = pAgebBAK
                objSTAT.TypOfBauwerk = pBwTYP
                ' The cost written below is the amount divided by 1000, e.g. 450000 gives 450.
                objSTAT.ArtOfBauwerk = pBwART
                '
                'SUM in Tausend-Franken
                'Projektkosten, in Tausend Franken gerundet, ohne Mehrwertsteuer
                '-------------------------------------------------------------------
                objSTAT.Projektkosten = (pKosten / 1000)
                '
                If eproid.Length Then
                    ' Empty optional values leave the record's project ID and permit category
                    ' untouched.
                    objSTAT.EPROID = eproid
                End If
                '
                If typeOfPermit.Length Then
                    objSTAT.BewilligungAusserhalbBZ = typeOfPermit  'Bewilligung-Kategorie ausserhalb BZ
                End If
                '
            End If
            '
            Dim strMSG As String = objSTAT.Save(True, benutzerID, connectString)
            If strMSG.Length Then Return strMSG
            '
            strMSG = Statistik8.Projekt.ResetClose(fallID, fallZNR, True, connectString)
            ' ResetClose runs only after a successful save, and its message becomes the result.
            Return strMSG
            '
        End Function
        '
        Public Shared Function OnlyEingangAdded(fallID As String, fallZNR As String,
                                                folgeNrEingang As String, connectString As String) As Boolean
            '
            Dim strSql As String = "SELECT COUNT(LC) FROM PenPos"
            strSql &= " Where FALLID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            ' True when the file has no PenPos row other than the entry step; an empty count
            ' result is treated like 0.
            strSql &= " And FOLGE<>'" & SqlText(folgeNrEingang) & "'"
            Dim strCount As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If strCount.Length = 0 Or strCount = "0" Then Return True
            '
            Return False
            '
        End Function
        '
        Public Shared Function ChangeLeitverfahren(strFallID As String, strFallZNR As String,
                                                 strNewBereichID As String, connectString As String) As String
            '
            If strNewBereichID.Length = 0 Then Return String.Empty
            '
            Dim ocUPDATE As DbOperationResult
            ' Switches the lead procedure of a file: PenPos rows get the new area, the step data
            ' in PenPosFolge, Verfahren and QmsPendenz of the file are deleted, and the header's
            ' BEREICH is updated last. An empty new area does nothing and returns an empty string.
            Dim strSql As String
            '
            Dim tNames As String() = New String() {"PenPos", "PenPosFolge", "Verfahren", "QmsPendenz"}
            Dim i As Integer
            Dim ocExec As DbOperationResult
            Dim strCOMMAND As String
            For i = 0 To tNames.Length - 1
                ' Tables DbTableExists does not report are skipped without a message.
                If DbTableExists(tNames(i), connectString, pt, "LC") Then
                    If tNames(i) = "PenPos" Then
                        ' Sollte die FallID und Folge 00 geändert werden, da hier
                        ' kein POS-Record existiert!!!
                        strCOMMAND = "UPDATE " & tNames(i)
                        ' PenPos rows are kept and only moved to the new area; the other tables
                        ' lose the file's rows.
                        strCOMMAND &= " Set BEREICH='" & SqlText(strNewBereichID) & "'"
                        strCOMMAND &= " Where FALLID='" & SqlText(strFallID) & "'"
                        strCOMMAND &= " And ZNR='" & SqlText(strFallZNR) & "'"
                    Else
                        strCOMMAND = "DELETE FROM " & tNames(i)
                        If tNames(i) = "QmsPendenz" Then
                            ' QmsPendenz names the file columns GENR and GEZNR instead of FALLID
                            ' and ZNR, limited to module BAKO.
                            strCOMMAND &= " Where GENR='" & SqlText(strFallID) & "'"
                            strCOMMAND &= " And GEZNR='" & SqlText(strFallZNR) & "'"
                            strCOMMAND &= " And MODUL='BAKO'"
                        Else
                            strCOMMAND &= " Where FALLID='" & SqlText(strFallID) & "'"
                            strCOMMAND &= " And ZNR='" & SqlText(strFallZNR) & "'"
                            ' Verfahren rows are deleted only for module BAKO; PenPosFolge has no
                            ' module condition.
                            If tNames(i) = "Verfahren" Then
                                strCOMMAND &= " And MODUL='BAKO'"
                            End If
                        End If
                    End If
                    '
                    ocExec = DataLayer.ExecuteSqlCommand(strCOMMAND, connectString, pt)
                    ' Each statement runs as its own command; on the first error the method
                    ' returns the message and the statements already run are not undone here,
                    ' while the header keeps its old area.
                    If ocExec.ErrorMessage.Length Then
                        Return (ocExec.ErrorMessage)
                    End If
                End If
            Next
            '
            strSql = "UPDATE PenKopf"
            strSql &= " Set BEREICH='" & SqlText(strNewBereichID) & "'"
            strSql &= " Where ID='" & SqlText(strFallID) & "'"
            strSql &= " And ZNR='" & SqlText(strFallZNR) & "'"
            ' The header is updated only after every table in the list succeeded.
            ocUPDATE = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
            '
            If ocUPDATE.ErrorMessage.Length Then
                Return (ocUPDATE.ErrorMessage)
            End If
            '
            Return ""
            '
        End Function
        '
        Public Shared Function CheckOffenePunkte(pLeitVerfahren As String, pFallID As String, pFallZNr As String,
                                               connectString As String) As String
            '
            Dim strMsg As String = ""
            '
            If Akte.Status.IstSistiert("BAKO", pFallID, pFallZNr, "", connectString) Then
                ' Checks in order: suspension, pending conditions of any closing code, open
                ' consultations and objections, unbilled fees, open tasks. The first message found
                ' is returned and later checks are skipped; an empty string means the file may be
                ' closed.
                strMsg = "Pendente Sistierung eingetragen. Vorgang nicht möglich."
            End If
            '
            If strMsg.Length = 0 Then
                ' An empty closing code makes CheckAuflagen count conditions of every code.
                strMsg = CheckAuflagen(pFallID, pFallZNr, "", connectString)
            End If
            '
            If strMsg.Length = 0 Then
                strMsg = CheckVerfahren(pFallID, pFallZNr, connectString)
            End If
            '
            If strMsg.Length = 0 Then
                ' The lead procedure is needed because the billing control steps are looked up per
                ' area.
                strMsg = CheckGebühren(pLeitVerfahren, pFallID, pFallZNr, connectString)
            End If
            '
            If strMsg.Length = 0 Then
                strMsg = CheckPendenteAufgaben(pFallID, pFallZNr, connectString)
            End If
            '
            Return strMsg
            '
        End Function
        '
        Private Shared Function CheckPendenteAufgaben(fallID As String, fallZNr As String, connectString As String) As String
            '
            Dim strSql As String = "SELECT COUNT(LC) FROM QmsPendenz"
            ' Counts open tasks of the file in QmsPendenz for module BAKO; any non-zero count
            ' blocks closing.
            strSql &= " Where GENR='" & SqlText(fallID) & "'"
            strSql &= " And GEZNR='" & SqlText(fallZNr) & "'"
            strSql &= " And MODUL='BAKO'"
            ' STATUS 'N' marks an open task; rows with LC 'J' are left out.
            strSql &= " And STATUS='N'"
            strSql &= " And LC<>'J'"
            Dim strCount As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If strCount.Length = 0 Or strCount = "0" Then Return ""
            '
            Return "Pendente Aufgaben oder Fristen vorhanden. Das Baugesuch kann nicht abgeschlossen werden."
            '
        End Function
        '
        Private Shared Function CheckGebühren(bereichID As String, fallID As String, fallZNr As String, connectString As String) As String
            '
            Dim strMsg As String
            '
            Dim strSql As String = "Select ID From PenAufgabe"
            ' For each task of the file not marked LC 'J', Kontrollaufgabe gives the step that
            ' proves billing; when such a step is defined but no matching PenPos row exists,
            ' closing is blocked. Tasks without a control step are not checked.
            strSql &= " Where FALLID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNr) & "'"
            strSql &= " And LC<>'J'"
            Dim dt As DataTable = DataLayer.GetData(strSql, Nothing, connectString, pt, "", Nothing)
            If dt IsNot Nothing Then
                Dim dr As DataRow
                Dim strID As String
                Dim strAufgabeID As String
                For Each dr In dt.Rows
                    strID = Format.ToString(dr.Item("ID"))
                    ' The module and area select which control step applies.
                    strAufgabeID = Karteien.Verfahrensschritt.Kontrollaufgabe("BAKO", bereichID, strID, connectString)
                    If strAufgabeID.Length Then
                        strSql = "SELECT COUNT(LC) FROM PenPos"
                        strSql &= " Where FALLID='" & SqlText(fallID) & "'"
                        strSql &= " And ZNR='" & SqlText(fallZNr) & "'"
                        ' The control step is looked for by its ID among the file's PenPos rows.
                        strSql &= " And ID='" & SqlText(strAufgabeID) & "'"
                        strSql &= " And LC<>'J'"
                        Dim strCount As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                        '
                        If strCount.Length = 0 Or strCount = "0" Then
                            strMsg = "Gebühren und Steuern noch nicht fakturiert. Das Baugesuch kann nicht abgeschlossen werden."
                            Exit For
                        End If
                    End If
                Next
            End If
            '
            If strMsg Is Nothing Then Return ""
            ' Reached only when a check failed, since strMsg otherwise stays Nothing and the line
            ' before returns an empty string.
            Return strMsg
            '
        End Function
        '
        Public Shared Function CheckAuflagen(vFallID As String, vFallZNr As String, vAbschlussCode As String, connectString As String) As String
            '
            Dim strSql As String = "SELECT COUNT(LC) FROM PenAufl"
            ' Counts conditions of the file not completed and not marked LC 'J'.
            strSql &= " Where FALLID='" & SqlText(vFallID) & "'"
            strSql &= " And ZNR='" & SqlText(vFallZNr) & "'"
            ' A non-empty vAbschlussCode restricts the count to that ACODE; an empty one counts
            ' every code.
            If vAbschlussCode.Length Then _
                strSql &= " And ACODE='" & SqlText(vAbschlussCode) & "'"
            strSql &= " And ERLEDIGT<>'J'"
            strSql &= " And LC<>'J'"
            Dim strCount As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If strCount.Length = 0 Or strCount = "0" Then Return ""
            '
            Return "Pendente Auflagen zu diesem Dossier vorhanden."
            '
        End Function
        '
        Public Shared Function CheckVerfahren(vFallID As String, vFallZNR As String, connectString As String) As String
            '
            Dim strSql As String = "SELECT COUNT(LC) FROM PenVern"
            ' Counts consultations still out, then open objections; the consultation message takes
            ' precedence when both exist, and an empty string means neither is open.
            strSql &= " Where FALLID='" & SqlText(vFallID) & "'"
            strSql &= " And ZNR='" & SqlText(vFallZNR) & "'"
            strSql &= " And TYP<>'A'"
            ' Type 'A' consultations never block; all other types count until flagged returned.
            strSql &= " And RETOUR<>'J'"
            strSql &= " And LC<>'J'"
            Dim strCount As String = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If strCount.Length = 0 Or strCount = "0" Then
            Else
                Return "Pendente Vernehmlassungen bei Amtsstellen vorhanden."
            End If
            '
            strSql = "SELECT COUNT(LC) FROM PenEins"
            strSql &= " Where FALLID='" & SqlText(vFallID) & "'"
            strSql &= " And ZNR='" & SqlText(vFallZNR) & "'"
            ' Unlike AnzahlEinsprachen, this objection count does not leave out STNAHME '1'.
            strSql &= " And ERLEDIGT<>'J'"
            strSql &= " And LC<>'J'"
            strCount = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If strCount.Length = 0 Or strCount = "0" Then
            Else
                Return "Pendente Einsprachen vorhanden."
            End If
            '
            Return ""
            '
        End Function
        '
        Public Shared Function CreateMail(fallID As String, fallZNR As String,
                                        params As Karteien.Mandant.CurrentParameter, connectString As String) As String()
            '
            Dim ar(1) As String
            ' Index 0 holds the subject and index 1 the HTML body.
            ar(0) = "Baugesuch " & fallID
            ar(1) = CreateMailBodyMain(fallID, fallZNR, params, connectString)
            Return ar
            '
        End Function
        '
        Public Shared Function CreateMailAufgabenkontrolle(fallID As String, fallZNR As String, fallBereich As String,
                                        aufgabeID As String, aufgabeErledigtPer As String,
                                        boolAufgabeDeleted As Boolean,
                                        params As Karteien.Mandant.CurrentParameter, connectString As String) As String()
            '
            Dim strReturn(1) As String
            ' Same two-element shape as CreateMail: the subject and a notice depend on whether the
            ' task was recorded or cancelled, and the notice goes below the common body in its own
            ' table.
            strReturn(0) = ""
            strReturn(1) = ""
            '
            Dim strSubject As String = ""
            ' The task name is looked up from its step definition by module, area and task ID.
            Dim strBez As String = Karteien.Verfahrensschritt.Bezeichnung("BAKO", fallBereich, aufgabeID, connectString)
            Dim strHtml As String = ""
            '
            If boolAufgabeDeleted Then
                ' The cancellation subject names the cancelled step.
                strSubject = "Baugesuch " & fallID & " (STORNIERUNG " & strBez & ")"
                strHtml = "Die gemeldete Aufgabe <strong>" & strBez
                strHtml &= "</strong> vom <strong>" & aufgabeErledigtPer & "</strong> wurde gelöscht/storniert."
                '
            Else
                strSubject = "Baugesuch " & fallID & " (Meldung " & strBez & ")"
                strHtml = strBez & ":<br />"
                strHtml &= "Diese Aufgabe wurde per <strong>" & aufgabeErledigtPer & "</strong> eingetragen."
            End If
            '
            Dim strBody As String = CreateMailBodyMain(fallID, fallZNR, params, connectString)
            strBody &= "<table><tr><td height='10'></td></tr><tr>"
            If boolAufgabeDeleted Then
                ' A cancelled task's notice is shown on a coloured cell with padding so it stands
                ' out.
                strBody &= "<td bgcolor='#f78181' style='padding:5px'>" & strHtml & "</td>"
            Else
                strBody &= "<td>" & strHtml & "</td>"
            End If
            strBody &= "</tr></table>"
            '
            strReturn(0) = strSubject
            strReturn(1) = strBody
            Return strReturn
            '
        End Function
        '
        Private Shared Function CreateMailBodyMain(fallID As String, fallZNR As String,
                                          params As Karteien.Mandant.CurrentParameter, connectString As String) As String
            '
            Dim tbAdr As DossierAdressen.Items = New DossierAdressen.Items
            ' Builds the HTML body: address lists by role from the file's PenAdr rows, header data
            ' via GetItem, and the parcel, building, cost and procedure lines in a two-column
            ' table.
            Dim strFltr As String = "PenAdr.FALLID='" & SqlText(fallID) & "'"
            strFltr &= " AND PenAdr.ZNR='" & SqlText(fallZNR) & "'"
            ' Read1 fills tbAdr.List with the address entries matching the file filter.
            tbAdr.Read1(strFltr, "", connectString)
            '
            Dim strBauherren As String = String.Empty
            Dim strPlanverfasser As String = String.Empty
            Dim strGrundeigentümer As String = String.Empty
            ' **********************************************
            If tbAdr IsNot Nothing Then
                Dim arBAU As New ArrayList
                Dim arEGT As New ArrayList
                ' Group 'U' goes to the owners list, 'H' to builders and 'V' to plan authors;
                ' other groups are read but listed nowhere. Owners and the other groups keep
                ' separate seen-lists, so one address can appear both as owner and as builder.
                For Each oAD As DossierAdressen.Item In tbAdr.List
                    Dim strAdrID As String = oAD.AdressID
                    Dim strRefID As String = oAD.AdresseRefID
                    Dim tAdrTyp As String = oAD.Gruppe
                    If tAdrTyp = "U" Then
                        ' IndexOf returns -1 for an address ID not yet seen among owners; the ID
                        ' is recorded even when it was a repeat.
                        If arEGT.IndexOf(strAdrID) = -1 Then
                            Dim objANSCHR As New Karteien.Adresse.Anschrift(strAdrID, strRefID, False, params, connectString, Nothing)
                            Dim strANSCHR As String = objANSCHR.CurrentAdresse
                            strGrundeigentümer &= "<li>" & strANSCHR & "</li>"
                        End If
                        arEGT.Add(strAdrID)
                    Else
                        ' Builders and plan authors share one seen-list, so an address listed as
                        ' builder is not listed again as plan author.
                        If arBAU.IndexOf(strAdrID) = -1 Then
                            Dim objANSCHR As New Karteien.Adresse.Anschrift(strAdrID, strRefID, True, params, connectString, Nothing)
                            Dim strANSCHR As String = objANSCHR.CurrentAdresse
                            If tAdrTyp = "H" Then
                                strBauherren &= "<li>" & strANSCHR & "</li>"
                            ElseIf tAdrTyp = "V" Then
                                strPlanverfasser &= "<li>" & strANSCHR & "</li>"
                            End If
                        End If
                        arBAU.Add(strAdrID)
                        ' The reference address ID is recorded too, so a later row whose own ID
                        ' equals this reference is not listed again.
                        If strRefID.Length Then arBAU.Add(strRefID)
                    End If
                Next
            End If
            '
            If strBauherren.Length Then strBauherren = "<ul>" & strBauherren & "</ul>"
            ' Each role list is wrapped in <ul> only when it has entries.
            If strGrundeigentümer.Length Then strGrundeigentümer = "<ul>" & strGrundeigentümer & "</ul>"
            If strPlanverfasser.Length Then strPlanverfasser = "<ul>" & strPlanverfasser & "</ul>"
            '
            Dim strLeitverfahren As String = ""
            Dim strBezeichnung As String = ""
            Dim strOrtsteil As String = ""
            Dim strObjektAdresse As String = ""
            Dim strBauvorhaben As String = ""
            Dim strBausumme As String = ""
            '
            Dim oDoss As Dossier.Item = Dossier.GetItem(fallID, fallZNR, connectString)
            ' Without a header row the header lines stay empty but the mail is still built.
            If oDoss IsNot Nothing Then
                strBezeichnung = oDoss.Bezeichnung
                strObjektAdresse = oDoss.Objektadresse
                strOrtsteil = oDoss.Ortsteil
                strBauvorhaben = oDoss.Bauvorhaben
                ' Bausumme1 is a Single printed with its default ToString, without a thousands
                ' separator or currency.
                strBausumme = oDoss.Bausumme1.ToString
                ' The lead procedure is shown by name, looked up from the area ID for module BAKO.
                strLeitverfahren = Karteien.Bereich.Name(oDoss.Bereich, "BAKO", connectString)
            End If
            '
            Dim dtGRDBUCH As DataTable = Karteien.InternCode.GetCodes("GRDBUCHNR", connectString)
            '
            Dim strBody As String = "<table>"
            strBody &= "<tr><td colspan='2'"
            strBody &= " style='font-weight:bold;font-size:16px;line-height:120%'>B A U M E L D U N G</td></tr>"
            strBody &= "<tr><td colspan='2'"
            strBody &= " style='padding:5px;background-color:#81BEF7;color:#333333;'><strong>Baugesuch: " & fallID & "</strong>"
            ' The file ID and the lead procedure name form the coloured title row.
            strBody &= "  [Leitverfahren: " & strLeitverfahren & "]</td></tr>"
            strBody &= "<tr><td height='10px' colspan='2'></td></tr>"
            'GRDBUCHNR(s)
            '
            strBody &= "<tr valign='top'>"
            strBody &= "<td><strong>Grundstück</strong>:</td>"
            ' Parcels are comma-joined with AsInRange False and resolved against the GRDBUCHNR
            ' codes loaded above; district and object address follow only when non-empty.
            strBody &= "<td>" & GetBauParzellen1(fallID, fallZNR, False, connectString, True, params, dtGRDBUCH)
            If strOrtsteil.Length Then strBody &= ", " & strOrtsteil
            If strObjektAdresse.Length Then strBody &= ", " & strObjektAdresse
            strBody &= "</td></tr>"
            '
            strBody &= "<tr valign='top'>"
            strBody &= "<td><strong>Geb.-Vers.-Nr.</strong>:</td>"
            ' Building numbers come from GebäudeNrn without the range option.
            strBody &= "<td>" & GebäudeNrn(fallID, fallZNR, False, connectString) & "</td>"
            strBody &= "</tr>"
            '
            strBody &= "<tr valign='top'>"
            strBody &= "<td><strong>Bauherrschaft</strong>:</td>"
            ' An empty role list leaves an empty cell, since the <ul> wrapping happens only for
            ' non-empty lists.
            strBody &= "<td>" & strBauherren & "</td>"
            strBody &= "</tr>"
            '
            strBody &= "<tr valign='top'>"
            strBody &= "<td><strong>Grundeigentümer</strong>:</td>"
            strBody &= "<td>" & strGrundeigentümer & "</td>"
            strBody &= "</tr>"
            '
            strBody &= "<tr valign='top'>"
            strBody &= "<td><strong>Planverfasser</strong>:</td>"
            strBody &= "<td>" & strPlanverfasser & "</td>"
            strBody &= "</tr>"
            '
            strBody &= "<tr valign='top'>"
            strBody &= "<td><strong>Bauvorhaben</strong>:</td>"
            strBody &= "<td>" & strBauvorhaben & "</td>"
            strBody &= "</tr>"
            '
            strBody &= "<tr>"
            strBody &= "<td><strong>Baukosten</strong>:</td>"
            strBody &= "<td>" & strBausumme & "</td>"
            strBody &= "</tr>"
            '
            strBody &= "<tr><td height='10' colspan='2'></td></tr>"
            strBody &= "</table>"
            '
            Return strBody
            '
        End Function
        ' -------------------------------------------------------------------
        '
        Public Shared Function Rename(fallID_Alt As String, fallID_Neu As String, checkIfExisting As Boolean,
                                      params As Karteien.Mandant.CurrentParameter, areaID As String, connectString As String) As String()
            '
            ' Bericht / Fehlerbeschreibung
            ' -------------------------------------------
            Dim strReturn(1) As String
            ' Renames a file ID across all its sub-numbers: dependent tables first, then PenKopf,
            ' then the stored documents. The first failure returns message and database error,
            ' with earlier updates left in place.
            strReturn(0) = ""
            strReturn(1) = ""
            '
            Dim strNew As String = fallID_Neu
            '
            If checkIfExisting Then
                ' With checkIfExisting, a header row with the new ID under any ZNR blocks the
                ' rename.
                Dim strCheckSql As String = "Select ID From PenKopf"
                strCheckSql &= " Where ID='" & SqlText(strNew) & "'"
                Dim strValue As String = GetSingleStringValue(strCheckSql, Nothing, connectString, pt, "", Nothing)
                If strValue.Length Then
                    ' Only index 0 is set here; index 1 stays empty because no database error
                    ' occurred.
                    strReturn(0) = "Dossier " & strNew & " besteht bereits."
                    Return strReturn
                End If
            End If
            '
            Dim tNames() As String = {"BauPRO", "PenAdr", "PenAufl", "PenDok",
                "PenEins", "PenPos", "PenPosFolge", "PenVern", "PenParz", "PenParzGeb",
                "PenAufgabe", "PenRecht", "PenStatus", "BauBuilding", "BauBuildEnt",
                "BauDwelling", "BauUnbinded"}
            Dim i As Integer
            Dim strSql As String
            Dim ocExec As DbOperationResult
            For i = 0 To tNames.Length - 1
                ' Each table is updated only when DbTableExists reports it, so tables missing from
                ' a database are skipped.
                If DbTableExists(tNames(i), connectString, pt, "LC") Then
                    strSql = "UPDATE " & tNames(i)
                    strSql &= " Set FALLID='" & SqlText(strNew) & "'"
                    ' No ZNR condition: every sub-number of the old ID moves to the new one.
                    strSql &= " Where FALLID='" & SqlText(fallID_Alt) & "'"
                    ocExec = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                    If ocExec.ErrorMessage.Length Then
                        strReturn(0) = "Rename: FALLID konnte in der Tabelle " & tNames(i) & " nicht aktualisiert werden."
                        strReturn(1) = ocExec.ErrorMessage
                        Return strReturn
                    End If
                End If
            Next
            '
            ReDim tNames(2)
            ' The Akte tables key the file by ID; only rows with BEREICH 'BG' are renamed.
            tNames(0) = "Akte"
            tNames(1) = "AkteFlow"
            tNames(2) = "AkteJour"
            Dim ocUPDATE As DbOperationResult
            For i = 0 To tNames.Length - 1
                If DbTableExists(tNames(i), connectString, pt, "LC") Then
                    strSql = "UPDATE " & tNames(i)
                    strSql &= " Set ID='" & SqlText(strNew) & "'"
                    strSql &= " Where ID='" & SqlText(fallID_Alt) & "'"
                    strSql &= " And BEREICH='BG'"
                    ocUPDATE = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                    If ocUPDATE.ErrorMessage.Length Then
                        strReturn(0) = "Rename: ID konnte in der Tabelle " & tNames(i) & " nicht aktualisiert werden."
                        strReturn(1) = ocUPDATE.ErrorMessage
                        Return strReturn
                    End If
                End If
            Next
            '-------------------------------------------------------------
            '
            Dim strCOMMAND As String
            Dim strTABLE As String = "Faktura"
            If DbTableExists(strTABLE, connectString, pt, "LC") Then
                strCOMMAND = "UPDATE " & strTABLE
                strCOMMAND &= " Set AUFTRAG='" & SqlText(strNew) & "'"
                strCOMMAND &= " Where AUFTRAG='" & SqlText(fallID_Alt) & "'"
                ' Faktura links the file through AUFTRAG, limited to module BAKO.
                strCOMMAND &= " And MODUL='BAKO'"
                '
                Dim ocExec1 As DbOperationResult = DataLayer.ExecuteSqlCommand(strCOMMAND, connectString, pt)
                If ocExec1.ErrorMessage.Length Then
                    strReturn(0) = "Rename: AUFTRAG konnte in der Tabelle " & strTABLE & " nicht aktualisiert werden."
                    strReturn(1) = ocExec1.ErrorMessage
                    Return strReturn
                End If
            End If
            '
            strTABLE = "Notiz"
            If DbTableExists(strTABLE, connectString, pt, "LC") Then
                strCOMMAND = "UPDATE " & strTABLE
                ' Notiz rows are renamed by ID for module BAKO only.
                strCOMMAND &= " SET ID='" & SqlText(strNew) & "'"
                strCOMMAND &= " WHERE ID='" & SqlText(fallID_Alt) & "'"
                strCOMMAND &= " And MODUL='BAKO'"
                '
                ocUPDATE = DataLayer.ExecuteSqlCommand(strCOMMAND, connectString, pt)
                If ocUPDATE.ErrorMessage.Length Then
                    strReturn(0) = "Rename: ID konnte in der Tabelle " & strTABLE & " nicht aktualisiert werden."
                    strReturn(1) = ocUPDATE.ErrorMessage
                    Return strReturn
                End If
            End If
            '
            ReDim tNames(1)
            tNames(0) = "Verfahren"
            tNames(1) = "TraktandenPos"
            For i = 0 To tNames.Length - 1
                If DbTableExists(tNames(i), connectString, pt, "LC") Then
                    strSql = "UPDATE " & tNames(i)
                    strSql &= " Set FALLID='" & SqlText(strNew) & "'"
                    strSql &= " Where FALLID='" & SqlText(fallID_Alt) & "'"
                    strSql &= " And MODUL='BAKO'"
                    ocExec = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                    If ocExec.ErrorMessage.Length Then
                        strReturn(0) = "Rename: FALLID konnte in der Tabelle " & tNames(i) & " nicht aktualisiert werden."
                        strReturn(1) = ocExec.ErrorMessage
                        Return strReturn
                    End If
                End If
            Next
            '
            If DbTableExists("Stunden", connectString, pt, "LC") Then
                strSql = "UPDATE Stunden"
                strSql &= " Set GENR='" & SqlText(strNew) & "'"
                ' Stunden has no module condition, unlike QmsPendenz below, so every row with this
                ' GENR is renamed.
                strSql &= " Where GENR='" & SqlText(fallID_Alt) & "'"
                Dim ocExec5 As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocExec5.ErrorMessage.Length Then
                    strReturn(0) = "Rename: GENR konnte in der Tabelle Stunden nicht aktualisiert werden."
                    strReturn(1) = ocExec5.ErrorMessage
                    Return strReturn
                End If
            End If
            If DbTableExists("QmsPendenz", connectString, pt, "LC") Then
                strSql = "UPDATE QmsPendenz"
                strSql &= " Set GENR='" & SqlText(strNew) & "'"
                strSql &= " Where GENR='" & SqlText(fallID_Alt) & "'"
                ' QmsPendenz is renamed for module BAKO only, and across all GEZNR values.
                strSql &= " And MODUL='BAKO'"
                Dim ocExec5 As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocExec5.ErrorMessage.Length Then
                    strReturn(0) = "Rename: GENR konnte in der Tabelle QmsPendenz nicht aktualisiert werden."
                    strReturn(1) = ocExec5.ErrorMessage
                    Return strReturn
                End If
            End If
            '
            If areaID.Length AndAlso
                DbTableExists("FibuBuchung", connectString, pt, "LC") Then
                ' Bookings move only when an area ID is given and FibuBuchung exists;
                ' RenameFallBuchungen receives the new ID before the old one.
                Dim strModul As String = "BG"
                Dim strMsg As String = Finanzbuchhaltung.Buchung.RenameFallBuchungen(strModul,
                    fallID_Neu, fallID_Alt, areaID, connectString)
                If strMsg.Length Then
                    strReturn(0) = "Rename: GENR konnte in der Tabelle FibuBuchung nicht aktualisiert werden."
                    strReturn(1) = strMsg
                    Return strReturn
                End If
            End If
            '
            strSql = "UPDATE PenKopf"
            ' PenKopf is renamed after all dependents, so if an earlier step fails the header
            ' still carries the old ID and the message names the failing table.
            strSql &= " Set ID='" & SqlText(strNew) & "'"
            strSql &= " Where ID='" & SqlText(fallID_Alt) & "'"
            ocUPDATE = DataLayer.ExecuteSqlCommand(strSql,
                                connectString, pt)
            If ocUPDATE.ErrorMessage.Length Then
                strReturn(0) = "Rename: ID konnte in der Tabelle PenKopf nicht aktualisiert werden."
                strReturn(1) = ocUPDATE.ErrorMessage
                Return strReturn
            End If
            '
            strReturn = Dateien.RenameDokumente("BAKO", fallID_Alt, strNew, params, "")
            ' The result of Dateien.RenameDokumente replaces the report, so its messages are what
            ' the caller sees once the database rename succeeded.
            Return strReturn
            '
        End Function
        '
        ' -------------------------------------------------------------------------
        '
        Public Shared Function Delete(vFallID As String, vFallZNR As String,
                                    areaID As String, connectString As String) As String()
            '
            ' Bericht / Fehlerbeschreibung
            ' -------------------------------------------
            Dim strReturn(1) As String
            ' Deletes one file sub-number with everything attached to it and returns message and
            ' database error of the first failed step; it refuses when the statistics project is
            ' already reported through Statistik8.Projekt.IsPublished.
            strReturn(0) = ""
            strReturn(1) = ""
            '
            ' *************************************************************************
            ' Nachweis eidg. GWR gemeldet (neie Fläche/Volumen, Rückbau,
            ' Abbruch, Umnutzung (Volumen CH, Wohnfläche m2)
            ' -------------------------------------------
            If DbTableExists("BauPRO", connectString, pt, "LC") Then
                ' The publish check runs only when BauPRO exists.
                If Statistik8.Projekt.IsPublished(vFallID, vFallZNR, connectString) Then
                    strReturn(0) = "Projekt beim eidg. GWR bereits registriert."
                    Return strReturn
                End If
            End If
            '
            Dim strFELDS(1) As String
            Dim strVALUES(1) As String
            ' The same two key values serve every table of the first list.
            strFELDS(0) = "FALLID"
            strFELDS(1) = "ZNR"
            strVALUES(0) = vFallID
            strVALUES(1) = vFallZNR
            '
            Dim tNames As String() = New String() {"PenPos", "PenPosFolge",
                "PenParz", "PenParzGeb", "PenAufl", "PenAdr",
                "PenVern", "PenEins", "PenRecht", "PenDok", "PenAufgabe",
                "PenStatus", "BauPRO", "BauBuilding", "BauBuildEnt", "BauDwelling"}
            Dim i As Integer
            Dim ocDELETE As DbOperationResult
            For i = 0 To tNames.Length - 1
                If DbTableExists(tNames(i), connectString, pt, "LC") Then
                    ' DeleteRow removes the rows matching FALLID and ZNR; the loop stops at the
                    ' first error and earlier deletions stay.
                    ocDELETE = DataLayer.DeleteRow(tNames(i), strFELDS, strVALUES, connectString, pt)
                    If ocDELETE.ErrorMessage.Length Then
                        strReturn(0) = "Dossier konnte in der Tabelle " & tNames(i) & " nicht gelöscht werden."
                        strReturn(1) = ocDELETE.ErrorMessage
                        Return strReturn
                    End If
                End If
            Next
            '
            Dim strMsg As String = Registerkontrolle.Notizen.Delete("BAKO", vFallID, vFallZNR, "", connectString)
            ' Notes are removed through Registerkontrolle.Notizen for module BAKO rather than by a
            ' direct table delete.
            If strMsg.Length Then
                strReturn(0) = "Dossier konnte in der Tabelle Notiz nicht gelöscht werden."
                strReturn(1) = strMsg
                Return strReturn
            End If
            '
            'Dokumenten-Management und Workflow
            '-----------------------------------
            '
            ReDim strFELDS(2)
            ReDim strVALUES(2)
            strFELDS(0) = "ID"
            strFELDS(1) = "ZNR"
            strFELDS(2) = "BEREICH"
            strVALUES(0) = vFallID
            strVALUES(1) = vFallZNR
            ' Workflow rows are keyed by ID, ZNR and BEREICH 'BG', the same area code Rename uses
            ' for the Akte tables.
            strVALUES(2) = "BG"
            ReDim tNames(1)
            tNames(0) = "AkteFlow"
            tNames(1) = "AkteJour"
            For i = 0 To tNames.Length - 1
                If DbTableExists(tNames(i), connectString, pt, "LC") Then
                    ' As in the first loop, missing tables are skipped.
                    ocDELETE = DataLayer.DeleteRow(tNames(i), strFELDS, strVALUES, connectString, pt)
                    If ocDELETE.ErrorMessage.Length Then
                        strReturn(0) = "Dossier konnte in der Tabelle " & tNames(i) & " nicht gelöscht werden."
                        strReturn(1) = ocDELETE.ErrorMessage
                        Return strReturn
                    End If
                End If
            Next
            ReDim strFELDS(2)
            ReDim strVALUES(2)
            strFELDS(0) = "FALLID"
            strFELDS(1) = "ZNR"
            strFELDS(2) = "MODUL"
            strVALUES(0) = vFallID
            strVALUES(1) = vFallZNR
            strVALUES(2) = "BAKO"
            ReDim tNames(1)
            tNames(0) = "Verfahren"
            tNames(1) = "TraktandenPos"
            For i = 0 To tNames.Length - 1
                ' Unlike the loops above, Verfahren and TraktandenPos are deleted without a
                ' DbTableExists check.
                ocDELETE = DataLayer.DeleteRow(tNames(i), strFELDS, strVALUES, connectString, pt)
                If ocDELETE.ErrorMessage.Length Then
                    strReturn(0) = "Dossier konnte in der Tabelle " & tNames(i) & " nicht gelöscht werden."
                    strReturn(1) = ocDELETE.ErrorMessage
                    Return strReturn
                End If
            Next
            ' ----------------------------------------------------
            ReDim strFELDS(3)
            ReDim strVALUES(3)
            strFELDS(0) = "AUFTRAG"
            strFELDS(1) = "ZNR"
            strFELDS(2) = "TYP"
            strFELDS(3) = "MODUL"
            strVALUES(0) = vFallID
            strVALUES(1) = vFallZNR
            ' Only Faktura rows of TYP 'N' are deleted; other types of the same file stay.
            strVALUES(2) = "N"
            strVALUES(3) = "BAKO"
            ocDELETE = DataLayer.DeleteRow("Faktura", strFELDS, strVALUES, connectString, pt)
            If ocDELETE.ErrorMessage.Length Then
                strReturn(0) = "Dossier konnte in der Tabelle Faktura nicht gelöscht werden."
                strReturn(1) = ocDELETE.ErrorMessage
                Return strReturn
            End If
            '
            If DbTableExists("QmsPendenz", connectString, pt, "LC") Then
                Dim strCOMMAND As String = "Delete From QmsPendenz"
                strCOMMAND &= " Where GENR='" & SqlText(vFallID) & "'"
                strCOMMAND &= " And GEZNR='" & SqlText(vFallZNR) & "'"
                strCOMMAND &= " And MODUL='BAKO'"
                ' QmsPendenz uses GENR and GEZNR as file columns and is limited to module BAKO.
                Dim ocDELETE1 As DbOperationResult = DataLayer.ExecuteSqlCommand(strCOMMAND, connectString, pt)
                If ocDELETE1.ErrorMessage.Length Then
                    strReturn(0) = "Dossier konnte in der Tabelle QmsPendenz nicht gelöscht werden."
                    strReturn(1) = ocDELETE1.ErrorMessage
                    Return strReturn
                End If
            End If
            '----------------------------------------------------------
            'Buchungen des Falls in der Finanzbuchhaltung löschen
            '----------------------------------------------------------
            If areaID.Length AndAlso
                DbTableExists("FibuBuchung", connectString, pt, "LC") Then
                ' Bookings are deleted only when an area ID is given and FibuBuchung exists.
                Dim pModule As String = "BG"
                Dim strMsg1 As String = Finanzbuchhaltung.Buchung.DeleteFallBuchungen(pModule,
                    vFallID, vFallZNR, areaID, connectString)
                If strMsg1.Length Then
                    strReturn(0) = "Dossier konnte in der Tabelle FibuBuchung nicht gelöscht werden."
                    strReturn(1) = strMsg1
                    Return strReturn
                End If
            End If
            '
            ReDim strFELDS(1)
            ReDim strVALUES(1)
            strFELDS(0) = "ID"
            strFELDS(1) = "ZNR"
            strVALUES(0) = vFallID
            strVALUES(1) = vFallZNR
            ' The header goes last; a failure here fills the report, and the method still reaches
            ' the common return.
            ocDELETE = DataLayer.DeleteRow(cTableName, strFELDS, strVALUES, connectString, pt)
            If ocDELETE.ErrorMessage.Length Then
                strReturn(0) = "Dossier konnte in der Tabelle PenKopf nicht gelöscht werden."
                strReturn(1) = ocDELETE.ErrorMessage
            End If
            '
            Return strReturn
            '
        End Function
        '
        ' --------------------------------------------------------------------
        '
        Public Shared Function Kopieren(fallID_From As String, fallZNR_From As String, fallID_To As String,
                                      benutzerID As String, connectString As String) As String()
            '
            ' Bericht / Fehlerbeschreibung
            ' -------------------------------------------
            Dim strReturn(1) As String
            ' Copies the header, the PenPos rows of FOLGE '00', parcels, buildings and addresses
            ' of one file sub-number to a new file ID under ZNR '00', setting dates to today,
            ' status to N and the user to benutzerID; each table passes through the scratch table
            ' TEMPFILE.
            strReturn(0) = ""
            strReturn(1) = ""
            '
            Dim strKopie As String
            Dim strZNR As String
            Dim tNames() As String
            Dim strSql As String
            Dim strCommand As String
            Dim ocEXEC As DbOperationResult
            Dim i As Integer
            Dim strFallID As String
            Dim dateToday As Date
            '
            strKopie = fallID_To
            ' The copy always gets the default sub-number, whatever the source ZNR was.
            strZNR = gDefZNR
            '
            If IsExisting(strKopie, strZNR, connectString) Then
                ' The target ID with the default sub-number must not exist yet; nothing is copied
                ' otherwise.
                strReturn(0) =
                    "Dossier " & strKopie & " " & strZNR & " bereits vorhanden."
                Return strReturn
            End If
            '
            ReDim tNames(4)
            tNames(0) = cTableName
            tNames(1) = "PenPos"
            tNames(2) = "PenParz"
            tNames(3) = "PenParzGeb"
            tNames(4) = "PenAdr"
            '
            If DbTableExists("TEMPFILE", connectString, pt, "LC") Then
                ' SELECT INTO below creates TEMPFILE and fails if it already exists, so a table
                ' left from an earlier run is dropped first; Teilen uses the same fixed table
                ' name.
                strCommand = "DROP TABLE TEMPFILE"
                ocEXEC = DataLayer.ExecuteSqlCommand(strCommand, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    strReturn(1) = ocEXEC.ErrorMessage
                    Return strReturn
                End If
            End If
            '
            For i = 0 To tNames.Length - 1
                strFallID = "FALLID"
                ' PenKopf keys the file as ID, every other table in this list as FALLID.
                If tNames(i) = cTableName Then strFallID = "ID"
                '
                strSql = "SELECT * INTO TEMPFILE FROM " & tNames(i)
                ' TEMPFILE is created with exactly the source table's columns, so the later INSERT
                ' ... SELECT * lines up column for column.
                strSql &= " Where " & strFallID & "='" & SqlText(fallID_From) & "'"
                strSql &= " And ZNR='" & SqlText(fallZNR_From) & "'"
                ' Of PenPos only the rows of FOLGE '00' are copied.
                If tNames(i) = "PenPos" Then strSql &= " And FOLGE='00'"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn(0) = "Tabelle " & tNames(i) & " konnte nicht erstellt werden."
                    strReturn(1) = ocEXEC.ErrorMessage
                    Return strReturn
                End If
                '
                dateToday = Date.Today
                '
                strSql = "UPDATE TEMPFILE"
                ' The rows in TEMPFILE still carry the source keys, hence the WHERE on the old ID
                ' and ZNR at the end of this statement.
                strSql &= " Set " & strFallID & "='" & SqlText(strKopie) & "'"
                strSql &= ", ZNR='" & SqlText(strZNR) & "'"
                ' Every copied row is stamped with today's change date, the given user and LC 'N'.
                strSql &= ", MDATUM='" & dateToday.ToString("dd.MM.yyyy") & "'"
                strSql &= ", BENUTZER='" & SqlText(benutzerID) & "'"
                strSql &= ", LC='N'"
                If tNames(i) = cTableName Then
                    ' The copied header starts as a fresh entry: status N, entry and status date
                    ' today, and ENTSCHEID, BAUBEGINN, BAUENDE, AUFLVON, AUFLBIS and STATUSALT set
                    ' to '-'.
                    strSql &= ", ABSCHLUSS='N'"
                    strSql &= ", EINGANG='" & dateToday.ToString("dd.MM.yyyy") & "'"
                    strSql &= ", DATUM='" & dateToday.ToString("dd.MM.yyyy") & "'"
                    strSql &= ", JAHR='" & dateToday.Year.ToString & "'"
                    ' Month and day are zero-padded to two digits, e.g. 3 becomes '03'.
                    strSql &= ", MONAT='" & dateToday.Month.ToString.PadLeft(2, "0") & "'"
                    strSql &= ", TAG='" & dateToday.Day.ToString.PadLeft(2, "0") & "'"
                    '
                    strSql &= ", ENTSCHEID='-',BAUBEGINN='-',BAUENDE='-'"
                    strSql &= ", AUFLVON='-',AUFLBIS='-',STATUSALT='-'"
                ElseIf tNames(i) = "PenPos" Then
                    strSql &= ", DATUM='" & dateToday.ToString("dd.MM.yyyy") & "'"
                    strSql &= ", JAHR='" & dateToday.Year.ToString & "'"
                    strSql &= ", MONAT='" & dateToday.Month.ToString.PadLeft(2, "0") & "'"
                    strSql &= ", TAG='" & dateToday.Day.ToString.PadLeft(2, "0") & "'"
                    ' DATSORT holds the same day as yyyy.MM.dd.
                    strSql &= ", DATSORT='" & dateToday.ToString("yyyy.MM.dd") & "'"
                End If
                strSql &= " Where " & strFallID & "='" & SqlText(fallID_From) & "'"
                strSql &= " And ZNR='" & SqlText(fallZNR_From) & "'"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn(0) = "Tabelle " & tNames(i) & " konnte nicht aktualisiert werden."
                    strReturn(1) = ocEXEC.ErrorMessage
                    Return strReturn
                End If
                '
                strSql = "INSERT INTO " & tNames(i)
                strSql &= " SELECT * FROM TEMPFILE"
                ' Only rows now carrying the new keys are inserted back into the source table.
                strSql &= " Where " & strFallID & "='" & SqlText(strKopie) & "'"
                strSql &= " And ZNR='" & SqlText(strZNR) & "'"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn(0) = "Tabelle " & tNames(i) & " konnte nicht erstellt werden."
                    strReturn(1) = ocEXEC.ErrorMessage
                    Return strReturn
                End If
                '
                strSql = "DROP TABLE TEMPFILE"
                ' TEMPFILE is dropped after each table so the next SELECT INTO can create it again
                ' with that table's columns.
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn(0) = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    strReturn(1) = ocEXEC.ErrorMessage
                    Return strReturn
                End If
            Next
            '
            Return strReturn
            '
        End Function
        '
        ' -----------------------------------------------------------------------------------------
        ' "Teilung" eines Baugesuches (Nachweisverfahren Etappierung/Teilsanierung etc.)
        ' -----------------------------------------------------------------------------------------
        Public Class TeilenResult
            ''' <summary>
            ''' Message carries the user-facing text, ErrorMessage the database error when a
            ''' statement failed, and NextZNR the sub-number created; NextZNR is set before copying
            ''' starts, so it is also filled when a later copy step fails.
            ''' </summary>
            Public Message As String
            Public ErrorMessage As String
            Public NextZNR As String
        End Class
        ''' <summary>
        ''' Splits a file by copying its ZNR '00' rows of the header, PenPos, parcels, buildings and
        ''' addresses to the next free sub-number; only statuses N, E, V or B may be split unless
        ''' forMigrationMerkmalskatalog4 is set, which also skips the header reset.
        ''' </summary>
        Public Shared Function Teilen(fallID As String, statusAktuell As String,
                                      params As Karteien.Mandant.CurrentParameter, benutzerID As String,
                                      connectString As String,
                                      Optional forMigrationMerkmalskatalog4 As Boolean = False) As TeilenResult
            '
            Dim strNextZNR As String
            ' All three fields start empty, so a caller can test Message and ErrorMessage for
            ' length.
            Dim strReturn As New TeilenResult
            strReturn.Message = ""
            strReturn.ErrorMessage = ""
            strReturn.NextZNR = ""
            '
            If statusAktuell.Length = 0 And Not forMigrationMerkmalskatalog4 Then
                ' An empty status is read from the header of sub-number 00.
                statusAktuell = GetValue("ABSCHLUSS", fallID, gDefZNR, connectString)
            End If
            '
            If Not forMigrationMerkmalskatalog4 Then
                If statusAktuell = "N" Or
                    statusAktuell = "E" Or
                    statusAktuell = "V" Or
                    statusAktuell = "B" Then
                Else
                    ' Any other status ends here with Message set and nothing copied.
                    Dim strMsg As String = "Es können nur eingegangene und bewilligte Gesuche oder Projekte,"
                    strMsg &= " deren Bau noch nicht beendet ist, geteilt werden."
                    strReturn.Message = strMsg
                    Return strReturn
                End If
            End If
            '
            strNextZNR = String.Empty
            Dim strSql As String = "SELECT ZNR FROM PenKopf"
            strSql &= " WHERE ID='" & SqlText(fallID) & "'"
            strSql &= " ORDER BY ZNR"
            ' All sub-numbers of the ID are read in ZNR order to find the last one.
            Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
            '
            If dt Is Nothing Then
            ElseIf dt.Rows.Count Then
                Dim dr As DataRow
                Dim strLastZNR As String = String.Empty
                For Each dr In dt.Rows
                    strLastZNR = Format.ToString(dr.Item("ZNR"))
                Next
                If strLastZNR.Length Then
                    ' The last ZNR in order plus one becomes the new sub-number, padded to two
                    ' digits. Example: 00 and 01 present gives '02'.
                    Dim iZNR As Integer = CInt(strLastZNR) + 1
                    strNextZNR = iZNR.ToString.PadLeft(2, "0")
                End If
            End If
            '
            If strNextZNR.Length = 0 Then
                ' No header row for the ID, or a query returning Nothing, ends here.
                strReturn.Message = "Akte konnte nicht geteilt werden."
                Return strReturn
            End If
            '
            strReturn.NextZNR = strNextZNR
            '
            Dim strCommand As String
            Dim strTEMPID As String
            Dim ocEXEC As DbOperationResult
            '
            Dim tNames() As String = New String() {cTableName, "PenPos", "PenParz",
                                                   "PenParzGeb", "PenAdr"}
            ' As in Kopieren, a TEMPFILE left over is dropped before the first SELECT INTO.
            If DbTableExists("TEMPFILE", connectString, pt, "LC") Then
                strCommand = "DROP TABLE TEMPFILE"
                ocEXEC = DataLayer.ExecuteSqlCommand(strCommand, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn.Message = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    strReturn.ErrorMessage = ocEXEC.ErrorMessage
                    Return strReturn
                End If
            End If
            '
            Dim i As Integer
            For i = 0 To tNames.Length - 1
                strTEMPID = "FALLID"
                ' PenKopf keys the file as ID, the other tables as FALLID.
                If tNames(i) = cTableName Then strTEMPID = "ID"
                '
                strSql = "SELECT * INTO TEMPFILE FROM " & tNames(i)
                strSql &= " WHERE " & strTEMPID & "='" & SqlText(fallID) & "'"
                ' Always copies from sub-number 00, regardless of which sub-numbers exist.
                strSql &= " AND ZNR='00'"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn.Message = "Tabelle TEMPFILE konnte nicht erstellt werden."
                    strReturn.ErrorMessage = ocEXEC.ErrorMessage
                    Return strReturn
                End If
                '
                'Update neue Akte
                '----------------
                strSql = "UPDATE TEMPFILE"
                ' Unlike Kopieren, the ID stays and only the sub-number changes, and all PenPos
                ' rows of 00 are copied, not only FOLGE '00'.
                strSql &= " SET ZNR='" & SqlText(strNextZNR) & "'"
                strSql &= ", MDATUM='" & Date.Today.ToString("dd.MM.yyyy") & "'"
                strSql &= ", BENUTZER='" & SqlText(benutzerID) & "'"
                strSql &= ", LC='N'"
                ' And evaluates both sides; the new header gets status N, statistics flag N,
                ' STATUSALT '-' and permit and construction dates '-', except in migration mode,
                ' where the copied values stay.
                If tNames(i) = cTableName And Not forMigrationMerkmalskatalog4 Then
                    strSql &= ", BAUSTAT='N'"
                    strSql &= ", ABSCHLUSS='N'"
                    strSql &= ", STATUSALT='-'"
                    '
                    strSql &= ", ENTSCHEID='-'"
                    strSql &= ", BAUBEGINN='-'"
                    strSql &= ", BAUENDE='-'"
                    '
                End If
                strSql &= " WHERE " & strTEMPID & "='" & SqlText(fallID) & "'"
                strSql &= " AND ZNR='00'"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn.Message = "Tabelle TEMPFILE konnte nicht aktualisiert werden."
                    strReturn.ErrorMessage = ocEXEC.ErrorMessage
                    Return strReturn
                End If
                '
                strSql = "INSERT INTO " & tNames(i)
                strSql &= " SELECT * FROM TEMPFILE"
                strSql &= " WHERE " & strTEMPID & "='" & SqlText(fallID) & "'"
                ' Only the rows carrying the new sub-number are inserted back.
                strSql &= " AND ZNR='" & SqlText(strNextZNR) & "'"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn.Message = "Tabelle " & tNames(i) & " konnte nicht erstellt werden."
                    strReturn.ErrorMessage = ocEXEC.ErrorMessage
                    Return strReturn
                End If
                '
                strSql = "DROP TABLE TEMPFILE"
                ocEXEC = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                If ocEXEC.ErrorMessage.Length Then
                    strReturn.Message = "Tabelle TEMPFILE konnte nicht gelöscht werden."
                    strReturn.ErrorMessage = ocEXEC.ErrorMessage
                    Return strReturn
                End If
            Next
            '
            Return strReturn
            '
        End Function
        '
        ' -----------------------------------------------------------------------------------------
        '
        Public Shared Function ResetBauprojekt1(ByVal fallID As String, fallZNR As String,
                                              connectString As String) As String
            ' Sets the header's statistics flag BAUSTAT to 'N' and returns the command's error
            ' text; strMsg holds the SQL text, not a message.
            Dim strMsg As String = ""
            '
            ' Statistikflag in den Kopfdaten
            ' -------------------------------------------
            strMsg = "UPDATE PenKopf"
            strMsg &= " SET BAUSTAT='N'"
            strMsg &= " WHERE ID='" & SqlText(fallID) & "'"
            strMsg &= " AND ZNR='" & SqlText(fallZNR) & "'"
            Dim ocUPDATE As DbOperationResult = DataLayer.ExecuteSqlCommand(strMsg,
                connectString, pt)
            Return ocUPDATE.ErrorMessage
            '
        End Function
        '
        ' ***********************************************************************************
        ' Statuskontrolle; in Beziehung zu Bau- oder Verfahrensschritt
        ' ***********************************************************************************
        '
        Public Class Statuskontrolle
            '
            ' ---------------------------------------------------------------
            Public Function SetNew(aufgabe As Aufgaben.Termin.Item, terminIsDeleted As Boolean,
                                   params As Karteien.Mandant.CurrentParameter,
                                   benutzerLogin As String, connectString As String) As String()
                '
                Dim strReturn(1) As String
                ' Derives a status change from a task: the four step numbers in the client
                ' parameters mark entry, permit, construction start and end, and a step
                ' Verfahrensschritt.LetzterSchritt reports marks completion. A recorded task
                ' advances the status and writes its date into the header; a deleted task clears
                ' that column and rewinds to the previous status.
                strReturn(0) = ""
                strReturn(1) = ""
                '
                Dim strRES As String = String.Empty
                Dim strSTAT As String = String.Empty
                Dim strRewindDatum As String = ""
                Dim strRewindSTATUS As String = ""
                '
                '-----------------------------------------------------------------------------
                ' Akte eingegangen -> Nur Datum der Akte eintragen, keine Statuserhöhung
                '-----------------------------------------------------------------------------
                If aufgabe.FolgeNr = params.BakoBauEingang Then
                    ' The entry step only writes EINGANG with the task date, even when the task
                    ' was deleted, and changes no status.
                    UpdateDatumBaukontrolle(aufgabe, "EINGANG", False, connectString)
                    Return strReturn
                ElseIf aufgabe.FolgeNr = params.BakoBauBewilligung Then
                    If terminIsDeleted Then
                        ' strRES is the status to set, strSTAT the status being left (passed to
                        ' Update as current status), and strRewindSTATUS the step whose recorded
                        ' date becomes the status date.
                        strRewindSTATUS = params.BakoBauEingang '(Akte eingegangen)
                        strRES = "N"
                        strSTAT = "E"
                        '
                        UpdateDatumBaukontrolle(aufgabe, "ENTSCHEID", True, connectString)
                        '
                    Else
                        strRES = "E"
                        ' Recording the permit sets status E and writes the task date into
                        ' ENTSCHEID.
                        UpdateDatumBaukontrolle(aufgabe, "ENTSCHEID", False, connectString)
                        '
                    End If
                ElseIf aufgabe.FolgeNr = params.BakoBauBeginn Then
                    If terminIsDeleted Then
                        ' Deleting the start task rewinds to E and clears BAUBEGINN.
                        strRewindSTATUS = params.BakoBauBewilligung
                        strRES = "E"
                        strSTAT = "B"
                        '
                        UpdateDatumBaukontrolle(aufgabe, "BAUBEGINN", True, connectString)
                        '
                    Else
                        strRES = "B"
                        UpdateDatumBaukontrolle(aufgabe, "BAUBEGINN", False, connectString)
                        '
                    End If
                ElseIf aufgabe.FolgeNr = params.BakoBauEnde Then
                    If terminIsDeleted Then
                        ' Deleting the end task rewinds to B and clears BAUENDE.
                        strRewindSTATUS = params.BakoBauBeginn
                        strRES = "B"
                        strSTAT = "A"
                        '
                        UpdateDatumBaukontrolle(aufgabe, "BAUENDE", True, connectString)
                        '
                    Else
                        strRES = "A"
                        UpdateDatumBaukontrolle(aufgabe, "BAUENDE", False, connectString)
                        '
                    End If
                ElseIf Karteien.Verfahrensschritt.LetzterSchritt("BAKO", aufgabe.Bereich, aufgabe.ID, connectString) Then
                    ' The final step has no header date column; only the status moves between A
                    ' and F.
                    If terminIsDeleted Then
                        strRewindSTATUS = params.BakoBauEnde
                        strRES = "A"
                        strSTAT = "F" '(fertiggestellt)
                    Else
                        strRES = "F" '(fertiggestellt)
                    End If
                Else
                    'kein Termin für eine Statuskontrolle / Statusverschiebung
                    Return strReturn
                End If
                '
                Dim bLastSTATUS As Boolean = False
                Dim strDatumPER As String
                Dim strSql As String
                Dim strBereich As String
                If terminIsDeleted Then
                    ' Korrektur, Delete Termin
                    strSql = "Select DATUM From  PenPos"
                    ' Deleted task: the status date is taken from the PenPos row of the previous
                    ' step; if that has no date, strRewindDatum stays empty and no status update
                    ' happens.
                    strSql &= " Where FALLID='" & SqlText(aufgabe.FALLID) & "'"
                    strSql &= " And ZNR='" & SqlText(aufgabe.ZNR) & "'"
                    strSql &= " And FOLGE='" & SqlText(strRewindSTATUS) & "'"
                    strDatumPER = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                    If strDatumPER.Length Then
                        strRewindDatum = strDatumPER
                    End If
                    '
                Else
                    ' neuer Statuskontroll-Termin, checkMaßgebliche Datumsfelder
                    ' ----------------------------------------------------------
                    strBereich = String.Empty
                    ' New task: if the next step is already recorded in PenPos, bLastSTATUS blocks
                    ' the status update so a late entry does not move the status back. Example: a
                    ' start date entered after the end step exists writes BAUBEGINN but leaves the
                    ' status unchanged.
                    If strRES = "N" Then
                        strBereich = params.BakoBauBewilligung
                    ElseIf strRES = "E" Then
                        strBereich = params.BakoBauBeginn
                    ElseIf strRES = "B" Then
                        strBereich = params.BakoBauEnde
                    End If
                    '
                    If strBereich.Length Then
                        strSql = "Select LC From  PenPos"
                        strSql &= " Where FALLID='" & SqlText(aufgabe.FALLID) & "'"
                        strSql &= " And ZNR='" & SqlText(aufgabe.ZNR) & "'"
                        strSql &= " And FOLGE='" & SqlText(strBereich) & "'"
                        ' Any non-empty LC of the next step's row counts as recorded.
                        strDatumPER = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                        If strDatumPER.Length Then
                            bLastSTATUS = True
                        End If
                    End If
                    '
                    strRewindDatum = aufgabe.Datum
                End If
                '
                If IsDate(strRewindDatum) AndAlso Not bLastSTATUS Then
                    ' Runs only with a parseable date and no later step recorded; Update validates
                    ' and then writes ABSCHLUSS, STATUSALT when strSTAT is non-empty, the status
                    ' date, and the BauPRO code.
                    strReturn =
                        Statuskontrolle.Update(aufgabe.FALLID, aufgabe.ZNR, aufgabe.Bereich, strSTAT, strRES,
                                               strRewindDatum, benutzerLogin, connectString, True)
                End If
                '
                Return strReturn
                '
            End Function
            '
            ' -----------------------------------------------------------------------------------------
            ' Statistikflag, Statuskontrolle PenKopf und BauPRO
            ' -----------------------------------------------------------------------------------------
            Public Shared Function Update(fallID As String, fallZNR As String, fallBereichID As String,
                                         statusAktuell As String, statusNeu As String,
                                         pDatumPer As String, benutzerLogin As String,
                                         connectString As String,
                                         Optional pDoExecuteUpdate As Boolean = True) As String()
                '
                Dim strReturn(1) As String
                ' Validates a status transition and, if pDoExecuteUpdate, writes it; a non-empty
                ' index 0 means refused or failed, index 1 carries a database error. With
                ' pDoExecuteUpdate False only the checks run.
                strReturn(0) = ""
                strReturn(1) = ""
                '
                If statusNeu = "V" Then 'Verlängerung Baubewilligung
                    ' Extension (V) is allowed only from status E and not while suspended.
                    If statusAktuell <> "E" Then
                        strReturn(0) = "Es können nur bewilligte Gesuche verlängert werden."
                    ElseIf Akte.Status.IstSistiert("BAKO", fallID, fallZNR, "", connectString) Then
                        strReturn(0) = "Pendente Sistierung eingetragen. Verlängerung nicht möglich."
                    End If
                ElseIf statusNeu = "S" Then 'Sistierung
                    ' Suspension (S) only from N, E, V or B and not when already suspended.
                    If statusAktuell = "N" Or statusAktuell = "E" Or statusAktuell = "V" Or statusAktuell = "B" Then
                        If Akte.Status.IstSistiert("BAKO", fallID, fallZNR, "", connectString) Then
                            strReturn(0) = "Gesuch ist bereits sistiert."
                        End If
                    Else
                        strReturn(0) = "Sistierung für dieses Gesuch nicht möglich."
                    End If
                ElseIf statusNeu = "Z" Then 'Annulliert
                    If statusAktuell = "N" Or statusAktuell = "E" Or
                        statusAktuell = "B" Or statusAktuell = "V" Or statusAktuell = "S" Then
                        ' Both checks run, so when the file is suspended and already annulled the
                        ' annulled message is the one returned.
                        If Akte.Status.IstSistiert("BAKO", fallID, fallZNR, "", connectString) Then
                            strReturn(0) = "Pendente Sistierung eingetragen. Annullierung nicht möglich."
                        End If
                        If Akte.Status.IstAnnulliert("BAKO", fallID, fallZNR, "", connectString) Then
                            strReturn(0) = "Gesuch bereits annulliert."
                        End If
                    Else
                        strReturn(0) = "Annullierung für dieses Gesuch nicht möglich."
                    End If
                ElseIf statusNeu = "F" Then 'Abschliessen
                    ' Closing (F) from N requires that no statistics project exists; if none does,
                    ' the statistics flag is reset right away, before the status write below.
                    If statusAktuell = "N" Then 'Status eingegangen: Bauprojekt annulliert
                        If Statistik8.Projekt.IsExisting(fallID, fallZNR, False, connectString) Then
                            strReturn(0) = "Baugesuch " & fallID & " " & fallZNR &
                                " im GWR gemeldet. Bauprojekt muss annulliert oder gelöscht werden."
                        ElseIf pDoExecuteUpdate Then
                            Dim eMsg As String = ResetBauprojekt1(fallID, fallZNR, connectString)
                            If eMsg.Length Then
                                strReturn(0) = "Statistikflag konnte nicht aktualisiert werden."
                                strReturn(1) = eMsg
                            End If
                        End If
                    Else
                        If Akte.Status.IstAnnulliert("BAKO", fallID, fallZNR, "", connectString) Then
                            ' From any other status an annulled file is refused, and otherwise
                            ' CheckOffenePunkte must find nothing open.
                            strReturn(0) = "Dossier bereits annulliert. Akte muss nicht zusätzlich abgeschlossen werden."
                        Else
                            strReturn(0) = CheckOffenePunkte(fallBereichID, fallID, fallZNR, connectString)
                        End If
                    End If
                ElseIf statusNeu = "Y" Then 'Archivieren
                    ' Archiving (Y) only from Z or F and not while suspended.
                    If statusAktuell = "Z" Or statusAktuell = "F" Then
                        If Akte.Status.IstSistiert("BAKO", fallID, fallZNR, "", connectString) Then
                            strReturn(0) = "Pendente Sistierung eingetragen. Archivierung nicht möglich."
                        End If
                    Else
                        strReturn(0) = "Es können nur annullierte oder abgeschlossene Projekte archiviert werden."
                    End If
                End If
                '
                If strReturn(0).Length Then Return strReturn
                ' New statuses N, E, B and A pass without checks; with pDoExecuteUpdate False the
                ' method stops here after the checks.
                If Not pDoExecuteUpdate Then Return strReturn

                ' ------------------------------------------
                'Update PenKopf (und korrespondierendes BauPRO)
                'Akte als abgeschlossen markieren (Status=F)
                ' ------------------------------------------
                Dim pDatum As Date = Date.Today
                If pDatumPer IsNot Nothing Then
                    ' A missing or unparseable pDatumPer falls back to today.
                    If IsDate(pDatumPer) Then pDatum = Convert.ToDateTime(pDatumPer)
                End If
                Dim strSql As String = "UPDATE PenKopf"
                strSql &= " SET ABSCHLUSS='" & SqlText(statusNeu) & "'"
                '
                If statusAktuell.Length Then
                    ' STATUSALT is overwritten only when a current status is passed.
                    strSql &= ", STATUSALT='" & SqlText(statusAktuell) & "'"
                End If
                '
                strSql &= ", DATUM='" & pDatum.ToString("dd.MM.yyyy") & "'"
                strSql &= ", JAHR='" & pDatum.Year.ToString & "'"
                ' JAHR, MONAT and TAG repeat the date split into text parts, month and day padded
                ' to two digits.
                strSql &= ", MONAT='" & pDatum.Month.ToString.PadLeft(2, "0") & "'"
                strSql &= ", TAG='" & pDatum.Day.ToString.PadLeft(2, "0") & "'"
                '
                If statusNeu = "N" Then 'Eingegangen
                    ' Falling back from E to N clears ENTSCHEID.
                    If statusAktuell = "E" Then 'Bewilligung in Verlängerung zurueckfallen
                        ' Ziel (2015): Konsistenz von Basis-Modul-Tabelle (PenKopf) und Baustat-Tabelle (BauPRO); siehe Karteien.Statuskontrolle
                        strSql &= ", ENTSCHEID='-'"
                    End If
                ElseIf statusNeu = "V" Then 'VerlängerteBewilligung
                    ' Extension stamps VERLAM with the status date and resets VERLBIS to '-'.
                    strSql &= ", VERLAM='" & pDatum.ToString("dd.MM.yyyy") & "'"
                    ' Ziel (2015): Konsistenz von Basis-Modul-Tabelle (PenKopf) und Baustat-Tabelle (BauPRO); siehe Karteien.Statuskontrolle
                    strSql &= ", VERLBIS='-'"
                ElseIf statusNeu = "S" Then 'Sistiert
                    ' Suspension stamps SISTAM with the status date and resets SISTBIS to '-'.
                    strSql &= ", SISTAM='" & pDatum.ToString("dd.MM.yyyy") & "'"
                    ' Ziel (2015): Konsistenz von Basis-Modul-Tabelle (PenKopf) und Baustat-Tabelle (BauPRO); siehe Karteien.Statuskontrolle
                    strSql &= ", SISTBIS='-'"
                End If
                strSql &= " Where ID='" & SqlText(fallID) & "'"
                ' With an empty ZNR every sub-number of the ID is updated.
                If fallZNR.Length Then strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                '
                Dim ocUPDATE As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql,
                                    connectString, pt)
                If ocUPDATE.ErrorMessage.Length Then
                    strReturn(0) = "Statistikflag konnte nicht aktualisiert werden."
                    strReturn(1) = ocUPDATE.ErrorMessage
                    Return strReturn
                End If
                ' ------------------------------------------
                'Statusupdate BauPro-Datensatz
                ' ------------------------------------------
                Dim sStatus As String = ""
                ' The numeric codes are those StatusBezeichnung accepts with vBFS True; V, F and Y
                ' have none, so BauPRO is left alone for them.
                If statusNeu = "N" Then 'Eingegangen
                    sStatus = "6701"
                ElseIf statusNeu = "E" Then 'Bewilligt
                    sStatus = "6702"
                ElseIf statusNeu = "B" Then 'Bauphase
                    sStatus = "6703"
                ElseIf statusNeu = "A" Then 'Abgeschlossen
                    sStatus = "6704"
                ElseIf statusNeu = "Z" Then 'Annulliert
                    sStatus = "6700"
                ElseIf statusNeu = "S" Then 'Sistiert
                    sStatus = "6706"
                End If
                If sStatus.Length Then
                    ' The BauPRO write happens only when Statistik8.Projekt.IsExisting reports a
                    ' record.
                    If Statistik8.Projekt.IsExisting(fallID, fallZNR, True, connectString) Then
                        strSql = "UPDATE BauPRO"
                        strSql &= " Set KONTROLLE='" & sStatus & "'"
                        strSql &= " Where FALLID='" & SqlText(fallID) & "'"
                        strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                        ' Only BauPRO rows not booked (VERBUCHT other than '1') get the new code.
                        strSql &= " And VERBUCHT<>'1'"
                        Dim ocUPDATE1 As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql,
                                            connectString, pt)
                        ' A BauPRO failure is reported, but the PenKopf update above stays.
                        If ocUPDATE1.ErrorMessage.Length Then
                            strReturn(0) = "Status konnte nicht aktualisiert werden."
                            strReturn(1) = ocUPDATE1.ErrorMessage
                        End If
                    End If
                End If
                '
                Return strReturn
                '
            End Function
            '
            Private Sub UpdateDatumBaukontrolle(aufgabe As Aufgaben.Termin.Item,
                                                colName As String, aufgabeIsDeleted As Boolean,
                                                connectString As String)
                ' Writes the task date into the given PenKopf column, or '-' when the task was
                ' deleted; colName is inserted unescaped and comes from SetNew's fixed names. The
                ' command result is not checked, so a failure does not stop the status change.
                Dim strSql As String = "Update PenKopf"
                If aufgabeIsDeleted Then
                    strSql &= " Set " & colName & "='-'"
                Else
                    strSql &= " Set " & colName & "='" & SqlText(aufgabe.Datum) & "'"
                End If
                strSql &= " Where ID='" & SqlText(aufgabe.FALLID) & "'"
                strSql &= " And ZNR='" & SqlText(aufgabe.ZNR) & "'"
                Dim ocUPDATE As DbOperationResult = DataLayer.ExecuteSqlCommand(strSql,
                                connectString, pt)
            End Sub
            '
            ' -----------------------------------------------------------------------------------------
            ' Re-Aktivierung eines Bauprojektes
            ' -----------------------------------------------------------------------------------------
            Public Function Reaktivieren(fallID As String, fallZNR As String, fallBereich As String, statusAktuell As String,
                                         params As Karteien.Mandant.CurrentParameter,
                                         benutzerLogin As String, connectString As String) As String()
                '
                Dim strReturn(1) As String
                ' Reopens a file in status Y, S, Z or F by rewinding to the status saved in
                ' STATUSALT: a saved S or Z is set again directly, any other saved status is
                ' replaced by the status of the latest recorded construction step, and the area's
                ' last procedure step is removed from PenPos.
                strReturn(0) = ""
                strReturn(1) = ""
                '
                If statusAktuell = "Y" Then
                ElseIf statusAktuell = "S" Or statusAktuell = "Z" Or statusAktuell = "F" Then
                Else
                    strReturn(0) =
                        "Es können nur annullierte, sistierte, abgeschlossene oder archivierte Fälle reaktiviert werden."
                    Return strReturn
                End If
                ' Rewind von der aktuellen zu ... auf ...
                ' -------------------------------------
                Dim strSql As String = "SELECT STATUSALT FROM PenKopf"
                strSql &= " Where ID='" & SqlText(fallID) & "'"
                strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                Dim strSTATUSALT As String =
                    GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                ' An empty STATUSALT leaves everything unchanged and returns an empty report.
                If strSTATUSALT.Length Then
                    '
                    Dim strSTATUSBisher As String = String.Empty
                    Dim strSTATUSRewind As String = strSTATUSALT
                    Select Case strSTATUSALT
                        ' The saved status is passed to Update as the new status, with an empty
                        ' current status.
                        Case "S", "Z"
                            ' Status "sistiert" / annulliert
                            ' zurücksetzen
                            '---------------------------------------------
                            strSTATUSBisher = strSTATUSRewind
                            strReturn =
                                Update(fallID, fallZNR, fallBereich, "", strSTATUSBisher, "", benutzerLogin, connectString,
                                       True)
                            If strReturn(0).Length = 0 Then
                                '
                                ' Falls Sistierung oder Annullierung eingetragen
                                ' wird der Antrag zurückversetzt
                                ' -----------------------------------------------------------
                                If statusAktuell = "Z" Then
                                    ' After Update reported no message, the Akte status entry
                                    ' matching the current status, annulled or suspended, is
                                    ' reset.
                                    Dim strMsgReset As String =
                                        Akte.Status.ResetStatus("BAKO", "ANNULLIERT", fallID, fallZNR, "",
                                                                benutzerLogin, connectString)
                                    If strMsgReset.Length Then
                                        strReturn(0) = "Status konnte nicht zurückgesetzt werden."
                                        strReturn(1) = strMsgReset
                                    End If
                                ElseIf statusAktuell = "S" Then
                                    Dim strMsgReset As String =
                                        Akte.Status.ResetStatus("BAKO", "SISTIERT", fallID, fallZNR, "",
                                                                benutzerLogin, connectString)
                                    If strMsgReset.Length Then
                                        strReturn(0) = "Status konnte nicht zurückgesetzt werden."
                                        strReturn(1) = strMsgReset
                                    End If
                                End If
                            End If
                        Case Else
                            ' GetLastStatus gives the status of the latest recorded construction
                            ' step; when none is recorded nothing changes.
                            strSTATUSBisher = GetLastStatus(fallID, fallZNR, params, connectString)
                            If strSTATUSBisher.Length Then
                                'rewind auf Status des letzten Verfahrensschrittes
                                strReturn =
                                    Update(
                                        fallID, fallZNR, fallBereich, strSTATUSRewind, strSTATUSBisher, "",
                                        benutzerLogin, connectString, True)
                                If strReturn(0).Length = 0 Then
                                    ' An empty area falls back to the header's BEREICH before the
                                    ' last step of that area is looked up.
                                    If fallBereich.Length = 0 Then fallBereich = Dossier.Leitverfahren(fallID, fallZNR, connectString)
                                    'den letzten Verfahrensschritt aus der Baukontrolle entfernen
                                    Dim strLASTStep As String =
                                        Karteien.Verfahrensschritt.LastVerfahrensschritt("BAKO", fallBereich,
                                                                                         connectString)
                                    ' The area's last procedure step is deleted from PenPos by its
                                    ' ID. On success index 0 carries an informational reactivation
                                    ' text rather than staying empty, so a non-empty index 0 alone
                                    ' does not mean failure here.
                                    If strLASTStep.Length Then
                                        strSql = "Delete From PenPos"
                                        strSql &= " Where FALLID='" & SqlText(fallID) & "'"
                                        strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                                        strSql &= " And ID='" & SqlText(strLASTStep) & "'"
                                        Dim ocDelete As DbOperationResult =
                                            DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
                                        If ocDelete.ErrorMessage.Length Then
                                            strReturn(0) =
                                                "Verfahrenschritt " & strLASTStep &
                                                " konnte in der Tabelle PenPos nicht gelöscht werden."
                                            strReturn(1) = ocDelete.ErrorMessage
                                        Else
                                            strReturn(0) =
                                                "Der Fall wurde mit Status '" & StatusBezeichnung(strSTATUSBisher) &
                                                "' reaktiviert."
                                        End If
                                    End If
                                    ' A suspension or annulment entered for the file is reset, as
                                    ' in the branch above.
                                    If statusAktuell = "S" Or statusAktuell = "Z" Then
                                        ' A reset failure replaces the reactivation text with its
                                        ' own message.
                                        Dim strMsgReset As String =
                                            Akte.Status.ResetStatus("BAKO", If(statusAktuell = "S", "SISTIERT", "ANNULLIERT"),
                                                                    fallID, fallZNR, "", benutzerLogin, connectString)
                                        If strMsgReset.Length Then
                                            strReturn(0) = "Status konnte nicht zurückgesetzt werden."
                                            strReturn(1) = strMsgReset
                                        End If
                                    End If
                                End If
                            End If
                    End Select
                End If
                '
                Return strReturn
                '
            End Function
            '
            Public Shared Function GetLastStatus(fallID As String, fallZNR As String,
                                                 params As Karteien.Mandant.CurrentParameter,
                                                 connectString As String) As String
                '
                Dim tFolgen = New String() {params.BakoBauEnde,
                                            params.BakoBauBeginn,
                                            params.BakoBauBewilligung,
                                            params.BakoBauEingang}
                ' Checks the construction steps from latest to earliest (end, start, permit,
                ' entry) and returns A, B, E or N for the first with a PenPos row, or an empty
                ' string when none is recorded. Example: start and permit recorded, end not, gives
                ' B.
                Dim strReturn As String = String.Empty
                '
                Dim i As Integer
                Dim strSql As String
                Dim strBereich As String
                For i = 0 To tFolgen.Length - 1
                    strSql = "Select BEREICH From PenPos"
                    strSql &= " Where FALLID='" & SqlText(fallID) & "'"
                    strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
                    strSql &= " And FOLGE='" & SqlText(tFolgen(i)) & "'"
                    strBereich = GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
                    ' Any non-empty BEREICH counts as recorded; the value itself is not used.
                    If strBereich.Length Then
                        If i = 0 Then
                            strReturn = "A"
                        ElseIf i = 1 Then
                            strReturn = "B"
                        ElseIf i = 2 Then
                            strReturn = "E"
                        ElseIf i = 3 Then
                            strReturn = "N"
                        End If
                        ' The first hit wins, so earlier steps are not queried once a later one is
                        ' found.
                        Exit For
                    End If
                Next
                Return strReturn
                '
            End Function
            '
        End Class
        '
        ' ********************************************************************************
        ' --------------------------------------------------------------------
        '
        Public Class Item
            '
            Private _bereichID As String = "" ' = 01 oder Dienstbereich
            ''' <summary>
            ''' One header row plus the BauPRO type of work; CollectData fills every field from a
            ''' row read by Items.Read, and Save writes them back, while the read-only date and
            ''' status fields are set only by CollectData.
            ''' </summary>
            Private _fallID As String = "" ' = 001.953.027.087
            Private _fallZNR As String = "" ' = 00
            '
            Private _bezeichnung As String = "" ' = Name Dossier
            Private _produkt As String = ""
            Private _datumEingang As String = "" ' = dd.mm.yyyy
            Private _datumBewilligung As String = "" ' = dd.mm.yyyy
            Private _datumAuflageVon As String = ""
            Private _datumAuflageBis As String = ""
            Private _datumBaubeginn As String = ""
            Private _datumBauende As String = ""
            Private _bauvorhaben As String = "" ' = Massnahme
            ''' <summary>
            ''' The flag starts True for an Item created with New(), so Save writes BAUSTAT 'J'
            ''' unless it is set to False; a loaded item takes its value from BAUSTAT.
            ''' </summary>
            Private _flagBauStatistik As Boolean = True ' = Flag nachgeführt
            '
            Private _ortsteil As String = "" ' = Ortsteil
            Private _objektAdresse As String = "" ' = Obj.-Adresse
            Private _zone1 As String = ""
            Private _zone2 As String = ""
            Private _zone3 As String = ""
            Private _bauzone As String = "" ' = sind AB oder Ausserhalb / Code Bauzonen
            Private _gestaltungsplan As String = ""
            Private _schutzgebiet As String = ""
            Private _registraturNrDMS As String = ""
            Private _registraturNrHRM As String = ""
            Private _notizen As String = ""
            Private _anstösserPlan As String = ""
            Private _bauParzelle As String = ""
            '
            Private _info0 As String = "" ' Vorlage-ID Wiederverwendung
            Private _info1 As String = ""
            Private _info2 As String = ""
            Private _info3 As String = ""
            Private _info4 As String = ""
            Private _info5 As String = ""
            Private _info6 As String = ""
            '
            Private _bausumme1 As Single = 0
            Private _bausumme2 As Single = 0
            Private _status As String = ""
            Private _statusDatum As String = ""
            Private _statusBisher As String = ""
            '
            ' -- für Statistik / Merkmalskatalog aus BauINFO
            '
            Private _bfsArtDerArbeit As String = ""
            Private _bfsArtOfAuftraggeber As String = ""
            Private _bfsTypOfAuftraggeber As String = ""
            Private _bfsArtBauwerk As String = ""
            Private _bfsTypBauwerk As String = ""
            '
            Private _referenzDossier As String = ""
            Private _gemeinde As String = String.Empty
            Private _aktenführer As String = String.Empty
            Private _rechnungsNr As String = String.Empty
            Private _kostenträger As String = String.Empty
            Private _prozess As String = String.Empty
            Private _kontoNr As String = String.Empty
            '
            Private _mutiertAm As String
            ''' <summary>
            ''' _mutiertAm and _mutiertDurch have no initialiser and stay Nothing for a new Item;
            ''' Save does not write them.
            ''' </summary>
            Private _mutiertDurch As String
            '
            Public Property ID() As String
                Get
                    Return _fallID
                End Get
                Set(value As String)
                    _fallID = value
                End Set
            End Property
            '
            Public Property ZNR() As String
                Get
                    Return _fallZNR
                End Get
                Set(value As String)
                    _fallZNR = value
                End Set
            End Property
            '
            Public Property Bereich() As String
                Get
                    Return _bereichID
                End Get
                Set(value As String)
                    _bereichID = value
                End Set
            End Property
            '
            Public Property Produkt() As String
                Get
                    Return _produkt
                End Get
                Set(value As String)
                    _produkt = value
                End Set
            End Property
            '
            Public Property Bezeichnung() As String
                Get
                    Return _bezeichnung
                End Get
                Set(value As String)
                    _bezeichnung = value
                End Set
            End Property
            '
            Public Property Bauvorhaben() As String
                Get
                    Return _bauvorhaben
                End Get
                Set(value As String)
                    _bauvorhaben = value
                End Set
            End Property
            '
            Public Property Ortsteil() As String
                Get
                    Return _ortsteil
                End Get
                Set(value As String)
                    _ortsteil = value
                End Set
            End Property
            '
            Public Property Objektadresse() As String
                Get
                    Return _objektAdresse
                End Get
                Set(value As String)
                    _objektAdresse = value
                End Set
            End Property
            '
            Public Property Zone1() As String
                Get
                    Return _zone1
                End Get
                Set(value As String)
                    _zone1 = value
                End Set
            End Property
            '
            Public Property Zone2() As String
                Get
                    Return _zone2
                End Get
                Set(value As String)
                    _zone2 = value
                End Set
            End Property
            '
            Public Property Zone3() As String
                Get
                    Return _zone3
                End Get
                Set(value As String)
                    _zone3 = value
                End Set
            End Property
            '
            Public Property Bauzone() As String
                Get
                    Return _bauzone
                End Get
                Set(value As String)
                    _bauzone = value
                End Set
            End Property
            '
            Public Property Gestaltungsplan() As String
                Get
                    Return _gestaltungsplan
                End Get
                Set(value As String)
                    _gestaltungsplan = value
                End Set
            End Property
            '
            Public Property Schutzgebiet() As String
                Get
                    Return _schutzgebiet
                End Get
                Set(value As String)
                    _schutzgebiet = value
                End Set
            End Property
            '
            Public Property RegistraturNrDMS() As String
                Get
                    Return _registraturNrDMS
                End Get
                Set(value As String)
                    _registraturNrDMS = value
                End Set
            End Property
            '
            Public Property RegistraturNrHRM() As String
                Get
                    Return _registraturNrHRM
                End Get
                Set(value As String)
                    _registraturNrHRM = value
                End Set
            End Property
            '
            Public Property ReferenzDossier() As String
                Get
                    Return _referenzDossier
                End Get
                Set(value As String)
                    _referenzDossier = value
                End Set
            End Property
            '
            Public Property Gemeinde() As String
                Get
                    Return _gemeinde
                End Get
                Set(value As String)
                    _gemeinde = value
                End Set
            End Property
            '
            Public Property Aktenführer() As String
                Get
                    Return _aktenführer
                End Get
                Set(value As String)
                    _aktenführer = value
                End Set
            End Property
            '
            Public Property ProzessID() As String
                Get
                    Return _prozess
                End Get
                Set(value As String)
                    _prozess = value
                End Set
            End Property
            '
            Public Property Kostenträger() As String
                Get
                    Return _kostenträger
                End Get
                Set(value As String)
                    _kostenträger = value
                End Set
            End Property
            '
            Public Property KontoNr() As String
                Get
                    Return _kontoNr
                End Get
                Set(value As String)
                    _kontoNr = value
                End Set
            End Property
            '
            Public Property RechnungsNr() As String
                Get
                    Return _rechnungsNr
                End Get
                Set(value As String)
                    _rechnungsNr = value
                End Set
            End Property
            '
            Public Property Notizen() As String
                Get
                    Return _notizen
                End Get
                Set(value As String)
                    _notizen = value
                End Set
            End Property
            '
            Public Property Anstösserplan() As String
                Get
                    Return _anstösserPlan
                End Get
                Set(value As String)
                    _anstösserPlan = value
                End Set
            End Property
            '
            Public Property Bauparzelle() As String
                Get
                    Return _bauParzelle
                End Get
                Set(value As String)
                    _bauParzelle = value
                End Set
            End Property
            '
            Public Property DatumEingang() As String
                Get
                    Return _datumEingang
                End Get
                Set(value As String)
                    ' Only parseable values are taken and normalised to dd.MM.yyyy; anything else,
                    ' empty text included, leaves the previous value, so a date cannot be cleared
                    ' through this setter.
                    If IsDate(value) Then
                        _datumEingang = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                    End If
                End Set
            End Property
            '
            Public Property DatumBewilligung() As String
                Get
                    Return _datumBewilligung
                End Get
                Set(value As String)
                    ' Same rule as DatumEingang: unparseable values are ignored.
                    If IsDate(value) Then
                        _datumBewilligung = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                    End If
                End Set
            End Property
            '
            Public ReadOnly Property DatumBaubeginn() As String
                Get
                    ' Construction start and end are read-only here: they come from CollectData
                    ' and are changed through Statuskontrolle, never written by Save.
                    Return _datumBaubeginn
                End Get
            End Property
            '
            Public ReadOnly Property DatumBauende() As String
                Get
                    Return _datumBauende
                End Get
            End Property
            '
            Public Property DatumAuflageVon() As String
                Get
                    Return _datumAuflageVon
                End Get
                Set(value As String)
                    ' Same date rule as DatumEingang.
                    If IsDate(value) Then _datumAuflageVon = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                End Set
            End Property
            '
            Public Property DatumAuflageBis() As String
                Get
                    Return _datumAuflageBis
                End Get
                Set(value As String)
                    If IsDate(value) Then _datumAuflageBis = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                End Set
            End Property
            '
            Public Property Status() As String
                Get
                    Return _status
                End Get
                Set(value As String)
                    _status = value
                End Set
            End Property
            '
            Public Property StatusDatum() As String
                Get
                    Return _statusDatum
                End Get
                Set(value As String)
                    ' Same date rule; Save fills an empty status date with today.
                    If IsDate(value) Then _statusDatum = Convert.ToDateTime(value).ToString("dd.MM.yyyy")
                End Set
            End Property
            '
            Public ReadOnly Property StatusBisher() As String
                Get
                    ' Previous status from STATUSALT, written by Statuskontrolle.Update and
                    ' Kopieren or Teilen, not by Save.
                    Return _statusBisher
                End Get
            End Property
            '
            ' -- Info-Felder frei verwendbar
            '
            Public Property Info0() As String
                Get
                    Return _info0
                End Get
                Set(value As String)
                    _info0 = value
                End Set
            End Property
            Public Property Info1() As String
                Get
                    Return _info1
                End Get
                Set(value As String)
                    _info1 = value
                End Set
            End Property
            Public Property Info2() As String
                Get
                    Return _info2
                End Get
                Set(value As String)
                    _info2 = value
                End Set
            End Property
            Public Property Info3() As String
                Get
                    Return _info3
                End Get
                Set(value As String)
                    _info3 = value
                End Set
            End Property
            Public Property Info4() As String
                Get
                    Return _info4
                End Get
                Set(value As String)
                    _info4 = value
                End Set
            End Property
            Public Property Info5() As String
                Get
                    Return _info5
                End Get
                Set(value As String)
                    _info5 = value
                End Set
            End Property
            Public Property Info6() As String
                Get
                    Return _info6
                End Get
                Set(value As String)
                    _info6 = value
                End Set
            End Property
            '
            Public Property Bausumme1() As Single
                Get
                    Return _bausumme1
                End Get
                Set(value As Single)
                    _bausumme1 = value
                End Set
            End Property
            '
            Public Property Bausumme2() As Single
                Get
                    Return _bausumme2
                End Get
                Set(value As Single)
                    _bausumme2 = value
                End Set
            End Property
            '
            Public Property HasBaustatistik() As Boolean
                Get
                    Return _flagBauStatistik
                End Get
                Set(value As Boolean)
                    _flagBauStatistik = value
                End Set
            End Property
            '
            ' -----------------------------------
            ' Baufachstatisik, provisorisch vor Installation BauINFO
            ' -----------------------------------
            Public ReadOnly Property bfsArtDerArbeit() As String
                Get
                    ' Type of work comes from the joined BauPRO.ARBEIT and is not written back by
                    ' Save.
                    Return _bfsArtDerArbeit
                End Get
            End Property
            '
            Public Property bfsArtOfAuftraggeber() As String
                Get
                    Return _bfsArtOfAuftraggeber
                End Get
                Set(value As String)
                    _bfsArtOfAuftraggeber = value
                End Set
            End Property
            '
            Public Property bfsTypOfAuftraggeber() As String
                Get
                    Return _bfsTypOfAuftraggeber
                End Get
                Set(value As String)
                    _bfsTypOfAuftraggeber = value
                End Set
            End Property
            '
            Public Property bfsArtBauwerk() As String
                Get
                    Return _bfsArtBauwerk
                End Get
                Set(value As String)
                    _bfsArtBauwerk = value
                End Set
            End Property
            '
            Public Property bfsTypBauwerk() As String
                Get
                    Return _bfsTypBauwerk
                End Get
                Set(value As String)
                    _bfsTypBauwerk = value
                End Set
            End Property
            '
            ' -----------------------------------
            Public Property MutiertAm() As String
                Get
                    Return _mutiertAm
                End Get
                Set(value As String)
                    _mutiertAm = value
                End Set
            End Property
            '
            Public Property MutiertDurch() As String
                Get
                    Return _mutiertDurch
                End Get
                Set(value As String)
                    _mutiertDurch = value
                End Set
            End Property
            '
            Public Sub New()
            End Sub
            '
            Friend Sub New(dr As DataRow)
                ' Friend constructor used by Items.Read; the row must contain every column
                ' CollectData reads, ARBEIT from the BauPRO join included, or the column lookup
                ' throws.
                CollectData(dr)
            End Sub
            '
            Private Sub CollectData(dr As DataRow)
                '
                _bereichID = Format.ToString(dr.Item("BEREICH"))
                _fallID = Format.ToString(dr.Item("ID"))
                _fallZNR = Format.ToString(dr.Item("ZNR"))
                _bezeichnung = Format.ToString(dr.Item("BEZ"))
                _produkt = Format.ToString(dr.Item("PRODUKT"))
                _bauvorhaben = Format.ToString(dr.Item("BEZ2"))
                _ortsteil = Format.ToString(dr.Item("ORTSTEIL"))
                _objektAdresse = Format.ToString(dr.Item("OBJADR"))
                _zone1 = Format.ToString(dr.Item("ZONE1"))
                _zone2 = Format.ToString(dr.Item("ZONE2"))
                _zone3 = Format.ToString(dr.Item("ZONE3"))
                _bauzone = Format.ToString(dr.Item("BAUZONE"))
                _gestaltungsplan = Format.ToString(dr.Item("GESTPLAN"))
                _schutzgebiet = Format.ToString(dr.Item("SCHUTZGEB"))
                '
                _datumAuflageVon = Format.ToString(dr.Item("AUFLVON"))
                ' AUFLVON and AUFLBIS are taken as stored, bypassing the setters' date check.
                _datumAuflageBis = Format.ToString(dr.Item("AUFLBIS"))
                _notizen = Format.ToString(dr.Item("NOTIZ"))
                _anstösserPlan = Format.ToString(dr.Item("ANSTOSSPLAN"))
                _bauParzelle = Format.ToString(dr.Item("PARZSTR1"))
                ' --------------------------------
                _bausumme1 = ToSingle(dr.Item("SUMME1"))
                _bausumme2 = ToSingle(dr.Item("SUMME2"))
                '
                Dim strFlag As String = Format.ToString(dr.Item("BAUSTAT"))
                ' Only J, in either case, sets the flag; any other value clears it.
                If strFlag.ToUpper = "J" Then
                    _flagBauStatistik = True
                Else
                    _flagBauStatistik = False
                End If
                '
                Dim dateMIN As New Date(1900, 1, 1)
                ' Parseable dates before 1900-01-01 are replaced by 01.01.1900, while other text
                ' such as '-' placeholders is kept as stored; the same rule follows for permit,
                ' start and end dates.
                _datumEingang = Format.ToString(dr.Item("EINGANG"))
                If IsDate(_datumEingang) AndAlso
                    CDate(_datumEingang) < dateMIN Then
                    _datumEingang = dateMIN.ToString("dd.MM.yyyy")
                End If
                _datumBewilligung = Format.ToString(dr.Item("ENTSCHEID"))
                If IsDate(_datumBewilligung) AndAlso
                    CDate(_datumBewilligung) < dateMIN Then
                    _datumBewilligung = dateMIN.ToString("dd.MM.yyyy")
                End If
                _datumBaubeginn = Format.ToString(dr.Item("BAUBEGINN"))
                If IsDate(_datumBaubeginn) AndAlso
                    CDate(_datumBaubeginn) < dateMIN Then
                    _datumBaubeginn = dateMIN.ToString("dd.MM.yyyy")
                End If
                _datumBauende = Format.ToString(dr.Item("BAUENDE"))
                If IsDate(_datumBauende) AndAlso
                    CDate(_datumBauende) < dateMIN Then
                    _datumBauende = dateMIN.ToString("dd.MM.yyyy")
                End If
                '
                _status = Format.ToString(dr.Item("ABSCHLUSS"))
                _statusDatum = Format.ToString(dr.Item("DATUM"))
                _statusBisher = Format.ToString(dr.Item("STATUSALT"))
                _bfsTypOfAuftraggeber = Format.ToString(dr.Item("BFSAGEBER"))
                _bfsTypBauwerk = Format.ToString(dr.Item("BFSOBJEKT"))
                _bfsArtBauwerk = Format.ToString(dr.Item("BFSART"))
                _bfsArtOfAuftraggeber = Format.ToString(dr.Item("BFSKLASSE"))
                _bfsArtDerArbeit = Format.ToString(dr.Item("ARBEIT")) ' from join  PenKopf with BauPRO
                '
                _registraturNrDMS = Format.ToString(dr.Item("REGNR"))
                _registraturNrHRM = Format.ToString(dr.Item("REGNRHRM"))
                _gemeinde = Format.ToString(dr.Item("GEMEINDE"))
                _aktenführer = Format.ToString(dr.Item("REGORT"))
                _prozess = Format.ToString(dr.Item("PROZESS"))
                _kostenträger = Format.ToString(dr.Item("KTR"))
                _kontoNr = Format.ToString(dr.Item("KONTO"))
                _rechnungsNr = Format.ToString(dr.Item("RECHNR"))
                '
                _referenzDossier = Format.ToString(dr.Item("REFID"))
                '
                _info0 = Format.ToString(dr.Item("INFO0"))
                _info1 = Format.ToString(dr.Item("INFO1"))
                _info2 = Format.ToString(dr.Item("INFO2"))
                _info3 = Format.ToString(dr.Item("INFO3"))
                _info4 = Format.ToString(dr.Item("INFO4"))
                _info5 = Format.ToString(dr.Item("INFO5"))
                _info6 = Format.ToString(dr.Item("INFO6"))
                '
                _mutiertAm = Format.ToString(dr.Item("MDATUM"))
                _mutiertDurch = Format.ToString(dr.Item("BENUTZER"))
                '
            End Sub
            '
            ' -- Die Objekt SPEICHERN
            '
            Public Function Save(newDossier As Boolean, benutzerID As String, connectString As String) As String()
                ' Validates and writes the item: refuses when area or file ID is empty or '-',
                ' fills defaults, then updates the existing row or inserts a new one; returns
                ' message and database error, both empty on success.
                Dim strReturn(1) As String
                strReturn(0) = ""
                strReturn(1) = ""
                '
                If _bereichID.Length = 0 Or _bereichID = "-" Then
                    ' Refusal returns before any default is applied or any database call is made.
                    strReturn(0) = "BEREICH nicht definiert"
                    Return (strReturn)
                End If
                If _fallID.Length = 0 Or _fallID = "-" Then
                    strReturn(0) = "FALLID nicht definiert"
                    Return (strReturn)
                End If
                ' Defaults are applied to the item itself and stay visible after the call: ZNR 00,
                ' BAUZONE '0', SCHUTZGEB 'ausserhalb', status N and status date today.
                If _fallZNR.Length = 0 Then _fallZNR = gDefZNR
                ' BEZ is cut to 50 and OBJADR to 100 characters before writing.
                If _bezeichnung.Length > 50 Then _bezeichnung = _bezeichnung.Substring(0, 50)
                If _objektAdresse.Length > 100 Then _objektAdresse =
                    _objektAdresse.Substring(0, 100)
                If _bauzone.Length = 0 Then _bauzone = "0"
                If _schutzgebiet.Length = 0 Then _schutzgebiet = "ausserhalb"
                If _status.Length = 0 Then _status = "N"
                If _statusDatum.Length = 0 Then _statusDatum = Date.Today.ToString("dd.MM.yyyy")
                '
                Dim strID() As String = New String() {"ID", "ZNR"}
                ' The key values are the possibly defaulted ID and ZNR.
                Dim strVA() As String = New String() {_fallID, _fallZNR}
                '
                Dim ocSave As DbOperationResult
                ' Upper bound 39 gives 40 columns for every save; a new dossier gets 47, adding
                ' entry, permit, status and date-part columns that are otherwise maintained
                ' outside Save.
                Dim pColumns(39) As String
                Dim pValues(39) As String
                If newDossier Then
                    ReDim pColumns(46)
                    ReDim pValues(46)
                End If
                '
                pColumns(0) = "BEREICH"
                pColumns(1) = "BEZ"
                pColumns(2) = "PRODUKT"
                pColumns(3) = "BEZ2"
                pColumns(4) = "BAUSTAT"
                pColumns(5) = "ORTSTEIL"
                pColumns(6) = "OBJADR"
                pColumns(7) = "ZONE1"
                pColumns(8) = "ZONE2"
                pColumns(9) = "ZONE3"
                pColumns(10) = "BAUZONE"
                pColumns(11) = "GESTPLAN"
                pColumns(12) = "SCHUTZGEB"
                '
                pColumns(13) = "REGNR"
                pColumns(14) = "REGNRHRM"
                pColumns(15) = "AUFLVON"
                pColumns(16) = "AUFLBIS"
                pColumns(17) = "NOTIZ"
                '
                pColumns(18) = "SUMME1"
                pColumns(19) = "SUMME2"
                pColumns(20) = "ANSTOSSPLAN"
                pColumns(21) = "PARZSTR1"
                '
                pColumns(22) = "INFO0"
                pColumns(23) = "INFO1"
                pColumns(24) = "INFO2"
                pColumns(25) = "INFO3"
                pColumns(26) = "INFO4"
                pColumns(27) = "INFO5"
                pColumns(28) = "INFO6"
                pColumns(29) = "REFID"
                pColumns(30) = "GEMEINDE"
                pColumns(31) = "REGORT"
                pColumns(32) = "PROZESS"
                pColumns(33) = "KTR"
                pColumns(34) = "RECHNR"
                pColumns(35) = "KONTO"
                pColumns(36) = "BFSAGEBER"
                pColumns(37) = "BFSOBJEKT"
                pColumns(38) = "BFSART"
                pColumns(39) = "BFSKLASSE"
                If newDossier Then
                    pColumns(40) = "EINGANG"
                    pColumns(41) = "ENTSCHEID"
                    pColumns(42) = "ABSCHLUSS"
                    pColumns(43) = "DATUM"
                    pColumns(44) = "JAHR"
                    pColumns(45) = "MONAT"
                    pColumns(46) = "TAG"
                End If
                '
                pValues(0) = _bereichID
                pValues(1) = _bezeichnung
                pValues(2) = _produkt
                pValues(3) = _bauvorhaben
                pValues(4) = "N"
                ' BAUSTAT is written as J or N from the flag.
                If _flagBauStatistik Then pValues(4) = "J"
                '
                pValues(5) = _ortsteil
                pValues(6) = _objektAdresse
                pValues(7) = _zone1
                pValues(8) = _zone2
                pValues(9) = _zone3
                pValues(10) = _bauzone
                pValues(11) = _gestaltungsplan
                pValues(12) = _schutzgebiet
                '
                pValues(13) = _registraturNrDMS
                pValues(14) = _registraturNrHRM
                pValues(15) = _datumAuflageVon
                pValues(16) = _datumAuflageBis
                pValues(17) = _notizen
                '
                pValues(18) = _bausumme1.ToString
                pValues(19) = _bausumme2.ToString
                pValues(20) = _anstösserPlan
                pValues(21) = _bauParzelle
                pValues(22) = _info0
                pValues(23) = _info1
                pValues(24) = _info2
                pValues(25) = _info3
                pValues(26) = _info4
                pValues(27) = _info5
                pValues(28) = _info6
                pValues(29) = _referenzDossier
                pValues(30) = _gemeinde
                pValues(31) = _aktenführer
                pValues(32) = _prozess
                pValues(33) = _kostenträger
                pValues(34) = _rechnungsNr
                pValues(35) = _kontoNr
                pValues(36) = _bfsTypOfAuftraggeber
                pValues(37) = _bfsTypBauwerk
                pValues(38) = _bfsArtBauwerk
                pValues(39) = _bfsArtOfAuftraggeber
                If newDossier Then
                    pValues(40) = _datumEingang
                    pValues(41) = _datumBewilligung
                    pValues(42) = _status
                    pValues(43) = _statusDatum
                    pValues(44) = DatePart(_statusDatum, "y")
                    pValues(45) = DatePart(_statusDatum, "m")
                    pValues(46) = DatePart(_statusDatum, "d")
                End If
                '
                Dim strMSG As String = ""
                '
                If RowIsAdded(cTableName, strID, strVA, connectString, pt, False) Then
                    ' An existing row is an error only for a new dossier; otherwise it is updated
                    ' with the columns prepared above.
                    If newDossier Then
                        strReturn(0) = "Amtliche Dossier-Nr. " & _fallID & " bereits vorhanden."
                        Return (strReturn)
                    End If
                    ocSave = DataLayer.UpdateRow(cTableName, strID, strVA, pColumns, pValues,
                        benutzerID, connectString, pt, False, False)
                    If ocSave.ErrorMessage.Length Then
                        strMSG = ocSave.ErrorMessage
                    End If
                Else
                    ' ReDim Preserve to Length + 1 as upper bound adds two slots for ID and ZNR.
                    ' Example: 40 columns become 42, ID at 40 and ZNR at 41; for a new dossier 47
                    ' become 49.
                    ReDim Preserve pColumns(pColumns.Length + 1)
                    ReDim Preserve pValues(pValues.Length + 1)
                    pColumns(pColumns.Length - 2) = "ID"
                    pValues(pValues.Length - 2) = _fallID
                    pColumns(pColumns.Length - 1) = "ZNR"
                    pValues(pValues.Length - 1) = _fallZNR
                    ' With newDossier False and no existing row, the insert carries only the 40
                    ' base columns plus keys, so EINGANG, ABSCHLUSS and the date parts are not set
                    ' by it.
                    ocSave = DataLayer.AddRow(cTableName, pColumns, pValues, benutzerID, connectString, pt, False)
                    If ocSave.ErrorMessage.Length Then
                        strMSG = ocSave.ErrorMessage
                    End If
                End If
                '
                If strMSG.Length Then
                    strReturn(0) = "Baugesuch konnte nicht gespeichert werden."
                    strReturn(1) = strMSG
                End If
                '
                Return strReturn
                '
            End Function
            '
        End Class
        ' --------------------------------------------------------------------
        '
        Public Class Items
            '
            Private _items As New ItemsCollection
            '
            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(value As ItemsCollection)
                    _items = value
                End Set
            End Property
            '
            Public Sub Read(filterExpression As String, sortExpression As String, connectString As String)
                ' Appends the matching items to List without clearing it, so reading twice into
                ' the same Items accumulates results. filterExpression is used as raw SQL and must
                ' be escaped by the caller, as GetItem does with SqlText.
                Dim strSort As String = sortExpression
                If strSort.Length = 0 Then
                    ' The default order is file ID, then sub-number.
                    strSort = "PenKopf.ID, PenKopf.ZNR"
                End If
                Dim strSql As String = "SELECT "
                strSql &= "PenKopf.*"
                strSql &= ", BauPRO.ARBEIT"
                strSql &= " FROM PenKopf"
                ' LEFT JOIN keeps headers without a BauPRO row, whose ARBEIT is then NULL; a
                ' header with several BauPRO rows yields one item per row.
                strSql &= " LEFT JOIN BauPRO ON (PenKopf.ID=BauPRO.FALLID"
                strSql &= " AND PenKopf.ZNR=BauPRO.ZNR)"
                '
                If filterExpression.Length Then
                    strSql &= " WHERE " & filterExpression
                End If
                strSql &= " Order By " & strSort
                ' Nothing from GetData leaves List as it was.
                Dim dt As DataTable = GetData(strSql, Nothing, connectString, pt, "", Nothing)
                '
                If dt IsNot Nothing Then
                    Dim dr As DataRow
                    Dim obj As Dossier.Item
                    For Each dr In dt.Rows
                        ' Each row becomes an Item through the Friend constructor and CollectData.
                        obj = New Dossier.Item(dr)
                        List.Add(obj)
                    Next
                End If
                '
            End Sub
        End Class
        '
        Public Class ItemsCollection
            Inherits CollectionBase
            ''' <summary>
            ''' Typed indexer over CollectionBase's untyped List; the cast fails for anything that
            ''' is not a Dossier.Item.
            ''' </summary>
            Default Public Property Item(index As Integer) As Dossier.Item
                Get
                    Return CType(List(index), Dossier.Item)
                End Get
                Set(value As Dossier.Item)
                    List(index) = value
                End Set
            End Property
            '
            Friend Function Add(value As Dossier.Item) As Integer
                ' Friend, so only this assembly can add items, as Items.Read does.
                Return (List.Add(value))
            End Function
        End Class
        '
        Public Structure DefTbl
            '
            Private Dummy As String
            ''' <summary>
            ''' A VB Structure needs at least one instance member, which the private Dummy field
            ''' supplies; the constants are PenKopf column names matching those CollectData reads.
            ''' </summary>
            Public Const ID As String = "ID"
            Public Const ZNR As String = "ZNR"
            Public Const BEREICH As String = "BEREICH"
            Public Const BEZ As String = "BEZ"
            Public Const BEZ2 As String = "BEZ2"
            Public Const AUFLVON As String = "AUFLVON"
            Public Const AUFLBIS As String = "AUFLBIS"
            Public Const PARZSTR1 As String = "PARZSTR1"
            Public Const OBJADR As String = "OBJADR"
            Public Const ORTSTEIL As String = "ORTSTEIL"
            Public Const BAUSTAT As String = "BAUSTAT"
            '
            Public Const ABSCHLUSS As String = "ABSCHLUSS"
            Public Const STATUSALT As String = "STATUSALT"
            Public Const EINGANG As String = "EINGANG"
            Public Const ENTSCHEID As String = "ENTSCHEID"
            Public Const BAUBEGINN As String = "BAUBEGINN"
            Public Const BAUENDE As String = "BAUENDE"
        End Structure
    End Class
End Namespace
