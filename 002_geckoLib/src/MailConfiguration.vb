''' <summary>
''' Resolves SMTP delivery settings and records sent mails in the MailVersand table. The
''' parameter-based constructor of MailConfigurationSMTP tries its sources in order: an
''' smtpRegistration.xml file in the application path, then the company parameters, then the
''' SYSTEM/pSMTP INI entry. It then maps the resulting server name to the UseOutlook1, UseWebservice
''' or UseGeckoMailServer flags. MailVersand holds one outgoing mail and, through CreateDbEintrag,
''' saves one Item row per recipient with Item.Save. GetItems and Items.Read load logged rows back,
''' the latter into an ItemsCollection. All database calls share the SqlServer provider type held in
''' pt.
''' </summary>
Public Class MailConfigurationSMTP

    Private Const cMailHostName As String = "smtp.mailhost.example"
    Private Const cMailLoginName As String = "noreply@mailhost.example"
    Private Const cMailPassword As String = "<PASSWORD>"


    Private mUseOutlook1 As Boolean = False
    Private mUseWebservice As Boolean = False
    Private mUseGeckoMailServer As Boolean = False
    ''' <summary>
    ''' Becomes True when the registration file has no UserName, when the company parameters ask for
    ''' it, or when the SYSTEM INI fallback is used.
    ''' </summary>
    Private mUseDefaultCredentials As Boolean = False
    Private mServerName As String = ""
    ''' <summary>
    ''' Default port; it stays when no source supplies an integer port.
    ''' </summary>
    Private mPortNr As Integer = 25
    Private mUserName As String = ""
    Private mUserPwd As String = ""
    Private mEnableSSL As Boolean = False
    Private mAbsenderEmail As String = ""

    Public ReadOnly Property UseOutlook1() As Boolean
        Get
            Return (mUseOutlook1)
        End Get
    End Property
    Public ReadOnly Property UseGeckoMailServer() As Boolean
        Get
            Return (mUseGeckoMailServer)
        End Get
    End Property
    Public ReadOnly Property UseWebservice() As Boolean
        Get
            Return (mUseWebservice)
        End Get
    End Property

    Public ReadOnly Property UseDefaultCredentials() As Boolean
        Get
            Return (mUseDefaultCredentials)
        End Get
    End Property
    Public ReadOnly Property ServerName() As String
        Get
            Return (mServerName)
        End Get
    End Property
    Public ReadOnly Property PortNr() As Integer
        Get
            Return (mPortNr)
        End Get
    End Property
    Public ReadOnly Property EnableSSL() As Boolean
        Get
            Return (mEnableSSL)
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Return (mUserName)
        End Get
    End Property
    Public ReadOnly Property UserPwd() As String
        Get
            Return (mUserPwd)
        End Get
    End Property
    Public ReadOnly Property AbsenderEmail() As String
        Get
            Return (mAbsenderEmail)
        End Get
    End Property

    ''' <summary>
    ''' Specified if you need to communicate as well (means that IIS uses different credentials then (remote) foxpro desktop...
    ''' Allows direct communication: software -> Firewall -> IIS -> SMTP
    ''' </summary>
    Public Sub New(ByVal pServerName As String, ByVal pUseDefaultCredentials As Boolean)
        ' Only server and credential mode are set here, so the port stays 25 and SSL stays off.
        ' The mode flags stay False because only the parameter constructor maps server names to
        ' them.
        mServerName = pServerName
        mUseDefaultCredentials = pUseDefaultCredentials
    End Sub
    Public Sub New(ByVal pServerName As String, ByVal pUserName As String, ByVal pUserPasswort As String)
        ' Name and password are stored as given, and UseDefaultCredentials stays False. As with
        ' the other explicit constructor, no mode flag is set.
        mServerName = pServerName
        mUserName = pUserName
        mUserPwd = pUserPasswort
    End Sub

    Public Sub New(ByVal pParamsMailServer As gecko.lib.Karteien.Mandant.CurrentParameter)
        Dim vPath As String
        vPath = gecko.lib.Runtime.Umgebung.MyAppPath
        gecko.lib.Runtime.gFormat.AddDirSep(vPath)
        vPath = vPath & "smtpRegistration.xml"

        If gecko.lib.Runtime.Umgebung.FileExists(vPath) Then
            ' The file is read with INI-style section and key lookups under SMTP, even though its
            ' name ends in .xml. If ServerName is missing or empty, no other key is read and the
            ' next source takes over.
            Me.mServerName = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SMTP", "ServerName", "", vPath)
            If Me.mServerName.Length <> 0 Then
                ' The condition is constant True, so this block always runs once a server name was
                ' found.
                If True Then
                    Dim vTmp As String
                    vTmp = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SMTP", "PortNr", "", vPath)
                    ' An empty or non-integer PortNr is ignored and the default 25 remains.
                    If gecko.lib.Runtime.Check.IsInteger(vTmp) Then
                        Me.mPortNr = CInt(vTmp)
                    End If
                    vTmp = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SMTP", "EnableSSL", "", vPath)
                    ' Only the exact text 1 enables SSL; any other value leaves it off.
                    If vTmp = "1" Then
                        Me.mEnableSSL = True
                    End If
                    Me.mUserName = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SMTP", "UserName", "", vPath)
                    ' Without a user name the UserPWD key is never read, and default credentials
                    ' are used instead.
                    If Me.UserName.Length = 0 Then
                        Me.mUseDefaultCredentials = True
                    Else
                        Me.mUserPwd = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SMTP", "UserPWD", "", vPath)
                    End If
                End If ' Support for different ports..
            End If
        End If

        ' The company parameters are used only when the file gave no server name and a parameter
        ' object was passed. They then replace port and SSL outright, e.g. no file,
        ' FirmaMailServer smtp.x and FirmaSmtpPortNr 587 give ServerName smtp.x with PortNr 587.
        If Me.mServerName.Length = 0 And Not pParamsMailServer Is Nothing Then
            'First preference - use the one attached at the company info..
            Me.mServerName = pParamsMailServer.FirmaMailServer
            Me.mPortNr = pParamsMailServer.FirmaSmtpPortNr
            ' The sender address comes only from this source; the file and INI paths leave
            ' AbsenderEmail empty.
            Me.mAbsenderEmail = pParamsMailServer.FirmaMailAbsenderMail
            Me.mEnableSSL = pParamsMailServer.FirmaSmtpEnableSsl

            ' The user name and password are copied only when the parameters do not ask for
            ' default credentials.
            If pParamsMailServer.FirmaSmtpUseDefaultCredentials Then
                Me.mUseDefaultCredentials = True
            Else
                Me.mUserName = pParamsMailServer.FirmaMailServerUserName
                Me.mUserPwd = pParamsMailServer.FirmaMailServerPassword
            End If
        End If

        If Me.mServerName.Length = 0 Then
            ' This is the last source. Default credentials are switched on here even when the INI
            ' lookup also returns nothing.
            Me.mServerName = gecko.lib.Runtime.Umgebung.GetPrivateINIString("SYSTEM", "pSMTP", "", "")
            Me.mUseDefaultCredentials = True
        End If
        ' The mode is chosen from the final server name. An empty name, meaning no source supplied
        ' one, or the first sentinel selects UseOutlook1, and the next two sentinels select
        ' webservice or local mail server mode. Any other host name leaves all three flags False.
        If Me.mServerName.Length = 0 Or Me.mServerName = "outlook" Then
            Me.mUseOutlook1 = True
        ElseIf Me.mServerName = "webservice" Then
            mUseWebservice = True
        ElseIf Me.mServerName = "localhost" Then
            mUseGeckoMailServer = True
        End If
    End Sub
End Class

''' <summary>
''' Holds one outgoing mail (recipients, sender, subject, body and an optional ADRESSID_HW value)
''' and the shared helpers that read and write the MailVersand log table.
''' </summary>
Public Class MailVersand
    Private Const cTableName As String = "MailVersand"


    ''' <summary>
    ''' Returns date, sender, recipient and subject of the logged mails for one case and area,
    ''' newest first by DATSORT. For module BAKO the area is forced to BG, matching what
    ''' CreateDbEintrag stores.
    ''' </summary>
    Public Shared Function GetItems(ByVal modulID As String, ByVal fallID As String, ByVal fallBereichID As String, ByVal connectString As String) As DataTable
        Dim ss As String
        If modulID = "BAKO" Then fallBereichID = "BG"
        ss = "SELECT DATUM AS Datum"
        ss = ss & ", MAILFROM AS Von"
        ss = ss & ", MAILTO AS An"
        ss = ss & ", BETREFF AS Betreff"
        ss = ss & " FROM MailVersand"
        ' Single quotes are doubled so each id stays inside its SQL string literal, e.g. O'X
        ' becomes 'O''X'.
        ss = ss & " WHERE FALLID=" & "'" & fallID.Replace("'", "''") & "'"
        ss = ss & " AND BEREICH=" & "'" & fallBereichID.Replace("'", "''") & "'"
        ss = ss & " ORDER BY DATSORT DESC"

        Dim dt As System.Data.DataTable = Global.gecko.runtime.DataLayer.GetData(ss, Nothing, connectString, pt, "", Nothing)
        Return dt
    End Function


    ''' <summary>
    ''' This provider type is shared by GetItems, Item.Save and Items.Read.
    ''' </summary>
    Private Shared pt As Global.gecko.runtime.DataLayer.ProviderType = Global.gecko.runtime.DataLayer.ProviderType.SqlServer

    Private mMailTo As String = ""
    Private mMailFrom As String = ""
    Private mMailSubject As String = ""
    Private mMailBody As String = ""
    Private mMailBlindCopyTo As String = ""
    Private mHauswartungAdressID As String = ""

    ''' <summary>
    ''' mailTo may hold several addresses joined by the separator that is later passed to
    ''' CreateDbEintrag.
    ''' </summary>
    Public Sub New(ByVal pMailTo As String, ByVal pMailFrom As String, ByVal pMailSubject As String, ByVal pMailBody As String, Optional ByVal hauswartungAdressID As String = "")
        mMailTo = pMailTo
        mMailFrom = pMailFrom
        mMailSubject = pMailSubject
        mMailBody = pMailBody
        mHauswartungAdressID = hauswartungAdressID
    End Sub

    ''' <summary>
    ''' Saves one log row per recipient. It returns the first error message, or the result of the
    ''' last Save when every save succeeds. The area is overridden for BAKO (exact compare) to BG,
    ''' and for appointment and event (compared lower-cased) to RR and EVENT.
    ''' </summary>
    Public Function CreateDbEintrag(pModulID As String, ByVal pFallID As String, ByVal pFallBereich As String, ByVal pUserLogin As String, ByVal connectString As String, Optional ByVal trenn As String = ";") As String
        Dim ss As String = ""
        Dim pEntry As MailVersand.Item
        Dim vMailArray As String()
        Dim i As Integer

        If (pModulID = "BAKO") Then
            pFallBereich = "BG"
        ElseIf (pModulID.ToLower = "appointment") Then
            pFallBereich = "RR"
        ElseIf (pModulID.ToLower = "event") Then
            pFallBereich = "EVENT"
        End If

        'To support multiple mail addresses
        vMailArray = mMailTo.Split(CChar(trenn))
        For i = 0 To vMailArray.Length - 1
            pEntry = New MailVersand.Item
            ' The empty ID and Datum make Save create a fresh GUID and today's date, so each
            ' recipient gets its own row.
            pEntry.ID = ""
            pEntry.FallID = pFallID
            pEntry.FallBereich = pFallBereich
            pEntry.Datum = ""
            pEntry.MailTo = vMailArray(i)
            pEntry.Subject = mMailSubject
            pEntry.MailFrom = mMailFrom
            pEntry.Body = mMailBody
            pEntry.HauswartungAdressID = mHauswartungAdressID
            ss = pEntry.Save(pUserLogin, connectString)
            ' A non-empty message stops the loop, so the recipients after a failed save are not
            ' logged.
            If ss.Length <> 0 Then
                Exit For
            End If
        Next
        Return ss
    End Function
