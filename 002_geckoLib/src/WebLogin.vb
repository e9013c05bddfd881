''' <summary>
''' This module contains all classes and functions that need a login to the web service (WCF)
''' </summary>
Public Class WebLogin

    ''' <summary>
    ''' Chooses which group of settings Save writes: the web service login or the proxy values.
    ''' </summary>
    Public Enum KindOfLogin
        WebLogin = 0
        Proxy = 1
    End Enum

    ''' <summary>
    ''' Values stored under BfsVersion; None ("0") is the default both here and when reading
    ''' settings.
    ''' </summary>
    Public Structure bfsWebService
        Public Const None = "0"
        Public Const Version2 = "2.1"
        Public Const Version4 = "eCH"
    End Structure
    ''' <summary>
    ''' API is the starting value of _webdienstTechnologie and the fallback when reading
    ''' Webtechnologie.
    ''' </summary>
    Public Structure Webdienste
        Const API = "API"
        Const WCF = "WCF"
        Const ASMX = "SOAP"
    End Structure

    Private _userId As String = ""
    Private _userKennwort As String = ""
    Private _webdienstTechnologie As String = Webdienste.API

    ''' <summary>
    ''' A second login, kept apart from _userId and _userKennwort, together with the chosen
    ''' bfsWebService value.
    ''' </summary>
    Private _userId_Bfs As String = ""
    Private _userKennwort_Bfs As String = ""
    Private _bfsVersionWebService As String = bfsWebService.None
    Private _bfsSaveWebServiceResults As Boolean = False

    ''' <summary>
    ''' Proxy values used by GetProxy; a constructor fills them from the registry, from the database
    ''' settings or from proxyregistration.xml.
    ''' </summary>
    Private _useProxy As Boolean = False
    Private _proxyDomain As String = ""
    Private _proxyUserName As String = ""
    Private _proxyUserKennwort As String = ""
    Private _proxyServerName As String = ""
    Private _proxyPortNr As String = ""
    Private _proxyAdresse As String = ""
    Private _proxyBypassOnLocal As Boolean = False

    ''' <summary>
    ''' An empty connection string sends the constructor to the registry; any other value sends it
    ''' to the database settings.
    ''' </summary>
    Private _connectString As String = ""

    Public Property UserID() As String
        Get
            Return _userId
        End Get
        Set(ByVal Value As String)
            _userId = Value
        End Set
    End Property
    Public Property UserKennwort() As String
        Get
            Return _userKennwort
        End Get
        Set(ByVal Value As String)
            _userKennwort = Value
        End Set
    End Property
    Public Property WebdienstTechnologie() As String
        Get
            Return _webdienstTechnologie
        End Get
        Set(ByVal Value As String)
            _webdienstTechnologie = Value
        End Set
    End Property
    Public Property UserID_Bfs() As String
        Get
            Return _userId_Bfs
        End Get
        Set(ByVal Value As String)
            _userId_Bfs = Value
        End Set
    End Property
    Public Property UserKennwort_Bfs() As String
        Get
            Return _userKennwort_Bfs
        End Get
        Set(ByVal Value As String)
            _userKennwort_Bfs = Value
        End Set
    End Property
    Public Property BfsVersionWebService() As String
        Get
            Return _bfsVersionWebService
        End Get
        Set(ByVal Value As String)
            _bfsVersionWebService = Value
        End Set
    End Property
    ''' <summary>
    ''' Eigenschaft definiert dass die Originale Antwort des Web-Services als Stream gespeichert wird.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public Property BfsSaveWebServiceResults() As Boolean
        Get
            Return _bfsSaveWebServiceResults
        End Get
        Set(value As Boolean)
            _bfsSaveWebServiceResults = value
        End Set
    End Property


    Public Property UseProxy() As Boolean
        Get
            Return _useProxy
        End Get
        Set(ByVal Value As Boolean)
            _useProxy = Value
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return _proxyDomain
        End Get
        Set(ByVal Value As String)
            _proxyDomain = Value
        End Set
    End Property
    Public Property ProxyUserName() As String
        Get
            Return _proxyUserName
        End Get
        Set(ByVal Value As String)
            _proxyUserName = Value
        End Set
    End Property
    Public Property ProxyUserKennwort() As String
        Get
            Return _proxyUserKennwort
        End Get
        Set(ByVal Value As String)
            _proxyUserKennwort = Value
        End Set
    End Property
    Public Property ProxyServerName() As String
        Get
            Return _proxyServerName
        End Get
        Set(ByVal Value As String)
            _proxyServerName = Value
        End Set
    End Property
    Public Property ProxyPortNr() As String
        Get
            Return _proxyPortNr
        End Get
        Set(ByVal Value As String)
            _proxyPortNr = Value
        End Set
    End Property
    Public Property ProxyAdresse() As String
        Get
            Return _proxyAdresse
        End Get
        Set(ByVal Value As String)
            _proxyAdresse = Value
        End Set
    End Property
    Public Property ProxyBypassOnLocal() As Boolean
        Get
            Return _proxyBypassOnLocal
        End Get
        Set(ByVal Value As Boolean)
            _proxyBypassOnLocal = Value
        End Set
    End Property
    ''' <summary>
    ''' Konstruktor für BAKO, EBAU
    ''' </summary>
    ''' <param name="strUserLoginIn">UserID, LogIn</param>
    ''' <param name="connectDatabase">Connection String for database</param>
    ''' <param name="getFromXmlFile">Soll aus der proxyregistration.xml gelesen werden (bei RefreshData?)</param>
    Public Sub New(ByVal strUserLoginIn As String, ByVal connectDatabase As String, ByVal getFromXmlFile As Boolean)
        _connectString = connectDatabase

        Dim strValue As String

        ' Flags are parsed leniently: BfsSaveWsRes counts only when it is "1", and UseProxy and
        ' ProxyBypass count when they equal "true" in any case. Any other text leaves the flag
        ' False. PortNr defaults to "8080", and ProxyUserID defaults to the login passed in.
        If _connectString.Length = 0 Then
            _userId = Runtime.Umgebung.Registry.ReadValue("WebClient", "UserID", String.Empty)
            _userKennwort = Runtime.Umgebung.Registry.ReadValue("WebClient", "UserPW", String.Empty)
            _webdienstTechnologie = Runtime.Umgebung.Registry.ReadValue("WebClient", "Webtechnologie", Webdienste.API)
            _userId_Bfs = Runtime.Umgebung.Registry.ReadValue("WebClient", "UserIdBfs", String.Empty)
            _userKennwort_Bfs = Runtime.Umgebung.Registry.ReadValue("WebClient", "UserPwBfs", String.Empty)
            _bfsVersionWebService = Runtime.Umgebung.Registry.ReadValue("WebClient", "BfsVersion", bfsWebService.None)
            strValue = Runtime.Umgebung.Registry.ReadValue("WebClient", "BfsSaveWsRes", "0")
            If strValue = "1" Then _bfsSaveWebServiceResults = True
            strValue = Runtime.Umgebung.Registry.ReadValue("WebClient", "UseProxy", String.Empty)
            If strValue.ToLower = "true" Then _useProxy = True
            _proxyServerName = Runtime.Umgebung.Registry.ReadValue("WebClient", "ProxyServer", String.Empty)
            _proxyPortNr = Runtime.Umgebung.Registry.ReadValue("WebClient", "PortNr", "8080")
            _proxyUserName = Runtime.Umgebung.Registry.ReadValue("WebClient", "ProxyUserID", strUserLoginIn)
            _proxyUserKennwort = Runtime.Umgebung.Registry.ReadValue("WebClient", "ProxyUserPW", String.Empty)
            _proxyDomain = Runtime.Umgebung.Registry.ReadValue("WebClient", "ProxyDomain", String.Empty)
            _proxyAdresse = Runtime.Umgebung.Registry.ReadValue("WebClient", "ProxyAdresse", String.Empty)
            strValue = Runtime.Umgebung.Registry.ReadValue("WebClient", "ProxyBypass", String.Empty)
            If strValue.ToLower = "true" Then _proxyBypassOnLocal = True
        Else
            ' Web service values are read per user, keyed by strUserLoginIn, with the same names
            ' and defaults as the registry path.
            _userId = Settings.Data.GetValue(strUserLoginIn, "WebClient", "UserID", String.Empty, _connectString)
            _userKennwort = Settings.Data.GetValue(strUserLoginIn, "WebClient", "UserPW", String.Empty, _connectString)
            _webdienstTechnologie = Settings.Data.GetValue(strUserLoginIn, "WebClient", "Webtechnologie", Webdienste.API, _connectString)
            _userId_Bfs = Settings.Data.GetValue(strUserLoginIn, "WebClient", "UserIdBfs", String.Empty, _connectString)
            _userKennwort_Bfs = Settings.Data.GetValue(strUserLoginIn, "WebClient", "UserPwBfs", String.Empty, _connectString)
            _bfsVersionWebService = Settings.Data.GetValue(strUserLoginIn, "WebClient", "BfsVersion", bfsWebService.None, _connectString)
            strValue = Settings.Data.GetValue(strUserLoginIn, "WebClient", "BfsSaveWsRes", "0", _connectString)
            If strValue = "1" Then _bfsSaveWebServiceResults = True
            ' The proxy values first come from the PROXY parameter group loaded through
            ' CurrentParameter. They are kept only if that group enables the proxy.
            Dim cp As Karteien.Mandant.CurrentParameter = New Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.PROXY, _connectString, False)
            _useProxy = cp.Proxy_UseProxy
            _proxyServerName = cp.Proxy_ServerName
            _proxyPortNr = cp.Proxy_PortNr
            _proxyUserName = cp.Proxy_UserName
            _proxyUserKennwort = cp.Proxy_UserKennwort
            _proxyDomain = cp.Proxy_Domain
            _proxyAdresse = cp.Proxy_Adresse
            _proxyBypassOnLocal = cp.Proxy_BypassOnLocal
            ' If the group does not enable a proxy, every proxy field is replaced by the user's
            ' own settings. Those settings can still switch the proxy on, and bypass is reset to
            ' False before it is read.
            If Not cp.Proxy_UseProxy Then
                strValue = Settings.Data.GetValue(strUserLoginIn, "WebClient", "UseProxy", String.Empty, _connectString)
                If strValue.ToLower = "true" Then
                    _useProxy = True
                Else
                    _useProxy = False
                End If
                _proxyServerName = Settings.Data.GetValue(strUserLoginIn, "WebClient", "ProxyServer", String.Empty, _connectString)
                _proxyPortNr = Settings.Data.GetValue(strUserLoginIn, "WebClient", "PortNr", "8080", _connectString)
                _proxyUserName = Settings.Data.GetValue(strUserLoginIn, "WebClient", "ProxyUserID", strUserLoginIn, _connectString)
                _proxyUserKennwort = Settings.Data.GetValue(strUserLoginIn, "WebClient", "ProxyUserPW", String.Empty, _connectString)
                _proxyDomain = Settings.Data.GetValue(strUserLoginIn, "WebClient", "ProxyDomain", String.Empty, _connectString)
                _proxyAdresse = Settings.Data.GetValue(strUserLoginIn, "WebClient", "ProxyAdresse", String.Empty, _connectString)
                _proxyBypassOnLocal = False
                strValue = Settings.Data.GetValue(strUserLoginIn, "WebClient", "ProxyBypass", String.Empty, _connectString)
                If strValue.ToLower = "true" Then
                    _proxyBypassOnLocal = True
                End If
            End If
        End If
        ' The file is read in INI form from section PROXY, even though its name ends in .xml. Its
        ' mere presence sets _useProxy to True. Only non-empty entries override, and domain and
        ' bypass are never taken from it.
        If getFromXmlFile Then
            Dim f As String = Runtime.Umgebung.MyAppPath
            ' Adds a directory separator so the file name is appended to the folder rather than to
            ' its last name part.
            Runtime.gFormat.AddDirSep(f)
            f = f & "proxyregistration.xml"
            If Runtime.Umgebung.FileExists(f) Then
                _useProxy = True
                strValue = Runtime.Umgebung.GetPrivateINIString("PROXY", "UserName", "", f)
                If strValue.Length <> 0 Then
                    _proxyUserName = strValue
                End If
                strValue = Runtime.Umgebung.GetPrivateINIString("PROXY", "UserPWD", "", f)
                If strValue.Length <> 0 Then
                    _proxyUserKennwort = strValue
                End If
                strValue = Runtime.Umgebung.GetPrivateINIString("PROXY", "ServerName", "", f)
                If strValue.Length <> 0 Then
                    _proxyServerName = strValue
                End If
                strValue = Runtime.Umgebung.GetPrivateINIString("PROXY", "PortNr", "", f)
                If strValue.Length <> 0 Then
                    _proxyPortNr = strValue
                End If
                strValue = Runtime.Umgebung.GetPrivateINIString("PROXY", "Adresse", "", f)
                If strValue.Length <> 0 Then
                    _proxyAdresse = strValue
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Konstruktor für Modul ADMIN.EXE; dieses Modul kennt nur LogIns für Weblogin!
    ''' </summary>
    Public Sub New(ByVal connectDatabase As String)
        _connectString = connectDatabase

        Dim cp As Karteien.Mandant.CurrentParameter = New Karteien.Mandant.CurrentParameter(Karteien.Mandant.GruppeCd.PROXY, _connectString, False)
        _useProxy = cp.Proxy_UseProxy
        _proxyServerName = cp.Proxy_ServerName
        _proxyPortNr = cp.Proxy_PortNr
        _proxyUserName = cp.Proxy_UserName
        _proxyUserKennwort = cp.Proxy_UserKennwort
        _proxyDomain = cp.Proxy_Domain
        _proxyAdresse = cp.Proxy_Adresse
        _proxyBypassOnLocal = cp.Proxy_BypassOnLocal

    End Sub
    ''' <summary>
    ''' Leaves every value at its default, for callers that set the properties themselves before
    ''' Save or GetProxy.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Login der Klasse WebLogin speichern.
    ''' </summary>
    ''' <param name="pKindOfLogin">WebLogin oder Proxy</param>
    ''' <param name="benutzerLogin" >Log-In des Aktuellen Benutzers; dass dieser Datensatz in der DB_System >NICHT< ueberschreibt wird geprueft.</param>
    ''' <param name="connectString">Connection-String zur Datenbank</param>
    Public Function Save(ByVal pKindOfLogin As KindOfLogin, ByVal benutzerLogin As String, ByVal connectString As String) As String
        If connectString.Length = 0 Then
            If pKindOfLogin = gecko.lib.WebLogin.KindOfLogin.WebLogin Then
                Runtime.Umgebung.Registry.SetValue("WebClient", "UserID", _userId)
                Runtime.Umgebung.Registry.SetValue("WebClient", "UserPW", _userKennwort)
                Runtime.Umgebung.Registry.SetValue("WebClient", "Webtechnologie", _webdienstTechnologie)
                Runtime.Umgebung.Registry.SetValue("WebClient", "UserIdBfs", _userId_Bfs)
                Runtime.Umgebung.Registry.SetValue("WebClient", "UserPwBfs", _userKennwort_Bfs)
                Runtime.Umgebung.Registry.SetValue("WebClient", "BfsVersion", _bfsVersionWebService.ToString)
                Dim v As String = "0"
                If _bfsSaveWebServiceResults Then v = "1"
                Runtime.Umgebung.Registry.SetValue("WebClient", "BfsSaveWsRes", v)
            ElseIf pKindOfLogin = gecko.lib.WebLogin.KindOfLogin.Proxy Then
                If _useProxy Then
                    Runtime.Umgebung.Registry.SetValue("WebClient", "UseProxy", "True")
                Else
                    Runtime.Umgebung.Registry.SetValue("WebClient", "UseProxy", "False")
                End If
                Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyServer", _proxyServerName)
                Runtime.Umgebung.Registry.SetValue("WebClient", "PortNr", _proxyPortNr)
                Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyUserID", _proxyUserName)
                Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyUserPW", _proxyUserKennwort)
                Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyDomain", _proxyDomain)
                Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyAdresse", _proxyAdresse)
                If _proxyBypassOnLocal Then
                    Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyBypass", "True")
                Else
                    Runtime.Umgebung.Registry.SetValue("WebClient", "ProxyBypass", "False")
                End If
            End If
        Else
            ' Database values are stored under benutzerLogin, so the constructor reads them back
            ' only when given the same login.
            If pKindOfLogin = gecko.lib.WebLogin.KindOfLogin.WebLogin Then
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "UserID", _userId, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "UserPW", _userKennwort, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "Webtechnologie", _webdienstTechnologie, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "UserIdBfs", _userId_Bfs, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "UserPwBfs", _userKennwort_Bfs, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "BfsVersion", _bfsVersionWebService.ToString, connectString)
                Dim v As String = "0"
                If _bfsSaveWebServiceResults Then v = "1"
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "BfsSaveWsRes", v, connectString)
            ElseIf pKindOfLogin = gecko.lib.WebLogin.KindOfLogin.Proxy Then
                If _useProxy Then
                    Settings.Data.WriteValue(benutzerLogin, "WebClient", "UseProxy", "True", connectString)
                Else
                    Settings.Data.WriteValue(benutzerLogin, "WebClient", "UseProxy", "False", connectString)
                End If
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyServer", _proxyServerName, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "PortNr", _proxyPortNr, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyUserID", _proxyUserName, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyUserPW", _proxyUserKennwort, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyDomain", _proxyDomain, connectString)
                Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyAdresse", _proxyAdresse, connectString)
                If _proxyBypassOnLocal Then
                    Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyBypass", "True", connectString)
                Else
                    Settings.Data.WriteValue(benutzerLogin, "WebClient", "ProxyBypass", "False", connectString)
                End If
                ' The database proxy path also writes the PROXY parameter group, which the
                ' database constructor checks first. The registry path does not write it.
                Dim cp As New Karteien.Mandant.CurrentParameter()
                Dim s As String
                cp.Proxy_UseProxy = _useProxy
                cp.Proxy_ServerName = _proxyServerName
                cp.Proxy_PortNr = _proxyPortNr
                cp.Proxy_UserName = _proxyUserName
                cp.Proxy_UserKennwort = _proxyUserKennwort
                cp.Proxy_Domain = _proxyDomain
                cp.Proxy_Adresse = _proxyAdresse
                cp.Proxy_BypassOnLocal = _proxyBypassOnLocal
                s = cp.Save("PROXY", benutzerLogin, connectString)
                ' Returns the group's error only after the per-user values have already been
                ' written.
                If s.Length <> 0 Then Return s
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns Nothing when UseProxy is False, so callers must handle a missing proxy. A stored
    ''' address takes precedence over server name and port.
    ''' </summary>
    Public Shared Function GetProxy(pLoginInfo As WebLogin, Optional pBypassOnLocal As Boolean = False) As System.Net.WebProxy
        Dim proxy As System.Net.WebProxy = Nothing
        If pLoginInfo.UseProxy Then
            If pLoginInfo.ProxyAdresse.Length = 0 Then
                ' The optional argument can only switch bypass on: passing False falls back to the
                ' stored ProxyBypassOnLocal.
                If Not pBypassOnLocal Then pBypassOnLocal = pLoginInfo.ProxyBypassOnLocal
                If Runtime.Check.IsInteger(pLoginInfo.ProxyPortNr) Then
                    proxy = New Net.WebProxy(pLoginInfo.ProxyServerName, CInt(pLoginInfo.ProxyPortNr))
                Else
                    proxy = New Net.WebProxy(pLoginInfo.ProxyServerName)
                End If

                proxy.BypassProxyOnLocal = pBypassOnLocal
            Else
                ' This branch uses the stored bypass setting and ignores pBypassOnLocal.
                proxy = New Net.WebProxy(pLoginInfo.ProxyAdresse, pLoginInfo.ProxyBypassOnLocal)
            End If
            ' Credentials are attached only when a user name or a password is set; the domain is
            ' passed with them unchanged, even when empty.
            If (pLoginInfo.ProxyUserName.Length = 0) And (pLoginInfo.ProxyUserKennwort.Length = 0) Then
            Else
                Dim proxyCredentials As New Net.NetworkCredential(pLoginInfo.ProxyUserName, pLoginInfo.ProxyUserKennwort, pLoginInfo.ProxyDomain)
                proxy.Credentials = proxyCredentials
            End If
        End If
        Return proxy
    End Function
End Class
