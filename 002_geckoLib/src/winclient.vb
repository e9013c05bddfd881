''' <summary>
''' Shared helpers that locate the client's configuration file and launch external programs.
''' SetCurrentConfigFile picks a path from the given name, a per-user entry in xpath.xml read
''' through VerweisConfigFile, or the default gecko.xml. It follows one pPathConfig redirect and
''' stores the result for CurrentConfigFile, which returns gecko.xml in the application folder until
''' a call succeeds. CreateKonfigurationFile writes that default file. The launch helpers wrap
''' Process.Start and report failure through returned text, where an empty result means success.
''' </summary>
Public Class WinClient
#Region "Config files"
    ''' <summary>
    ''' Stays empty until SetCurrentConfigFile succeeds; only that method assigns it.
    ''' </summary>
    Private Shared _mConfigFile As String = ""
    Public Shared ReadOnly Property CurrentConfigFile As String
        Get
            Dim c As String = _mConfigFile
            ' The fallback is computed on each read and never stored. It is joined by plain
            ' concatenation, with no separator added.
            If c.Length = 0 Then
                c = Runtime.Umgebung.MyAppPath & "gecko.xml"
            End If
            Return c
        End Get
    End Property
    ''' <summary>
    ''' Returns empty text on success and an error message otherwise, so an empty result is the only
    ''' success signal. fileName.Length acts as a condition: any non-empty name is used as given and
    ''' xpath.xml is not consulted.
    ''' </summary>
    Public Shared Function SetCurrentConfigFile(strBenutzerLogin As String, fileName As String) As String
        Dim AppPath As String = Runtime.Umgebung.MyAppPath
        Dim ConfigFile As String = String.Empty
        If fileName.Length Then
            ConfigFile = fileName
        Else
            ' Keine Datei als Argument...
            ConfigFile = AppPath & "gecko.xml"
            Dim VerweisFile As String = AppPath & "xpath.xml"
            ' Without xpath.xml the default gecko.xml stands. With it, a user missing from that
            ' file is an error even if gecko.xml exists.
            If Runtime.Umgebung.FileExists(VerweisFile) Then
                Dim vConfigFile As String = VerweisConfigFile(strBenutzerLogin, VerweisFile)
                If vConfigFile.Length = 0 Then
                    ConfigFile = "Benutzer '" & strBenutzerLogin & "' ist in der Konfigurationsdatei '"
                    ConfigFile &= VerweisFile & "' nicht eingetragen."
                    Return ConfigFile
                End If
                ' Adds .xml only when it is missing, compared case-insensitively: abc becomes
                ' abc.xml, while ABC.XML stays as it is. The name is then taken relative to the
                ' application folder.
                If vConfigFile.ToLower.EndsWith(".xml") Then
                Else
                    vConfigFile = vConfigFile & ".xml"
                End If
                ConfigFile = AppPath & vConfigFile
            End If
        End If
        ' Only one redirect is followed; the pPathConfig value is stored as given and is not
        ' opened for a further redirect.
        If Runtime.Umgebung.FileExists(ConfigFile) Then
            Dim indirectConfig As String = Runtime.Umgebung.GetPrivateINIString(Runtime.gINI.iSYSTEM, Runtime.gINI.pPathConfig1, "", ConfigFile)
            If indirectConfig.Length Then
                ConfigFile = indirectConfig
            End If
        Else
            ConfigFile = "Konfigurationsdatei '" & ConfigFile & "' kann nicht gelesen werden."
            Return ConfigFile
        End If
        _mConfigFile = ConfigFile
        Return String.Empty
    End Function
    ''' <summary>
    ''' Works as a parameterised lookup. It returns the trimmed verweis value of the first row whose
    ''' id equals benutzerID. It returns empty text when the file cannot be read, has no table, or
    ''' has no matching row. An empty fileName falls back to xpath.xml in the application folder.
    ''' </summary>
    Friend Shared ReadOnly Property VerweisConfigFile(benutzerID As String, fileName As String) As String
        Get
            If fileName.Length = 0 Then fileName = Runtime.Umgebung.MyAppPath & "xpath.xml"
            Dim Table As DataTable = Nothing
            Try
                Using sr As System.IO.StreamReader = New System.IO.StreamReader(New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read))
                    Dim ds As New DataSet
                    ds.ReadXml(sr)
                    If ds.Tables.Count > 0 Then Table = ds.Tables(0)
                    ds.Dispose()
                End Using
            Catch ex As Exception
                Return String.Empty
            End Try
            If Table Is Nothing Then
            Else
                ' Single quotes are doubled for the DataTable.Select expression, so an ID a'b
                ' becomes id='a''b' and cannot end the literal early.
                Dim sFilter As String = "id='" & Replace(benutzerID, "'", "''") & "'"
                Dim drfind As DataRow() = Table.Select(sFilter)
                If Not drfind Is Nothing And (drfind.Length > 0) Then
                    Dim drCurr As DataRow = drfind(0)
                    ' Convert.ToString turns a DBNull cell into empty text, which
                    ' SetCurrentConfigFile reports as an unregistered user.
                    Dim r As String = Convert.ToString(drCurr("verweis"))
                    Return r.Trim
                End If
            End If
            Return String.Empty
        End Get

    End Property
    ''' <summary>
    ''' Writes gecko.xml to the application folder with one SYSTEM table of id/value rows: a default
    ''' Jet connection string and a demo licensee entry. Returns empty text or the exception
    ''' message.
    ''' </summary>
    Friend Shared Function CreateKonfigurationFile() As String
        Dim Ergebnis As String
        Dim Dataset As New DataSet("root")
        ' Added under the literal SYSTEM and then fetched by gINI.iSYSTEM; both must stay the same
        ' text, or the lookup finds no table.
        Dataset.Tables.Add("SYSTEM")

        Dim MyTable As New DataTable
        MyTable = Dataset.Tables(Runtime.gINI.iSYSTEM)

        MyTable.Columns.Add("id", Type.GetType("System.String"))
        MyTable.Columns.Add("value", Type.GetType("System.String"))

        Dim dr As DataRow = MyTable.NewRow
        dr(0) = Runtime.gINI.pConnect
        Dim DefaultCon As String = "Provider=Microsoft.Jet.OLEDB.4.0;"
        DefaultCon = DefaultCon & "Data Source = " & Runtime.Umgebung.MyAppPath & "gecko.mdb;User ID = admin;Jet OLEDB:Database Password = <db-password>;"
        dr(1) = DefaultCon
        MyTable.Rows.Add(dr)

        dr = MyTable.NewRow
        dr(0) = Runtime.gINI.pLizenznehmer
        dr(1) = "Mandant *** Demo ***"
        MyTable.Rows.Add(dr)

        Try
            Dataset.WriteXml(Runtime.Umgebung.MyAppPath & "gecko.xml", XmlWriteMode.WriteSchema)
            Ergebnis = String.Empty
        Catch ex As Exception
            Ergebnis = ex.Message.ToString
        Finally
            If Dataset IsNot Nothing Then
                Dataset.Dispose()
            End If
        End Try
        Return Ergebnis
    End Function
