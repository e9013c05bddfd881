' Validates and normalises loose input for the rest of the library: cell values, number and date
' strings, time strings, file names and connection strings. Every member is Shared and keeps no
' state, so calls can come in any order. Most checks first turn Nothing and DBNull into a "no
' value" result, then parse the value's ToString. The date, time and record-validity checks build
' on one another: IsVar, IsDate and IsShort feed StammSatzIsValid and the two RecIsGültig
' overloads. Invalid input is reported through a False result or a message string rather than an
' exception.
Namespace Runtime
Public Class Check

#Region "Functions"

    Public Shared Function IsNull(ByVal value As Object) As Boolean
        If value Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region


#Region "Check"

    ''' <summary>
    ''' Normalises a cell or field value to a trimmed string. Nothing, DBNull and the placeholders
    ''' "-" and "--" all become "", so callers can test for a missing value with a single length
    ''' check.
    ''' </summary>
    Public Shared Function IsVar(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        ElseIf IsDBNull(value) Then
            Return ""
        Else
            Select Case value.ToString.Trim
                Case "-", "--"
                    Return ""
                Case Else
                    Return value.ToString.Trim
            End Select
        End If
    End Function

    Public Shared Function IsEmail(ByVal value As String) As Boolean
        Dim ret As Boolean

        Dim matchString As String = "[-0-9a-zA-Z.+_]+@[-0-9a-zA-Z.+_]+\.[a-zA-Z]{2,4}"
        ret = False
        If value.Length = 0 Then
            Return False
        Else

            Try
                Dim regex As New System.Text.RegularExpressions.Regex(matchString)
                ret = regex.IsMatch(value)
            Catch ex As Exception
            End Try
        End If
        Return ret
    End Function

    Public Shared Function IsValidUrl(ByVal value As String) As Boolean
        Dim ret As Boolean

        ' The pattern is unanchored, so any text that contains an http or https URL matches. The
        ' text "&amp;" sits inside the character class, so the path may contain the characters &,
        ' a, m, p and ;.
        Dim matchString As String = "http(s)?://([\w-]+\.)+[\w-]+(/[\w- ./?%&amp;=]*)?"
        ret = False
        Try
            Dim regex As New System.Text.RegularExpressions.Regex(matchString)
            ret = regex.IsMatch(value)
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Matches the extension case-insensitively against jpg, jpeg, jpe, gif, png, bmp, tif and
    ''' tiff. For example, "Foto.JPG" gives True and "foto.jpg.txt" gives False. Because Or does not
    ''' short-circuit, every EndsWith in a condition runs.
    ''' </summary>
    Public Shared Function IsValidBilddatei(ByVal filename As String) As Boolean
        Dim ret As Boolean = False
        If filename.ToLower.EndsWith(".jpg") Or filename.ToLower.EndsWith(".jpeg") Or filename.ToLower.EndsWith(".jpe") Then
            ret = True
        ElseIf filename.ToLower.EndsWith(".gif") Or filename.ToLower.EndsWith(".png") Then
            ret = True
        ElseIf filename.ToLower.EndsWith(".bmp") Or filename.ToLower.EndsWith(".tif") Or filename.ToLower.EndsWith(".tiff") Then
            ret = True
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Nothing and DBNull give False. Any other value is tested by passing its ToString to
    ''' DateTime.TryParse with the current culture, and the parsed value is thrown away.
    ''' </summary>
    Public Shared Function IsDate(ByVal value As Object) As Boolean
        Dim retDate As DateTime

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = DateTime.TryParse(value.ToString, retDate)
            Return ret
        End If
    End Function

    Public Shared Function IsZeit(ByVal value As String, Optional ByVal pAcceptEmptyStringAsValid As Boolean = False) As Boolean

        ' Empty input and the "-"/"--" placeholders are valid only when the caller opts in.
        ' "00:00" is accepted at once, without going through the date conversion.
        If value.Length = 0 Or value.Trim = "-" Or value.Trim = "--" Then
            If pAcceptEmptyStringAsValid Then
                Return True
            Else
                Return False
            End If
        ElseIf value.Trim = "00:00" Then
            Return True
        End If

        ' A bare hour such as "9" has ":00" appended to become "9:00", so it can be converted as a
        ' time.
        If value.IndexOf(":"c) = -1 Then
            value = value & ":00"
        End If

        Try
            Dim d = Convert.ToDateTime(value)
            IsZeit = True
        Catch ex As Exception
            IsZeit = False
        End Try

    End Function

    Public Shared Function ZeitVonBis(ByVal pZeitVon As String, ByVal pZeitBis As String, ByVal pCheckIsEqual As Boolean) As Boolean
        Dim tsp As New TimeSpan
        Dim datetimeVon As Date
        Dim datetimeBis As Date

        ' In non-strict mode a missing start or end time counts as a valid range.
        If Not pCheckIsEqual Then
            If pZeitVon.Length = 0 Or pZeitBis.Length = 0 Then
                Return True
            End If
        End If

        ' Both values go through gFormat.FormatZeit before the "00:00" comparison and CDate, so
        ' the check compares whatever form that call returns.
        pZeitVon = gFormat.FormatZeit(pZeitVon)
        pZeitBis = gFormat.FormatZeit(pZeitBis)

        If Not pCheckIsEqual Then
            If pZeitVon = "00:00" And pZeitBis = "00:00" Then
                Return True
            End If
        End If

        ' CDate throws on a value it cannot convert, and the exception goes to the caller. Only
        ' the time difference matters here. For example, "08:00" to "07:30" gives -0.5 hours and
        ' False, while equal times give False only when pCheckIsEqual is set.
        datetimeBis = CDate(pZeitBis)
        datetimeVon = CDate(pZeitVon)
        tsp = datetimeBis.Subtract(datetimeVon)

        If TimeSpan.Equals(tsp, New TimeSpan(0)) Then
            If pCheckIsEqual Then
                ZeitVonBis = False
            Else
                ZeitVonBis = True
            End If
        ElseIf tsp.TotalHours < 0 Then
            ZeitVonBis = False
        Else
            ZeitVonBis = True
        End If

    End Function

    Public Shared Function IsDateAfter(ByVal datum As String, ByVal datumNext As String) As Boolean
        ' Returns False only when both strings parse as dates and datumNext is earlier than datum.
        ' Equal dates, or any unparseable value, give True.
        If IsDate(datumNext) AndAlso IsDate(datum) Then
            If CDate(datumNext) < CDate(datum) Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Shared Function IsDateYear(ByVal jahr As String) As Boolean
        Dim ret As Boolean = False
        Dim dateTest As Date
        Try
            ' CInt or the Date constructor throw on non-numeric text or out-of-range years such as
            ' 0, and the Catch turns that into False. The accepted range is 1700 to 2099
            ' inclusive: 2099-01-01 is not greater than the upper bound, but 2100 is.
            dateTest = New Date(CInt(jahr), 1, 1)
            If dateTest < New Date(1700, 1, 1) Then Return False
            If dateTest > New Date(2099, 1, 1) Then Return False
            ret = True
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Delegates to IsDouble, so any text that Double.TryParse accepts under the current culture
    ''' counts as numeric.
    ''' </summary>
    Public Shared Function IsNumeric(ByVal value As Object) As Boolean
        Return IsDouble(value)
    End Function

    ''' <summary>
    ''' IsDouble, IsSingle, IsShort, IsInteger, IsLong and IsDezimal share one shape: Nothing or
    ''' DBNull give False, otherwise the result of TryParse on ToString for that type. The range
    ''' therefore follows the target type; "40000" passes IsInteger but fails IsShort.
    ''' </summary>
    Public Shared Function IsDouble(ByVal value As Object) As Boolean
        Dim retVal As Double

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = Double.TryParse(value.ToString, retVal)
            Return ret
        End If
    End Function

    Public Shared Function IsSingle(ByVal value As Object) As Boolean
        Dim retVal As Single

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = Single.TryParse(value.ToString, retVal)
            Return ret
        End If
    End Function

    Public Shared Function IsShort(ByVal value As Object) As Boolean
        Dim retVal As Short

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = Short.TryParse(value.ToString, retVal)
            Return ret
        End If
    End Function

    Public Shared Function IsInteger(ByVal value As Object) As Boolean
        Dim retVal As Integer

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = Integer.TryParse(value.ToString, retVal)
            Return ret
        End If
    End Function

    Public Shared Function IsLong(ByVal value As Object) As Boolean
        Dim retVal As Long

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = Long.TryParse(value.ToString, retVal)
            Return ret
        End If
    End Function

    Public Shared Function IsDezimal(ByVal value As Object) As Boolean
        Dim retVal As Decimal

        If value Is Nothing Then
            Return False
        ElseIf IsDBNull(value) Then
            Return False
        Else
            Dim ret As Boolean = Decimal.TryParse(value.ToString, retVal)
            Return ret
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as the text contains any of / \ &gt; &lt; * ? ; : or an apostrophe. The
    ''' text must not be Nothing.
    ''' </summary>
    Public Shared Function IsInvalidChar(ByVal value As String) As Boolean

        If value.IndexOf("/") <> -1 Then
            Return True
        End If
        If value.IndexOf("\") <> -1 Then
            Return True
        End If
        If value.IndexOf(">") <> -1 Then
            Return True
        End If
        If value.IndexOf("<") <> -1 Then
            Return True
        End If
        If value.IndexOf("*") <> -1 Then
            Return True
        End If
        If value.IndexOf("?") <> -1 Then
            Return True
        End If
        If value.IndexOf(";") <> -1 Then
            Return True
        End If
        If value.IndexOf(":") <> -1 Then
            Return True
        End If
        If value.IndexOf("'") <> -1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' An apostrophe is rejected in every mode. checkID or checkFileName adds path, wildcard,
    ''' bracket, operator and quote characters, and checkFileName alone also rejects "." and "/". So
    ''' "report.txt" fails when checkFileName is set, because of the dot.
    ''' </summary>
    Public Shared Function HasInvalidZeichen(ByVal value As String, Optional ByVal checkID As Boolean = False, Optional ByVal checkFileName As Boolean = False) As Boolean

        If value.IndexOf("'") <> -1 Then
            Return True
        End If

        If checkID Or checkFileName Then
            If value.IndexOf("\") <> -1 Then
                Return True
            End If
            If value.IndexOf(">") <> -1 Then
                Return True
            End If
            If value.IndexOf("<") <> -1 Then
                Return True
            End If
            If value.IndexOf("(") <> -1 Then
                Return True
            End If
            If value.IndexOf(")") <> -1 Then
                Return True
            End If
            If value.IndexOf("*") <> -1 Then
                Return True
            End If
            If value.IndexOf("?") <> -1 Then
                Return True
            End If
            If value.IndexOf("%") <> -1 Then
                Return True
            End If
            If value.IndexOf("~") <> -1 Then
                Return True
            End If
            If value.IndexOf("^") <> -1 Then
                Return True
            End If
            If value.IndexOf("&") <> -1 Then
                Return True
            End If
            If value.IndexOf("=") <> -1 Then
                Return True
            End If
            If value.IndexOf(";") <> -1 Then
                Return True
            End If
            If value.IndexOf("'") <> -1 Then
                Return True
            End If
            If value.IndexOf("´") <> -1 Then
                Return True
            End If
            If value.IndexOf("`") <> -1 Then
                Return True
            End If

        End If
        If checkFileName Then
            If value.IndexOf(".") <> -1 Then
                Return True
            End If
            If value.IndexOf("/") <> -1 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares on upper-cased text, so key names match in any case. Both the MSDASQL provider and
    ''' a DSN entry must be present.
    ''' </summary>
    Public Shared Function IsODBC(ByVal vConnectString As String) As Boolean
        Dim vCon As String

        vCon = vConnectString.ToUpper

        If vCon.Contains("PROVIDER=MSDASQL") And vCon.Contains("DSN=") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The value counts as an XML source purely by its ending, checked case-insensitively.
    ''' </summary>
    Public Shared Function IsXml(ByVal vConnectString As String) As Boolean
        Dim vCon As String

        vCon = vConnectString.ToLower

        If vCon.EndsWith(".xml") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Passes the upper-cased connection string and the key to Extrakt.QueryTag, and tests the
    ''' string it returns. An empty result gives False.
    ''' </summary>
    Public Shared Function IsMySql(ByVal vConnectString As String) As Boolean
        Dim vCon As String
        Dim vTag As String

        vCon = vConnectString.ToUpper
        vTag = Extrakt.QueryTag(vCon, "DRIVER")
        If Not vTag.Length = 0 Then
            If vTag = "{MySQL}" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Takes the string Extrakt.QueryTag returns for PROVIDER. When that string is not empty, the
    ''' check succeeds if it starts with SQLOLEDB or if SQLOLEDB appears anywhere in the connection
    ''' string.
    ''' </summary>
    Public Shared Function IsSqlServer(ByVal vConnectString As String) As Boolean
        Dim vCon As String
        Dim vTag As String

        vCon = vConnectString.ToUpper
        vTag = Extrakt.QueryTag(vCon, "PROVIDER")
        If Not vTag.Length = 0 Then
            If vTag.StartsWith("SQLOLEDB") Then
                Return True
            ElseIf vCon.IndexOf("SQLOLEDB") >= 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Anything with no PROVIDER and no DSN text is treated as a native client string. For example,
    ''' "Server=a;Database=b" gives True. The checks are plain substring tests, so those words
    ''' anywhere in the string cause False.
    ''' </summary>
    Public Shared Function IsSqlClient(ByVal vConnectString As String) As Boolean
        Dim vCon As String

        vCon = vConnectString.ToUpper

        If Not vCon.Contains("PROVIDER") Then
            If Not vCon.Contains("DSN") Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when the string returned for PROVIDER contains either MSDAORA or ORAOLEDB, compared in
    ''' upper case.
    ''' </summary>
    Public Shared Function IsOracle(ByVal vConnectString As String) As Boolean
        Dim vCon As String
        Dim vTag As String

        vCon = vConnectString.ToUpper
        vTag = Extrakt.QueryTag(vCon, "PROVIDER")
        If Not vTag.Length = 0 Then
            If vTag.ToUpper.Contains("MSDAORA") Then
                Return True
            ElseIf vTag.ToUpper.Contains("ORAOLEDB") Then
                Return True
            End If
        End If

        Return False
    End Function


    ''' <summary>
    ''' True only when the string returned for DATA SOURCE ends in .MDB, after upper-casing, so
    ''' "c:\x.mdb" matches.
    ''' </summary>
    Public Shared Function IsAccess(ByVal vConnectString As String) As Boolean
        Dim vCon As String
        Dim vTag As String

        vCon = vConnectString.ToUpper
        vTag = Extrakt.QueryTag(vCon, "DATA SOURCE")
        If Not vTag.Length = 0 Then
            If vTag.EndsWith(".MDB") Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Validates one form input according to a tag number. An empty return means valid; any other
    ''' return is the message to show. If the tag cannot be converted to Short, validation is
    ''' skipped and the method returns empty.
    ''' </summary>
    Public Shared Function Eingabe(ByVal value As String, ByVal strTagNr As Object) As String
        Dim tagNr As Short
        Dim deli As String = Environment.NewLine

        Try
            tagNr = CShort(strTagNr)
        Catch
            Return String.Empty
        End Try

        ' Tags below 10 are mandatory fields, and tags 11 to 14 apply the same format rule while
        ' allowing an empty value. A tag outside the cases below is only checked for being
        ' present.
        If tagNr < 10 AndAlso value.Trim = "" Then
            Return "Eingabe erforderlich."
        End If

        Select Case tagNr
            Case 1, 11
                If value.Trim <> "" Then
                    Try
                        Dim d1 As Double = Convert.ToDouble(value)
                    Catch ex As Exception
                        Return "Nur Zahlen möglich." & deli & "Eingabe '" & value & "' nicht gültig."
                    End Try
                End If
            ' An empty value is replaced with "0" and then rejected as zero. In practice this only
            ' affects tag 12, because an empty tag 2 has already failed the required check.
            Case 2, 12
                If value = "" Then
                    value = "0"
                End If
                Try
                    Dim d2 As Double = Convert.ToDouble(value)
                    If d2 = 0 Then
                        Return "Nur Zahlen ohne 0 möglich."
                    End If
                Catch ex As Exception
                    Return "Nur Zahlen möglich."
                End Try
            ' The date rule accepts empty input and the "-"/"--" placeholders. Any other text must
            ' convert to a Date.
            Case 3, 13
                If value.Trim = "" Then
                Else
                    If value.Trim = "-" Then
                    ElseIf value.Trim = "--" Then
                    Else
                        Try
                            Dim d3 As Date = CType(value, Date)
                        Catch ex As Exception
                            Return "Ungültiges Datumsformat."
                        End Try
                    End If
                End If
            ' The time rule appends ":00" to values without a colon, so "14" is checked as
            ' "14:00", just as IsZeit does.
            Case 4, 14
                If value.Trim = "" Then
                Else
                    If value.IndexOf(":"c) = -1 Then
                        value = value & ":00"
                    End If
                    Try
                        Dim d4 As Date = CType(value, Date)
                    Catch ex As Exception
                        Return "Ungültiges Zeitformat."
                    End Try
                End If

        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Decides whether a master record's validity range covers a reference date, with both bounds
    ''' inclusive. The reference date is today unless datumPer parses as a date.
    ''' </summary>
    Public Shared Function StammSatzIsValid(ByVal gültigVon As String, ByVal gültigBis As String, ByVal datumPer As String) As Boolean
        Dim dateTemp As Date

        ' Placeholders are cleared so they count as "no bound". A bound that does not parse as a
        ' date is ignored in the same way.
        If gültigVon = "-" Or gültigVon = "--" Then gültigVon = ""
        If gültigBis = "-" Or gültigBis = "--" Then gültigBis = ""

        dateTemp = Date.Today
        'wenn datumPer angegeben, dann checken per aktuell gültig
        If datumPer.Length = 0 Then
        Else
            If IsDate(datumPer) Then
                dateTemp = CDate(datumPer)
            End If
        End If

        If gültigVon.Length = 0 Then
        Else
            If IsDate(gültigVon) Then
                ' For example, when the record only becomes valid tomorrow and no datumPer is
                ' given, the reference date of today is earlier, so the method returns False.
                If dateTemp < CDate(gültigVon) Then
                    Return False
                End If
            End If
        End If

        If gültigBis.Length = 0 Then
        Else
            If IsDate(gültigBis) Then
                If dateTemp > CDate(gültigBis) Then
                    Return False
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' The result variable RecIsGültig doubles as a flag for "GULTIGBIS converted", while vis does
    ''' the same for GULTIGVON. The method still ends with an explicit True when no bound rules the
    ''' row out.
    ''' </summary>
    Public Shared Function RecIsGültig(ByVal dr As DataRow, ByVal checkOnlyDatumBis As Boolean, ByVal vJahr As String) As Boolean
        Dim vis As Boolean
        Dim dateVon As Date
        Dim dateBis As Date
        Dim sDateVon As String
        Dim sDateBis As String
        Dim checkYear As String = vJahr

        ' A year is used only if it fits in a Short. Otherwise checkYear is cleared and the check
        ' falls back to today's date.
        If Check.IsShort(checkYear) = False Then
            checkYear = String.Empty
        End If

        ' Missing values are turned into "" by IsVar, and then fail Convert.ToDateTime. A missing
        ' bound therefore only clears its flag and never rejects the row.
        sDateVon = Check.IsVar(dr.Item("GULTIGVON"))
        sDateBis = Check.IsVar(dr.Item("GULTIGBIS"))

        vis = True
        RecIsGültig = True

        Try
            dateVon = Convert.ToDateTime(sDateVon)
        Catch
            vis = False
        End Try

        Try
            dateBis = Convert.ToDateTime(sDateBis)
        Catch
            RecIsGültig = False
        End Try

        ' Without a year, the bounds are compared to today. With a year, only the years of the
        ' bounds count: for year 2024, a row valid from some date in 2025 fails, and one valid
        ' until some date in 2024 passes. When checkOnlyDatumBis is set, the start bound is never
        ' checked.
        If checkYear.Length = 0 Then
            Dim heute As Date = Date.Today
            If Not checkOnlyDatumBis Then
                If vis = True AndAlso heute < dateVon Then
                    Return False
                End If
            End If
            If RecIsGültig = True Then
                If heute > dateBis Then
                    Return False
                End If
            End If
        Else
            If Not checkOnlyDatumBis Then
                If vis = True AndAlso CInt(checkYear) < dateVon.Year Then
                    Return False
                End If
            End If
            If RecIsGültig = True Then
                If CInt(checkYear) > dateBis.Year Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Follows the same rules as the DataRow overload, but tests each column with IsDate before
    ''' converting instead of catching a failed conversion. Both flags therefore start as False and
    ''' become True only when a bound parses.
    ''' </summary>
    Public Shared Function RecIsGültig(ByVal dr As IDataReader, ByVal checkOnlyDatumBis As Boolean, ByVal vJahr As String) As Boolean
        Dim vis As Boolean
        Dim dateVon As Date
        Dim dateBis As Date
        Dim checkYear As String = vJahr

        If Check.IsShort(checkYear) = False Then
            checkYear = String.Empty
        End If

        vis = False
        RecIsGültig = False
        If Check.IsDate(dr.Item("GULTIGVON")) Then
            dateVon = Convert.ToDateTime(dr.Item("GULTIGVON"))
            vis = True
        End If

        If Check.IsDate(dr.Item("GULTIGBIS")) Then
            dateBis = Convert.ToDateTime(dr.Item("GULTIGBIS"))
            RecIsGültig = True
        End If

        ' The comparison works the same way as in the DataRow overload: today's date when no year
        ' is given, otherwise only the years of the bounds. The start bound is skipped when
        ' checkOnlyDatumBis is set.
        If checkYear.Length = 0 Then
            Dim heute As Date = Date.Today
            If Not checkOnlyDatumBis Then
                If vis = True AndAlso heute < dateVon Then
                    Return False
                End If
            End If
            If RecIsGültig = True Then
                If heute > dateBis Then
                    Return False
                End If
            End If
        Else
            If Not checkOnlyDatumBis Then
                If vis = True AndAlso CInt(checkYear) < dateVon.Year Then
                    Return False
                End If
            End If
            If RecIsGültig = True Then
                If CInt(checkYear) > dateBis.Year Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Replaces only the listed characters with numeric character references and leaves every other
    ''' character as it is. An empty string is returned unchanged, and value must not be Nothing
    ''' because Length is read first.
    ''' </summary>
    Public Shared Function HtmlEncode(ByVal value As String) As String
        Dim result As String = value

        If Not result.Length = 0 Then
            result = result.Replace("'", "&#180;")  ' ´
            result = result.Replace("ü", "&#252;")
            result = result.Replace("ä", "&#228;")
            result = result.Replace("ö", "&#246;")
            result = result.Replace("Ü", "&#220;")
            result = result.Replace("Ä", "&#196;")
            result = result.Replace("Ö", "&#214;")
            result = result.Replace("È", "&#200;")
            result = result.Replace("É", "&#201;")
            result = result.Replace("Ê", "&#202;")
            result = result.Replace("è", "&#232;")
            result = result.Replace("é", "&#233;")
            result = result.Replace("ê", "&#234;")
        End If

        Return result

    End Function

#End Region

End Class
End Namespace