#Region "ItemCollection"

    ''' <summary>
    ''' One row of MailVersand. It is filled either through the setters before Save or from a
    ''' DataRow by CollectData.
    ''' </summary>
    Public Class Item
        Private _id As String = ""
        Private _fallID As String = ""
        Private _bereich As String = ""
        Private _mailTo As String = ""
        Private _mailFrom As String = ""
        Private _subject As String = ""
        Private _body As String = ""
        Private _datum As String = ""
        Private _hauswartungAdressID As String = ""
        ''' <summary>
        ''' These two fields are set only by CollectData and stay Nothing on items built with the
        ''' empty constructor.
        ''' </summary>
        Private _mutiertAm As String
        Private _mutiertDurch As String

        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal Value As String)
                _id = Value
            End Set
        End Property

        Public Property FallID() As String
            Get
                Return _fallID
            End Get
            Set(ByVal Value As String)
                _fallID = Value
            End Set
        End Property

        Public Property FallBereich() As String
            Get
                Return _bereich
            End Get
            Set(ByVal Value As String)
                _bereich = Value
            End Set
        End Property

        Public Property Datum() As String
            Get
                Return _datum
            End Get
            Set(ByVal Value As String)
                _datum = Value
            End Set
        End Property
        Public Property MailTo() As String
            Get
                Return _mailTo
            End Get
            Set(ByVal Value As String)
                _mailTo = Value
            End Set
        End Property
        Public Property MailFrom() As String
            Get
                Return _mailFrom
            End Get
            Set(ByVal Value As String)
                _mailFrom = Value
            End Set
        End Property
        Public Property Subject() As String
            Get
                Return _subject
            End Get
            Set(ByVal Value As String)
                _subject = Value
            End Set
        End Property
        Public Property Body() As String
            Get
                Return _body
            End Get
            Set(ByVal Value As String)
                _body = Value
            End Set
        End Property
        Public Property HauswartungAdressID() As String
            Get
                Return _hauswartungAdressID
            End Get
            Set(ByVal Value As String)
                _hauswartungAdressID = Value
            End Set
        End Property

        Public ReadOnly Property MutiertAm() As String
            Get
                Return _mutiertAm
            End Get
        End Property

        Public ReadOnly Property MutiertDurch() As String
            Get
                Return _mutiertDurch
            End Get
        End Property

        Public Sub New()
        End Sub
        Public Sub New(ByVal dr As DataRow, ByVal collectIdHauswartung As Boolean)
            CollectData(dr, collectIdHauswartung)
        End Sub
        ''' <summary>
        ''' Each listed column must exist in the row, or the DataRow indexer throws. ADRESSID_HW is
        ''' read only when collectIdHauswartung is set, so rows without that column can still be
        ''' loaded.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow, ByVal collectIdHauswartung As Boolean)
            _id = Global.gecko.runtime.Format.ToString(dr.Item("ID"))
            _fallID = Global.gecko.runtime.Format.ToString(dr.Item("FALLID"))
            _bereich = Global.gecko.runtime.Format.ToString(dr.Item("BEREICH"))
            _datum = Global.gecko.runtime.Format.ToString(dr.Item("DATUM"))
            _mailFrom = Global.gecko.runtime.Format.ToString(dr.Item("MAILFROM"))
            _mailTo = Global.gecko.runtime.Format.ToString(dr.Item("MAILTO"))
            _subject = Global.gecko.runtime.Format.ToString(dr.Item("BETREFF"))
            _body = Global.gecko.runtime.Format.ToString(dr.Item("BODY"))
            If collectIdHauswartung Then
                _hauswartungAdressID = Global.gecko.runtime.Format.ToString(dr.Item("ADRESSID_HW"))
            End If

            ' These columns are named through DefTbl and are not in the field list that Save
            ' writes.
            _mutiertAm = Global.gecko.runtime.Format.ToString(dr.Item(DefTbl.MDATUM))
            _mutiertDurch = Global.gecko.runtime.Format.ToString(dr.Item(DefTbl.BENUTZER))
        End Sub


        ''' <summary>
        ''' Inserts or updates the row keyed by ID through UpdateRow and returns its ErrorMessage,
        ''' which CreateDbEintrag treats as failure when non-empty. A new GUID is kept in _id, so a
        ''' second Save on the same item targets the same row.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String
            Dim ss As String
            Dim vFN As String()
            Dim vFV As String()
            Dim vIDFeld As String() = {"ID"}
            Dim vIDValue As String()
            Dim pDbResult As Global.gecko.runtime.DataLayer.DbOperationResult
            Dim vDatum As Date

            If _id.Length = 0 Then
                _id = Global.gecko.runtime.FormatValue.NewGUID
            End If

            ' Datum is stored as dd.MM.yyyy text, and DATSORT gets yyyy.MM.dd so that text order
            ' follows date order, e.g. day 5, month 3 gives 05.03.yyyy and yyyy.03.05. An empty or
            ' invalid Datum becomes today.
            If Not Global.gecko.runtime.Validation.IsDate(_datum) Then
                vDatum = Date.Today
                _datum = vDatum.ToString("dd.MM.yyyy")
            Else
                vDatum = Convert.ToDateTime(_datum)
            End If
            ' The body is cut to its first 3000 characters, and the shortened text also replaces
            ' the item's own Body.
            If _body.Length > 3000 Then
                _body = _body.Substring(0, 3000)
            End If

            vIDValue = New String() {_id}

            ' Both arrays use indices 0 to 7, and names and values must stay at matching
            ' positions.
            ReDim vFN(7)
            ReDim vFV(7)

            vFN(0) = "FALLID"
            vFN(1) = "BEREICH"
            vFN(2) = "DATUM"
            vFN(3) = "DATSORT"
            vFN(4) = "MAILFROM"
            vFN(5) = "MAILTO"
            vFN(6) = "BETREFF"
            vFN(7) = "BODY"

            vFV(0) = _fallID
            vFV(1) = _bereich
            vFV(2) = _datum
            vFV(3) = vDatum.ToString("yyyy.MM.dd")
            vFV(4) = _mailFrom
            vFV(5) = _mailTo
            vFV(6) = _subject
            vFV(7) = _body

            ' ADRESSID_HW is added as a ninth field only when it is set, so an empty value is
            ' never written over a stored one.
            If _hauswartungAdressID.Length <> 0 Then
                ReDim Preserve vFN(8)
                ReDim Preserve vFV(8)

                vFN(8) = "ADRESSID_HW"
                vFV(8) = _hauswartungAdressID
            End If

            pDbResult = Global.gecko.runtime.DataLayer.UpdateRow(MailVersand.cTableName, vIDFeld, vIDValue, vFN, vFV, benutzerID, connectString, pt, False, False)
            ss = pDbResult.ErrorMessage

            Return (ss)
        End Function
    End Class
