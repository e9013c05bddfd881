Imports System.ComponentModel

''' <summary>
''' Zugriff auf Outlook (Mail erstellen, Ordner und Kontakte auslesen) über Late Binding
''' </summary>
''' <remarks></remarks>
Public Class Outlook

    ''' <summary>
    ''' These values match FoldersID and are used to choose the filter that ReadFolder builds.
    ''' </summary>
    Private Const m_olFolderCalendar As Integer = 9
    Private Const m_olFolderContacts As Integer = 10
    Private Const m_olFolderTasks As Integer = 13
    ''' <summary>
    ''' Konstanten aus Outlook (Extrahiert)
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure FoldersID
        Public Const Kalender = 9
        Public Const Kontakte As Integer = 10
        Public Const Aufgaben As Integer = 13
        ''' <summary>
        ''' A VB structure needs at least one instance member; this field only satisfies that rule.
        ''' </summary>
        Dim dummy As String
    End Structure

    Private Const m_olMailItem As Integer = 0
    Private Const m_olTaskItem As Integer = 3

    ''' <summary>
    ''' Konstanten aus Outlook (extrahiert)
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure TaskStatus
        Public Const NichtBegonnen As Integer = 0
        Public Const InBearbeitung As Integer = 1
        Public Const Erledigt As Integer = 2
        Dim dummy As String
    End Structure

    ''' <summary>
    ''' Konstanten aus Outlook (extrahiert)
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure TaskWichtigkeit
        Public Const Gering As Integer = 0
        Public Const Normal As Integer = 1
        Public Const Wichtig As Integer = 2
        Dim dummy As String
    End Structure

    ''' <summary>
    ''' Eine Objekt-Referenz auf Outlook-Application
    ''' </summary>
    ''' <remarks>
    ''' Wird beim öffnen der Klasse ermittelt.
    ''' </remarks>
    Private m_application As Object
    ''' <summary>
    ''' Eine Objekt-Referenz auf Outlook-Namespace
    ''' </summary>
    ''' <remarks>
    ''' Wird beim öffnen der Klasse ermittelt
    ''' </remarks>
    Private m_namespace As Object

    Public ReadOnly Property CurrentUserName As String
        Get
            Dim s_tmp As String

            Try
                ' If the namespace is missing or the call fails, the property returns an empty
                ' string instead of throwing.
                s_tmp = m_namespace.CurrentUser.Name()
            Catch
                s_tmp = ""
            End Try
            Return s_tmp
        End Get
    End Property

    Public Sub New()
        ' Eine Referenz auf Outlook erzeugen
        Me.CreateNameSpace()
    End Sub

    ''' <summary>
    ''' Erstellt ein Outlook-Mail in der Standard-Version
    ''' </summary>
    ''' <remarks>
    ''' Erstellt ein Outlook-Mail
    ''' Bsp.: mailtoClick = "mailto:" &amp; strMailTo &amp; "?CC=" &amp; strMailCC &amp; "&amp;SUBJECT= " &amp; WebFunctionSL.Objektbezeichnung &amp; "&amp;Body=" &amp; strMailBodyText
    ''' </remarks>
    Public Sub CreateMail(ByVal strMailTo As String, ByVal strSubject As String, ByVal strBodyNurText As String, ByVal strBodyHTML As String, ByVal strAnhang() As String, ByVal boolDisplayOnly As Boolean)
        ' Without an Outlook instance the call silently does nothing, and no mail is created or
        ' sent.
        If m_application Is Nothing Then
        Else
            Dim ob_Mail As Object
            ob_Mail = m_application.CreateItem(m_olMailItem)
            ob_Mail.To = strMailTo
            ob_Mail.Subject = strSubject

            ' The plain-text body takes precedence and the HTML body is used only when the text is
            ' empty. If both are empty, no body is set. Neither argument may be Nothing, because
            ' .Length is read.
            If strBodyNurText.Length <> 0 Then
                ob_Mail.Body = strBodyNurText
            ElseIf strBodyHTML.Length <> 0 Then
                ob_Mail.HTMLBody = strBodyHTML
            End If

            ''Anhänge hinzufügen?
            If strAnhang Is Nothing = False Then
                ' This value is passed as the Type argument of Attachments.Add for every file.
                Dim x As Integer = 1
                Dim intBoth As Integer = 4  'https://docs.microsoft.com/en-in/dotnet/visual-basic/programming-guide/language-features/objects-and-classes/how-to-handle-optional-arguments
                Dim i As Integer
                For i = 0 To strAnhang.Length - 1
                    Dim str As String = strAnhang(i)
                    ' Empty paths are skipped. A Nothing entry in the array would fail on .Length.
                    If str.Length <> 0 Then
                        ob_Mail.Attachments.Add(str, x)
                    End If
                Next
            End If

            ' Display leaves the mail open for the user to edit. Otherwise the mail is sent at
            ' once and the reference is released.
            If boolDisplayOnly Then
                ob_Mail.Display()
            Else
                ob_Mail.Send()
                ob_Mail = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Liest einen Standardordner aus
    ''' </summary>
    ''' <param name="vFolderID">Typ aus der Outlook-Structure 'FoldersID', zB. Kalender=9, Kontakte=10, Aufgabe=13</param>
    ''' <param name="strFilter">Ein beliebiger Filter (muss dem Outlook-Format entsprechen)</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Es kann auf die Items im Ordner zugegriffen werden:
    ''' 	•	Öffnen: »esvIO.Open(gecko.Outlook.FoldersID.Kontakte)«
    '''	•	Lesen: »While esvIO.ReadNext()
    '''                    esvOutlookItems.Add(esvIO.CurrentItem())
    '''             End While«
    ''' </remarks>
    Public Function ReadFolder(ByVal vFolderID As Integer, ByVal strFilter As String) As Object
        If m_namespace Is Nothing Then
            Return Nothing
        End If

        ' Folder abholen
        Dim objFolder As Object
        objFolder = m_namespace.GetDefaultFolder(vFolderID)

        ' Check
        If objFolder Is Nothing Then
            Return Nothing
        End If

        ' DEFINITION Filter -> DASL
        ' Man addiert in Kontakten selbst ein DASL. Später muss geklärt werden, wie generell ein DASL unterstützt werden könnte
        Dim strOlFilter As String
        Dim colFolderItems As Object

        If strFilter.Length <> 0 Then
            strOlFilter = ""

            If (vFolderID = m_olFolderContacts) Then
                ' The comparison is by text, so filter "M" matches last names from "M" onward,
                ' such as "Meier" and "Zurbriggen".
                strOlFilter = "[LastName] >= '" & strFilter.Replace("'", "''") & "'"
            ElseIf vFolderID = m_olFolderCalendar Then
                Dim s_tmp As String
                ' The upper bound is today in dd.MM.yyyy format, so the calendar range runs from
                ' the filter date up to today.
                s_tmp = Date.Today.ToString("dd.MM.yyyy")
                strOlFilter = "[Start] >= '" & strFilter & "'"
                strOlFilter = strOlFilter & " And [Start] <= '" & s_tmp & "'"

            End If

            colFolderItems = objFolder.Items.Restrict(strOlFilter)
        Else
            colFolderItems = objFolder.items
        End If

        ' Und die Items zurückgeben
        Return colFolderItems
    End Function

    ''' <summary>
    ''' List kontakte aus dem Active-Directory eines internen Users selektiert nach Ordnername aus.
    ''' </summary>
    ''' <param name="strFolderName"></param>
    ''' <param name="strFilter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadKontakteByFolderName(ByVal strFolderName As String, ByVal strFilter As String) As Object
        Dim objFolder As Object

        If m_namespace Is Nothing Then
            Return Nothing
        End If

        ' Folder abholen
        Dim PostDerUserNett As String = "Postfach - " + m_namespace.CurrentUser.Name()
        ' Any failure, such as an unknown folder or an invalid filter, returns Nothing.
        Try
            objFolder = m_namespace.Folders(PostDerUserNett).Folders(strFolderName)

            ' Check
            If objFolder Is Nothing Then
                Return Nothing
            End If

            ' DEFINITION Filter -> DASL
            ' Man addiert in Kontakten selbst ein DASL. Später muss geklärt werden, wie generell ein DASL unterstützt werden könnte
            Dim strOlFilter As String
            Dim colFolderItems As Object

            If strFilter.Length <> 0 Then
                ' The last-name filter is applied whatever the folder contains.
                strOlFilter = "[LastName] >= '" & strFilter.Replace("'", "''") & "'"
                colFolderItems = objFolder.Items.Restrict(strOlFilter)
            Else
                colFolderItems = objFolder.items
            End If

            Return colFolderItems

        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Erstellt einen Namespace
    ''' </summary>
    ''' <remarks>
    ''' Ermittelt in <see cref="m_application"/> die primäre Outlookinstanz und in <see cref="m_namespace"/> deren MAPI-Namespace
    ''' </remarks>
    Private Sub CreateNameSpace()
        Dim objException As System.Exception

        ' Application abholen
        Try
            ' If Outlook cannot be created, both references stay Nothing, and the public members
            ' then return Nothing or do nothing.
            m_application = CreateObject("Outlook.Application")
        Catch objException
            Return
        End Try

        If m_application Is Nothing Then
            Return
        End If

        ' Namespace abholen
        m_namespace = m_application.GetNamespace("mapi")
    End Sub

End Class
