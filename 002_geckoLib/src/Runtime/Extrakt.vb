' Shared helpers that pull single values out of strings and dates: key values from
' semicolon-separated tag and connection strings, parts of dates and times, day and hour
' differences, and the name, extension or folder part of paths and user names. QueryTag is the
' core parser, and DataSource and InitialCatalog call it with key names chosen by the kind of
' connection string, as judged by the Check functions imported above. The date helpers parse text
' with IsDate and CDate, so their results follow the current culture. Several of them return an
' empty string or zero for text that does not parse.
Imports gecko.lib.Runtime.Check
Imports gecko.lib.Runtime.gFormat

Namespace Runtime

    ''' <summary>
    ''' Holds only shared functions and no fields, so each call stands on its own and no instance is
    ''' needed.
    ''' </summary>
    Public Class Extrakt

        Public Shared Function QueryTag(ByVal vTagString As String, ByVal vKeyName As String) As String

            ' vKeyName muss im vTagString vorhanden sein!!
            Dim vDummy As String = ""
            If vTagString IsNot Nothing Then
                ' Finds the first occurrence of the key, so a key name that also appears inside an
                ' earlier key or value matches there.
                Dim vPos As Integer = vTagString.IndexOf(vKeyName)
                If vPos <> -1 Then
                    ' The extra character skips the separator after the key name, usually "=".
                    ' With "Data Source = x" that character is the space, so "= x" is left, which
                    ' is why callers strip a leading "=".
                    Dim vLen As Integer = vKeyName.Length + 1
                    ' Searching for ";" starts past the key and separator. Example: "Data
                    ' Source=srv1;..." with key "Data Source" gives vPos 0, vLen 12 and ";" at 16,
                    ' so the slice is "Data Source=srv1".
                    Dim vEndPos As Integer = vTagString.IndexOf(";", vPos + vLen)
                    If vEndPos = -1 Then
                        vDummy = vTagString.Substring(vPos, vTagString.Length - vPos)
                    Else
                        vDummy = vTagString.Substring(vPos, vEndPos - vPos)
                    End If
                    ' Dropping key plus separator from that slice leaves "srv1".
                    vDummy = vDummy.Substring(vLen, vDummy.Length - vLen)
                    vDummy = vDummy.Trim()
                    ' A lone "-" or "--" counts as an empty value.
                    If (vDummy = "-") Or (vDummy = "--") Then
                        vDummy = ""
                    End If
                End If
            End If
            Return vDummy

        End Function

        Public Shared Function Datum(ByVal vDatum As String, ByVal vPeriode As String) As String

            ' Extrakt Jahr od Monat oder Tag aus Datum (dd.MM.yyyy)

            Dim vDummy As String = ""
            Dim vTemp As String
            If IsDate(vDatum) Then
                ' Reformatting to a fixed layout makes the day, month and year sit at known
                ' offsets, whatever culture was used to parse the input.
                vTemp = CDate(vDatum).ToString("dd.MM.yyyy")
                If vTemp.Length = 10 Then
                    ' "y", "m" or "d" in either case picks the four-digit year, the month or the
                    ' day, and any other code returns "".
                    Select Case vPeriode.ToLower
                        Case "y"
                            vDummy = vTemp.Substring(6, 4)
                        Case "m"
                            vDummy = vTemp.Substring(3, 2)
                        Case "d"
                            vDummy = vTemp.Substring(0, 2)
                    End Select
                End If
            End If
            Return vDummy

        End Function

        Public Shared Function DatumDayOfWeek(ByVal pDatum As System.DateTime, Optional pGetLastDay As Boolean = False) As DateTime

            ' Liefert den Montag einer Kalenderwoche
            Dim vCor As Integer = 0
            ' The week runs Monday to Sunday, so Sunday moves back six days rather than forward
            ' one. The time of day is kept.
            If pDatum.DayOfWeek = DayOfWeek.Monday Then
                vCor = 0
            ElseIf pDatum.DayOfWeek = DayOfWeek.Tuesday Then
                vCor = -1
            ElseIf pDatum.DayOfWeek = DayOfWeek.Wednesday Then
                vCor = -2
            ElseIf pDatum.DayOfWeek = DayOfWeek.Thursday Then
                vCor = -3
            ElseIf pDatum.DayOfWeek = DayOfWeek.Friday Then
                vCor = -4
            ElseIf pDatum.DayOfWeek = DayOfWeek.Saturday Then
                vCor = -5
            ElseIf pDatum.DayOfWeek = DayOfWeek.Sunday Then
                vCor = -6
            End If

            ' Datum mit Montagsdatum liefern
            Dim vDate As DateTime = pDatum.AddDays(vCor)
            ' A Wednesday moves back 2 days to Monday, and with pGetLastDay it moves 6 days
            ' further, to the following Sunday.
            If pGetLastDay Then
                vDate = vDate.AddDays(6)
            End If

            Return vDate

        End Function

        Public Shared Function Jahr(ByVal pDatum As String) As Integer

            Dim vDummy As Integer = 0
            ' Returns 0 when the text does not parse.
            If IsDate(pDatum) Then
                vDummy = CDate(pDatum).Year
            End If
            Return vDummy

        End Function

        Public Shared Function Monatsname(ByVal vDatum As String) As String

            Dim vDummy As String = ""
            If IsDate(vDatum) Then
                ' "MMMM" gives the full month name in the current culture.
                vDummy = CDate(vDatum).ToString("MMMM")
            End If
            Return vDummy

        End Function

        Public Shared Function LastDayOfMonth(ByVal dtDate As DateTime) As Integer

            Return GetLastDayOfMonth(dtDate).Day

        End Function

        Public Shared Function GetLastDayOfMonth(dtDate As DateTime) As DateTime

            Dim dtTo As DateTime = dtDate
            ' AddMonths clamps the day to the length of the next month. Day 31 of a month followed
            ' by a 28-day month becomes day 28, and subtracting 28 days then lands on day 31, the
            ' last day of the original month. The time of day is kept.
            dtTo = dtTo.AddMonths(1)
            dtTo = dtTo.AddDays(-(dtTo.Day))
            ' return the calculated last day of month
            Return dtTo

        End Function

        Public Shared Function UserName(ByVal vUserName As String) As String

            Dim vPos As Integer
            For vPos = vUserName.Length - 1 To 0 Step -1
                ' With a count of 1, IndexOf tests only the single character at vPos, so the loop
                ' finds the last backslash.
                If vUserName.IndexOf("\", vPos, 1) <> -1 Then
                    Exit For
                End If
            Next
            ' If no backslash is found the loop leaves vPos at -1, so this yields 0 and the whole
            ' name is returned. For "dom\abc", vPos goes from 3 to 4 and the result is "abc".
            vPos += 1
            Dim vDummy As String = vUserName.Substring(vPos, vUserName.Length - vPos)
            Return vDummy

        End Function

        Public Shared Function FileName(ByVal vFileName As String, ByVal getFileNameWithoutExtension As Boolean) As String

            Dim vDummy As String = ""
            If getFileNameWithoutExtension Then
                vDummy = System.IO.Path.GetFileNameWithoutExtension(vFileName)
            Else
                vDummy = System.IO.Path.GetFileName(vFileName)
            End If
            Return vDummy

        End Function

        Public Shared Function FileExtension(ByVal vFileName As String) As String

            ' Working on the file name alone keeps dots in folder names out of the search.
            Dim vDummy As String = gecko.lib.Runtime.Extrakt.FileName(vFileName, False)
            Dim vFound As Boolean = False
            Dim vPos As Integer
            For vPos = vDummy.Length - 1 To 0 Step -1
                If vDummy.IndexOf(".", vPos, 1) <> -1 Then
                    vFound = True
                    Exit For
                End If
            Next
            ' The extension is returned without its dot. "a.tar.gz" gives "gz", and a name with no
            ' dot or ending in a dot gives "".
            If Not vFound Then
                vDummy = String.Empty
            Else
                vDummy = vDummy.Substring(vPos + 1)
            End If
            Return vDummy

        End Function

        Public Shared Function FilePath(ByVal vFileName As String) As String

            Dim vPos As Integer
            For vPos = vFileName.Length - 1 To 0 Step -1
                If vFileName.IndexOf("\", vPos, 1) <> -1 Then
                    Exit For
                End If
            Next
            ' Keeps everything up to and including the last backslash: "c:\x\y.txt" gives "c:\x\".
            ' With no backslash vPos ends at -1, so the result is "". Forward slashes are not
            ' looked at.
            Dim vDummy As String = vFileName.Substring(0, vPos + 1)
            Return vDummy

        End Function

        Public Shared Function DataSource(ByVal connectString As String, ByVal sqlServerIsUsed As Boolean) As String

            'SqlServer: "data source" od. "server"!!
            'MySql: "server"!! 
            Dim vDummy As String = String.Empty
            ' Or evaluates IsSqlServer even when the flag is already true. The flag wins over the
            ' other checks, which are tried in the order MySQL, XML, then any other kind.
            If sqlServerIsUsed Or IsSqlServer(connectString) Then
                vDummy = QueryTag(connectString, "Data Source").Trim
                If vDummy.Length = 0 Then
                    ' SQL Server strings may name the host with either key, so "Server" is tried
                    ' when "Data Source" is missing or empty.
                    vDummy = QueryTag(connectString, "Server").Trim
                End If
                If vDummy.StartsWith("=") Then
                    vDummy = vDummy.Substring(1)
                End If
                If vDummy.StartsWith("\") Or (vDummy.Length > 1 AndAlso vDummy.Substring(1, 1) = ":") Then
                    'ok, use vDummy
                End If
            ElseIf IsMySql(connectString) Then
                vDummy = QueryTag(connectString, "Server").Trim
                If vDummy.StartsWith("=") Then
                    vDummy = vDummy.Substring(1)
                End If
                ' The "MySQL\" prefix marks the result as a MySQL host.
                vDummy = "MySQL\" & vDummy
            ElseIf IsXml(connectString) Then
                ' For XML the whole connection string is returned as the source.
                vDummy = connectString
            Else
                vDummy = QueryTag(connectString, "Data Source").Trim
                If vDummy.StartsWith("=") Then
                    vDummy = vDummy.Substring(1)
                End If
            End If
            Return vDummy

        End Function

        Public Shared Function InitialCatalog(ByVal connectString As String, ByVal sqlServerIsUsed As Boolean) As String

            Dim vDummy As String = String.Empty
            ' Uses the same branch order as DataSource, so both functions classify one connection
            ' string the same way.
            If sqlServerIsUsed Or IsSqlServer(connectString) Then
                vDummy = QueryTag(connectString, "Initial Catalog").Trim
                If vDummy.StartsWith("=") Then
                    vDummy = vDummy.Substring(1)
                End If
            ElseIf IsMySql(connectString) Then
                vDummy = QueryTag(connectString, "Database").Trim
                If vDummy.StartsWith("=") Then
                    vDummy = vDummy.Substring(1)
                End If
            ElseIf IsXml(connectString) Then
                ' For XML the catalog is the file name, with extension, taken from the connection
                ' string.
                vDummy = gecko.lib.Runtime.Extrakt.FileName(connectString, False)
            Else
                Dim vS As String = QueryTag(connectString, "Data Source").Trim
                If vS.StartsWith("=") Then
                    vS = vS.Substring(1)
                End If
                ' For Access the data source is a file path and only its file name is kept. Any
                ' other kind returns the whole data source value.
                If IsAccess(connectString) Then
                    vDummy = gecko.lib.Runtime.Extrakt.FileName(vS, False)
                Else
                    vDummy = vS
                End If
            End If
            Return vDummy

        End Function

        Public Shared Function RInStr(ByVal vZeichenk As String, ByVal vSuche As String, Optional ByVal vPos As Integer = 0) As Integer

            ' Rückwärtssuche in String
            Dim vRet As Integer = -1
            Try
                ' A search string longer than the text can never match.
                If vZeichenk.Length < vSuche.Length Then Return vRet
                Dim x As Integer, vSuchLaenge As Integer = vSuche.Length
                Dim vStartPos As Integer
                ' A vPos of 0 means "start at the last position where vSuche fits", so a search
                ' cannot be asked to start at index 0. Searching "abcabc" for "bc" starts at 4 and
                ' returns 4.
                If vPos = 0 Then
                    vStartPos = vZeichenk.Length - vSuchLaenge
                Else
                    vStartPos = vPos
                End If
                For x = vStartPos To 0 Step -1
                    If vZeichenk.Substring(x, vSuchLaenge) = vSuche Then vRet = x : Exit For
                Next
            Catch
                vRet = -1
            End Try
            Return vRet

        End Function

        Public Shared Function AnzahlTage(ByVal datumVon As String, ByVal datumBis As String) As Integer

            ' liefert +d, wenn datumBis>DatumVon
            ' liefert -d, wenn datumBis<DatumVon
            Dim vDatumVon As DateTime = Date.Today()
            If IsDate(datumVon) Then
                vDatumVon = CDate(datumVon)
            End If
            Dim vDatumBis As DateTime = Date.Today()
            If IsDate(datumBis) Then
                vDatumBis = CDate(datumBis)
            End If
            Dim vDiff As TimeSpan = vDatumBis.Subtract(vDatumVon)
            ' Days truncates toward zero, so a difference in time of day shorter than a full day
            ' adds nothing.
            Return vDiff.Days

        End Function

        Public Shared Function AnzahlStunden(ByVal zeitVon As String, ByVal zeitBis As String) As Double

            ' liefert +d, wenn zeitBis>zeitVon
            ' liefert -d, wenn zeitBis<zeitVon
            ' liefert 24 Std. bei zeitVon="00:01" und zeitBis="23:59"!
            Dim vDiff As Double = 0
            ' The exact strings "00:01" and "23:59" count as a full day of 24 hours.
            If zeitVon = "00:01" And zeitBis = "23:59" Then
                vDiff = 24
            ElseIf IsZeit(zeitVon, False) And IsZeit(zeitBis, False) Then
                ' Both times parse onto the same base date, so "08:00" to "12:30" gives 4.5, and a
                ' span past midnight such as "22:00" to "02:00" gives -20. If either value fails
                ' IsZeit, the result stays 0.
                Dim vTimeSpan As TimeSpan = CDate(zeitBis).Subtract(CDate(zeitVon))
                vDiff = (vTimeSpan.TotalHours)
            End If
            Return vDiff

        End Function

        Public Shared Function StundeMinute(ByVal zeit As String) As Integer()

            ' Ermittle Stunden und Minuten einer Zeit mit Format "hh:mm"
            Dim vDummy(1) As Integer
            vDummy(0) = 0 ' Stunden
            vDummy(1) = 0 ' Minuten
            ' The result stays {0, 0} when the check fails, when FormatZeit returns "", or when
            ' the formatted text does not split into exactly two parts.
            If IsZeit(zeit, True) Then
                zeit = FormatZeit(zeit)
                If zeit.Length = 0 Then Return vDummy
                Dim vTeil() As String = zeit.Split(":"c)
                If vTeil.Length = 2 Then
                    vDummy(0) = Convert.ToInt32(vTeil(0))
                    vDummy(1) = Convert.ToInt32(vTeil(1))
                End If
            End If
            Return vDummy

        End Function

    End Class

End Namespace