#End Region


    ''' <summary>
    ''' Loads MailVersand rows into an ItemsCollection. The constructor flag decides, for every row,
    ''' whether ADRESSID_HW is read.
    ''' </summary>
    Public Class Items
        Public Shadows Property List() As MailVersand.ItemsCollection
            Get
                Return (_Items)
            End Get
            Set(ByVal Value As MailVersand.ItemsCollection)
                _Items = Value
            End Set
        End Property
        ''' <summary>
        ''' Created once per Items instance; Read only ever appends to it.
        ''' </summary>
        Private _Items As New MailVersand.ItemsCollection
        Private mCollectIdHauswartung As Boolean = False

        Public Sub New(ByVal collectIdHauswartung As Boolean)
            mCollectIdHauswartung = collectIdHauswartung
        End Sub
        ''' <summary>
        ''' Appends to List without clearing it, so a second call adds the rows again. Both
        ''' expressions are inserted into the SQL text as written. An empty sort falls back to
        ''' DATSORT DESC.
        ''' </summary>
        Sub Read(ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)
            Dim Eintrag As MailVersand.Item
            Dim ss As String
            Dim dr As DataRow

            If sortExpression.Length = 0 Then
                sortExpression = "DATSORT DESC" 'ID hat auch gewisse Bedeutung
            End If
            ' The query selects all columns because CollectData reads every column it needs from
            ' each row by name.
            ss = "SELECT * FROM " & MailVersand.cTableName
            If filterExpression.Length <> 0 Then
                ss = ss & " WHERE " & filterExpression
            End If
            If sortExpression.Length <> 0 Then
                ss = ss & " ORDER BY " & sortExpression
            End If

            Dim DT As System.Data.DataTable = Global.gecko.runtime.DataLayer.GetData(ss, Nothing, connectString, pt, "", Nothing)
            ' A Nothing table leaves List unchanged; otherwise each row becomes an Item through
            ' CollectData.
            If Not DT Is Nothing Then
                For Each dr In DT.Rows
                    Eintrag = New Item(dr, mCollectIdHauswartung)
                    List.Add(Eintrag)
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A typed list over CollectionBase whose indexer casts each stored object to Item. Add is
    ''' Friend, so only code in this assembly, such as Items.Read, can append.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Default Property Item(ByVal index As Integer) As MailVersand.Item
            Get
                Return DirectCast(MyBase.List(index), MailVersand.Item)
            End Get
            Set(ByVal value As MailVersand.Item)
                MyBase.List(index) = value
            End Set
        End Property

        Friend Function Add(ByVal value As MailVersand.Item) As Integer
            Return MyBase.List.Add(value)
        End Function
    End Class


    ''' <summary>
    ''' Column names of the MailVersand table. Dummy is the instance member a Visual Basic structure
    ''' requires, and CollectData uses MDATUM and BENUTZER from here.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID As String = "ID"
        Public Const FALLID As String = "FALLID"
        Public Const BEREICH As String = "BEREICH"
        Public Const DATUM As String = "DATUM"
        Public Const DATSORT As String = "DATSORT"
        Public Const MAILTO As String = "MAILTO"
        Public Const MAILFROM As String = "MAILFROM"
        Public Const BETREFF As String = "BETREFF"
        Public Const BODY As String = "BODY"
        Public Const ADRESSID_HW As String = "ADRESSID_HW"
        Public Const BENUTZER As String = "BENUTZER"
        Public Const MDATUM As String = "MDATUM"
    End Structure
End Class
