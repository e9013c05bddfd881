' Shared helpers for the running application's environment: locating the application folder and
' standard folders, reading settings from an XML config file, and wrapping file and directory
' operations so that failures come back as a Boolean or an error text instead of an exception.
' Every folder in the nested Path class derives from MyAppPath, which is filled lazily from the
' current working directory unless a caller sets it first, so it should be set before any Path
' property is read. Most Path properties first ask GetPrivateINIString for a "SYSTEM" entry and
' only then fall back to folders under Root, the user's documents folder or MyAppPath. The class
' also loads delimited text files into a DataTable and reads and writes per-user registry values.
Option Explicit On
Option Strict On
Imports System.Xml

Namespace Runtime
Public Class Umgebung
#Region "Properties/Variablen"
    ''' <summary>
    ''' Cached application folder; Nothing or empty means the MyAppPath getter still has to fill it.
    ''' </summary>
    Private Shared _mAppPath As String
    ''' <summary>
    ''' Starts empty and is only filled through the MyAppTempPath setter; nothing in this class
    ''' fills it by itself.
    ''' </summary>
    Private Shared _mAppTempPath As String = ""

    ''' <summary>
    ''' MyAppPath des aufrufenden Programms
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property MyAppPath As String
        Get
            'Prüfung, ob MyAppPath erst ermittelt werden muss
            Dim aPruefung As Boolean = False
            ' Both Nothing and an empty string count as not yet determined, so assigning "" is not
            ' the same as resetting through Nothing.
            If _mAppPath Is Nothing Then
                aPruefung = True
            ElseIf _mAppPath.Length = 0 Then
                aPruefung = True
            End If

            If aPruefung = True Then
                'dann MyAppath erzeugen
                Dim aFilename = System.Environment.CurrentDirectory
                Call gFormat.AddDirSep(aFilename)
                _mAppPath = aFilename
            End If

            ' Once filled, the cached value is returned unchanged on every later call.
            Return _mAppPath

        End Get
        Set(ByVal value As String)
            ' The setter guarantees a trailing backslash, so callers can append file names
            ' directly, e.g. "C:\App" is stored as "C:\App\".
            If value.EndsWith("\") = True Then
                _mAppPath = value
            Else
                _mAppPath = value & "\"
            End If

        End Set
    End Property
    ''' <summary>
    ''' Temporärer Pfad (muss von Programm gefüllt werden)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Property MyAppTempPath As String
        Get
            Return _mAppTempPath
        End Get
        Set(ByVal value As String)
            ' Same trailing-backslash rule as MyAppPath, e.g. "D:\Tmp" becomes "D:\Tmp\".
            If value.EndsWith("\") = True Then
                _mAppTempPath = value
            Else
                _mAppTempPath = value & "\"
            End If
        End Set
    End Property
    ''' <summary>
    ''' Username
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property CurrentUserName As String
        Get
            Return Environment.UserName
        End Get
    End Property


    ''' <summary>
    ''' Prüfung, ob eine bestimmte Komponente existiert im MyAppPath-Verzeichnis
    ''' </summary>
    ''' <param name="libName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LibExists(ByVal libName As String) As Boolean
        ' The name is appended straight to MyAppPath with ".dll", e.g. libName "Tools" checks
        ' "<MyAppPath>Tools.dll"; only the application folder is searched.
        Dim aFilename As String = Umgebung.MyAppPath & libName & ".dll"

        If Umgebung.FileExists(aFilename) = True Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Shared Function ConfigExists(ByVal fileName As String, ByVal fileType As String) As Boolean
        ' Builds name.type.config in the application folder, e.g. fileName "MyApp" and fileType
        ' "exe" check "<MyAppPath>MyApp.exe.config".
        Dim aFilename As String = Umgebung.MyAppPath & fileName & "." & fileType & ".config"

        If Umgebung.FileExists(aFilename) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Es wird geprüft, ob das Zieldokument bereits existiert, wenn dann wird als kleine Hilfe "KOPIE von" gesetzt.
    ''' Existiert das von "KOPIE von" gekürzte ebenfalls, dann wird eine fortlaufende Nummer angehangen
    ''' </summary>
    ''' <param name="fileToSave">Muss inkl. Verzeichnis sein</param>
    ''' <remarks></remarks>
    Public Shared Function GetFileToSave(fileToSave As String) As String
        ' A target that does not exist yet is returned unchanged; only a name collision triggers
        ' renaming.
        If FileExists(fileToSave) = False Then
            Return fileToSave
        End If
        'erstellen Dir
        Dim aNewDir As String = Extrakt.FilePath(fileToSave)
        Dim aFileName As String = Extrakt.FileName(fileToSave, True)
        Dim aExtension As String = Extrakt.FileExtension(fileToSave)
        ' Name and extension are joined again with a dot; the extension returned by
        ' Extrakt.FileExtension is used here without a dot.
        Dim aNewFile As String = aFileName & "." & aExtension

        ' If the folder of the target is missing, no numbering is tried and the name is only
        ' prefixed with "Kopie von ".
        If DirectoryExists(aNewDir) = False Then
            Return aNewDir & "Kopie von " & aNewFile
        End If
        'es wird geprüft, ob das zu ersetzende Dokument bereits existiert
        Dim aFiles As String() = System.IO.Directory.GetFiles(aNewDir, aFileName & "*" & aExtension)
        Dim aNr As Integer = aFiles.Length
        ' Counts up until a free name is found, so a gap in the numbering is skipped over rather
        ' than reused.
        While FileExists(aNewDir & aFileName & "(" & aNr.ToString & ")." & aExtension)
            aNr += 1
        End While
        Return aNewDir & aFileName & "(" & aNr.ToString & ")." & aExtension
    End Function
    Public Shared Function GetPrivateINIString(ByVal strCategory As String, ByVal strItem As String, ByVal strDefault As String,
                                               Optional ByVal strFileName As String = "") As String
        Dim aFileName As String = strFileName
        ' With no file given, the current config file of WinClient is used; if that is empty too,
        ' the default is returned without touching the disk.
        If aFileName.Length = 0 Then
            aFileName = WinClient.CurrentConfigFile
        End If
        If aFileName.Length = 0 Then
            Return strDefault
        End If

        Try
            Dim xmlDoc As New System.Xml.XmlDocument 'Create an XML document object
            ' No resolver means no external DTDs or entities are fetched while the document loads.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(aFileName) 'Load the xml file
            Dim aDoc As XmlElement = xmlDoc.DocumentElement
            ' Looks for a child element of the root named after the category whose "id" child
            ' equals strItem, e.g. category "SYSTEM" and item "pPathData" select
            ' SYSTEM[id='pPathData'].
            Dim aNode As XmlNode = aDoc.SelectSingleNode(strCategory & "[id='" & strItem & "']")
            If aNode Is Nothing = False Then
                ' The value is taken from the second child node of the matched element, by
                ' position and not by name, and is trimmed.
                Dim aValue As String = aNode.ChildNodes(1).InnerText.ToString.Trim()
                Return aValue
            Else
                Return strDefault
            End If
        Catch
            ' Any failure (missing file, invalid XML, fewer than two child nodes) falls back to
            ' the default, so callers cannot tell a missing entry from a broken file.
            Return strDefault
        End Try

    End Function
    ''' <summary>
    ''' Rückkehr, ob die Datei existiert; darf nicht Exception werfen
    ''' </summary>
    ''' <param name="vFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FileExists(ByVal vFileName As String) As Boolean
        ' An empty name short-circuits to False before the trimmed path is checked.
        If vFileName.Length = 0 Then
            Return False
        End If
        Try
            ' The name is trimmed before checking, so leading or trailing blanks in the argument
            ' do not matter.
            If System.IO.File.Exists(vFileName.Trim()) = True Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Invalid paths or access problems are reported as "does not exist".
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Löschen von einer Datei; Rückkehr ist der Fehlertext
    ''' </summary>
    ''' <param name="vFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FileDelete(ByVal vFileName As String) As String
        ' An empty name counts as success and returns an empty error text.
        If vFileName.Length = 0 Then
            Return ""
        End If
        Try
            ' File.Delete does not throw for a file that does not exist, so a missing file also
            ' returns "".
            System.IO.File.Delete(vFileName.Trim())
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Löscht alle vorhandenen Dateien und liefert den ersten Fehler zurück.
    ''' </summary>
    ''' <param name="pPath">Verzeichnis die Dateien vorhanden sind</param>
    ''' <returns>Error-Text oder "" wenn alles i.O.</returns>
    Public Shared Function DeleteAllFiles(ByVal pPath As String) As String
        ' Stays empty on success; otherwise holds the message of the first exception.
        Dim sResult As String = ""

        If pPath.Length = 0 Then
            Return ""
        End If

        Try
            ' Only files directly in the folder are listed; subfolders and their contents are not
            ' touched.
            Dim aFiles As String() = System.IO.Directory.GetFiles(pPath, "*.*")
            For Each oFile In aFiles
                ' The first failing delete ends the loop: files before it are gone, files after it
                ' remain.
                System.IO.File.Delete(oFile)
            Next

        Catch ex As Exception
            sResult = ex.Message
        End Try
        Return sResult
    End Function


    ''' <summary>
    ''' Dateikopieren; Rückkehr ist der Fehlertext. Verzeichnis muss evtl. mit "\" aufhören
    ''' </summary>
    ''' <param name="sourceFileName">Source-Path inkl. Dateiname</param>
    ''' <param name="destDirectory">Zielverzeichnis</param>
    ''' <param name="destFileName">falls ein anderer Dateiname vergeben werden soll (.Net Framework Version > 2.0</param>
    ''' <returns>Fehlermeldung</returns>
    ''' <remarks></remarks>
    Public Shared Function FileCopy(ByVal sourceFileName As String, ByVal destDirectory As String, Optional destFileName As String = "") As String
        ' Either argument empty returns "" as if the copy had succeeded.
        If sourceFileName.Length = 0 Or destDirectory.Length = 0 Then
            Return ""
        End If
        Try
            ' Without a new name the source's file name is kept; either way the name is appended
            ' directly to destDirectory, so the folder has to end with a separator.
            If destFileName.Length = 0 Then
                destFileName = destDirectory & Extrakt.FileName(sourceFileName, False)
            Else
                destFileName = destDirectory & destFileName
            End If
            ' An existing target file is overwritten; only the source path is trimmed.
            System.IO.File.Copy(sourceFileName.Trim(), destFileName, True)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Ersetzt eine Dateiendung
    ''' dotx-->docx, dotm-->docx; dot-->doc, xltx-->xlsx, xltm-->xlsx, xlt-->xls
    ''' </summary>
    ''' <param name="sourceFile"></param>
    ''' <returns>kann vollkommen unterschiedlich aussehen</returns>
    Public Shared Function ResolveFileExtension(sourceFile As String) As String
        ' The comparisons below expect the extension without a dot, while the mapped results carry
        ' one, e.g. "brief.dotm" gives ".docx".
        Dim aResult As String = Extrakt.FileExtension(sourceFile)
        If aResult.ToLower = "dotx" Then
            aResult = ".docx"
        ElseIf aResult.ToLower = "dotm" Then
            aResult = ".docx"
        ElseIf aResult.ToLower = "dot" Then
            aResult = ".doc"
        ElseIf aResult.ToLower = "xltx" Then
            aResult = ".xlsx"
        ElseIf aResult.ToLower = "xltm" Then
            aResult = ".xlsx"
        ElseIf aResult.ToLower = "xlt" Then
            aResult = ".xls"
        End If
        ' Extensions not in the list are returned exactly as Extrakt.FileExtension delivered them.
        Return aResult
    End Function

    ''' <summary>
    ''' Prüft, ob ein neues Dokument ableitend von dotx, xltx mit Hilfe des XML-Formates erzeugt werden kann
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateDocumentWithOpenXml(fileName As String, Optional pIsExtension As Boolean = False) As Boolean
        ' With pIsExtension the argument may be a bare extension such as "dotx"; otherwise the
        ' dotted suffix is required, so "report.dotx" is accepted but a name ending in "xdotx"
        ' without a dot is not.
        If pIsExtension = True Then
            ' Only dotx and xltx templates qualify; macro templates (dotm, xltm) and old formats
            ' return False.
            If fileName.ToLower.EndsWith("dotx") = True Or fileName.ToLower.EndsWith("xltx") = True Then
                Return True
            End If
        Else
            If fileName.ToLower.EndsWith(".dotx") = True Or fileName.ToLower.EndsWith(".xltx") = True Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Shared Function FileLastWriteTime(ByVal pFile As String) As String
        Dim sResult As String = ""
        If pFile.Length = 0 Then
            Return ""
        End If
        Try
            ' For a missing file the framework returns its earliest file time in local time, which
            ' equals DateTime.FromFileTime(0), so the comparison below detects that case.
            Dim aDate As Date = System.IO.File.GetLastWriteTime(pFile)
            If aDate <> DateTime.FromFileTime(0) Then
                ' Formatted as two-digit day, two-digit month and four-digit year, separated by
                ' dots.
                sResult = aDate.ToString("dd.MM.yyyy")
            End If
        Catch ex As Exception

        End Try
        Return sResult
    End Function

    Public Shared Function DirectoryExists(ByVal strPath As String) As Boolean
        If strPath.Length = 0 Then
            Return False
        End If
        Try
            ' Invalid paths or access problems end up as False through the Catch.
            Return System.IO.Directory.Exists(strPath)
        Catch
            Return False
        End Try
    End Function
    Public Shared Function CreateDirectory(ByVal strPath As String) As String
        Dim aErr As String = ""
        If strPath.Length = 0 Then
            Return ""
        End If
        Try
            ' Creates all missing parent folders as well and does nothing if the folder already
            ' exists.
            Call System.IO.Directory.CreateDirectory(strPath)
        Catch ex As Exception
            aErr = ex.Message.ToString
        End Try
        Return aErr
    End Function
    Public Shared Function DriveIsExisting(ByVal path As String) As Boolean
        ' Lists all drives known to the system, including ones that are not ready.
        Dim infos = System.IO.DriveInfo.GetDrives()
        For Each info In infos
            ' Only the first character is compared, case-insensitively, so "d:\data" matches a
            ' drive named "D:\".
            If info.Name.Substring(0, 1).ToLower = path.Substring(0, 1).ToLower Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Verzeichnis umbenennen; Rückkehr ist ein NullString oder der Fehlertext
    ''' </summary>
    ''' <param name="strPathOld">alte Pfad</param>
    ''' <param name="strPathNew">neue Pfad; wenn existierend, dann nichts machen</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DirectoryRename(ByVal strPathOld As String, ByVal strPathNew As String) As String
        If strPathOld.Length = 0 Or strPathNew.Length = 0 Then
            Return ""
        End If
        ' An existing target counts as success without moving anything, so the old folder stays
        ' where it was.
        If DirectoryExists(strPathNew) = True Then
            Return ""
        End If

        Try
            System.IO.Directory.Move(strPathOld, strPathNew)
            Return ""
        Catch ex As Exception
            Return ex.Message.ToString
        End Try

    End Function
    ''' <summary>
    ''' Verzeichnis Löschen; Rückkehr ist ein NullString oder der Fehlertext
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DirectoryDelete(ByVal strPath As String) As String
        If strPath.Length = 0 Then
            Return ""
        End If
        ' A missing folder counts as success.
        If DirectoryExists(strPath) = False Then
            Return ""
        End If

        Try
            ' Deletes recursively, including all files and subfolders.
            System.IO.Directory.Delete(strPath, True)
        Catch ex As Exception
            Return ex.Message.ToString
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Prüfung, ob der Windows-User Leserechte hat
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks>dieser Code kann auch z.Zt. für Files, nicht für Verzeichnisse verwendet werden</remarks>
    Public Shared Function HasReadPermission(ByVal path As String) As Boolean
        ' Starts as True: access is only denied if a matching deny rule is found or reading the
        ' rules fails.
        Dim sUsedFlag As Boolean = True
        Try
            Dim typ = GetType(System.Security.Principal.NTAccount)
            ' Explicit and inherited rules are read with account names as identities; the
            ' directory API is used for the given path.
            Dim rule = System.IO.Directory.GetAccessControl(path).GetAccessRules(True, True, typ)
            For Each atom In rule
                Dim rules As System.Security.AccessControl.FileSystemAccessRule =
                    CType(atom, System.Security.AccessControl.FileSystemAccessRule)
                ' Rights are compared for equality with Read, so a rule that combines Read with
                ' other rights does not match this check.
                If rules.FileSystemRights = System.Security.AccessControl.FileSystemRights.Read Then
                    If rules.AccessControlType = System.Security.AccessControl.AccessControlType.Deny Then
                        sUsedFlag = False
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure reading the access rules, e.g. a missing path, is reported as no
            ' permission.
            sUsedFlag = False
        End Try

        Return sUsedFlag
    End Function
    ''' <summary>
    ''' Prüfung, ob der Windows-User Schreibrechte hat
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks>dieser Code kann auch z.Zt. für Files, nicht für Verzeichnisse verwendet werden</remarks>
    Public Shared Function HasWritePermission(ByVal path As String) As Boolean
        ' Same scheme as HasReadPermission: True unless an exact Write deny rule is found or
        ' reading fails.
        Dim sUsedFlag As Boolean = True
        Try
            Dim typ = GetType(System.Security.Principal.NTAccount)
            Dim rule = System.IO.Directory.GetAccessControl(path).GetAccessRules(True, True, typ)
            For Each atom In rule
                Dim rules As System.Security.AccessControl.FileSystemAccessRule =
                    CType(atom, System.Security.AccessControl.FileSystemAccessRule)
                ' Only a rule whose rights are exactly Write matches; combined rights such as
                ' Modify are not counted here.
                If rules.FileSystemRights = System.Security.AccessControl.FileSystemRights.Write Then
                    If rules.AccessControlType = System.Security.AccessControl.AccessControlType.Deny Then
                        sUsedFlag = False
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors while reading the rules are treated as missing write permission.
            sUsedFlag = False
        End Try

        Return sUsedFlag
    End Function

    ''' <summary>
    ''' universelles Dialogfenster zum laden in das Datatable; Fehlerhaftes Datatable kommt als NULL zurück
    ''' </summary>
    ''' <param name="strFileName">Name inkl. Pfad</param>
    ''' <param name="FirstZeileIsHeader">für Spaltebeschriftung</param>
    ''' <param name="strSeparator">normaler Spalten-Separator</param>
    ''' <param name="strTexterkennung">kennzeichnet normale Texte, dann wird Separator etsetzt mit "#"</param>
    ''' <returns>Datatable</returns>
    ''' <remarks>Achtung: viel getestet ist dieser Code nicht</remarks>
    Public Shared Function ReadFromTextFileToDataTable(ByVal strFileName As String, ByVal FirstZeileIsHeader As Boolean, ByVal strSeparator As String, Optional ByVal strTexterkennung As String = "") As System.Data.DataTable
        ' Without an explicit separator the choice follows the file ending: .txt tab, .asc and
        ' .csb comma, everything else semicolon.
        Dim aSeparator As String = ";"
        If strSeparator.Length = 0 Then
            If strFileName.ToLower.EndsWith(".txt") = True Then
                aSeparator = vbTab
            ElseIf strFileName.ToLower.EndsWith(".csv") = True Then
                aSeparator = ";"
            ElseIf strFileName.ToLower.EndsWith(".asc") = True Or strFileName.ToLower.EndsWith(".csb") Then
                aSeparator = ","
            End If
        Else
            ' Only the first character of a given separator is used later when splitting.
            aSeparator = strSeparator
        End If

        Dim aDatatable As New System.Data.DataTable
        Dim aTmpStream As IO.Stream = Nothing
        Try
            ' Opened separately so that Finally can dispose the stream if the StreamReader cannot
            ' be created.
            aTmpStream = IO.File.OpenRead(strFileName)

            Using aStreamReader As IO.StreamReader = New IO.StreamReader(aTmpStream, System.Text.Encoding.Default)
                ' From here the reader owns the stream; clearing the variable keeps Finally from
                ' disposing it a second time.
                aTmpStream = Nothing 'wird dem StreamReader übergeben 

                aStreamReader.BaseStream.Seek(0, IO.SeekOrigin.Begin) 'falls später Buffer verwendet wird

                Dim IsFirstZeile As Boolean = True
                Dim aMaxSpalte As Integer = 0

                'jetzt wird die CSV-Datei gelesen und sie wird in ein Datatable übernommen
                'dafür ist die Zeilenanzahl egal (i.O.)
                While aStreamReader.Peek() > -1
                    ' The line is read without its line break.
                    Dim aInhaltZeile As String = aStreamReader.ReadLine()    'Zeile max. 32k

                    If strTexterkennung.Length <> 0 Then 'bei bekannter Textabgrenzung evtl. Separator 

                        ' Rebuilt character by character; the qualifier characters themselves stay
                        ' in the text.
                        Dim TmpRenderString As String = ""
                        Using sr As System.IO.StringReader = _
                        New System.IO.StringReader(aInhaltZeile)
                            Dim aHebenflag As Boolean = False
                            Do
                                Dim CharacterCode As Integer = sr.Read()
                                If CharacterCode = -1 Then
                                    Exit Do
                                End If
                                Dim CharacterAsString As String = ChrW(CharacterCode)
                                ' Each qualifier toggles the inside-text state, so an odd number
                                ' of qualifiers leaves the rest of the line marked as text.
                                If CharacterAsString = strTexterkennung Then 'Prüfung, ob der Text geöffnet oder geschlossen wird
                                    If aHebenflag = True Then
                                        aHebenflag = False
                                    Else
                                        aHebenflag = True
                                    End If
                                ElseIf CharacterAsString = aSeparator And aHebenflag = True Then 'nur bei Text Eingrenzung
                                    CharacterAsString = CharacterAsString.Replace(aSeparator, "#")
                                End If
                                TmpRenderString &= CharacterAsString
                            Loop
                            ' An empty line leaves the original (also empty) line in place.
                            If TmpRenderString.Length <> 0 Then
                                aInhaltZeile = TmpRenderString
                            End If
                        End Using
                    End If

                    Dim aSpalten As String() = aInhaltZeile.Split(CChar(aSeparator))
                    If IsFirstZeile = True Then
                        ' The column count is fixed by the first line; later lines with more
                        ' fields lose the extra ones, shorter lines leave the missing cells empty.
                        aMaxSpalte = aSpalten.Length - 1
                    End If

                    If FirstZeileIsHeader = True Then 'wenn 1. Zeile = Berscriftung
                        If IsFirstZeile = True Then
                            IsFirstZeile = False
                            For aSp As Integer = 0 To aMaxSpalte
                                ' Header texts are trimmed and used as column names; a duplicate
                                ' name makes Columns.Add throw, and the whole read then returns
                                ' Nothing.
                                aDatatable.Columns.Add(aSpalten(aSp).Trim)
                            Next aSp
                        Else
                            Dim aDTableRow As System.Data.DataRow = aDatatable.NewRow
                            For aSp As Integer = 0 To aMaxSpalte
                                If aSp < aSpalten.Length AndAlso aSpalten(aSp) Is Nothing = False Then
                                    aDTableRow(aSp) = CType(aSpalten(aSp), String).Trim
                                End If
                            Next aSp
                            ' A single empty field, i.e. a blank line, ends the import; further
                            ' lines are not read.
                            If aSpalten.Length = 1 Then
                                If aSpalten(0).Length <> 0 Then
                                    aDatatable.Rows.Add(aDTableRow)
                                Else
                                    Exit While
                                End If

                            Else
                                ' A line whose first two fields are both empty also ends the
                                ' import, e.g. ";;x" stops reading.
                                If aSpalten(0).Length = 0 And aSpalten(1).Length = 0 Then
                                    Exit While
                                Else
                                    aDatatable.Rows.Add(aDTableRow)
                                End If
                            End If
                        End If
                    Else
                        If IsFirstZeile = True Then
                            IsFirstZeile = False
                            For aSp As Integer = 0 To aMaxSpalte
                                ' Without a header the columns are named SPALTE0, SPALTE1 and so
                                ' on, and the first line becomes a data row as well.
                                aDatatable.Columns.Add("SPALTE" & aSp)
                            Next aSp
                        End If
                        Dim aDTableRow As System.Data.DataRow = aDatatable.NewRow
                        For aSp As Integer = 0 To aMaxSpalte
                            If aSp < aSpalten.Length AndAlso aSpalten(aSp) Is Nothing = False Then
                                aDTableRow(aSp) = CType(aSpalten(aSp), String).Trim
                            End If
                        Next aSp
                        If aSpalten.Length = 1 Then
                            If aSpalten(0).Length <> 0 Then
                                aDatatable.Rows.Add(aDTableRow)
                            Else
                                Exit While
                            End If
                        Else
                            If aSpalten(0).Length = 0 And aSpalten(1).Length = 0 Then
                                Exit While
                            Else
                                aDatatable.Rows.Add(aDTableRow)
                            End If
                        End If
                    End If
                End While
            End Using
        Catch ex As Exception
            'Fehlerbehandlung
            Return Nothing
        Finally
            If aTmpStream Is Nothing = False Then
                aTmpStream.Dispose()
                aTmpStream = Nothing
            End If

        End Try

        ' Returns the filled table, or an empty table for an empty file.
        Return aDatatable
    End Function
#End Region

#Region "*Class Path"
    ''' <summary>
    ''' Resolves the standard folders of the application, all derived from MyAppPath, the config
    ''' file or special system folders.
    ''' </summary>
    Public Class Path
        ''' <summary>
        ''' Wurzelverzeichnis
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>in MyAppPath wird nach \bin und \bin32 gesucht</remarks>
        Public Shared ReadOnly Property Root() As String
            Get
                'Der MyAppPath wird hier manions zur Bereinigung sofort gekürzt
                Dim aValue As String = MyAppPath.ToLower
                ' The value is lowercased first, so Root and every folder built from it is
                ' lowercase.
                If aValue.EndsWith("\") Then
                    aValue = aValue.Substring(0, aValue.Length - 1)
                End If
                ' Removes "bin" or "bin32" but keeps the backslash before it, e.g. "C:\App\Bin\"
                ' becomes "c:\app\".
                If aValue.EndsWith("\bin") Then
                    aValue = aValue.Substring(0, aValue.Length - 3)
                ElseIf aValue.EndsWith("\bin32") Then
                    aValue = aValue.Substring(0, aValue.Length - 5)
                End If
                Return aValue
            End Get
        End Property
        ''' <summary>
        ''' Verzeichnis von MyDokument des Users
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Personal() As String
            Get
                ' The user's documents folder as reported by the system.
                Dim aResult As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                Call gFormat.AddDirSep(aResult)
                Return aResult
            End Get
        End Property
        Public Shared ReadOnly Property Temporary() As String
            Get
                Dim aResult As String = System.IO.Path.GetTempPath()
                ' Fallback chain: system temp folder, else the documents folder, and only if that
                ' is missing too, Root & "temp\" when it exists.
                If Umgebung.DirectoryExists(aResult) Then
                    Call gFormat.AddDirSep(aResult)
                Else
                    aResult = Umgebung.Path.Personal
                    If Umgebung.DirectoryExists(aResult) = False Then
                        Dim aDir As String = Umgebung.Path.Root & "temp\"
                        If Umgebung.DirectoryExists(aDir) Then
                            aResult = aDir
                        End If
                    End If
                End If
                Return aResult
            End Get
        End Property
        ''' <summary>
        ''' liefert das Internet-Cache-Verzeichnis
        ''' </summary>
        ''' <returns></returns>
        Public Shared ReadOnly Property TemporaryInternetFiles() As String
            Get
                ' The folder the system reports for the user's internet cache.
                Dim aResult As String = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
                Call gFormat.AddDirSep(aResult)
                Return aResult
            End Get
        End Property
        Public Shared ReadOnly Property Data() As String
            Get
                ' This starting value is overwritten in every branch below.
                Dim aResult As String = MyAppPath
                ' The config entry SYSTEM/pPathData wins; without it Root & "data\" is used if
                ' present, otherwise the documents folder.
                Dim aValue As String = GetPrivateINIString("SYSTEM", "pPathData", String.Empty)
                If aValue.Length = 0 Then
                    aValue = Root & "data\"
                    If DirectoryExists(aValue) Then
                        aResult = aValue
                    Else
                        aResult = Personal
                    End If
                Else
                    aResult = aValue
                End If
                Call gFormat.AddDirSep(aResult)
                Return aResult
            End Get
        End Property
        ''' <summary>
        ''' aus Config holen
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property RptFromConfig() As String
            Get
                Dim aResult As String = MyAppPath
                ' Config entry SYSTEM/pPathRPT first, then Root & "rpt\"; if neither applies the
                ' result is "", which callers must handle.
                Dim aValue As String = GetPrivateINIString("SYSTEM", "pPathRPT", String.Empty)
                If aValue.Length = 0 Then
                    aValue = Root & "rpt\"
                    If DirectoryExists(aValue) Then
                        aResult = aValue
                    Else
                        aResult = ""
                    End If
                Else
                    aResult = aValue
                    Call gFormat.AddDirSep(aResult)
                End If
                Return aResult
            End Get
        End Property
        ''' <summary>
        ''' Web-Verzeichnis bzw. Data of Web-Verzeichnis
        ''' </summary>
        ''' <value></value>
        ''' <returns>immer mit "\" abgeschlossen</returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Web(vDataDir As Boolean) As String
            Get
                ' vDataDir selects the config entry pPathWebData instead of pPathWeb; both fall
                ' back to the documents folder.
                Dim aSection As String = "pPathWeb"
                If vDataDir = True Then
                    aSection = "pPathWebData"
                End If
                Dim sResult As String = ""
                Dim aValue As String = GetPrivateINIString("SYSTEM", aSection, String.Empty)

                If aValue.Length = 0 Then
                    sResult = Personal 'Verzeichnis von MyDokument bzw. benötigte Ressourcen
                Else
                    sResult = aValue
                    Call gFormat.AddDirSep(sResult)
                End If

                Return sResult 'immer mit '\' abgeschlossen
            End Get
        End Property
        ''' <summary>
        ''' Standard-Vorlagenordner (wenn Config nicht existiert, dann MyAppPath
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Vorlagen() As String
            Get
                ' Config entry SYSTEM/pPathVorlagen first, then Root & "Vorlagen\" if it exists,
                ' otherwise the application folder.
                Dim aResult As String = GetPrivateINIString("SYSTEM", "pPathVorlagen", String.Empty)
                If aResult.Length = 0 Then
                    aResult = Root & "Vorlagen\"
                    If DirectoryExists(aResult) = False Then
                        aResult = MyAppPath
                        Call gFormat.AddDirSep(aResult)
                    End If
                Else
                    Call gFormat.AddDirSep(aResult)
                End If
                Return aResult
            End Get
        End Property
        ''' <summary>
        ''' Standard-Vorlagen Datei mit XML-Endung
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property VorlagenXML(Optional pPathAndFileNameDefault As String = "") As String
            Get
                Dim sResult As String = ""
                ' Without an argument this returns the templates folder, resolved as in Vorlagen,
                ' not a file.
                If pPathAndFileNameDefault.Length = 0 Then
                    'Vorlagen-Ordner aus Config auslesen
                    Dim aResult As String = GetPrivateINIString("SYSTEM", "pPathVorlagen", String.Empty)
                    If aResult.Length = 0 Then 'kein Vorlagenverzeichnis in Config
                        aResult = Root & "Vorlagen\"
                        If DirectoryExists(aResult) = False Then
                            aResult = MyAppPath
                            Call gFormat.AddDirSep(aResult)
                        End If
                    Else
                        Call gFormat.AddDirSep(aResult)
                    End If
                    sResult = aResult
                Else
                    'vorhandenes Verzeichnis prüfen, ob es existiert
                    If FileExists(pPathAndFileNameDefault) Then
                        'es stimmt schon so
                        sResult = pPathAndFileNameDefault
                    Else
                        ' A missing file is replaced by a known template from the report folder,
                        ' chosen by a case-insensitive part of the name, e.g.
                        ' "x\Grabblatt_alt.dotx" looks for "grabblatt.dotx" in RptFromConfig.
                        If pPathAndFileNameDefault.ToUpper.Contains("GRABBLATT") Then
                            Dim aRptPath As String = RptFromConfig
                            Dim atmpPath As String = aRptPath & "grabblatt" & ".dotx"
                            If FileExists(atmpPath) = True Then
                                sResult = atmpPath
                            End If
                        ElseIf pPathAndFileNameDefault.ToUpper.Contains("QUITTUNG") Then
                            Dim aRptPath As String = RptFromConfig
                            Dim atmpPath As String = aRptPath & "Quittung.dotx"
                            If FileExists(atmpPath) = True Then
                                sResult = atmpPath
                            End If
                        End If
                    End If
                End If

                ' Returns "" when an argument was given but neither the file nor a matching
                ' template exists.
                Return sResult
            End Get
        End Property
    End Class
#End Region

#Region "*Class Registry"
    ''' <summary>
    ''' nur zum Testen (Shared-Version)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Registry
        ''' <summary>
        ''' Reads a value from a per-user key under Software, built from subZweig; the key is opened
        ''' read-only.
        ''' </summary>
        Public Shared Function ReadValue(subZweig As String, ByVal keyName As String, ByVal defValue As String) As String
            Dim comKey As String = "Software\Gecko\" & subZweig & "\"
            Dim aRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(comKey)
            If aRegKey Is Nothing Then
                Return defValue
            End If

            ' GetValue returns the default for a missing value; Convert.ToString turns non-string
            ' values such as numbers into text.
            Dim aVal = aRegKey.GetValue(keyName, defValue)
            aRegKey.Close()
            If aVal Is Nothing Then
                Return defValue
            End If
            Return Convert.ToString(aVal)
        End Function

        ''' <summary>
        ''' schreibt Registryeinträge in HKEY_CURRENT_USER\Software\Gecko\&lt;subZweig&gt; 
        ''' aktualisiert wenn existiert und legt falls nötig neu an
        ''' </summary>
        ''' <param name="subZweig">Zweig in der Registry für die Softwarevariante</param>
        ''' <param name="keyName">Variablenname</param>
        ''' <param name="value">Wert</param>
        Public Shared Sub SetValue(subZweig As String, ByVal keyName As String, ByVal value As String)
            Dim comKey As String = "Software\Gecko\" & subZweig & "\"

            'open the key with write-access = true
            Dim aRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(comKey, True)
            If aRegKey Is Nothing Then
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(comKey).Close()
                aRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(comKey, True)
            End If
            ' A String argument is stored as a string value; an existing value of the same name is
            ' overwritten.
            aRegKey.SetValue(keyName, value)
            ' Closing releases the key handle after the write.
            aRegKey.Close()
        End Sub
    End Class
#End Region

End Class
End Namespace
