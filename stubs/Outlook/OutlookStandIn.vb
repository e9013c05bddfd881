' STAND-IN for Microsoft Outlook's COM server "Outlook.Application" (not Outlook itself). gecko.lib's
' Outlook.vb creates it late-bound with CreateObject("Outlook.Application"); Mono's Microsoft.VisualBasic
' finds this class by its ProgId attribute in any .dll beside the calling assembly. It holds everything
' in memory, shared by all instances (as one running Outlook is), and has only the members the callers use:
' Application.CreateItem/GetNamespace, NameSpace.CurrentUser/GetDefaultFolder/Folders, Folder.Items/Folders,
' Items.Restrict/Count/Item/For Each, MailItem To/Subject/Body/HTMLBody/Attachments.Add/Send/Display,
' ContactItem and AppointmentItem with Save (how test data gets into the contacts folder and the calendar).
Option Strict Off
Imports System.Collections
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace OutlookStandIn
    <ProgId("Outlook.Application"), ComVisible(True)>
    Public Class Application
        Private Shared ReadOnly _session As New [NameSpace]()

        ''' <summary>
        ''' The type argument is ignored here, while Outlook supports only "MAPI".
        ''' </summary>
        Public Function GetNamespace(type As String) As [NameSpace]
            Return _session
        End Function

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return _session
            End Get
        End Property

        ''' <summary>0 olMailItem, 1 olAppointmentItem, 2 olContactItem.</summary>
        Public Function CreateItem(itemType As Integer) As Object
            Select Case itemType
                Case 0 : Return New MailItem(_session)
                Case 1 : Return New AppointmentItem(_session)
                Case 2 : Return New ContactItem(_session)
            End Select
            ' Outlook also creates other item types, such as 3 for a task; this stub throws for
            ' them.
            Throw New COMException("Der Elementtyp " & itemType & " wird nicht unterstützt.")
        End Function
    End Class

    Public Class Recipient
        Public Property Name As String
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property CurrentUser As New Recipient With {.Name = Environment.UserName}
        ' Outlook's default folder numbers: 5 sent items, 9 calendar, 10 contacts, 13 tasks, 16 drafts.
        Private ReadOnly _default As New Dictionary(Of Integer, Folder)
        Private _stores As Folders

        Public Sub New()
            ' Only these five default folders exist here. GetDefaultFolder(6), the Outlook inbox,
            ' throws in this stub.
            Dim names As New Dictionary(Of Integer, String) From {{5, "Gesendete Elemente"}, {9, "Kalender"}, {10, "Kontakte"}, {13, "Aufgaben"}, {16, "Entwürfe"}}
            Dim mailbox As New Folder("Postfach - " & Environment.UserName)
            For Each kv In names
                Dim f As New Folder(kv.Value)
                _default(kv.Key) = f
                mailbox.Folders.Add(f)
            Next
            _stores = New Folders()
            _stores.Add(mailbox)
        End Sub

        Public Function GetDefaultFolder(folderType As Integer) As Folder
            If Not _default.ContainsKey(folderType) Then Throw New COMException("Der Ordner " & folderType & " existiert nicht.")
            Return _default(folderType)
        End Function

        Public ReadOnly Property Folders As Folders
            Get
                Return _stores
            End Get
        End Property
    End Class

    Public Class Folder
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As New Items()
        Public ReadOnly Property Folders As New Folders()
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Folders
        Implements IEnumerable
        Private ReadOnly _list As New List(Of Folder)
        Friend Sub Add(f As Folder)
            _list.Add(f)
        End Sub
        Default Public ReadOnly Property Item(name As Object) As Folder
            Get
                If TypeOf name Is String Then
                    For Each f In _list
                        If String.Equals(f.Name, CStr(name), StringComparison.OrdinalIgnoreCase) Then Return f
                    Next
                    Throw New COMException("Der Ordner '" & CStr(name) & "' wurde nicht gefunden.")
                End If
                Return _list(CInt(name) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class Items
        Implements IEnumerable
        Private ReadOnly _list As New List(Of Object)
        Friend Sub Add(o As Object)
            SyncLock _list
                _list.Add(o)
            End SyncLock
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        ''' <summary>1-based, as in Outlook.</summary>
        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return _list(index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToArray().GetEnumerator()
        End Function

        ''' <summary>Outlook's Jet filter in the forms the callers build: "[Prop] op 'value'" joined by " And ";
        ''' operators =, &lt;&gt;, &lt;, &lt;=, &gt;, &gt;=; dates compared as dates, text without regard to case.</summary>
        Public Function Restrict(filter As String) As Items
            ' Conditions joined by Or are all required here, since every bracketed condition is
            ' collected and checked as And; Outlook honours Or.
            Dim conds = System.Text.RegularExpressions.Regex.Matches(filter, "\[(\w+)\]\s*(<=|>=|<>|=|<|>)\s*'([^']*)'")
            If conds.Count = 0 Then Throw New COMException("Ungültige Bedingung: " & filter)
            Dim r As New Items()
            For Each o In _list.ToArray()
                Dim ok = True
                For Each m As System.Text.RegularExpressions.Match In conds
                    Dim p = o.GetType().GetProperty(m.Groups(1).Value)
                    If p Is Nothing Then Throw New COMException("Unbekannte Eigenschaft " & m.Groups(1).Value)
                    Dim v = p.GetValue(o, Nothing)
                    Dim c As Integer
                    If TypeOf v Is Date Then
                        c = CDate(v).CompareTo(Date.Parse(m.Groups(3).Value, CultureInfo.GetCultureInfo("de-CH")))
                    Else
                        c = String.Compare(CStr(v), m.Groups(3).Value, StringComparison.CurrentCultureIgnoreCase)
                    End If
                    Select Case m.Groups(2).Value
                        Case "=" : ok = c = 0
                        Case "<>" : ok = c <> 0
                        Case "<" : ok = c < 0
                        Case "<=" : ok = c <= 0
                        Case ">" : ok = c > 0
                        Case ">=" : ok = c >= 0
                    End Select
                    If Not ok Then Exit For
                Next
                If ok Then r.Add(o)
            Next
            Return r
        End Function
    End Class

    Public Class Attachment
        Public Property PathName As String
        Public Property FileName As String
        Public Property Type As Integer
    End Class

    Public Class Attachments
        Implements IEnumerable
        Private ReadOnly _list As New List(Of Attachment)
        Public Function Add(source As String, Optional type As Integer = 1) As Attachment
            If Not IO.File.Exists(source) Then Throw New COMException("Die Datei '" & source & "' wurde nicht gefunden.")
            Dim a As New Attachment With {.PathName = source, .FileName = IO.Path.GetFileName(source), .Type = type}
            _list.Add(a)
            Return a
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Attachment
            Get
                Return _list(index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly _ns As [NameSpace]
        Friend Sub New(ns As [NameSpace])
            _ns = ns
        End Sub
        Public Property [To] As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public ReadOnly Property Attachments As New Attachments()
        Public Property Sent As Boolean
        ''' <summary>Opens the mail for the user: here it is kept among the drafts.</summary>
        Public Sub Display(Optional modal As Object = Nothing)
            ' Outlook's Display opens the item without saving it. Here every call adds the mail to
            ' the drafts again.
            _ns.GetDefaultFolder(16).Items.Add(Me)
        End Sub
        ''' <summary>Sends the mail: here it lands in the sent items; a mail without recipient fails as in Outlook.</summary>
        Public Sub Send()
            If [To].Trim().Length = 0 Then Throw New COMException("Outlook erkennt mindestens einen Namen nicht.")
            Sent = True
            _ns.GetDefaultFolder(5).Items.Add(Me)
        End Sub
    End Class

    Public Class ContactItem
        Private ReadOnly _ns As [NameSpace]
        Friend Sub New(ns As [NameSpace])
            _ns = ns
        End Sub
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property Email1Address As String = ""
        Public ReadOnly Property FullName As String
            Get
                Return (FirstName & " " & LastName).Trim()
            End Get
        End Property
        Public Sub Save()
            _ns.GetDefaultFolder(10).Items.Add(Me)
        End Sub
    End Class

    Public Class AppointmentItem
        Private ReadOnly _ns As [NameSpace]
        Friend Sub New(ns As [NameSpace])
            _ns = ns
        End Sub
        Public Property Subject As String = ""
        Public Property Start As Date
        Public Property [End] As Date
        ''' <summary>
        ''' The EntryID is set when the item is created here, while Outlook assigns it only when the
        ''' item is saved.
        ''' </summary>
        Public Property EntryID As String = Guid.NewGuid().ToString("N")
        Public Sub Save()
            _ns.GetDefaultFolder(9).Items.Add(Me)
        End Sub
    End Class
End Namespace
