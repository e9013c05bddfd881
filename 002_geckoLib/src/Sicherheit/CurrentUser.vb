' Holds the identity of the current user. The constructor settles a login name, first from its
' argument and otherwise from the operating-system user name. When a connection string is given,
' it looks that login up through UsersModel.Users.FindUser and copies the group, role, ID, account
' and display name into private fields. The properties are read-only, so the values are fixed once
' construction ends.
Imports gecko.runtime
Namespace Sicherheit
    ''' <summary>
    ''' Struktur für aktuellen Benutzer
    ''' </summary>
    ''' <remarks>
    ''' gespeicherte Daten:  Portal_Users (ID, BEZ, EMAIL)
    ''' </remarks>
    Public Class CurrentUser
        Private _id As String
        Private _login As String
        Private _name As String
        Private _gruppe As String
        Private _account As String
        Private _roleID As String

        Public ReadOnly Property UserID() As String
            Get
                Return _id
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Login() As String
            Get
                Return _login
            End Get
        End Property
        Public ReadOnly Property Gruppe() As String
            Get
                Return _gruppe
            End Get
        End Property
        ''' <summary>
        ''' RoleId
        ''' </summary>
        Public ReadOnly Property RoleID() As String
            Get
                Return _roleID
            End Get
        End Property
        ''' <summary>
        ''' system account des benutzers
        ''' </summary>
        Public ReadOnly Property Account() As String
            Get
                Return _account
            End Get
        End Property

        ''' <summary>
        ''' Konstr. lesen und einstellen der aktuellen Werte
        ''' </summary>
        ''' <remarks>ruft SetData auf, die die Werte setzen läd</remarks>
        Public Sub New(userLoginName As String, connectString As String)
            ' Nothing becomes an empty string so the Length test cannot fail, and Nothing and
            ' empty both mean "use the logged-on account".
            If userLoginName Is Nothing Then userLoginName = ""
            If userLoginName.Length = 0 Then
                userLoginName = System.Environment.UserName
                If userLoginName Is Nothing Then userLoginName = ""
                ' Only the environment name is cut to 20 characters; a login passed in by the
                ' caller keeps its full length. Example: a 25-character name keeps its first 20
                ' characters, and an empty one becomes "Unknown".
                If userLoginName.Length = 0 Then
                    userLoginName = "Unknown"
                ElseIf userLoginName.Length > 20 Then
                    userLoginName = userLoginName.Substring(0, 20)
                End If
            End If

            Me._login = userLoginName
            ' Every other field starts empty, so its property returns an empty string, not
            ' Nothing, when no lookup runs or no user is found.
            Me._id = String.Empty
            Me._name = String.Empty
            Me._gruppe = String.Empty
            Me._roleID = String.Empty
            Me._account = String.Empty

            ' A null or empty connection string skips the lookup, leaving only Login filled.
            If Not connectString Is Nothing AndAlso connectString.Length <> 0 Then
                Me.SetData(Me._login, connectString)
            End If
        End Sub

        ''' <summary>
        ''' Werte einlesen, durch den aktuellen angegebenen User
        ''' </summary>
        ''' <remarks>
        ''' wird aufgerufen durch Konstruktor
        ''' </remarks>
        Private Sub SetData(userLoginName As String, connectString As String)
            Dim item As UsersModel.Users.Item

            ' The lookup searches by login alone, with the first argument empty, against SQL
            ' Server. A Nothing result keeps the empty defaults.
            item = UsersModel.Users.FindUser("", userLoginName, connectString, DataLayer.ProviderType.SQLSERVER)
            If Not item Is Nothing Then
                Me._gruppe = item.Gruppe
                Me._roleID = item.Role
                Me._id = item.UserID
                Me._account = item.Account
                Me._name = item.Name
            End If
        End Sub
    End Class
End Namespace