#End Region
#Region "Prozess starten"
    ''' <summary>
    ''' Hands the target to the shell, which opens it with the associated program. Only
    ''' Win32Exception is caught, and the ErrorCode in the filter gets the extra no-browser line.
    ''' Other exception types reach the caller.
    ''' </summary>
    Public Shared Function StartBrowser(strTarget As String) As String
        Try
            System.Diagnostics.Process.Start(strTarget)    ' Standard Browser starten...
        Catch err As System.ComponentModel.Win32Exception When err.ErrorCode = -2147467259  ' Kein Browser installiert.
            Dim ErrorInfo As String = "Kein Browser installiert." & System.Environment.NewLine
            ErrorInfo &= err.Message.ToString
            Return ErrorInfo
        Catch err As System.ComponentModel.Win32Exception  ' Siehe Message
            Return err.Message.ToString
        End Try
        Return ""       ' OK...
    End Function
    Friend Shared Function ShowHelp(strTarget As String) As String
        ' Any target starting with http, compared case-insensitively, counts as absolute, which
        ' already covers https. Anything else is appended to UrlHelp(False).
        If strTarget.ToLower.StartsWith("http") Or strTarget.ToLower.StartsWith("https") Then
            ' Absolute Adresse...
        Else
            strTarget = Runtime.myHelp.UrlHelp(False) & strTarget
        End If
        Return StartBrowser(strTarget)
    End Function
    ''' <summary>
    ''' Ohne leaves the verb unset, so the shell's default action runs. Returns empty text or the
    ''' exception message.
    ''' </summary>
    Public Shared Function StartProzess(fileName As String, Optional args As String = "", Optional verb As Verbs = Verbs.Ohne) As String
        Dim ErrorInfo As String
        Try
            Dim myProcess As New System.Diagnostics.Process
            myProcess.StartInfo.FileName = fileName
            myProcess.EnableRaisingEvents = False
            Select Case verb
                Case Verbs.Drucken
                    myProcess.StartInfo.Verb = "Print"
                Case Verbs.Editieren
                    myProcess.StartInfo.Verb = "Edit"
            End Select
            If args.Length Then
                ' Embedded double quotes are removed and the whole text is wrapped in one pair, so
                ' args a "b" c arrives as the single argument "a b c".
                myProcess.StartInfo.Arguments = """" & Replace(args, """", "") & """"
            End If
            myProcess.Start()
            ErrorInfo = ""
        Catch Exc As Exception
            ErrorInfo = Exc.Message.ToString
        End Try
        Return ErrorInfo
    End Function
    ''' <summary>
    ''' Returns two elements, since Dim x(1) gives indices 0 and 1: element 0 holds a user message
    ''' and element 1 the exception text. Both empty means success, and a failed path check fills
    ''' only element 0.
    ''' </summary>
    Public Shared Function StartExplorer(Optional pPath As String = "", Optional pHandleWithStartInfo As Boolean = False, Optional pCheckPath As Boolean = True) As String()
        ' SIEHE FileTools.vb !!! (GoExplorer)
        Dim strResult(1) As String
        strResult(0) = ""
        strResult(1) = ""
        If pPath.Length = 0 Then
            Try
                System.Diagnostics.Process.Start("explorer.exe") ' Explorer, ohne Path starten... Es erscheint aber im Fenster Desktop !!
            Catch exc As Exception
                strResult(0) = "Der Windows Explorer konnte nicht gestartet werden."
                strResult(1) = exc.Message
            End Try
        Else
            If pCheckPath Then   ' Default
                ' mit Dir (VB 6.0) könnte man noch überprüfen, ob das directory überhaupt lesbar ist
                If Runtime.Umgebung.DirectoryExists(pPath) = False Then
                    strResult(0) = "Das Verzeichnis '" & pPath & "' existiert nicht Oder Du hast keine Leseberechtigung."
                    Return strResult
                End If
            End If
            Try
                If pHandleWithStartInfo Then
                    Dim psi As New System.Diagnostics.ProcessStartInfo("explorer.exe")
                    psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
                    psi.Arguments = pPath
                    System.Diagnostics.Process.Start(psi)  ' starte den Windows Explorer in einem neuen Fenster
                Else
                    System.Diagnostics.Process.Start("explorer.exe", pPath)  ' Explorer anzeigen...
                End If
            Catch exc As Exception
                strResult(0) = "Das Verzeichnis kann mit dem Windows Explorer nicht gelesen werden."
                strResult(1) = exc.Message
            End Try
        End If
        Return strResult
    End Function
#End Region
    ''' <summary>
    ''' Ohne is the default value 0 and maps to no verb. Drucken maps to Print and Editieren to Edit
    ''' in StartProzess.
    ''' </summary>
    Public Enum Verbs
        Ohne
        Drucken
        Editieren
    End Enum
End Class
