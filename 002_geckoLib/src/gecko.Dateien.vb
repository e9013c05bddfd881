' Writes DataTables to delimited text files and finds, creates and renames the per-case document
' folders of several modules. Folder lookup starts from a module-specific base path in the
' CurrentParameter object. It then appends a year, case, area, register-group or fixed subfolder.
' RenameDokumente calls GetCurrentFallDirectory twice, first without creating the old folder and
' then creating the new one, and hands both paths to Rename, which moves the files. Failures come
' back as message strings, not exceptions: an empty string, or an OperationResult with an empty
' ErrMessage, means success.
Imports System.IO
Imports System.Text

Public Class Dateien
    ''' <summary>
    ''' Pairs a result path in Value with an error text. Callers treat a non-empty ErrMessage as
    ''' failure, and an empty Value with an empty ErrMessage as no folder to work with.
    ''' </summary>
    Public Structure OperationResult
        Public ErrMessage As String
        Public Value As String
    End Structure

    Public Structure OpenStreamWriterResult
        Public ErrMsg As String
        Public StreamWriter As StreamWriter
    End Structure

    ''' <summary>
    ''' Opens the file for overwriting, since append is False, and turns any exception into ErrMsg.
    ''' The caller gets either a writer or a message and must close the writer itself.
    ''' </summary>
    Private Shared Function OpenStreamWriter(pathAndFileName As String, enc As Encoding) As OpenStreamWriterResult
        OpenStreamWriter = New OpenStreamWriterResult
        OpenStreamWriter.ErrMsg = ""
        OpenStreamWriter.StreamWriter = Nothing
        Try
            Dim sw As New StreamWriter(pathAndFileName, False, enc)
            OpenStreamWriter.StreamWriter = sw
        Catch ex As Exception
            OpenStreamWriter.ErrMsg = ex.Message
        End Try
    End Function

    Public Shared Function WriteDataTableToFile(pathAndFileName As String, dt As DataTable, Optional enc As Encoding = Nothing, Optional encloseValues As Boolean = True) As String
        ' UTF8 is the default when no encoding is given.
        If enc Is Nothing Then enc = Encoding.UTF8
        Dim res = OpenStreamWriter(pathAndFileName, enc)
        ' A non-zero message length counts as True here, and the message is handed back as the
        ' function result.
        If res.ErrMsg.Length Then
            If res.StreamWriter IsNot Nothing Then res.StreamWriter.Close()
            Return res.ErrMsg
        Else
            ' Covers the case where no exception was caught yet no writer was set, so the loops
            ' below never see a Nothing writer.
            If (res.ErrMsg.Length = 0 And res.StreamWriter Is Nothing) Then
                Return "Datei '" & pathAndFileName & "' konnte nicht geschrieben werden."
            End If
        End If
        Dim strDel As String = ";"
        ' The extension check ignores case: 'export.TXT' gets tab separators, and every other name
        ' gets semicolons.
        If pathAndFileName.ToLower.EndsWith(".txt") Then strDel = vbTab

        ' The header row holds the bare column names and is never quoted, even when encloseValues
        ' is True.
        Dim zeile As String = ""
        For Each dc As DataColumn In dt.Columns
            zeile &= dc.ColumnName & strDel
        Next
        ' Drops the trailing delimiter; with no columns the header line stays empty.
        If zeile.Length Then zeile = zeile.Substring(0, zeile.Length - 1)
        res.StreamWriter.WriteLine(zeile)

        For Each dr As DataRow In dt.Rows
            zeile = ""
            For i As Integer = 0 To dt.Columns.Count - 1
                If encloseValues Then
                    ' Each value goes through IsVar, is trimmed, has its quotes doubled and is
                    ' wrapped in quotes, so a cell holding x"y is written as "x""y" followed by
                    ' the delimiter.
                    zeile &= """" & CStr(Runtime.Check.IsVar(dr(i))).Trim.Replace("""", """""") & """" & strDel
                Else
                    zeile &= CStr(Runtime.Check.IsVar(dr(i))).Trim & strDel
                End If
            Next
            ' Removes the last delimiter added by the inner loop.
            zeile = zeile.Substring(0, zeile.Length - 1)
            res.StreamWriter.WriteLine(zeile)
        Next
        ' Only the open step is wrapped in Try, so an exception while writing rows reaches the
        ' caller.
        res.StreamWriter.Close()
        Return String.Empty
    End Function

    ''' <summary>
    ''' ermittelt das momentan gültige Dokumentations-Verzeichnis für die aktuelle Karteikarte
    ''' </summary>
    ''' <returns>OperationResult</returns>
    Public Shared Function GetCurrentFallDirectory(modulID As String, fallID As String, registerGruppe As String, areaID As String,
                                           params As Karteien.Mandant.CurrentParameter, createIfNotExisting As Boolean) As OperationResult
        ' The branches below only fill strPath, and the directory checks and creation come
        ' afterwards. An unknown modulID or an empty base path therefore ends with both fields
        ' empty.
        Dim lœsg As New OperationResult With {.ErrMessage = "", .Value = ""}
        Dim strDirDoks As String = ""
        Dim strPath As String = ""
        ' With no base set, BAKO falls back to a Gecko\BG folder under the personal folder. When
        ' its base equals the PEKO base, it uses a BG subfolder so both modules do not share one
        ' root.
        If modulID = "BAKO" Then
            strDirDoks = params.BakoPfadDokumente
            If strDirDoks.Length Then
                strPath = strDirDoks
                If params.PekoPfadDokumente.Length Then
                    If (strPath = params.PekoPfadDokumente) Then
                        Runtime.gFormat.AddDirSep(strDirDoks)
                        strPath = strDirDoks & "BG"
                    End If
                End If
            Else
                strPath = Runtime.Umgebung.Path.Personal & "Gecko\" & "BG"
            End If
        ElseIf modulID = "PEKO" Then
            ' PEKO separates its cases by register group below the base.
            strDirDoks = params.PekoPfadDokumente
            If strDirDoks.Length Then
                Runtime.gFormat.AddDirSep(strDirDoks)
                strPath = strDirDoks & registerGruppe
            End If
        ElseIf modulID = "PROJ" Then
            ' PROJ reuses the PEKO base with a fixed PRJ subfolder.
            strDirDoks = params.PekoPfadDokumente
            If strDirDoks.Length Then
                Runtime.gFormat.AddDirSep(strDirDoks)
                strPath = strDirDoks & "PRJ"
            End If
        ElseIf modulID = "ANBU" Then
            ' ANBU splits by areaID; when it is empty, as RenameDokumente passes it, the base
            ' folder itself is used.
            strDirDoks = params.AnbuPfadDokumente
            If strDirDoks.Length Then
                Runtime.gFormat.AddDirSep(strDirDoks)
                strPath = strDirDoks & areaID
            End If
        ElseIf modulID = "QMS" Then
            ' QMS puts each case folder directly under the general document path.
            strDirDoks = params.PathDokumente
            If strDirDoks.Length Then
                Runtime.gFormat.AddDirSep(strDirDoks)
                strPath = strDirDoks & fallID
            End If
        ElseIf modulID = "RES" Or modulID = "RAPP" Then
            ' RES and RAPP use the base folder as it is; the case ID plays no part here.
            strDirDoks = params.RappPfadDokumente
            If strDirDoks.Length Then
                Runtime.gFormat.AddDirSep(strDirDoks)
                strPath = strDirDoks
            End If
        End If
        Dim err As String = ""
        If strPath.Length = 0 Then
            '... mit leerem Rückgabewert
        Else
            Runtime.gFormat.AddDirSep(strPath)
            ' For BAKO and PEKO, a case ID gets a year folder only if it has at least four
            ' characters, is not a Long and contains a hyphen, and its first four characters form
            ' a valid date with the 01.01. prefix. Any other ID lands directly under the base, so
            ' 'X-1', being shorter than four characters, gives base\X-1.
            If modulID = "BAKO" Or modulID = "PEKO" Then
                '... kein breite Verzeichnis-Struktur (Trennung nach Jahres-Verzeichnis)
                Dim tempPath As String = strPath
                Dim strPathFall As String = ""
                If fallID.Length >= 4 Then         ' auf vorangestellte Jahreszahl prüfen
                    ' wenn fallID eine Long-Zahl ist (d.h. lfd.Nr. der CDbKartei). bei SQLite nicht vorhanden (nur gecko.id als Date-Stempel yymmddHHmmss
                    If Runtime.Check.IsLong(fallID) Then
                        '... weiter ohne Jahresverzeichnis
                    ElseIf fallID.Contains("-") Then
                        Dim strJahr As String = fallID.Substring(0, 4)
                        If Runtime.Check.IsDate("01.01." & strJahr) Then
                            '... gültiges Jahr: Fallverzeichnis im Jahresverzeichnis
                            strPathFall = tempPath & strJahr & "\" & fallID
                            If Not Runtime.Umgebung.DirectoryExists(strPathFall) Then
                                ' The folder is created only when asked. With createIfNotExisting
                                ' False the path is returned even if it does not exist, and err
                                ' stays empty.
                                If createIfNotExisting Then err = Runtime.Umgebung.CreateDirectory(strPathFall)
                            End If
                            lœsg.ErrMessage = err
                            lœsg.Value = strPathFall
                            ' Returns early so the flat case folder below is not computed as well.
                            Return lœsg
                        End If
                    End If
                End If
                strPathFall = tempPath & fallID
                '... legt das Verzeichnis für Abrechnungsdateien (post scripta) an 
                If Not Runtime.Umgebung.DirectoryExists(strPathFall) Then
                    If createIfNotExisting Then err = Runtime.Umgebung.CreateDirectory(strPathFall)
                End If
                lœsg.ErrMessage = err
                lœsg.Value = strPathFall
            ElseIf modulID = "PROJ" Then
                Dim strPath2 As String = strPath
                Dim strPathFall As String = ""
                strPathFall = strPath2 & fallID
                If Not Runtime.Umgebung.DirectoryExists(strPathFall) Then
                    If createIfNotExisting Then err = Runtime.Umgebung.CreateDirectory(strPathFall)
                End If
                lœsg.ErrMessage = err
                lœsg.Value = strPathFall
            ElseIf modulID = "RES" Or modulID = "RAPP" Then
                ' RES and RAPP folders are never created here, and a missing one is an error
                ' rather than an empty result.
                If Runtime.Umgebung.DirectoryExists(strPath) Then lœsg.Value = strPath Else lœsg.ErrMessage = "Verzeichnis '" & strPath & "' existiert nicht oder Sie haben keine Leseberechtigung."
            Else
                ' QMS and ANBU create the folder computed above, without a further case subfolder.
                If Not (Runtime.Umgebung.DirectoryExists(strPath)) Then
                    If createIfNotExisting Then err = Runtime.Umgebung.CreateDirectory(strPath)
                End If
                lœsg.ErrMessage = err
                lœsg.Value = strPath
            End If
        End If
        Return lœsg
    End Function
    ''' <summary>
    ''' Overload for invoice numbers: the part after a single hyphen becomes a year subfolder when
    ''' it forms a valid date with the 01.01. prefix. A number such as 'A-B-C' splits into three
    ''' parts and stays in the base folder. When a year folder is added, the returned path ends with
    ''' a backslash.
    ''' </summary>
    Public Shared Function GetCurrentFallDirectory(rechnungsNr As String, params As Karteien.Mandant.CurrentParameter, createIfNotExisting As Boolean) As OperationResult
        Dim lœsg As New OperationResult With {.ErrMessage = "", .Value = ""}
        Dim strPath As String = params.RappPfadDokumente
        If strPath.Length Then
            Runtime.gFormat.AddDirSep(strPath)
            If rechnungsNr.Contains("-") Then
                Dim strPathYear As String = ""
                Dim arr = rechnungsNr.Split(CChar("-"))
                If arr.Length = 2 Then
                    strPathYear = arr(1)
                    If Runtime.Check.IsDate("01.01." & strPathYear) Then
                        strPath &= strPathYear & "\"
                    End If
                End If
            End If
            Dim err As String = ""
            If Not Runtime.Umgebung.DirectoryExists(strPath) Then
                ' As in the other overload, err comes only from CreateDirectory.
                If createIfNotExisting Then err = Runtime.Umgebung.CreateDirectory(strPath)
            End If
            lœsg.ErrMessage = err
            lœsg.Value = strPath
        End If
        Return lœsg
    End Function

    ''' <summary>
    ''' Returns a two-element array of message and detail. Both stay empty on success and also when
    ''' nothing is to be moved: with no parameters, no configured old folder, or an old folder that
    ''' does not exist. PEKO uses pFallBereichID as register group, and RES uses the invoice-number
    ''' overload.
    ''' </summary>
    Public Shared Function RenameDokumente(pModulID As String, pFallID_Alt As String, pFallID_Neu As String, pParams As Karteien.Mandant.CurrentParameter, Optional pFallBereichID As String = "") As String()
        Dim ErrMessage() As String = New String() {"", ""}
        Dim strRegisterGruppe As String = ""
        If pModulID = "PEKO" Then strRegisterGruppe = pFallBereichID

        If Not pParams Is Nothing Then
            Dim retlœsg As OperationResult
            If pModulID = "RES" Then
                ' The old folder is only looked up, never created.
                retlœsg = GetCurrentFallDirectory(pFallID_Alt, pParams, False)
            Else
                retlœsg = GetCurrentFallDirectory(pModulID, pFallID_Alt, strRegisterGruppe, "", pParams, False)
            End If
            If retlœsg.ErrMessage.Length Then
                ErrMessage(0) = "Bisheriges Dokumentenverzeichnis konnte nicht ermittelt werden."
                ErrMessage(1) = retlœsg.ErrMessage
                Return ErrMessage
            Else
                If retlœsg.Value.Length Then
                    Dim strPath_Alt As String = retlœsg.Value
                    ' Without an existing old folder there is nothing to move, and no new folder
                    ' is made.
                    If Runtime.Umgebung.DirectoryExists(strPath_Alt) Then
                        If pModulID = "RES" Then
                            ' The new folder is created now, before any file is moved.
                            retlœsg = GetCurrentFallDirectory(pFallID_Neu, pParams, True)
                        Else
                            retlœsg = GetCurrentFallDirectory(pModulID, pFallID_Neu, strRegisterGruppe, "", pParams, True)
                        End If
                        If retlœsg.ErrMessage.Length Then
                            ErrMessage(0) = "Neues Dokumentenverzeichnis konnte nicht ermittelt werden."
                            ErrMessage(1) = retlœsg.ErrMessage
                            Return ErrMessage
                        Else
                            If retlœsg.Value.Length Then
                                Dim strPath_Neu As String = retlœsg.Value
                                Dim err As String = Rename(strPath_Alt, pFallID_Alt, strPath_Neu, pFallID_Neu)
                                If err.Length Then
                                    ErrMessage(0) = "Rename: Dateien konnten nicht umbenannt werden."
                                    ErrMessage(1) = err
                                    Return ErrMessage
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return ErrMessage
    End Function

    ''' <summary>
    ''' Moves each file whose name contains the old case ID into the new folder and replaces the ID
    ''' in its name. Other files stay in the old folder.
    ''' </summary>
    Private Shared Function Rename(ByVal strDirectoryOld As String, fallID_Old As String, ByVal strDirectoryNew As String, fallID_New As String) As String
        '... Benennen (mit Verschieben) des Dokumenten-Verzeichnisses 
        If strDirectoryOld.Length = 0 Or strDirectoryNew.Length = 0 Then Return ""
        Runtime.gFormat.AddDirSep(strDirectoryOld)
        Runtime.gFormat.AddDirSep(strDirectoryNew)
        Try
            Dim dateien() As String = System.IO.Directory.GetFiles(strDirectoryOld, "*.*")
            Dim bMoveDirectory As Boolean = False
            Dim name As String, fallID As String, neuerName As String
            For Each datei As String In dateien
                ' thumbs.db and names starting with ~ are deleted rather than moved.
                If datei.ToLower.EndsWith("thumbs.db") Then
                    System.IO.File.Delete(datei)
                Else
                    name = Runtime.Extrakt.FileName(datei, False)
                    '... temporäre Dateien löschen
                    If name.StartsWith("~") Then
                        System.IO.File.Delete(datei)
                    Else
                        fallID = fallID_Old
                        ' The match is a plain substring search, so an ID of 12 also matches a
                        ' name containing 123.
                        If name.IndexOf(fallID) >= 0 Then
                            ' The new folder is checked and created once, on the first matching
                            ' file. A creation failure returns before anything is moved.
                            If Not bMoveDirectory Then
                                If Not (Runtime.Umgebung.DirectoryExists(strDirectoryNew)) Then
                                    Dim err As String = Runtime.Umgebung.CreateDirectory(strDirectoryNew)
                                    If err.Length Then
                                        Return err
                                    End If
                                End If
                                bMoveDirectory = True
                            End If
                            ' Replace changes every occurrence of the old ID in the name.
                            neuerName = name.Replace(fallID_Old, fallID_New)
                            ' Copying with overwrite and then deleting means a file of the same
                            ' name already in the new folder is replaced.
                            System.IO.File.Copy(strDirectoryOld & name, strDirectoryNew & neuerName, True)
                            System.IO.File.Delete(strDirectoryOld & name)
                        End If
                    End If
                End If
            Next
            ' Only an empty directory is removed (non-recursive). If other files remain, e.g.
            ' in a shared year folder, the directory is kept.
            If System.IO.Directory.Exists(strDirectoryOld) AndAlso System.IO.Directory.GetFileSystemEntries(strDirectoryOld).Length = 0 Then System.IO.Directory.Delete(strDirectoryOld, False)
        Catch ex As Exception
            ' Any I/O error ends the loop; files already moved stay in the new folder, and the
            ' message is returned.
            Return ex.Message.ToString
        End Try
        Return ""
    End Function

End Class
