Imports gecko.lib.Runtime

Namespace Runtime
Public Class gFormat
#Region "Format-Übersicht"

    'Datum 
    'dd.MM.yyyy			ergibt 11.11.2008	'Gecko-Standardformat
    'dd.MM.yyyy HH:mm	ergibt 11.11.2008 08:30
    'yyyy.MM.dd			ergibt 2008.11.11 -> zum Sortieren

    'Zeit (oder Stunden)
    'HH:mm				ergibt 08:30		'Gecko-Standardformat

#End Region

    ''' <summary>
    ''' Thousands separator and exactly two decimals; RundeBetrag depends on Betrag, which uses the
    ''' same pattern, always producing two decimal digits.
    ''' </summary>
    Public Const Zahl As String = "#,##0.00"
    Public Const Ganzzahl As String = "#,##0"
    ''' <summary>
    ''' Up to two decimals with no grouping; trailing zeros and the decimal point are dropped when
    ''' not needed.
    ''' </summary>
    Public Const Stunden As String = "#.##"
    Public Const Betrag As String = "#,##0.00"
    Public Const BetragTSD As String = "#,##0"

    ''' <summary>
    ''' Default date layout; FormatDate, FormatEingabeDatum and ConvDatum produce this layout.
    ''' </summary>
    Public Const Datum As String = "dd.MM.yyyy"
    Public Const DatumZeit As String = "dd.MM.yyyy HH:mm"
    ''' <summary>
    ''' Year first, so ordering these strings as text also orders them by date.
    ''' </summary>
    Public Const DatumSort As String = "yyyy.MM.dd"
    Public Const Zeit As String = "HH:mm"

    ''' <summary>
    ''' Returns the four-digit year of today, or of today's year plus pAddYear, so -1 gives the
    ''' previous year's digits. A result outside years 1 to 9999 makes the Date constructor throw,
    ''' and nothing here catches it.
    ''' </summary>
    Public Shared ReadOnly Property AktuellesJahr(Optional ByVal pAddYear As Integer = 0) As String
        Get
            Dim dt As Date = Today
            AktuellesJahr = dt.ToString("yyyy")
            If pAddYear <> 0 Then
                dt = Today
                ' Building the first of January from the shifted year ensures the result is a
                ' valid date whatever today's day is.
                dt = New Date(dt.Year + pAddYear, 1, 1)
                AktuellesJahr = dt.ToString("yyyy")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always uses the de-CH culture, whatever the thread culture is, so the month name and the day
    ''' without a leading zero follow that culture.
    ''' </summary>
    Public Shared Function ToLongDateString(ByVal datum As Date) As String
        Dim myCultureInfo As New System.Globalization.CultureInfo("de-CH")
        Return datum.ToString("d. MMMM yyyy", myCultureInfo)
    End Function
    ''' <summary>
    ''' Parses with the current culture. Any parse failure, or an unknown culture name, is caught
    ''' and returns "-".
    ''' </summary>
    Public Shared Function FormatDate(ByVal datum As String,
                                      Optional ByVal currentCulture As String = "") As String
        Try
            Dim dt As Date = Convert.ToDateTime(datum)
            If currentCulture.Length = 0 Then
                Return dt.ToString(gFormat.Datum)
            Else
                'z.B. ("de-CH")
                Dim myCultureInfo As New System.Globalization.CultureInfo(currentCulture)
                ' With a culture and no format string, ToString uses that culture's general
                ' pattern, which includes the time, not only the date.
                Return dt.ToString(myCultureInfo)
            End If
        Catch
            Return "-"
        End Try
    End Function
    ''' <summary>
    ''' Returns HH:mm. Empty or unparsable input gives "00:00", so "8" becomes "8:00" and then
    ''' "08:00".
    ''' </summary>
    Public Shared Function FormatZeit(ByVal Value As String) As String
        If Value.Length = 0 Then Return "00:00"
        If Value.IndexOf(":"c) = -1 Then Value &= ":00"
        Try
            Return Convert.ToDateTime(Value).ToString(gFormat.Zeit)
        Catch
            Return "00:00"
        End Try
    End Function
    ''' <summary>
    ''' Turns quick keyboard entry into HH:mm, or into an empty string if the input is blank, a dash
    ''' placeholder, or cannot be parsed as a time.
    ''' </summary>
    Public Shared Function FormatEingabeZeit(ByVal vFeldValue As String) As String
        Dim sValue As String = vFeldValue.Trim

        'Abfrage, damit bei leeren Value kein Fehler Input string... kommt
        If sValue.Length = 0 Or sValue = "-" Or sValue = "--" Then Return String.Empty
        ' Dots count as colons, so "8.30" is handled like "8:30".
        sValue = sValue.Replace(".", ":")
        'Wenn kein : im Datum vorhanden ist.
        If sValue.IndexOf(":") = -1 Then
            '. so machen die Formatierung
            Select Case sValue.Length
                Case 1
                    sValue &= ":00"
                Case 2
                    ' Two digits starting with 0, 1 or 2 are read as an hour, so "14" gives "14:00".
                    ' Otherwise they are the hour and the tens of minutes, so "83" gives "8:30".
                    If sValue.StartsWith("0") Or sValue.StartsWith("1") Or sValue.StartsWith("2") Then
                        sValue = sValue.Substring(0, 2) & ":00"
                    Else
                        sValue = sValue.Substring(0, 1) & ":" & sValue.Substring(1) & "0"
                    End If
                ' Three digits starting with 1 or 2 read as a two-digit hour plus tens of minutes,
                ' so "123" gives "12:30". Other digits read as one hour digit plus two minute
                ' digits, so "830" gives "8:30".
                Case 3
                    If sValue.StartsWith("1") Or sValue.StartsWith("2") Then
                        sValue = sValue.Substring(0, 2) & ":" & sValue.Substring(2) & "0"
                    Else
                        sValue = sValue.Substring(0, 1) & ":" & sValue.Substring(1)
                    End If
                ' "0830" gives "08:30". Inputs of five or more digits are left as typed and
                ' normally fail to parse below.
                Case 4
                    sValue = sValue.Substring(0, 2) & ":" & sValue.Substring(2)
            End Select
        Else
            'Hat schon einen längeren Wert eingegeben
            Select Case sValue.Length
                ' A colon entry of length 2 or 3 lacks minute digits: "8:" gets "00" and "8:3"
                ' gets "0", giving "8:30".
                Case 2
                    sValue &= "00"
                Case 3
                    sValue &= "0"
            End Select
        End If
        Try
            ' Out-of-range results such as "25" turned into "25:00" throw here and end as an empty
            ' string.
            Return CDate(sValue).ToString(gFormat.Zeit)
        Catch
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Completes partial date input with the current month and year, then normalises it to
    ''' dd.MM.yyyy when Check.IsDate accepts it. Otherwise the built string is returned as is.
    ''' </summary>
    Public Shared Function FormatEingabeDatum(ByVal vFeldValue As String) As String
        Dim sValue As String = vFeldValue.Trim

        'Abfrage, damit bei leeren Value kein Fehler Input string... kommt
        If sValue.Length = 0 Or sValue = "-" Or sValue = "--" Then Return ""

        Dim PunktPos As Integer = sValue.IndexOf(".")
        'Wenn kein . im Datum vorhanden ist.
        If PunktPos = -1 Then
            'nicht vollständig eingegebenes Datum, z.B. 07 07 07 oder eben nur 07
            '. so machen die Formatierung
            If sValue.Length <= 2 Then
                ' One or two digits are taken as the day only. The month and year come from today,
                ' without zero padding.
                FormatEingabeDatum = sValue & "." & Date.Today.Month & "." & Date.Today.Year
            ElseIf sValue.Length = 3 Then
                ' Three digits are read as a two-digit day and a one-digit month, with the month
                ' padded to two digits.
                FormatEingabeDatum = sValue.Substring(0, 2) & ".0" & sValue.Substring(2, 1) & "." & Date.Today.Year
            ElseIf sValue.Length = 4 Then
                FormatEingabeDatum = sValue.Substring(0, 2) & "." & sValue.Substring(2, 2) & "." & Date.Today.Year
            Else
                ' Five or more digits: the first two are the day, the next two the month, and the
                ' rest is taken as the year unchanged.
                FormatEingabeDatum = sValue.Substring(0, 2) & "." & sValue.Substring(2, 2) & "." & sValue.Substring(4)
            End If
        Else
            'Hat schon einen längeren Wert eingegeben, oder das Datum war von der DB, z.B. 07.09
            Dim MonatPos As Integer = sValue.IndexOf(".", PunktPos + 1)
            ' Jahreszahl eingeben
            If MonatPos = -1 Then
                ' Exactly one dot means day and month were given, so only the current year is
                ' added.
                FormatEingabeDatum = sValue & "." & Date.Today.Year
            Else
                'ok
                FormatEingabeDatum = vFeldValue
            End If
        End If
        ' The input is re-parsed through FormatDate so that short years and unpadded parts come
        ' out as dd.MM.yyyy.
        If Check.IsDate(FormatEingabeDatum) Then
            FormatEingabeDatum = FormatDate(FormatEingabeDatum)
        End If
    End Function
    ''' <summary>
    ''' Converts between date layouts; a text that Check.IsDate rejects gives "-". With
    ''' vConvToSortDatum a slash date becomes yyyy/MM/dd, and any other date becomes year.month.day
    ''' through FormatDate and Extrakt.Datum. Without it a slash date becomes MM/dd/yyyy, and any
    ''' other text is read by position.
    ''' </summary>
    Shared Function ConvDatum(ByVal vDatum As String,
                              Optional ByVal vConvToSortDatum As Boolean = False) As String
        Dim sDatum As String = ""
        Dim sTag As String = ""
        Dim sMonat As String = ""
        Dim sJahr As String = ""
        Dim dt As Date

        sDatum = vDatum.Trim
        If Check.IsDate(sDatum) Then
            If vConvToSortDatum Then
                If sDatum.IndexOf("/") <> -1 Then
                    dt = CDate(sDatum)
                    ' Month and day are padded to two digits so the result sorts correctly as
                    ' text.
                    sMonat = CInt(dt.Month).ToString.PadLeft(2, "0"c)
                    sTag = CInt(dt.Day).ToString.PadLeft(2, "0"c)
                    sJahr = CInt(dt.Year).ToString
                    ConvDatum = sJahr & "/" & sMonat & "/" & sTag
                Else
                    'Normales Datenformat (02.12.2013)
                    sDatum = gFormat.FormatDate(sDatum)
                    sJahr = Extrakt.Datum(sDatum, "y")
                    sMonat = Extrakt.Datum(sDatum, "m")
                    sTag = Extrakt.Datum(sDatum, "d")
                    ConvDatum = sJahr & "." & sMonat & "." & sTag
                End If
            Else
                'Datum neu zusammensetzen (ObjektDatum)
                If sDatum.IndexOf("/") <> -1 Then
                    ' The custom "/" prints the culture's date separator, but every separator is
                    ' one character, so the slices at positions 5 and 8 still find month and day.
                    sDatum = CDate(sDatum).ToString("yyyy/MM/dd")
                    sJahr = sDatum.ToString.Substring(0, 4)
                    sMonat = sDatum.ToString.Substring(5, 2)
                    sTag = sDatum.ToString.Substring(8, 2)
                    ConvDatum = sMonat & "/" & sTag & "/" & sJahr
                Else
                    ' Reads characters 0-3 as year, 5-6 as month and 8-9 as day, so the input must
                    ' be year-first like DatumSort. A shorter text throws here, since no Try
                    ' surrounds it.
                    sJahr = sDatum.ToString.Substring(0, 4)
                    sMonat = sDatum.ToString.Substring(5, 2)
                    sTag = sDatum.ToString.Substring(8, 2)
                    ConvDatum = sTag & "." & sMonat & "." & sJahr
                End If
            End If
        Else
            ConvDatum = "-"
        End If
    End Function
    ''' <summary>
    ''' Sets startDate to the Monday on or before selectedDate and endDate to the following Sunday.
    ''' The time of day of selectedDate is kept in both.
    ''' </summary>
    Shared Sub FillCorrectStartEndDates(ByVal selectedDate As Date,
                                        ByRef startDate As Date, ByRef endDate As Date)


        'selectedDayOfWeek
        'So.	Sonntag	Sunday    0
        'Mo.	Montag	Monday    1
        'Di.	Dienstag	Tuesday 2
        'Mi.	Mittwoch	Wednesday   3
        'Do.	Donnerstag	Thursday	4
        'Fr.	Freitag	Friday  5
        'Sa.	Samstag	Saturday    6

        Dim selectedDayOfWeek As Integer = 1
        ' Exactly one of the seven days ahead is a Monday, so the loop always assigns both ByRef
        ' dates. For a Wednesday, i is 5, and stepping back 7 days lands on the Monday two days
        ' earlier.
        For i As Integer = 0 To 6
            If Convert.ToInt32(selectedDate.AddDays(i).DayOfWeek) = selectedDayOfWeek Then
                startDate = selectedDate.AddDays(i)
                If Not i = 0 Then
                    startDate = startDate.AddDays(-7)
                End If
                endDate = startDate.AddDays(6)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rounds to 0.05 steps by looking at the last digit of the amount printed with two decimals.
    ''' For example, 12.32 gives 12.30, 12.34 and 12.37 give 12.35, and 12.38 gives 12.40. On any
    ''' exception the input value is returned unchanged.
    ''' </summary>
    Shared Function RundeBetrag(ByVal pBetrag As Double) As Double
        RundeBetrag = pBetrag
        Try
            ' The format rounds to two decimals first, so 12.376 becomes "12.38" before the last
            ' digit is checked.
            Dim sBetrag As String = pBetrag.ToString(gFormat.Betrag)
            Dim PunktPos As Integer = sBetrag.IndexOf(".")
            ' The substring includes the dot, so its length is 3 whenever two decimals are
            ' printed.
            If PunktPos <> -1 Then
                'Vorhande Nachkommastellen
                If sBetrag.Substring(PunktPos).Length > 2 Then
                    'Es gibt mehr als 2 Nachkommastelle
                    If sBetrag.EndsWith("0") Or sBetrag.EndsWith("5") Then
                        '0 oder 5 -> keine Rundung nötig
                    ElseIf sBetrag.EndsWith("1") Or sBetrag.EndsWith("2") Then
                        '1 oder 2 -> 1 oder 2 auf 0 abrunden
                        sBetrag = sBetrag.Substring(0, sBetrag.Length - 1)
                        sBetrag &= "0"
                        ' The string is turned back into a Double by implicit conversion. When the
                        ' last digit is 0 or 5, the original pBetrag is returned, including any
                        ' digits past the second decimal.
                        RundeBetrag = sBetrag
                    ElseIf sBetrag.EndsWith("3") Or sBetrag.EndsWith("4") Or sBetrag.EndsWith("6") Or sBetrag.EndsWith("7") Then
                        '3 oder 4 - 6 oder 7 -> 3 oder 4 - 6 oder 7 auf 5 abrunden
                        sBetrag = sBetrag.Substring(0, sBetrag.Length - 1)
                        sBetrag &= "5"
                        RundeBetrag = sBetrag
                    ElseIf sBetrag.EndsWith("8") Then
                        '8 -> 8 auf 10 aufrunden
                        RundeBetrag = Math.Round(CDbl(sBetrag) + 0.02, 2)
                    ElseIf sBetrag.EndsWith("9") Then
                        '9 -> 9 auf 10 aufrunden
                        RundeBetrag = Math.Round(CDbl(sBetrag) + 0.01, 2)
                    End If
                End If
            End If
        Catch ex As Exception
            'nur zur Sicherheit
        End Try
    End Function
    ''' <summary>
    ''' Rounds to the nearest 100, with halves going up, for example 1249 to 1200 and 1250 to 1300.
    ''' </summary>
    Shared Function RundeBetrag100(ByVal pBetrag As Double) As Long
        Return RundeBetrag(pBetrag, 100)
    End Function
    Shared Function RundeBetrag1000(ByVal pBetrag As Double) As Long
        Return RundeBetrag(pBetrag, 1000)
    End Function
    ''' <summary>
    ''' Adds half a unit, divides by the unit, drops the fraction and multiplies back. For 1249 with
    ''' a unit of 100, that is 1299/100 = 12.99, then 12, then 1200. CLng first rounds pBetrag to a
    ''' whole number.
    ''' </summary>
    Private Shared Function RundeBetrag(ByVal pBetrag As Double, ByVal einheit As Integer) As Long
        RundeBetrag = CLng(pBetrag)
        Try
            Dim fValue As Double = (RundeBetrag + 0.5 * einheit) / einheit
            ' A quotient without a fraction prints without a dot, for example 13, so Fix handles
            ' that case.
            Dim PunktPos As Integer = fValue.ToString.IndexOf(".")
            If PunktPos <> -1 Then
                'Dezimalstelle -> also abschneiden
                Dim gerundeteDbl As String = fValue.ToString.Substring(0, PunktPos)
                RundeBetrag = CLng(gerundeteDbl)
            Else
                RundeBetrag = CLng(Fix(fValue))
            End If
            RundeBetrag = RundeBetrag * einheit
        Catch
            'nur zur Sicherheit
        End Try
    End Function
    ''' <summary>
    ''' Builds one myItems per row from the ID and BEZ columns, both passed through Check.IsVar,
    ''' with an empty third argument. A missing column throws, and Nothing gives an empty list.
    ''' </summary>
    Shared Function DataTableToArray(ByVal dt As DataTable) As ArrayList
        'Konvertiert ein Tabelle in einen Array

        Dim al As New ArrayList

        Dim dr As DataRow
        If dt IsNot Nothing Then
            For Each dr In dt.Rows
                al.Add(New myItems(Check.IsVar(dr.Item("ID")), Check.IsVar(dr.Item("BEZ")), ""))
            Next
        End If
        Return al
    End Function
    ''' <summary>
    ''' With AsInRange the items are quoted and wrapped as ('a', 'b') for a SQL IN list. An empty
    ''' list gives "" rather than "()". Otherwise the items are joined with TrennZeichen, and an
    ''' empty separator falls back to a comma.
    ''' </summary>
    Shared Function ArrayList(ByVal al As ArrayList, ByVal AsInRange As Boolean,
                              Optional ByVal TrennZeichen As String = ",") As String
        'Konvertiert Eine Arraylist zu einem String mit Trennzeichen
        If al Is Nothing Then Return ""
        Dim TrennZ As String = TrennZeichen
        If TrennZ.Length = 0 Then TrennZ = ","
        Dim sValue As String = String.Empty
        Dim i As Integer
        If AsInRange Then
            For i = 0 To al.Count - 1
                sValue &= "'" & Check.IsVar(al.Item(i)) & "', "
            Next
            If sValue.Length <> 0 Then
                ' Removes the trailing ", " left by the loop.
                sValue = sValue.Substring(0, sValue.Length - 2)
                sValue = "(" & sValue & ")"
            End If
        Else
            For i = 0 To al.Count - 1
                sValue &= Check.IsVar(al.Item(i)) & TrennZ
            Next
            If sValue.Length <> 0 Then
                ' Exactly one trailing character is removed, which matches a one-character
                ' separator.
                sValue = sValue.Substring(0, sValue.Length - 1)
            End If
        End If
        Return sValue
    End Function
    ''' <summary>
    ''' Does the same as the ArrayList overload, but for a String array.
    ''' </summary>
    Shared Function Array(ByVal ar As String(), ByVal AsInRange As Boolean,
                          Optional ByVal TrennZeichen As String = ",") As String
        'Konvertiert einen Array zu einem String mit Trennzeichen
        If ar Is Nothing Then Return ""
        Dim TrennZ As String = TrennZeichen
        If TrennZ.Length = 0 Then TrennZ = ","
        Dim sValue As String = String.Empty
        Dim i As Integer
        If AsInRange Then
            For i = 0 To ar.Length - 1
                sValue &= "'" & Check.IsVar(ar(i)) & "', "
            Next
            If sValue.Length <> 0 Then
                sValue = sValue.Substring(0, sValue.Length - 2)
                sValue = "(" & sValue & ")"
            End If
        Else
            For i = 0 To ar.Length - 1
                sValue &= Check.IsVar(ar(i)) & TrennZ
            Next
            If sValue.Length <> 0 Then
                sValue = sValue.Substring(0, sValue.Length - 1)
            End If
        End If
        Return sValue
    End Function
    ''' <summary>
    ''' Appends a backslash unless the path already ends with either slash. An empty string becomes
    ''' "\".
    ''' </summary>
    Shared Sub AddDirSep(ByRef strPathName As String)
        'Trennzeichen anhängen
        If strPathName.EndsWith("/") Then
            'ist schon vorhanden
        ElseIf strPathName.EndsWith("\") Then
            'ist schon vorhanden
        Else
            strPathName &= "\"
        End If
    End Sub
    ''' <summary>
    ''' Returns the text after the dot position that Extrakt.RInStr reports. A name without a dot,
    ''' or a result of -1, leaves the name unchanged.
    ''' </summary>
    Shared Function StripTableName(ByVal vTableName As String) As String
        Dim IndexPointChar As Integer
        StripTableName = vTableName
        If StripTableName.IndexOf(".") <> -1 Then

            IndexPointChar = Extrakt.RInStr(StripTableName, ".", 0)
            If IndexPointChar <> -1 Then
                StripTableName = StripTableName.Substring(IndexPointChar + 1, StripTableName.Length - (IndexPointChar + 1))
            End If
        End If

    End Function
    Shared Function StripHochkomma(ByVal vInputFeld As String) As String
        Dim StrValueTmp As String
        Dim strLeft As String
        Dim strRight As String
        Dim IndexPointChar As Integer = -1
        If vInputFeld.IndexOf("'") = -1 Then
            StripHochkomma = vInputFeld.Trim
            Exit Function
        End If
        StrValueTmp = vInputFeld
        ' Each apostrophe is replaced by "´", which keeps the length the same, so searching from
        ' the last index plus one stays aligned. For example, "it's" becomes "it´s".
        Do While StrValueTmp.IndexOf("'", IndexPointChar + 1) <> -1
            IndexPointChar = StrValueTmp.IndexOf("'", IndexPointChar + 1)
            If IndexPointChar <> -1 Then
                strLeft = StrValueTmp.Substring(0, IndexPointChar)
                strRight = StrValueTmp.Substring(IndexPointChar + 1, StrValueTmp.Length - (IndexPointChar + 1))
                StrValueTmp = strLeft & "´" & strRight
            End If
        Loop
        StripHochkomma = StrValueTmp.Trim
    End Function
    ''' <summary>
    ''' Rewrites every string or char column of each row with its Check.IsVar value, in place, and
    ''' returns the same table.
    ''' </summary>
    Public Shared Function SetEmptyString(ByVal dt As DataTable) As DataTable
        For Each dr As DataRow In dt.Rows
            ' Reading the values of deleted rows throws, so those rows are skipped.
            If dr.RowState <> DataRowState.Deleted Then
                For Each dc As DataColumn In dt.Columns
                    If dc.DataType.FullName = "System.String" Or dc.DataType.FullName = "System.Char" Then
                        Dim value As String = Check.IsVar(dr.Item(dc))
                        dr.Item(dc) = value
                    End If
                Next
            End If
        Next
        Return dt
    End Function
    ''' <summary>
    ''' Only the first table of the DataSet is processed.
    ''' </summary>
    Public Shared Function SetEmptyString(ByVal ds As DataSet) As DataSet

        For Each dr As DataRow In ds.Tables(0).Rows
            If dr.RowState <> DataRowState.Deleted Then
                For Each dc As DataColumn In ds.Tables(0).Columns
                    If dc.DataType.FullName = "System.String" Or dc.DataType.FullName = "System.Char" Then
                        Dim value As String = Check.IsVar(dr.Item(dc))
                        dr.Item(dc) = value
                    End If
                Next
            End If
        Next
        Return ds
    End Function
    ''' <summary>
    ''' Shows the data source from the connection string and, when Check.IsSqlServer holds, adds a
    ''' backslash and the initial catalog. An empty string gives a placeholder text.
    ''' </summary>
    Shared Function DisplaySelectedDatabase(ByVal connectString As String) As String
        Dim myServer As String = connectString

        If myServer.Length = 0 Then Return "<Keine Datenbank selektioniert>"

        DisplaySelectedDatabase = Extrakt.DataSource(myServer, False)
        If Check.IsSqlServer(myServer) Then
            DisplaySelectedDatabase &= "\" & Extrakt.InitialCatalog(myServer, True)
        End If

    End Function
    ''' <summary>
    ''' Returns the ID alone when the second part is empty or "00". Otherwise it returns, for
    ''' example, "123 :02" for ID "123" and part "02".
    ''' </summary>
    Shared Function FallNr(ByVal pFallID As String, ByVal pFallZNR As String) As String
        FallNr = pFallID
        If pFallZNR.Length = 0 Or pFallZNR = "00" Then Exit Function

        FallNr &= " " & ":" & pFallZNR
    End Function
End Class
End Namespace
