' Writes iCalendar (.ics) text files into a physical output directory, in two ways. For a calendar
' with many events, OpenFile writes the header and a fixed VTIMEZONE block into a StreamWriter
' kept in mWriter, WriteElement appends one VEVENT per call, and SaveVCALENDAR writes
' END:VCALENDAR and closes the writer. OpenFile must come first: until then WriteElement writes
' nothing. MakeHourEvent and MakeDayEvent instead each write a complete one-event file with their
' own writer. FinalAdress builds a webcal link to the last opened file, and Dispose releases the
' shared writer if SaveVCALENDAR was never reached.
Imports System.Globalization
Imports System.IO
Imports gecko.[lib].Runtime

Public Class vCalendar

    Implements IDisposable
    ''' <summary>
    ''' Selects file name and title in OpenFile; Reservationen has no branch of its own and takes
    ''' the fallback, kalender.ics with title Belegungen.
    ''' </summary>
    Public Enum FileContent
        Reservationen
        Veranstaltungen
        Aufgaben
        Projekte
    End Enum

    Private Const cProdID$ = "PRODID:-//calendar.example//iCal Schnittstelle"
    Private Const cZusatzCET$ = "Z"
    ''' <summary>
    ''' Written as TZID of the VTIMEZONE block, while WriteElement spells "Europe/Berlin" out
    ''' literally in DTSTART and DTEND, so both must be changed together.
    ''' </summary>
    Private Const cTimeZone = "Europe/Berlin"
    Private Const cWriteTimeZone As Boolean = True
    Private mPhysicalFilePath$ = ""
    Private mVirtualFilePath$ = ""
    Private mFileNameFinal$ = ""
    Private mPathAndFileName$ = ""
    Private mAccountID$ = ""
    Private mAccountName$ = ""
    Private mHostName$ = ""
    ''' <summary>
    ''' Set by WriteFileHeader and shared by WriteElement and SaveVCALENDAR; stays Nothing until an
    ''' OpenFile call gets as far as opening the file.
    ''' </summary>
    Private mWriter As IO.StreamWriter
    Private disposedValue As Boolean ' Dient zur Erkennung überflüssiger Aufrufe.

    ''' <summary>
    ''' Date.Today carries no time of day, so hour and minute are always 0 and the stamp always ends
    ''' in T000000Z.
    ''' </summary>
    Private ReadOnly Property GetTimeStamp As String
        Get
            'dtstamp ::= "DTSTAMP" stmparam ":" datetime CRLF
            '	stmparam ::= *(";" ( "VALUE=DATE-TIME" / "VALUE=DATE") / other-param)
            '	datetime ::= date "T" time ;A UTC value MUST be used
            '	date ::= year month day
            '	year ::= 4DIGIT
            '	month ::= 2DIGIT ;01-12
            '	day ::= 2DIGIT ;01-31
            '	time ::= hour minute second
            '	hour ::= 2DIGIT ;00-23
            '	minute ::= 2DIGIT ;00-59
            '	second ::= 2DIGIT ;00-60
            Dim d$ = GetFormatedDate(Date.Today)
            ' PadLeft turns a single digit such as 5 into "05", giving the two digits per field
            ' that the grammar above requires.
            d &= "T" & Date.Today.Hour.ToString.PadLeft(2, "0") & Date.Today.Minute.ToString.PadLeft(2, "0")
            d &= "00Z"
            Return d
        End Get
    End Property
    ''' <summary>
    ''' The GUID in "N" format (32 hex digits, no hyphens) makes every call unique, so events
    ''' stamped on the same day never share a UID.
    ''' </summary>
    Private ReadOnly Property GetUID As String
        Get
            Dim d$ = GetTimeStamp
            d &= "-" & Guid.NewGuid().ToString("N") & "@calendar.example"
            Return d
        End Get
    End Property
    ''' <summary>
    ''' Returns "" unless the virtual path, the host name and the file name set by OpenFile are all
    ''' present, so it only yields a link with the five-argument constructor after a successful
    ''' OpenFile header step.
    ''' </summary>
    Public ReadOnly Property FinalAdress As String
        Get
            Dim vfp = mVirtualFilePath
            If vfp.Length = 0 Or mFileNameFinal.Length = 0 Then Return ""
            Dim u As String = vfp & mFileNameFinal
            Dim s = mHostName
            If s.Length = 0 Then Return ""
            ' Joins host and path with exactly one slash: host "example.org/" with "/cal/a.ics"
            ' drops the host's slash, and host "example.org" with "cal/a.ics" gains one, both
            ' giving "example.org/cal/a.ics".
            If u.StartsWith("/") Then
                If s.EndsWith("/") Then s = s.Substring(0, s.Length - 1)
            Else
                ' wenn weder einleitender noch nachfolgender Slash, einfügen des letzten Slashes
                If s.EndsWith("/") = False Then s &= "/"
            End If
            If s.StartsWith("https://") Then
                Return s.Replace("https://", "webcals://") + u
            ElseIf s.StartsWith("http://") Then
                Return s.Replace("http://", "webcal://") + u
            Else
                Return "webcal://" + s + u
            End If

        End Get
    End Property

    ''' <summary>
    ''' Full physical path of the file last chosen by WriteFileHeader; "" before the first OpenFile.
    ''' </summary>
    Public ReadOnly Property FinalPathAndFileName As String
        Get
            Return mPathAndFileName
        End Get
    End Property

    ''' <summary>
    ''' Only this constructor sets the virtual path and host that FinalAdress needs.
    ''' </summary>
    Public Sub New(pAccountID As String, pAccountName As String, pFilePathPhysical As String, pFilePathVirtual As String, pHostName As String)
        mAccountID = pAccountID
        mAccountName = pAccountName
        mPhysicalFilePath = pFilePathPhysical
        mVirtualFilePath = pFilePathVirtual
        mHostName = pHostName
    End Sub
    Public Sub New(pAccountID As String, pAccountName As String, pFilePathPhysical As String)
        mAccountID = pAccountID
        mAccountName = pAccountName
        mPhysicalFilePath = pFilePathPhysical
    End Sub
    ''' <summary>
    ''' Enough for MakeHourEvent and MakeDayEvent; with no account name OpenFile falls back to the
    ''' bare titles.
    ''' </summary>
    Public Sub New(pFilePathPhysical As String)
        mPhysicalFilePath = pFilePathPhysical
    End Sub

    ''' <summary>
    ''' Returns "" on success or an error text. Example: Aufgaben with suffix "x" and account "A"
    ''' gives file aufgaben_x.ics and title "A - Aufgaben (x)"; Projekte ignores the suffix in the
    ''' file name but still adds it to the title.
    ''' </summary>
    Public Function OpenFile(fc As FileContent, pDatumAb As Date, pDatumBis As Date, Optional fileNameZusatz As String = "") As String
        'New .icsFile and open it.
        Dim fileName$ = ""
        If fc = vCalendar.FileContent.Aufgaben Then
            fileName = "aufgaben.ics"
            If fileNameZusatz.Length Then fileName = "aufgaben_" & fileNameZusatz & ".ics"
        ElseIf fc = vCalendar.FileContent.Projekte Then
            fileName = "projekte.ics"
        ElseIf fc = vCalendar.FileContent.Veranstaltungen Then
            fileName = "events.ics"
            If fileNameZusatz.Length Then fileName = "events_" & fileNameZusatz & ".ics"
        Else
            fileName = "kalender.ics"
            If fileNameZusatz.Length Then fileName = "kalender_" & fileNameZusatz & ".ics"
        End If

        Dim strTitle$ = "Belegungen"
        If fc = vCalendar.FileContent.Aufgaben Then
            strTitle = "Aufgaben"
            If mAccountName.Length Then strTitle = mAccountName & " - Aufgaben"
            If fileNameZusatz.Length Then strTitle &= " (" & fileNameZusatz & ")"
        ElseIf fc = vCalendar.FileContent.Projekte Then
            strTitle = "Projekte"
            If mAccountName.Length Then strTitle = mAccountName & " - Projekte"
            If fileNameZusatz.Length Then strTitle &= " (" & fileNameZusatz & ")"
        ElseIf fc = vCalendar.FileContent.Veranstaltungen Then
            strTitle = "Veranstaltungen"
            If mAccountName.Length Then strTitle = mAccountName & " - Veranstaltungen"
            If fileNameZusatz.Length Then strTitle &= " (" & fileNameZusatz & ")"
        Else
            If mAccountName.Length Then strTitle = mAccountName & " - Belegungen"
            If fileNameZusatz.Length Then strTitle &= " (" & fileNameZusatz & ")"
        End If

        Dim s As String = WriteFileHeader(False, fileName, strTitle, pDatumAb, pDatumBis)
        Return s
    End Function
    ''' <summary>
    ''' Passes True, so the X-CALSTART, X-CALEND and X-WR-CALNAME lines are skipped and pTitle does
    ''' not appear in the file.
    ''' </summary>
    Public Function OpenFile(pFileName As String, pTitle As String) As String
        'New .icsFile and open it.
        Dim s As String = WriteFileHeader(True, pFileName, pTitle, Date.Today, Date.Today)
        Return s
    End Function
    Private Function WriteFileHeader(pWriteAppointment As Boolean, pFileName$, pTitle$, pDatumAb As Date, pDatumBis As Date) As String
        ' Checked first so that nothing is deleted or opened without a target directory.
        If mPhysicalFilePath.Length = 0 Then Return "Ausgabeverzeichnis nicht bekannt. Vorgang abgebrochen."
        gFormat.AddDirSep(mPhysicalFilePath)
        Dim strPathAndName$ = mPhysicalFilePath & pFileName

        Dim strError$, strErrorFinal$
        ' An existing file is replaced; when it cannot be deleted the error is returned and the
        ' final name and path keep their earlier values.
        If Umgebung.FileExists(strPathAndName) Then
            strErrorFinal = Umgebung.FileDelete(strPathAndName)
            If strErrorFinal.Length Then Return strErrorFinal
        End If
        ' Set before the writer is created, so if opening fails FinalAdress and
        ' FinalPathAndFileName already name the new file.
        mFileNameFinal = pFileName
        mPathAndFileName = strPathAndName

        Try
            ' The writer is left open on return; SaveVCALENDAR or Dispose must close it or the
            ' file stays locked and incomplete.
            mWriter = New IO.StreamWriter(strPathAndName)
            With mWriter
                .WriteLine("BEGIN:VCALENDAR")
                .WriteLine("VERSION:2.0")
                .WriteLine(cProdID)
                .WriteLine("METHOD:PUBLISH")
                If pWriteAppointment = False Then
                    ' The range covers 05:00 on the start date to 23:00 on the end date.
                    .WriteLine("X-CALSTART:" & GetFormatedDate(pDatumAb) & "T050000")
                    .WriteLine("X-CALEND:" & GetFormatedDate(pDatumBis) & "T230000")
                    .WriteLine("X-WR-CALNAME:" & pTitle)
                End If

                Dim tz As TimeZone = TimeZone.CurrentTimeZone
                Dim currentDate As DateTime = DateTime.Now
                Dim dst As DaylightTime = tz.GetDaylightChanges(currentDate.Year)
                Dim timeInUniversal As DateTime = tz.ToUniversalTime(currentDate)
                'Get the Current Timezone Offset 
                Dim offSet As TimeSpan = tz.GetUtcOffset(currentDate)

                ' The time zone block is fixed text and does not depend on the machine's zone:
                ' standard time from the last Sunday in October, daylight time from the last
                ' Sunday in March.
                .WriteLine("BEGIN:VTIMEZONE")
                .WriteLine("TZID:" & cTimeZone)

                'Winterzeit
                .WriteLine("BEGIN:STANDARD")
                .WriteLine("TZNAME:CET")
                .WriteLine("DTSTART:20100101T010000")
                .WriteLine("RRULE:FREQ=YEARLY;BYDAY=-1SU;BYMONTH=10")
                .WriteLine("TZOFFSETFROM:+0100")
                .WriteLine("TZOFFSETTO:+0100")
                .WriteLine("END:STANDARD")
                'Sommerzeit
                .WriteLine("BEGIN:DAYLIGHT")
                .WriteLine("TZNAME:CEST")
                .WriteLine("DTSTART:20100101T010000")
                'RRULE: jährlich, letzter Sonntag im Monat 3
                .WriteLine("RRULE:FREQ=YEARLY;BYDAY=-1SU;BYMONTH=3")
                .WriteLine("TZOFFSETFROM:+0200")
                .WriteLine("TZOFFSETTO:+0200")
                .WriteLine("END:DAYLIGHT")
                .WriteLine("END:VTIMEZONE")
            End With
        Catch ex As Exception
            strError = ex.Message.ToString
            Return strError
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Does nothing when no writer is open. itemID becomes the UID as given, so the caller must
    ''' keep it unique within the file.
    ''' </summary>
    Public Sub WriteElement(itemID As String, pBetreff As String, pLocation As String, description As String, pDatum As Date, startTime As String, endTime As String)

        If IsNothing(mWriter) = False Then
            Dim pDescription$ = description
            ' CRLF is replaced before lone CR and LF so that one Windows line break becomes a
            ' single "\n" rather than two.
            pDescription = pDescription.Replace(vbCrLf, "\n")
            pDescription = pDescription.Replace(vbCr, "\n").Replace(vbLf, "\n")

            With mWriter
                'Attribute X-MICROSOFT-CDO-INSTTYPE für ganztägige Termine
                .WriteLine("BEGIN:VEVENT")
                .WriteLine("CLASS:PUBLIC")
                .WriteLine("DTSTAMP:" & GetTimeStamp)
                .WriteLine("UID:" & itemID)
                ' The pair "00:01" to "23:59" marks an all-day event: DATE values with DTEND on
                ' the next day, since iCalendar treats the end as exclusive.
                If startTime = "00:01" And endTime = "23:59" Then
                    .WriteLine("DTSTART;VALUE=DATE:" & GetFormatedDate(pDatum))
                    .WriteLine("DTEND;VALUE=DATE:" & GetFormatedDate(pDatum.AddDays(1)))
                    .WriteLine("X-MICROSOFT-CDO-BUSYSTATUS:FREE")
                    .WriteLine("X-MICROSOFT-CDO-INSTTYPE:0")
                    .WriteLine("X-MICROSOFT-CDO-INTENDEDSTATUS:FREE")
                    .WriteLine("X-MICROSOFT-CDO-ALLDAYEVENT:TRUE") ' unofficial parameter for Ical
                    .WriteLine("X-MICROSOFT-MSNCALENDAR-ALLDAYEVENT:TRUE")
                Else
                    Dim pDatumBis As Date = pDatum
                    Dim dtStart$ = "", dtEnd$ = ""

                    ' Example: start "" and end "23:59" on day D give DTSTART D T000000 and DTEND
                    ' D+1 T000000; start "08:30" with end "17:00" stays on day D.
                    If startTime.Length = 0 Or startTime = "00:01" Then startTime = "00:00"
                    If endTime.Length = 0 Or endTime = "23:59" Then
                        endTime = "00:00"
                        pDatumBis = pDatum.AddDays(1)
                    End If
                    dtStart = GetFormatedDate(pDatum) & "T" & GetFormattedTime(pDatum, startTime)
                    dtEnd = GetFormatedDate(pDatumBis) & "T" & GetFormattedTime(pDatum, endTime)
                    .WriteLine("DTSTART;TZID=Europe/Berlin:" & dtStart)
                    .WriteLine("DTEND;TZID=Europe/Berlin:" & dtEnd)


                    .WriteLine("X-MICROSOFT-CDO-BUSYSTATUS:BUSY")
                End If
                .WriteLine("SEQUENCE:0")
                .WriteLine("SUMMARY:" & pBetreff)
                .WriteLine("LOCATION:" & pLocation)
                .WriteLine("DESCRIPTION:" & pDescription)
                .WriteLine("END:VEVENT")
            End With
        End If
    End Sub
    ''' <summary>
    ''' Returns "" also when no writer was ever opened, so a missing OpenFile is not reported here.
    ''' </summary>
    Public Function SaveVCALENDAR() As String
        Try
            If IsNothing(mWriter) = False Then
                With mWriter
                    .WriteLine("END:VCALENDAR")
                    .Close()
                End With
            End If
        Catch ex As Exception
            Dim strError As String = ex.Message.ToString
            Return strError
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Start and end share one date and carry no TZID, so they are floating local times;
    ''' X-WR-TIMEZONE only hints the zone. Returns the written path.
    ''' </summary>
    Public Function MakeHourEvent(subject As String, location As String, datum As Date, startTime As String, endTime As String) As String
        If startTime.Length = 0 Then startTime = "00:00"
        If endTime.Length = 0 Then endTime = "00:00"
        Dim dtStart$ = GetFormatedDate(datum) & "T" & GetFormattedTime(datum, startTime)
        Dim dtEnd$ = GetFormatedDate(datum) & "T" & GetFormattedTime(datum, endTime)
        Dim p$ = GetEventFilePath(subject)
        Dim sw As New StreamWriter(p)
        With sw
            .WriteLine("BEGIN:VCALENDAR")
            .WriteLine("VERSION:2.0")
            .WriteLine(cProdID)
            .WriteLine("X-WR-TIMEZONE:Europe/Berlin")
            .WriteLine("BEGIN:VEVENT")
            .WriteLine("DTSTAMP:" & GetTimeStamp)
            .WriteLine("UID:" & GetUID)
            .WriteLine("DTSTART:" & dtStart)
            .WriteLine("DTEND:" & dtEnd)
            .WriteLine("SUMMARY:" & subject)
            .WriteLine("LOCATION:" & location)
            .WriteLine("END:VEVENT")
            .WriteLine("END:VCALENDAR")
            .Close()
        End With
        Return p
    End Function
    ''' <summary>
    ''' endDate is written unchanged; because iCalendar treats DTEND as exclusive, a one-day event
    ''' needs endDate one day after startDate.
    ''' </summary>
    Public Function MakeDayEvent(subject As String, location As String, startDate As Date, endDate As Date) As String
        Dim p$ = GetEventFilePath(subject)
        Dim sw As New StreamWriter(p)
        With sw
            .WriteLine("BEGIN:VCALENDAR")
            .WriteLine("VERSION:2.0")
            .WriteLine(cProdID)
            .WriteLine("X-WR-TIMEZONE:Europe/Berlin")
            .WriteLine("BEGIN:VEVENT")
            .WriteLine("DTSTAMP:" & GetTimeStamp)
            .WriteLine("UID:" & GetUID)
            .WriteLine("DTSTART;VALUE=DATE:" & GetFormatedDate(startDate))
            .WriteLine("DTEND;VALUE=DATE:" & GetFormatedDate(endDate))
            .WriteLine("SUMMARY:" & subject)
            .WriteLine("LOCATION:" & location)
            .WriteLine("END:VEVENT")
            .WriteLine("END:VCALENDAR")
            .Close()
        End With
        Return p
    End Function

    ''' <summary>
    ''' subject becomes the file name, and the check rejects any name that resolves outside the
    ''' output directory, e.g. "..\x" throws ArgumentException. Appending "_" makes GetDirectoryName
    ''' return the directory itself: "C:\out\" plus "_" gives "C:\out", to which a separator is
    ''' added back.
    ''' </summary>
    Private Function GetEventFilePath(subject As String) As String
        Dim p$ = mPhysicalFilePath & subject & ".ics"
        Dim baseDir$ = Path.GetDirectoryName(Path.GetFullPath(mPhysicalFilePath & "_"))
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString) Then baseDir &= Path.DirectorySeparatorChar
        If Not Path.GetFullPath(p).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Der Dateiname liegt außerhalb des Ausgabeverzeichnisses.", "subject")
        End If
        Return p
    End Function

    ''' <summary>
    ''' Only month and day are padded, e.g. year 2010, month 3, day 5 gives "20100305".
    ''' </summary>
    Private Function GetFormatedDate(pDatum As Date) As String
        'Date format as follows: YYYYMMDD
        'Components	Characters	Values
        'Year		YYYY		0001-9999
        'Month		MM			01-12
        'Day		DD			01-28, 01-29, 01-30 and 01-31 based on month

        Dim tYear$ = pDatum.Year.ToString
        Dim tMonth$ = pDatum.Month.ToString.PadLeft(2, "0")
        Dim tDay$ = pDatum.Day.ToString.PadLeft(2, "0")
        Return tYear & tMonth & tDay
    End Function

    ''' <summary>
    ''' Example: "8:5" gives "080500"; anything without exactly one colon, such as "08:30:00" or
    ''' "0830", gives "000000". pDatum is not used.
    ''' </summary>
    Private Function GetFormattedTime(pDatum As Date, time$) As String
        Dim arr$() = time.Split(":"c)
        Dim tHour$ = "00"
        Dim tMinute$ = "00"
        If arr.Length = 2 Then
            tHour = arr(0).PadLeft(2, "0")
            tMinute = arr(1).PadLeft(2, "0")
        End If
        Return tHour & tMinute & "00"
    End Function

#Region "IDisposable Support"

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated calls harmless; the writer is disposed only on the
        ' disposing path, which closes a file SaveVCALENDAR never finished.
        If Not disposedValue Then
            If disposing Then
                ' Verwalteten Zustand (verwaltete Objekte) entsorgen.
                If mWriter IsNot Nothing Then mWriter.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
