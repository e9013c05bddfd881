Imports gecko.Lib
Imports gecko.Lib.Runtime

' Runtime & top-level files. The shell, registry and ACL checks are traced only.
Public Class RuntimeTests
    ''' <summary>
    ''' Each call makes a new folder under the temp path, named "rt" plus a 32-digit GUID, so tests
    ''' never see each other's files. The returned path has no trailing separator, so callers add
    ''' "\name" themselves. Nothing here deletes the folders.
    ''' </summary>
    Private Shared Function NewDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "rt" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Checks how the config file is chosen and read. With an empty path, SetCurrentConfigFile
    ''' falls back to gecko.xml in MyAppPath. Once xpath.xml exists, each login is routed through
    ''' its verweis entry, and a refused or unreadable switch returns a German message instead of
    ''' throwing.
    ''' </summary>
    <Fact>
    Public Sub ConfigFileAndSettings()
        Dim d = NewDir()
        ' Each setting is a SYSTEM element holding an id/value pair. The space-padded " /web "
        ' value checks that the value is trimmed.
        File.WriteAllText(Path.Combine(d, "gecko.xml"), "<root><SYSTEM><id>pPathData</id><value>/data</value></SYSTEM><SYSTEM><id>pPathWeb</id><value> /web </value></SYSTEM></root>")
        ' MyAppPath is shared static state that several tests overwrite, so each test that depends
        ' on it sets it first. xUnit runs the tests of one class one after another, so these
        ' writes do not race.
        Umgebung.MyAppPath = d
        ' An empty return string means success. Here the login "u" is accepted because no
        ' xpath.xml exists yet.
        Assert.Equal("", WinClient.SetCurrentConfigFile("u", ""))
        Assert.Equal(d & "\gecko.xml", WinClient.CurrentConfigFile)
        ' Path.Data appends a backslash to the stored value: "/data" becomes "/data\".
        Assert.Equal("/data\", Umgebung.Path.Data)
        ' " /web " is trimmed and then gets the backslash, giving "/web\".
        Assert.Equal("/web\", Umgebung.Path.Web(False))
        ' A key missing from the SYSTEM section returns the supplied default.
        Assert.Equal("def", Umgebung.GetPrivateINIString("SYSTEM", "pNichtDa", "def"))
        ' xpath.xml sends each login to its own file; a login not listed there is refused
        File.WriteAllText(Path.Combine(d, "xpath.xml"), "<root><user><id>bau</id><verweis>bau</verweis></user></root>")
        File.WriteAllText(Path.Combine(d, "bau.xml"), "<root><SYSTEM><id>pPathData</id><value>/bau</value></SYSTEM></root>")
        ' "bau" is listed in xpath.xml with verweis "bau", so bau.xml becomes the active file and
        ' its pPathData replaces the earlier one.
        Assert.Equal("", WinClient.SetCurrentConfigFile("bau", ""))
        Assert.Equal("/bau\", Umgebung.Path.Data)
        ' "fremd" has no user entry in xpath.xml, so the switch is refused with the "nicht
        ' eingetragen" message.
        Assert.Contains("nicht eingetragen", WinClient.SetCurrentConfigFile("fremd", ""))
        ' After the refused switch, bau.xml is still the current file. A failed switch leaves the
        ' earlier configuration in place.
        Assert.Equal(d & "\bau.xml", WinClient.CurrentConfigFile)
        ' An explicit path to a file that does not exist gives the "kann nicht gelesen werden"
        ' message.
        Assert.Contains("kann nicht gelesen werden", WinClient.SetCurrentConfigFile("u", d & "\fehlt.xml"))
    End Sub

    ''' <summary>
    ''' Checks the help URLs built from pUrlGecko, and the fallback base when the setting is absent.
    ''' Also checks the two-part reply StartExplorer gives for a folder that does not exist.
    ''' </summary>
    <Fact>
    Public Sub HelpUrlAndMissingFolder()
        Dim d = NewDir()
        File.WriteAllText(Path.Combine(d, "a.xml"), "<root><SYSTEM><id>pUrlGecko</id><value>https://h.x/hilfe</value></SYSTEM></root>")
        File.WriteAllText(Path.Combine(d, "b.xml"), "<root />")
        Assert.Equal("", WinClient.SetCurrentConfigFile("u", d & "\a.xml"))
        ' UrlHelp(False) adds a trailing slash to the configured base. UrlCopyright adds
        ' "hlp_copyright.htm" after that slash.
        Assert.Equal("https://h.x/hilfe/", Runtime.myHelp.UrlHelp(False))
        Assert.Equal("https://h.x/hilfe/hlp_copyright.htm", Runtime.myHelp.UrlCopyright)
        ' Loading b.xml, which has no pUrlGecko, changes the result. The help URL is therefore
        ' read from whichever config is active, not kept from the earlier file.
        Assert.Equal("", WinClient.SetCurrentConfigFile("u", d & "\b.xml"))
        Assert.Equal("https://help.example/HelpFiles/", Runtime.myHelp.UrlHelp(False))
        ' With True, the result is a page at the fallback host's root instead of the HelpFiles
        ' folder.
        Assert.Equal("https://help.example/Help.aspx", Runtime.myHelp.UrlHelp(True))
        ' StartExplorer returns an array: element 0 holds the message and element 1 stays empty
        ' when the folder is missing.
        Dim r = WinClient.StartExplorer("/nope")
        Assert.StartsWith("Das Verzeichnis '/nope' existiert nicht", r(0))
        Assert.Equal("", r(1))
    End Sub

    ''' <summary>
    ''' Checks the file helpers: reading semicolon CSV into a DataTable, choosing a free file name,
    ''' reading a missing file's write time, and renaming folders.
    ''' </summary>
    <Fact>
    Public Sub FileUtilities()
        Dim d = NewDir()
        File.WriteAllText(Path.Combine(d, "a.csv"), "NAME;ORT" & vbCrLf & "Muster;Bern" & vbCrLf & "Beispiel;Thun" & vbCrLf)
        ' With True, the first line supplies the column names NAME and ORT. The trailing CRLF does
        ' not add an empty row, so two rows result.
        Dim dt = Umgebung.ReadFromTextFileToDataTable(d & "\a.csv", True, "")
        Assert.Equal({"NAME", "ORT"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("Thun", dt.Rows(1)("ORT"))
        File.WriteAllText(Path.Combine(d, "x.txt"), "1")
        ' A path that does not exist yet is returned unchanged.
        Assert.Equal(d & "\y.txt", Umgebung.GetFileToSave(d & "\y.txt"))
        ' x.txt exists, so a numbered copy name "x(1).txt" is offered. The original file is left
        ' alone.
        Assert.Equal(d & "\x(1).txt", Umgebung.GetFileToSave(d & "\x.txt"))
        Assert.True(Umgebung.FileExists(d & "\x.txt"))
        ' with copy (1) gone and copy (2) still there, no existing copy is offered
        File.WriteAllText(Path.Combine(d, "x(2).txt"), "2")
        ' Once x(2).txt exists as well, whatever name is offered must not exist yet. The assertion
        ' does not pin down the exact suffix.
        Assert.False(Umgebung.FileExists(Umgebung.GetFileToSave(d & "\x.txt")))
        ' A missing file gives "" instead of an exception.
        Assert.Equal("", Umgebung.FileLastWriteTime(d & "\fehlt.txt"))
        Directory.CreateDirectory(Path.Combine(d, "alt"))
        ' The paths mix "/" with the temp folder's backslashes. An empty return means the rename
        ' succeeded.
        Assert.Equal("", Umgebung.DirectoryRename(d & "/alt", d & "/neu"))
        Assert.True(Directory.Exists(Path.Combine(d, "neu")))
        ' Renaming a source folder that does not exist returns a non-empty message instead of
        ' throwing.
        Assert.NotEqual("", Umgebung.DirectoryRename(d & "/fehlt", d & "/neu2"))
    End Sub

    ''' <summary>
    ''' Checks the pure helpers in gFormat, Check and Extrakt on fixed inputs, with no files or
    ''' database.
    ''' </summary>
    <Fact>
    Public Sub ChecksAndFormats()
        ' "830" gives hour 8 and minutes 30. "83" also gives 08:30, while "08" gives 08:00, so a
        ' two-digit input is not always read as the hour.
        Assert.Equal("08:30", gFormat.FormatEingabeZeit("830"))
        Assert.Equal("08:30", gFormat.FormatEingabeZeit("83"))
        Assert.Equal("08:00", gFormat.FormatEingabeZeit("08"))
        ' Amounts round to the nearest 0.05: 12.37 / 0.05 = 247.4 rounds to 247, giving 12.35.
        ' 12.378 / 0.05 = 247.56 rounds to 248, giving 12.40. The third argument compares to 5
        ' decimal places.
        Assert.Equal(12.35, gFormat.RundeBetrag(12.37), 5)
        Assert.Equal(12.4, gFormat.RundeBetrag(12.378), 5)
        ' DBNull becomes "" and other values come back trimmed.
        Assert.Equal("", Check.IsVar(DBNull.Value))
        Assert.Equal("abc", Check.IsVar(" abc "))
        ' Dates use the dd.MM.yyyy form, and month 13 is rejected.
        Assert.True(Check.IsDate("31.12.2025"))
        Assert.False(Check.IsDate("31.13.2025"))
        ' QueryTag returns the value for a key in a semicolon-separated key=value string. A value
        ' of "-" counts as empty.
        Assert.Equal("abc", Extrakt.QueryTag("Server=abc;Database=x", "Server"))
        Assert.Equal("", Extrakt.QueryTag("Server=-;Database=x", "Server"))
        ' DataSource takes the host from the Server key of a connection string.
        Assert.Equal("HOST1", Extrakt.DataSource("Server=HOST1;Initial Catalog=gecko;Integrated Security=True", True))
        ' A DSN-style connection string is not treated as a SqlClient one.
        Assert.False(Check.IsSqlClient("DSN=gecko;UID=u"))
        Assert.Equal("", Check.Eingabe("", 11))
    End Sub

    ''' <summary>
    ''' A resolvable name comes back as given. A name that cannot be resolved gives "" instead of an
    ''' exception; the .invalid top-level name never resolves.
    ''' </summary>
    <Fact>
    Public Sub HostName()
        Assert.Equal("localhost", Network.GetHostName("localhost"))
        Assert.Equal("", Network.GetHostName("no.such.host.invalid"))
    End Sub

    ''' <summary>
    ''' Drives the Outlook class through late-bound COM and reads the results back through a second
    ''' object made from the same ProgID. The mail store outlives the test, so every item carries a
    ''' fresh GUID and is found by subject or last name.
    ''' </summary>
    <Fact>
    Public Sub OutlookMailFoldersAndContacts()
        ' Outlook.vb creates "Outlook.Application" by CreateObject: stubs/Outlook (OutlookStandIn.dll beside gecko.lib.dll)
        Dim ol As New Outlook()
        ' CurrentUserName matches the Windows user the process runs as.
        Assert.Equal(Environment.UserName, ol.CurrentUserName)
        Dim d = NewDir(), f = Path.Combine(d, "plan.pdf")
        File.WriteAllText(f, "x")
        ' The GUID makes the subject unique, so earlier runs' items in the same folders are not
        ' counted.
        Dim subj = "Baugesuch " & Guid.NewGuid().ToString("N")
        ' The attachment array holds one real file and one empty string, and only one attachment
        ' results. The final False sends the mail instead of showing it.
        ol.CreateMail("a@x.ch;b@y.ch", subj, "Guten Tag", "<p>x</p>", {f, ""}, False)
        Dim app As Object = CreateObject("Outlook.Application")
        ' Items is a COM collection. It is cast to IEnumerable so LINQ can filter it, and
        ' m.Subject is resolved late-bound.
        Dim sent = CType(app.Session.GetDefaultFolder(5).Items, IEnumerable).Cast(Of Object)().Where(Function(m) m.Subject = subj).ToList()
        Assert.Single(sent)
        Assert.Equal("a@x.ch;b@y.ch", sent(0).To)
        Assert.Equal("Guten Tag", sent(0).Body)
        Assert.Equal(1, sent(0).Attachments.Count)
        ' COM collections start at index 1, so Attachments(1) is the first attachment.
        Assert.Equal("plan.pdf", sent(0).Attachments(1).FileName)
        ' only the HTML body: it is taken; displayed mails stay open (drafts), not sent
        ol.CreateMail("a@x.ch", subj & "H", "", "<p>x</p>", Nothing, True)
        ' Single throws unless exactly one item carries the subject, so this also checks that the
        ' draft was not created twice.
        Dim draft = CType(app.Session.GetDefaultFolder(16).Items, IEnumerable).Cast(Of Object)().Single(Function(m) m.Subject = subj & "H")
        Assert.Equal("<p>x</p>", draft.HTMLBody)
        Assert.False(draft.Sent)
        ' contacts: default folder and by folder name in the user's mailbox, filtered by last name
        For Each n In {"Aebi", "Meier", "Zurbriggen"}
            ' Three contacts whose last names share the run's subject as a suffix. Only their
            ' leading letters differ: A, M and Z.
            Dim c As Object = app.CreateItem(2)
            c.LastName = n & subj
            c.Save()
        Next
        ' Projects a returned item collection to last names and keeps only this run's names, so
        ' the counts below ignore older contacts.
        Dim names = Function(items As Object) CType(items, IEnumerable).Cast(Of Object)().Select(Function(c) CStr(c.LastName)).Where(Function(s) s.EndsWith(subj)).ToList()
        ' With "M", two of the three names come back and Aebi does not. This fits "M" acting as a
        ' lower bound on the last name (Meier, Zurbriggen), not as a prefix.
        Assert.Equal(2, names(ol.ReadKontakteByFolderName("Kontakte", "M")).Count)
        Assert.Equal(3, names(ol.ReadKontakteByFolderName("Kontakte", "")).Count)
        ' An unknown folder name returns Nothing, not an empty collection.
        Assert.Null(ol.ReadKontakteByFolderName("Gibtsnicht", ""))
        ' ReadFolder applies the last-name filter
        Assert.Equal(2, names(ol.ReadFolder(Outlook.FoldersID.Kontakte, "M")).Count)
        Dim a As Object = app.CreateItem(1)
        ' The colons put three statements on one line. The appointment starts yesterday, inside
        ' the window the next line asks for.
        a.Subject = subj : a.Start = Date.Today.AddDays(-1) : a.Save()
        ' For the calendar, the filter is a dd.MM.yyyy start date three days back, so yesterday's
        ' appointment must be in the result.
        Assert.Contains(CType(ol.ReadFolder(Outlook.FoldersID.Kalender, Date.Today.AddDays(-3).ToString("dd.MM.yyyy")), IEnumerable).Cast(Of Object)(), Function(x) x.Subject = subj)
    End Sub

    ''' <summary>
    ''' GetFehlerText maps a numeric result code to German text. Code 0 is the success text and 52
    ''' is "no entry found".
    ''' </summary>
    <Fact>
    Public Sub GwrErrorText()
        Assert.Equal("Es wurde kein Eintrag gemäss den Suchkriterien gefunden.", HousingStat.GetFehlerText(52))
        Assert.Equal("Die Operation wurde korrekt ausgeführt.", HousingStat.GetFehlerText(0))
    End Sub

    ''' <summary>
    ''' Checks case folder paths per module, renumbering of case documents, and writing a DataTable
    ''' to CSV or tab-separated text. It ends with renumbering an invoice file in a year folder.
    ''' </summary>
    <Fact>
    Public Sub CaseFoldersAndCsv()
        Dim d = NewDir()
        Dim prm As New Karteien.Mandant.CurrentParameter() With {.PekoPfadDokumente = d}
        ' For PEKO, the folder is base\area\year\case number, and the year is the part before the
        ' hyphen of "2023-0042". The final True creates the folder, as the next assertions check.
        Dim r = Dateien.GetCurrentFallDirectory("PEKO", "2023-0042", "VM", "", prm, True)
        Assert.Equal("", r.ErrMessage)
        Assert.Equal(d & "\VM\2023\2023-0042", r.Value)
        Assert.True(Directory.Exists(Path.Combine(d, "VM", "2023", "2023-0042")))
        ' A second number from the same year shares the 2023 folder.
        Assert.Equal(d & "\VM\2023\2023-0043", Dateien.GetCurrentFallDirectory("PEKO", "2023-0043", "VM", "", prm, True).Value)
        ' A number without a hyphen has no year level, so the path is base\VM\AB12.
        Assert.Equal(d & "\VM\AB12", Dateien.GetCurrentFallDirectory("PEKO", "AB12", "VM", "", prm, False).Value)
        ' An unknown module gives an empty path.
        Assert.Equal("", Dateien.GetCurrentFallDirectory("XYZ", "1", "", "", prm, True).Value)
        ' renumbering a case moves its files to the new number's folder and renames them
        File.WriteAllText(Path.Combine(d, "VM", "2023", "2023-0042", "2023-0042_Brief.pdf"), "x")
        ' This file does not start with the case number. The old folder must still disappear after
        ' the rename.
        File.WriteAllText(Path.Combine(d, "VM", "2023", "2023-0042", "~tmp.doc"), "x")
        ' RenameDokumente returns two messages, and both are empty on success. The file prefix
        ' changes with the folder: 2023-0042_Brief.pdf becomes 2023-0051_Brief.pdf.
        Assert.Equal({"", ""}, Dateien.RenameDokumente("PEKO", "2023-0042", "2023-0051", prm, "VM"))
        Assert.True(File.Exists(Path.Combine(d, "VM", "2023", "2023-0051", "2023-0051_Brief.pdf")))
        Assert.False(Directory.Exists(Path.Combine(d, "VM", "2023", "2023-0042")))
        Dim dt As New DataTable()
        dt.Columns.Add("NAME") : dt.Columns.Add("ORT")
        dt.Rows.Add("Muster", "Bern") : dt.Rows.Add("Beispiel", DBNull.Value)
        ' For .csv, the header is written unquoted. Values are quoted and separated by ";", and
        ' DBNull becomes an empty quoted field.
        Assert.Equal("", Dateien.WriteDataTableToFile(d & "\a.csv", dt))
        Assert.Equal({"NAME;ORT", """Muster"";""Bern""", """Beispiel"";"""""}, File.ReadAllLines(Path.Combine(d, "a.csv")))
        ' With False, the output is tab-separated and unquoted. The second line holds the first
        ' data row.
        Assert.Equal("", Dateien.WriteDataTableToFile(d & "\a.txt", dt, Nothing, False))
        Assert.Equal("Muster" & vbTab & "Bern", File.ReadAllLines(Path.Combine(d, "a.txt"))(1))
        ' A target folder that does not exist gives a message instead of an exception.
        Assert.NotEqual("", Dateien.WriteDataTableToFile(d & "/fehlt/a.csv", dt))
        dt.Rows.Add("Restaurant ""Sonne""", "Bern")
        Assert.Equal("", Dateien.WriteDataTableToFile(d & "\b.csv", dt))
        ' Quotes inside a value are doubled and the whole value is quoted: Restaurant "Sonne" is
        ' written as "Restaurant ""Sonne""". Index 3 is the third data row after the header.
        Assert.Equal("""Restaurant """"Sonne"""""";""Bern""", File.ReadAllLines(Path.Combine(d, "b.csv"))(3))
        ' renumbering an invoice in the shared year folder
        prm.RappPfadDokumente = d
        Directory.CreateDirectory(Path.Combine(d, "2023"))
        File.WriteAllText(Path.Combine(d, "2023", "0815-2023.pdf"), "x")
        File.WriteAllText(Path.Combine(d, "2023", "0900-2023.pdf"), "x")
        Assert.Equal({"", ""}, Dateien.RenameDokumente("RES", "0815-2023", "0816-2023", prm))
        prm.RappPfadDokumente = ""
        Assert.True(File.Exists(Path.Combine(d, "2023", "0816-2023.pdf")))
    End Sub

    ''' <summary>
    ''' Checks per-user web logins and proxy settings saved to the Settings/Mandant tables, and how
    ''' GetProxy builds a WebProxy from them. It ends with the file beside the program taking over.
    ''' </summary>
    <Fact>
    Public Sub WebLoginAndProxy()
        ' A fresh database with only the two tables this test needs; the returned connection
        ' string is passed to every call.
        Dim cs = TestDb.NewDb("Settings", "Mandant")
        Umgebung.MyAppPath = NewDir()
        Dim w As New WebLogin("u", cs, False) With {.UserID = "wsuser", .UserKennwort = "pw1"}
        Assert.Equal("", w.Save(WebLogin.KindOfLogin.WebLogin, "u", cs))
        Dim w2 As New WebLogin("u2", cs, False) With {.UserID = "other"}
        Assert.Equal("", w2.Save(WebLogin.KindOfLogin.WebLogin, "u2", cs))
        ' Each login reads back its own UserID, so saving u2 did not overwrite u.
        Assert.Equal("wsuser", New WebLogin("u", cs, False).UserID)
        Assert.Equal("other", New WebLogin("u2", cs, False).UserID)
        Assert.False(New WebLogin("u", cs, False).UseProxy)
        ' A login without UseProxy gives no proxy object.
        Assert.Null(WebLogin.GetProxy(New WebLogin("u", cs, False)))
        w.UseProxy = True : w.ProxyServerName = "px" : w.ProxyPortNr = "3128" : w.ProxyUserName = "pu" : w.ProxyUserKennwort = "ppw"
        ' The proxy fields are saved with KindOfLogin.Proxy, separately from the web login fields
        ' saved earlier.
        Assert.Equal("", w.Save(WebLogin.KindOfLogin.Proxy, "u", cs))
        Dim p = WebLogin.GetProxy(New WebLogin("u", cs, False))
        Assert.Equal(New Uri("http://px:3128/"), p.Address)
        ' The stored proxy user and password become a NetworkCredential.
        Assert.Equal("pu", CType(p.Credentials, Net.NetworkCredential).UserName)
        ' the client-wide proxy (Mandant PROXY) applies to every user
        Assert.Equal("px", New WebLogin(cs).ProxyServerName)
        ' proxyregistration.xml beside the program switches the proxy on and overrides server and port
        File.WriteAllText(Umgebung.MyAppPath & "proxyregistration.xml", "<root><PROXY><id>ServerName</id><value>fx</value></PROXY><PROXY><id>PortNr</id><value>abc</value></PROXY></root>")
        ' The file sets server fx and the non-numeric port "abc". The host is still taken, and the
        ' proxy bypasses local addresses.
        p = WebLogin.GetProxy(New WebLogin("u2", cs, True), True)
        Assert.Equal("fx", p.Address.Host)
        Assert.True(p.BypassProxyOnLocal)
    End Sub

    ''' <summary>
    ''' Checks where MailConfigurationSMTP takes its server from: smtpRegistration.xml first, then
    ''' explicit constructor values, then the client's FirmaMailServer.
    ''' </summary>
    <Fact>
    Public Sub SmtpServerChoice()
        Umgebung.MyAppPath = NewDir()
        Dim prm As New Karteien.Mandant.CurrentParameter()
        ' EnableSSL "1" reads as True, and PortNr 587 is parsed as a number.
        File.WriteAllText(Umgebung.MyAppPath & "smtpRegistration.xml", "<root><SMTP><id>ServerName</id><value>mail.x</value></SMTP><SMTP><id>PortNr</id><value>587</value></SMTP><SMTP><id>EnableSSL</id><value>1</value></SMTP></root>")
        Dim m As New MailConfigurationSMTP(prm)
        Assert.Equal("mail.x", m.ServerName)
        Assert.Equal(587, m.PortNr)
        Assert.True(m.EnableSSL)
        ' No user name is given here, and the built-in credentials are used.
        Assert.True(m.UseDefaultCredentials)
        Assert.False(m.UseOutlook1)
        ' The three-argument constructor keeps the user and password and uses port 25.
        m = New MailConfigurationSMTP("smtp.y", "user", "pw")
        Assert.Equal("user", m.UserName)
        Assert.Equal("pw", m.UserPwd)
        Assert.Equal(25, m.PortNr)
        ' without a file the client's mail settings apply; an empty server name means Outlook
        File.Delete(Umgebung.MyAppPath & "smtpRegistration.xml")
        prm.FirmaMailServer = "webservice"
        ' The server name "webservice" switches to the web service path instead of SMTP.
        Assert.True(New MailConfigurationSMTP(prm).UseWebservice)
        prm.FirmaMailServer = ""
        File.WriteAllText(Umgebung.MyAppPath & "leer.xml", "<root />")
        ' Loads an empty config so no setting supplies a server. An empty FirmaMailServer then
        ' leads to UseOutlook1.
        Assert.Equal("", WinClient.SetCurrentConfigFile("u", Umgebung.MyAppPath & "leer.xml"))
        Assert.True(New MailConfigurationSMTP(prm).UseOutlook1)
    End Sub

    ''' <summary>
    ''' Checks the mail history table: one row per recipient, reading back by case, cutting long
    ''' bodies, and filtering by module and area.
    ''' </summary>
    <Fact>
    Public Sub MailHistory()
        Dim cs = TestDb.NewDb("MailVersand")
        ' Two recipients separated by ";" produce two rows, as the next count shows.
        Assert.Equal("", New MailVersand("a@x;b@y", "me@z", "Verfügung", "Text").CreateDbEintrag("BAKO", "24-1", "?", "u", cs))
        Dim dt = MailVersand.GetItems("BAKO", "24-1", "", cs)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("Verfügung", dt.Rows(0)("Betreff"))
        ' An entry written directly through Item, dated 2020 and with a 3500-character body.
        Dim old As New MailVersand.Item With {.FallID = "24-1", .FallBereich = "BG", .Datum = "01.02.2020", .MailTo = "c@x", .Subject = "alt", .Body = New String("x"c, 3500)}
        Assert.Equal("", old.Save("u", cs))
        Dim its As New MailVersand.Items(True)
        ' The first argument is an SQL WHERE fragment on FALLID.
        its.Read("FALLID='24-1'", "", cs)
        Assert.Equal(3, its.List.Count)
        ' The 2020 entry comes last, after the two from today.
        Assert.Equal("alt", its.List(2).Subject)
        ' The body is read back cut to 3000 characters.
        Assert.Equal(3000, its.List(2).Body.Length)
        ' Rows written under module BAKO read back with FallBereich "BG".
        Assert.Equal("BG", its.List(0).FallBereich)
        ' The same case number under PEKO/VM matches nothing, so GetItems filters by module and
        ' area, not just by case.
        Assert.Equal(0, MailVersand.GetItems("PEKO", "24-1", "VM", cs).Rows.Count)
    End Sub

    ''' <summary>
    ''' Each event gets a fresh GUID as ID1, fixed times 19:00–21:30 and status Reserviert. publish
    ''' sets both Publish and Freigegeben, so False gives an unpublished, unreleased event.
    ''' </summary>
    Private Shared Function NewEvent(title As String, datum As String, Optional publish As Boolean = True) As EventsDB.Item
        Return New EventsDB.Item With {.ID1 = Guid.NewGuid().ToString(), .Title = title, .DatumVon = datum, .ZeitVon = "19:00", .ZeitBis = "21:30",
            .Place = "Saal", .ModuleID = EventsDB.DefModuleIdEvent, .Publish = publish, .Freigegeben = publish, .StatusCd = EventsDB.Status.Reserviert}
    End Function

    ' The event and room tables come from gecko.runtime's catalogue (DataLayerSchema), the others from the library's (Data.DbAll).
    Private Shared Function EventDb() As String
        ' The three library tables come from TestDb. The loop adds the event and room tables,
        ' created for SQL Server from the runtime schema.
        Dim cs = TestDb.NewDb("MyInternCode", "Jumbo", "Adresse"), sql = gecko.runtime.DataLayer.ProviderType.SqlServer
        For Each n In {"Portal_Events", "Portal_EventMembers", "Portal_EventImport", "Portal_EventContacts", "Raum", "RaumBelegt", "RaumMaterialBelegt", "RaumLeistungGebucht", "RaumBelegtGruppen", "Journal"}
            ' Each table's column list is looked up by name, and a creation error fails the test
            ' at once.
            Assert.Equal("", gecko.runtime.DataLayer.DbTableCreate(n, gecko.runtime.DataLayerSchema.DbTableGetColumnList(n, sql), cs, sql))
        Next
        Return cs
    End Function

    ''' <summary>
    ''' Tables shared by the permit, parcel and GWR tests. ParcelAndMailPages adds BauBuilding to
    ''' this list.
    ''' </summary>
    Private Shared ReadOnly BauTables As String() = {"PenKopf", "QmsPendenz", "PenParz", "PenParzGeb", "PenAdr", "Adresse", "MyInternCode", "Parzelle", "Besitzer", "ParzRechte", "Gebaeude", "GebEingang", "Strasse", "Wohnung", "BauPRO", "MailVersand", "HeaderPen", "Stamm", "Mandant"}

    ''' <summary>
    ''' Checks the HTML lists of open permit publications and of due deadlines, and the messages
    ''' shown when nothing qualifies.
    ''' </summary>
    <Fact>
    Public Sub PermitListsAsHtml()
        Dim cs = TestDb.NewDb(BauTables)
        ' Dates are stored as dd.MM.yyyy text. The publication end lies ten days ahead, so both
        ' open cases qualify.
        Dim bis = Date.Today.AddDays(10).ToString("dd.MM.yyyy")
        ' SUMME1 120000 is shown with apostrophe grouping as "120'000".
        TestDb.Exec(cs, "INSERT INTO PenKopf (ID, ZNR, BEZ2, OBJADR, EINGANG, AUFLVON, AUFLBIS, SUMME1, ABSCHLUSS, LC) VALUES ('2026-0001','00','Anbau Garage','Dorfstr. 1','01.03.2026','" & Date.Today.ToString("dd.MM.yyyy") & "','" & bis & "',120000,'N','N')")
        TestDb.Exec(cs, "INSERT INTO PenKopf (ID, ZNR, BEZ2, OBJADR, EINGANG, AUFLBIS, ABSCHLUSS, LC) VALUES ('2026-0002','00','Wintergarten','Bachweg 3','02.03.2026','" & bis & "','N','N')")
        ' The publication end lies in 2025, so this case is left out of the page.
        TestDb.Exec(cs, "INSERT INTO PenKopf (ID, ZNR, BEZ2, AUFLBIS, ABSCHLUSS, LC) VALUES ('2025-0009','00','Abgelaufen','01.01.2025','N','N')")
        Dim r = New CreateHtmlSeite().BauAusschreibungen(New Karteien.Mandant.CurrentParameter(), cs)
        Assert.Equal("", r.ErrorString)
        Assert.EndsWith("Gecko_Baugesuche.htm", r.Url)
        ' The returned path uses backslashes. Turning them into "/" lets File.ReadAllText open it
        ' on any platform.
        Dim html = File.ReadAllText(r.Url.Replace("\", "/"))
        Assert.Contains("Anbau Garage", html)
        Assert.Contains("Wintergarten", html)
        Assert.Contains("120'000", html)
        Assert.DoesNotContain("Abgelaufen", html)
        ' deadlines due within five days, the overdue one marked red
        For Each q In {"q1;2026-0001;" & Date.Today.AddDays(-1).ToString("dd.MM.yyyy"), "q2;2026-0002;" & Date.Today.AddDays(3).ToString("dd.MM.yyyy"), "q3;2026-0002;" & Date.Today.AddDays(30).ToString("dd.MM.yyyy")}
            Dim v = q.Split(";"c)
            ' FRISTSORT holds the same date as yyyy.MM.dd, a form that sorts as text.
            TestDb.Exec(cs, "INSERT INTO QmsPendenz (ID, RESSOURCE, MODUL, BETREFF, FRIST, FRISTSORT, STATUS, GENR, GEZNR, LC) VALUES ('" & v(0) & "','Fristenkontrolle','BAKO','Frist " & v(0) & "','" & v(2) & "','" & CDate(v(2)).ToString("yyyy.MM.dd") & "','N','" & v(1) & "','00','N')")
        Next
        Dim fr = New CreateHtmlSeite().Fristen("BAKO", "", True, New ArrayList(), cs)
        Assert.EndsWith("Gecko_Fristen.htm", fr.Url)
        html = File.ReadAllText(fr.Url.Replace("\", "/"))
        ' Cases are shown as "number ZNR", e.g. "2026-0001 00".
        Assert.Contains("2026-0001 00", html)
        Assert.Contains("2026-0002 00", html)
        Assert.Contains(Date.Today.AddDays(3).ToString("dd.MM.yyyy"), html)
        Assert.DoesNotContain(Date.Today.AddDays(30).ToString("dd.MM.yyyy"), html)
        ' Only yesterday's deadline is overdue, so exactly one red bullet appears.
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(html, "<span class='bulletRed'>").Count)
        ' PEKO has no deadlines, so a message is returned instead of a page.
        Assert.Equal("Keine pendenten Aufgaben und Fristen vorhanden.", New CreateHtmlSeite().Fristen("PEKO", "", True, New ArrayList(), cs).Message)
        TestDb.Exec(cs, "UPDATE PenKopf SET ABSCHLUSS='J'")
        ' With every case closed, the list is empty. A parameter of Nothing is accepted.
        Assert.Equal("Keine Ausschreibungen vorhanden.", New CreateHtmlSeite().BauAusschreibungen(Nothing, cs).Message)
    End Sub

    ''' <summary>
    ''' Checks the parcel sheet (owners, buildings, dwellings, linked cases), the contact sheet's
    ''' quoting of an apostrophe, the mail history page, and a building's projects.
    ''' </summary>
    <Fact>
    Public Sub ParcelAndMailPages()
        Dim cs = TestDb.NewDb(BauTables.Append("BauBuilding").ToArray())
        Assert.True(gecko.Lib.Data.Db.DbFieldAdd("Parzelle", "STANDORT", "Text", 20, cs)) ' added by Data.Update
        ' Parcel 123 at Dorfstrasse 5; the sheet joins BEZ and HAUSNR with a space.
        TestDb.Exec(cs, "INSERT INTO Parzelle (ID, BEZ, HAUSNR, KATASTERWERT, EGRID, LC) VALUES ('123','Dorfstrasse','5',250000,'CH1234','N')")
        For Each o In {"a1;Muster Hans", "a2;Beispiel Eva"}
            TestDb.Exec(cs, "INSERT INTO Adresse (ID, TYP, BEZ, BEZ1, LC) VALUES ('" & o.Split(";"c)(0) & "','P','" & o.Split(";"c)(1) & "','" & o.Split(";"c)(1) & "','N')")
            ' Both addresses own half of parcel 123 (1/2 each).
            TestDb.Exec(cs, "INSERT INTO Besitzer (ID, ID2, ANTEILZAEHLER, ANTEILNENNER, GULTIGBIS, ART, LC) VALUES ('123','" & o.Split(";"c)(0) & "',1,2,'-','GE','N')")
        Next
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, PARZNR, GEBNR, EGID, GBEZ, LC) VALUES ('g1','123','77','999','Wohnhaus','N')")
        TestDb.Exec(cs, "INSERT INTO GebEingang (ID, GEBID, EDID, GEINR, LC) VALUES ('e1','g1','0','5','N')")
        ' The dwelling hangs off building g1 through GEBID and off entrance e1 through EINGID.
        TestDb.Exec(cs, "INSERT INTO Wohnung (ID, GEBID, EINGID, EGID, EDID, EWID, AMTLWHGNR, WAZIM, LC) VALUES ('w1','g1','e1','999','0','1','1.01',4,'N')")
        ' PARZSTR1 = '123' ties the case to the parcel, so "Dachausbau" shows on its sheet.
        TestDb.Exec(cs, "INSERT INTO PenKopf (ID, ZNR, BEZ, PARZSTR1, EINGANG, ABSCHLUSS, LC) VALUES ('2026-0007','00','Dachausbau','123','01.02.2026','N','N')")
        ' With True, the HTML comes back in BodyInnerText. With False (below), it is written to a
        ' file and Url is set.
        Dim r = New CreateHtmlSeite().StammblattParzelle("123", True, cs)
        Assert.Equal("", r.ErrorString)
        Assert.Contains("Dorfstrasse 5", r.BodyInnerText)
        Assert.Contains("CH1234", r.BodyInnerText)
        For Each part In {"Muster Hans", "Beispiel Eva", "<td>77</td><td>999</td>", ">1.01&nbsp;", ">Dachausbau&nbsp;"}
            Assert.Contains(part, r.BodyInnerText)
        Next
        Dim f = New CreateHtmlSeite().StammblattParzelle("123", False, cs)
        Assert.EndsWith("Gecko_StammblattParzelle.htm", f.Url)
        Assert.Contains("<title>gecko.software</title>", File.ReadAllText(f.Url.Replace("\", "/")))
        ' An unknown parcel gives an empty body.
        Assert.Equal("", New CreateHtmlSeite().StammblattParzelle("404", True, cs).BodyInnerText)
        ' the contact sheet (web): an address with an apostrophe stays inside the click handler and shows as typed
        Dim kc = TestDb.NewDb("Adresse", "v_land", "AdrGruppe", "Besitzer", "Parzelle", "PenAdr", "PenKopf", "Bereich", "Pendenz", "PendenzAdr")
        ' The doubled apostrophe is SQL escaping, and the stored street is "Chemin de l'Eglise 3".
        TestDb.Ins(kc, "Adresse", "ID, TYP, BEZ, BEZ1, STRASSE, PLZ, ORT", "'a1','P','Muster Hans','Muster Hans','Chemin de l''Eglise 3','1000','Lausanne'")
        Dim k = New CreateHtmlSeite().StammblattKontakt("a1", New Karteien.Mandant.CurrentParameter(), True, kc)
        Assert.Equal("", k.ErrorString)
        Assert.Contains("onclick='javascript:GoogleShowAddress(&#39;Chemin de l\u0027Eglise 3, 1000 Lausanne&#39;);'>Chemin de l&#39;Eglise 3, 1000 Lausanne</a>", k.BodyInnerText)
        Assert.Equal("", New MailVersand("a@x;b@y", "me@z", "Verfügung", "Text").CreateDbEintrag("BAKO", "24-1", "", "u", cs))
        ' A case written under BAKO is found under area BG, as in MailHistory.
        Dim m = New CreateHtmlSeite().MailVersand("MailVersand", "24-1", "BG", New Karteien.Mandant.CurrentParameter(), cs)
        Assert.Equal("", m.ErrorString)
        Dim html = File.ReadAllText(m.Url.Replace("\", "/"))
        Assert.Contains("a@x", html)
        Assert.Contains("b@y", html)
        ' the building's applications (statistics), newest first
        For Each p In {"2025-0003;Anbau Velounterstand", "2026-0007;Dachausbau Wohnhaus"}
            ' Two projects for building g1. BauBuilding links each case to the building through
            ' GEBID.
            TestDb.Ins(cs, "BauPRO", "FALLID, ZNR, EPROID, PROJBEZ, KONTROLLE", "'" & p.Split(";"c)(0) & "','00','1','" & p.Split(";"c)(1) & "','6702'")
            TestDb.Ins(cs, "BauBuilding", "FALLID, ZNR, GEBID, EGID", "'" & p.Split(";"c)(0) & "','00','g1','999'")
        Next
        Dim v = New CreateHtmlSeite().VerbundeneBauprojekte("g1", New Karteien.Mandant.CurrentParameter(), cs)
        Assert.EndsWith("Gecko_History.htm", v.Url)
        html = File.ReadAllText(v.Url.Replace("\", "/"))
        Assert.Contains("Gebäude-/Assekuranz-Nr. 77", html)
        ' IndexOf > 0 checks that the 2026 project is present, and the comparison checks that it
        ' comes before the 2025 one.
        Assert.True(html.IndexOf("Dachausbau Wohnhaus") > 0 AndAlso html.IndexOf("Dachausbau Wohnhaus") < html.IndexOf("Anbau Velounterstand"))
    End Sub

    ''' <summary>
    ''' Checks CreateTable's HTML for a small DataTable, and the GWR comparison pages for a building
    ''' and a project. Rows there have a label, a gecko value and a GWR value.
    ''' </summary>
    <Fact>
    Public Sub TablesAsHtml()
        Dim dt As New DataTable()
        dt.Columns.Add("NAME") : dt.Columns.Add("BETRAG", GetType(Double))
        dt.Rows.Add("Muster", 1234.5) : dt.Rows.Add("", DBNull.Value)
        Dim t = CreateHtmlSeite.CreateTable(dt)
        Assert.StartsWith("<table", t)
        ' One header row plus two data rows gives three <tr> tags.
        Assert.Equal(3, System.Text.RegularExpressions.Regex.Matches(t, "<tr").Count)
        ' The Double 1234.5 is right-aligned and shown as "1'235", rounded to a whole number with
        ' apostrophe grouping.
        Assert.Contains(" align='right'>1'235</td>", t)
        ' Both an empty string and DBNull give a non-breaking space.
        Assert.Contains(">&nbsp;</td>", t)
        ' GWR comparison: the additional heating system shows its own info source (…_2)
        Dim cs = TestDb.NewDb(BauTables)
        TestDb.Exec(cs, "INSERT INTO Gebaeude (ID, PARZNR, GEBNR, EGID, GBEZ, LC) VALUES ('g1','123','77','999','Wohnhaus','N')")
        Dim gwr As New Karteien.Gebäude.Item() With {.EidgGebIdentifikator = "999", .Bezeichnung = "Haus GWR", .HeizungInformationsQuelle_1 = "Q-EINS", .HeizungInformationsQuelle_2 = "Q-ZWEI"}
        ' The gecko building is matched through EGID 999. The GWR side comes in as a ready-made
        ' item with no entrances.
        Dim r = New CreateHtmlSeite().GwrVergleichBuilding("999", New CreateHtmlSeite.ConvertGwrBuildingToItemResult() With {.Gebäude = gwr, .Eingänge = New List(Of CreateHtmlSeite.ConvertGwrBuildingEntranceToItemResult)}, New Karteien.Mandant.CurrentParameter(), cs)
        Assert.Equal("", r.ErrorString)
        Dim html = File.ReadAllText(r.Url.Replace("\", "/"))
        Assert.Contains("<td>Wohnhaus</td><td>Haus GWR</td>", html)
        ' The section between the two headings belongs to the additional heating system. Its
        ' source cell must hold the second source, not the first.
        Dim extra = html.Substring(html.IndexOf("Zusätzliches Heizsystem"))
        Assert.Contains("<td>Q-ZWEI<br /></td>", extra.Substring(0, extra.IndexOf("Zusätzliches System für Warmwasser")))
        ' a GWR entrance and dwelling without a gecko match keep an empty gecko cell
        Dim ein As New Karteien.GebEingang.Item() With {.EDID = "5", .StrassenameKurz = "Weg", .HausNr = "3", .PostCode = New Karteien.PLZ.PostcodeType() With {.postcodeForAddress = "4500", .nameOfPlace = "Solothurn", .nameOfPlaceLong = "Solothurn"}}
        Dim e = New CreateHtmlSeite.ConvertGwrBuildingEntranceToItemResult() With {.Eingang = ein, .Wohnungen = New List(Of Karteien.Wohnung.Item) From {New Karteien.Wohnung.Item() With {.EWID = "7"}}}
        r = New CreateHtmlSeite().GwrVergleichBuilding("999", New CreateHtmlSeite.ConvertGwrBuildingToItemResult() With {.Gebäude = gwr, .Eingänge = New List(Of CreateHtmlSeite.ConvertGwrBuildingEntranceToItemResult) From {e}}, New Karteien.Mandant.CurrentParameter(), cs)
        html = File.ReadAllText(r.Url.Replace("\", "/"))
        ' The GWR entrance has no gecko match, so the middle cell stays empty. The address is the
        ' short street name plus the house number.
        Assert.Contains("<td>Adresse</td><td></td><td>Weg 3</td>", html)
        Assert.Contains("<td>EWID</td><td></td><td>7</td>", html)
        TestDb.Exec(cs, "INSERT INTO PenKopf (ID, ZNR) VALUES ('24-1','00')")
        TestDb.Exec(cs, "INSERT INTO BauPRO (FALLID, ZNR, EPROID, LC) VALUES ('24-1','00','55','N')")
        ' EPROID 55 leads to case 24-1 through BauPRO. The GWR building 888 has no gecko row, so
        ' again its gecko cell is empty.
        r = New CreateHtmlSeite().GwrVergleichProject("55", New Bau.Statistik8.Projekt.Item() With {.EPROID = "55"}, New List(Of Karteien.Gebäude.Item) From {New Karteien.Gebäude.Item() With {.EidgGebIdentifikator = "888"}}, New Karteien.Mandant.CurrentParameter(), cs)
        Assert.Equal("", r.ErrorString)
        Assert.Contains("<td>EGID</td><td></td><td>888</td>", File.ReadAllText(r.Url.Replace("\", "/")))
        ' Passing Nothing for the GWR data gives this fixed message instead of an exception.
        Assert.Equal("Mind. eine Datenquelle hat den Wert null.", New CreateHtmlSeite().GwrVergleichBuilding("404", Nothing, Nothing, cs).ErrorString)
    End Sub

    ''' <summary>
    ''' Checks saving, reading back, release, date-ordered listing and deletion of events, and the
    ''' refusal to save an event without ID1.
    ''' </summary>
    <Fact>
    Public Sub EventCatalogue()
        Dim cs = EventDb()
        Dim a = NewEvent("Konzert", "01.06.2026", False), b = NewEvent("Lesung", "02.06.2026")
        ' TeilnehmerMax 40 must survive the round trip through the database.
        a.BildName1 = "" : a.TeilnehmerMax = 40
        Assert.Equal("", a.Save("u", cs))
        Assert.Equal("", b.Save("u", cs))
        Dim g = EventsDB.GetItem(a.ID1, cs)
        Assert.Equal("Konzert", g.Title)
        Assert.Equal("19:00", g.ZeitVon)
        Assert.Equal(40, g.TeilnehmerMax)
        Assert.False(g.Freigegeben)
        Assert.Equal("", New EventsDB().SetFreigabe(a.ID1, False, cs))
        Assert.True(EventsDB.GetItem(a.ID1, cs).Freigegeben)
        Dim its As New EventsDB.Items()
        ' DATSORT holds the date as yyyy.MM.dd, so the text comparison and the ORDER BY follow the
        ' calendar: 01.06 comes before 02.06.
        its.Read("Portal_Events.DATSORT>='2026.06.01'", Nothing, "Portal_Events.DATSORT", cs)
        Assert.Equal({"Konzert", "Lesung"}, its.List.Cast(Of EventsDB.Item).Select(Function(x) x.Title).ToArray())
        Assert.True(EventsDB.IsExisting(b.ID1, cs))
        Assert.Equal("", EventsDB.Delete(b.ID1, True, cs))
        Assert.False(EventsDB.IsExisting(b.ID1, cs))
        ' After deletion, GetItem returns Nothing, not an empty item.
        Assert.Null(EventsDB.GetItem(b.ID1, cs))
        Dim noId As New EventsDB.Item With {.Title = "ohne"}
        Assert.StartsWith("Schlüsselwert für ItemID nicht bekannt", noId.Save("u", cs))
    End Sub

    ''' <summary>
    ''' Checks bookings: booked counters on the event, a contact address created per booking,
    ''' remaining places, status change and cancellation.
    ''' </summary>
    <Fact>
    Public Sub EventBookings()
        Dim cs = EventDb()
        Dim e = NewEvent("Führung", "05.06.2026")
        e.TeilnehmerMax = 5
        Assert.Equal("", e.Save("u", cs))
        Assert.True(EventMembersDB.IstVerfügbar(e.ID1, cs))
        Dim m1 As New EventMembersDB.Item With {.EventID = e.ID1, .KontaktNachname = "Muster", .KontaktVorname = "Eva", .TeilnehmerErwachsene = 2}
        Dim m2 As New EventMembersDB.Item With {.EventID = e.ID1, .KontaktNachname = "Beispiel", .TeilnehmerErwachsene = 1, .TeilnehmerKinder = 1}
        ' m1 books 2 adults and m2 books 1 adult and 1 child. Together that is 3 adults and 1
        ' child on the event, as read back below.
        Assert.Equal("", m1.Save(True, "u", cs))
        Assert.Equal("", m2.Save(True, "u", cs))
        Dim ev = EventsDB.GetItem(e.ID1, cs)
        Assert.Equal(3, ev.TeilnehmerGebuchtErwachsene)
        Assert.Equal(1, ev.TeilnehmerGebuchtKinder)
        ' Saving m1 filled KontaktAdressID, and the new address has TYP "R".
        Dim adr = Data.Db.GetDataRow("SELECT TYP, BEZ1 FROM Adresse WHERE ID='" & m1.KontaktAdressID & "'", cs)
        Assert.Equal("R", adr("TYP"))
        Dim its As New EventMembersDB.Items()
        its.Read("Portal_EventMembers.EVENT_ID='" & e.ID1 & "'", "", cs)
        Assert.Equal(2, its.Liste.Count)
        Assert.True(EventMembersDB.KontaktForEventIsExisting(e.ID1, m2.KontaktAdressID, cs))
        Assert.True(EventMembersDB.IstVerfügbar(e.ID1, cs))
        ' 5 places minus 3 adults and 1 child leaves 1. Children count against the maximum, so a
        ' request for 2 gets 1 and the singular message.
        Dim v = EventMembersDB.Verfügbar2(e.ID1, "", 2, cs)
        Assert.Equal(1, v.Verfügbar)
        Assert.Equal("Nur noch 1 Platz verfügbar.", v.Message)
        Assert.Equal("", EventMembersDB.SetStatus(m1.ID, EventMembersDB.StatusCd.Storniert, "u", cs))
        its = New EventMembersDB.Items()
        its.Read("Portal_EventMembers.ItemID='" & m1.ID & "'", "", cs)
        ' Storniert is stored as status -1.
        Assert.Equal(-1, its.Liste(0).Status)
        Assert.Equal("", EventMembersDB.Storniere(m1.ID, e.ID1, "u", cs))
        ' After Storniere, m1's two adults are gone from the event: 3 - 2 = 1.
        Assert.Equal(1, EventsDB.GetItem(e.ID1, cs).TeilnehmerGebuchtErwachsene)
        Assert.Equal("EventID darf nicht Null sein.", New EventMembersDB.Item With {.KontaktNachname = "X"}.Save(True, "u", cs))
    End Sub

    ''' <summary>
    ''' Checks the public and internal ICS files and the programme HTML built from the events in the
    ''' database, and the info monitor page for today.
    ''' </summary>
    <Fact>
    Public Sub ProgrammeAsIcsAndHtml()
        Dim cs = EventDb()
        Dim d = NewDir()
        ' With no events, CreateICS returns this message.
        Assert.Equal("Abfrage enthält keine Resultate.", EventsDB.CreateICS(New vCalendar("a", "A", d), cs))
        Dim a = NewEvent("Konzert", Date.Today.AddDays(10).ToString("dd.MM.yyyy")), b = NewEvent("Lesung", Date.Today.AddDays(20).ToString("dd.MM.yyyy"))
        a.TeilnehmerMax = 50
        Assert.Equal("", a.Save("u", cs))
        Assert.Equal("", b.Save("u", cs))
        Dim c = NewEvent("Intern", Date.Today.AddDays(5).ToString("dd.MM.yyyy"), False)
        Assert.Equal("", c.Save("u", cs))
        ' CreateICS writes events.ics and events_intern.ics into the vCalendar folder.
        Assert.Equal("", EventsDB.CreateICS(New vCalendar("a", "A", d), cs))
        Dim pub = File.ReadAllText(Path.Combine(d, "events.ics")), intern = File.ReadAllText(Path.Combine(d, "events_intern.ics"))
        Assert.Contains("SUMMARY:Konzert", pub)
        Assert.Contains("SUMMARY:Lesung", pub)
        ' The unpublished event appears only in the internal file.
        Assert.DoesNotContain("Intern", pub)
        ' In the internal file, an event with a maximum carries [booked/max] in its summary;
        ' nobody has booked yet, so it reads [0/50].
        Assert.Contains("SUMMARY:Konzert [0/50]", intern)
        Assert.Contains("SUMMARY:Intern", intern)
        Dim html = EventsDB.Spielplan.CreateHtml(cs, EventsDB.Spielplan.TypeOfHtml.Spielplan_1, 30, True)
        Assert.Contains("Konzert", html)
        Assert.Contains("Lesung", html)
        ' the info monitor lists today's public events (late enough not to be over yet)
        Dim heute = NewEvent("Abendtour", Date.Today.ToString("dd.MM.yyyy"))
        heute.ZeitVon = "23:58" : heute.ZeitBis = "23:59"
        Assert.Equal("", heute.Save("u", cs))
        Dim mon = EventsDB.Spielplan.CreateHtmlPageForInfoMonitor(False, "", cs)
        Assert.Contains("<td class='spalte1'>23:58</td><td class='spalte2'>Abendtour</td>", mon)
        ' The event ten days ahead is not listed, so the monitor shows only today's events.
        Assert.DoesNotContain("Konzert", mon)
    End Sub

    ''' <summary>
    ''' Checks the import log: entries per program number, listing, lookup by ID, and deleting a
    ''' program's events together with its log entry.
    ''' </summary>
    <Fact>
    Public Sub EventImportLog()
        Dim cs = EventDb()
        EventsDB.Import.CreateProtokolleintrag("P1", cs)
        EventsDB.Import.CreateProtokolleintrag("P2", cs)
        Dim dt = EventsDB.Import.ToTable(cs)
        Assert.Equal(2, dt.Rows.Count)
        ' BEZ is built as "Import vom " plus today's date. Row 0 is the P1 entry, as the next
        ' lookup shows.
        Assert.Equal("Import vom " & Date.Today.ToString("dd.MM.yyyy"), dt.Rows(0)("BEZ"))
        Dim id = CStr(dt.Rows(0)("ID"))
        Assert.Equal("P1", EventsDB.Import.GetItem(id, cs).ProgrammNr)
        Dim e1 = NewEvent("Import1", "01.07.2026"), e2 = NewEvent("Import2", "02.07.2026")
        e1.ProgrammNr = "P1" : e2.ProgrammNr = "P1"
        Assert.Equal("", e1.Save("u", cs))
        Assert.Equal("", e2.Save("u", cs))
        ' e2 gets a booking, while e1 stays unbooked.
        Assert.Equal("", New EventMembersDB.Item With {.EventID = e2.ID1, .KontaktNachname = "Muster", .TeilnehmerErwachsene = 1}.Save(True, "u", cs))
        ' The P1 log entry and the unbooked e1 are removed. e2 survives because it has a booking.
        Assert.Equal("", EventsDB.Import.Delete(id, "P1", cs))
        Assert.False(EventsDB.IsExisting(e1.ID1, cs))
        Assert.True(EventsDB.IsExisting(e2.ID1, cs))
        Assert.Equal(1, EventsDB.Import.ToTable(cs).Rows.Count)
        ' An empty program number is refused with this message.
        Assert.Equal("PROGRAMMNR nicht definiert", EventsDB.Import.Delete(id, "", cs))
    End Sub

    ''' <summary>
    ''' Checks single-event ICS files for whole days and for hours, distinct UIDs per file, and a
    ''' subscription file built with OpenFile, WriteElement and SaveVCALENDAR.
    ''' </summary>
    <Fact>
    Public Sub CalendarFiles()
        Dim d = NewDir()
        Dim v As New vCalendar("a", "A", d)
        ' The file is named after the title. DTSTART and DTEND are written as given, 20260706 and
        ' 20260711.
        Dim p = v.MakeDayEvent("Ferien", "", New Date(2026, 7, 6), New Date(2026, 7, 11))
        Dim t = File.ReadAllText(p)
        Assert.EndsWith("Ferien.ics", p)
        Assert.Contains("DTSTART;VALUE=DATE:20260706", t)
        Assert.Contains("DTEND;VALUE=DATE:20260711", t)
        ' "8:15" becomes 081500; the hour is padded to two digits.
        t = File.ReadAllText(v.MakeHourEvent("Sitzung", "Saal", New Date(2026, 3, 2), "8:15", "10:00"))
        Assert.Contains("DTSTART:20260302T081500", t)
        Assert.Contains("DTEND:20260302T100000", t)
        ' two appointments made on the same day keep their own UID
        Dim uid = Function(f As String) File.ReadAllLines(f).First(Function(l) l.StartsWith("UID:"))
        Assert.NotEqual(uid(v.MakeHourEvent("Sitzung", "Saal", New Date(2026, 3, 2), "8:15", "10:00")), uid(v.MakeHourEvent("Kommission", "Saal", New Date(2026, 3, 9), "8:15", "10:00")))
        ' a subscription file: all-day (00:01–23:59) and timed entries, closed by SaveVCALENDAR
        Assert.Equal("", v.OpenFile(vCalendar.FileContent.Veranstaltungen, New Date(2026, 1, 1), New Date(2026, 12, 31)))
        ' 00:01–23:59 marks a whole day, so the entry is written with a date-only DTEND of the
        ' next day, 20260802.
        v.WriteElement("e1", "Fest", "Platz", "Zeile1" & Environment.NewLine & "Zeile2", New Date(2026, 8, 1), "00:01", "23:59")
        ' An empty end time makes the entry end at 00:00 of the next day: DTEND 20260602T000000.
        v.WriteElement("e2", "Konzert", "Saal", "", New Date(2026, 6, 1), "19:00", "")
        ' CRLF, a lone CR and a lone LF all become the two-character escape \n in DESCRIPTION.
        v.WriteElement("e3", "Markt", "Platz", "A" & vbCrLf & "B" & vbCr & "C" & vbLf & "D", New Date(2026, 6, 2), "08:00", "12:00")
        Assert.Equal("", v.SaveVCALENDAR())
        t = File.ReadAllText(Path.Combine(d, "events.ics"))
        ' The calendar name combines the title given to the constructor with the kind of content.
        Assert.Contains("X-WR-CALNAME:A - Veranstaltungen", t)
        Assert.Contains("DTEND;VALUE=DATE:20260802", t)
        Assert.Contains("DESCRIPTION:Zeile1\nZeile2", t)
        Assert.Contains("DESCRIPTION:A\nB\nC\nD", t)
        Assert.Contains("DTEND;TZID=Europe/Berlin:20260602T000000", t)
        Assert.EndsWith("END:VCALENDAR", t.TrimEnd())
        ' A vCalendar built without an output folder refuses OpenFile with a message starting
        ' "Ausgabeverzeichnis".
        Assert.StartsWith("Ausgabeverzeichnis", New vCalendar("").OpenFile("x.ics", "X"))
    End Sub

    ''' <summary>
    ''' Checks planner entries: lookup by OutlookID, default end time, deletion by ID and by
    ''' user/date/time, and how an empty series ID is handled.
    ''' </summary>
    <Fact>
    Public Sub PlannerEntries()
        Dim cs = TestDb.NewDb("Jumbo")
        For Each ol In {"X1", "X2"}
            Dim it As New Jumbo.Item With {.UserID = "u1", .Datum = "15.12.2026", .ZeitVon = "08:00", .OutlookID = ol, .SerieID = "S", .Gruppe = Jumbo.GruppenCd.Veranstaltung}
            Assert.Equal("", it.Save("u", cs, False))
        Next
        Dim id = Jumbo.GetID_ByEntryID("X1", cs)
        ' The returned ID is 36 characters long, the length of a GUID with hyphens.
        Assert.Equal(36, id.Length)
        Dim its As New Jumbo.Items()
        its.Read("USER_ID='u1'", "", cs)
        Assert.Equal(2, its.ItemList.Count)
        ' An entry saved without an end time reads back as "00:00".
        Assert.Equal("00:00", its.ItemList(0).ZeitBis)
        Assert.Equal("", Jumbo.Delete(id, cs))
        Assert.Equal("", Jumbo.GetID_ByEntryID("X1", cs))
        Assert.Equal("ID nicht definiert", Jumbo.Delete("", cs))
        ' Deleting by user, date and time also removes X2, which shares all three values with X1.
        Assert.Equal("", Jumbo.Delete("u1", "15.12.2026", "08:00", cs))
        Assert.Equal("", Jumbo.GetID_ByEntryID("X2", cs))
        ' An empty date is refused, so this call deletes nothing.
        Assert.StartsWith("Mind. ein Wert", Jumbo.Delete("u1", "", "08:00", cs))
        ' entries of no series keep their empty series ID
        For Each ol In {"X3", "X4"}
            Assert.Equal("", New Jumbo.Item With {.UserID = "u1", .Datum = "16.12.2026", .ZeitVon = "09:00", .OutlookID = ol}.Save("u", cs, False))
        Next
        ' An empty series ID is refused, so X3 and X4 are not removed as one series.
        Assert.Equal("SERIEID nicht definiert", Jumbo.DeleteSerie("", cs))
        Assert.Equal(36, Jumbo.GetID_ByEntryID("X4", cs).Length)
    End Sub
End Class
