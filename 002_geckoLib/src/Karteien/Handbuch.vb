Imports gecko.lib.Data
Imports gecko.lib.Runtime

Namespace Karteien

    ''' <summary>
    ''' Groups the SQL access to the Portal_Handbuch table with an editable row type (Item) and a
    ''' list loader (Items); every method is Shared and receives the connection string from the
    ''' caller.
    ''' </summary>
    Public Class Handbuch

        ''' <summary>
        ''' Used where a Db call needs the table name; the hand-built SQL strings in this class
        ''' repeat "Portal_Handbuch" literally, so a table rename has to change both.
        ''' </summary>
        Private Const cTableName As String = "Portal_Handbuch"

        ''' <summary>
        ''' Chooses the STUFE filter in SqlSelectCommand: Hauptdokumente selects 'DOKUMENT' rows and
        ''' Anschlussdokumente selects 'ANHANG' rows.
        ''' </summary>
        Public Enum DokumentenType
            Hauptdokumente
            Anschlussdokumente
        End Enum

        ''' <summary>
        ''' Dummy exists because a VB Structure must declare at least one instance member; only the
        ''' constants are used. Save writes one of these two values into STUFE.
        ''' </summary>
        Public Structure DefStufe
            Private Dummy As String
            Public Const Dokument = "DOKUMENT"
            Public Const Anhang = "ANHANG"
        End Structure

        ''' <summary>
        ''' Codes stored in the STATUS column; StatusName and LoadStatus hard-code the same three
        ''' strings rather than reading these constants, so all four places must change together.
        ''' </summary>
        Public Structure StatusCd
            Private Dummy As String
            Public Const Aktiv = "AKTIV"
            Public Const Aufgehoben = "AUFGEHOBEN"
            Public Const Archiviert = "ARCHIVIERT"
        End Structure

        ''' <summary>
        ''' Maps a stored status code to its display text. Any code other than the three listed,
        ''' including Nothing or an empty string, yields "".
        ''' </summary>
        Public Shared ReadOnly Property StatusName(ByVal statusCode As String) As String
            Get
                If statusCode = "AKTIV" Then
                    Return "Aktiv"
                ElseIf statusCode = "AUFGEHOBEN" Then
                    Return "Aufgehoben"
                ElseIf statusCode = "ARCHIVIERT" Then
                    Return "Archiviert"
                End If
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Builds the items for a status selection list in a fixed order. With
        ''' includeEmptySelection the first entry has the value "" and the text "...", so four
        ''' entries are returned instead of three.
        ''' </summary>
        Public Shared Function LoadStatus(ByVal includeEmptySelection As Boolean) As ArrayList
            Dim Result As New ArrayList
            If includeEmptySelection Then
                Result.Add(New Runtime.myItems("", "...", ""))
            End If
            Result.Add(New Runtime.myItems("AKTIV", Handbuch.StatusName("AKTIV"), ""))
            Result.Add(New Runtime.myItems("AUFGEHOBEN", Handbuch.StatusName("AUFGEHOBEN"), ""))
            Result.Add(New Runtime.myItems("ARCHIVIERT", Handbuch.StatusName("ARCHIVIERT"), ""))
            Return Result
        End Function

        ''' <summary>
        ''' Column names of Portal_Handbuch, read by Item.CollectData and written by Item.Save. The
        ''' constant AKTENFÜHRER maps to the column REGORT, and WHGHR maps to WHGNR.
        ''' </summary>
        Public Structure DefTbl

            Private Dummy As String

            Public Const ID = "ID"
            Public Const STUFE = "STUFE"
            Public Const TITEL = "TITEL"
            Public Const GRUPPE = "GRUPPE"
            Public Const KATEGORIE_UNUSED = "KATEGORIE"
            Public Const AUSGABE = "AUSGABE"
            Public Const ABLAUF = "ABLAUF"
            Public Const URL = "URL"
            Public Const STATUS = "STATUS"
            Public Const NOTIZ = "NOTIZ"

            Public Const REFID = "REFID"
            Public Const AKTENFÜHRER = "REGORT"
            Public Const REGNR = "REGNR"

            Public Const PUBLISH = "PUBLISH"
            Public Const PUBLICVIEW = "PUBLICVIEW"

            Public Const ANLAGE = "ANLAGE"
            Public Const ZNR = "ZNR"
            Public Const GEBID = "GEBID"
            Public Const GEBNR = "GEBNR"
            Public Const WHGHR = "WHGNR"

            Public Const FRIST = "FRIST"
            Public Const FRISTSORT = "FRISTSORT"

            ''' <summary>
            ''' Content, ContentType and ContentSize are not part of the column list in Save; they
            ''' are filled only by InsertDokument.
            ''' </summary>
            Public Const Content = "Content"
            Public Const ContentType = "ContentType"
            Public Const ContentSize = "ContentSize"

            Public Const AREAID = "AREAID"

            Public Const BENUTZER = "BENUTZER"
            Public Const MDATUM = "MDATUM"

        End Structure

        ''' <summary>
        ''' Doubles every single quote so the value can sit inside a SQL string literal, and turns
        ''' Nothing into "". Example: O'Neil becomes O''Neil.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("'", "''")
        End Function

#Region "Load, Read"

        ''' <summary>
        ''' Prefix search on ID: "A1" gives "SELECT * FROM Portal_Handbuch WHERE ID Like 'A1%' ORDER
        ''' BY ID". An empty filter returns every row; pFilterForID must not be Nothing, because its
        ''' Length is read.
        ''' </summary>
        Public Shared Function GetDokumente(ByVal pFilterForID As String,
                                                          ByVal connectString As String) As DataTable

            Dim sql = "SELECT * FROM Portal_Handbuch"

            If pFilterForID.Length <> 0 Then
                sql &= " WHERE ID Like '" & SqlText(pFilterForID) & "%'"
            End If

            sql &= " ORDER BY ID"

            Dim rst = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)

            Return rst

        End Function

        ''' <summary>
        ''' Returns only rows whose STUFE is 'DOKUMENT' and whose LC is not 'J', optionally narrowed
        ''' to public rows and to titles containing pFilterForTitle.
        ''' </summary>
        Public Shared Function GetHauptdokumente(ByVal pFilterForTitle As String,
                                                               ByVal isPublicView As Boolean,
                                                               ByVal connectString As String) As DataTable

            Dim sql = Handbuch.SqlSelectCommand(DokumentenType.Hauptdokumente, pFilterForTitle, isPublicView)

            Dim rst = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)

            Return rst

        End Function

        ''' <summary>
        ''' Same as GetHauptdokumente but for STUFE 'ANHANG' and with no title filter, so all such
        ''' rows not marked LC='J' are returned in ID order.
        ''' </summary>
        Public Shared Function GetAnschlussdokumente(ByVal isPublicView As Boolean,
                                                           ByVal connectString As String) As DataTable

            Dim sql = Handbuch.SqlSelectCommand(DokumentenType.Anschlussdokumente, "", isPublicView)

            Dim rst = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)

            Return rst

        End Function

        ''' <summary>
        ''' Composes the filtered SELECT. Example: (Hauptdokumente, "Plan", True) gives "... WHERE
        ''' LC&lt;&gt;'J' And STUFE='DOKUMENT' And PUBLICVIEW='1' And TITEL Like '%Plan%' ORDER BY
        ''' ID".
        ''' </summary>
        Private Shared Function SqlSelectCommand(ByVal typeOfDokuments As DokumentenType,
                                                  ByVal pFilterForTitle As String, Optional ByVal isPublicView As Boolean = False) As String

            Dim sql = "SELECT * FROM Portal_Handbuch"
            ' The LC condition is always present, so every later clause can start with " And"
            ' without checking whether a WHERE already exists.
            sql &= " WHERE LC<>'J'"

            If typeOfDokuments = DokumentenType.Hauptdokumente Then
                sql &= " And STUFE='DOKUMENT'"
            ElseIf typeOfDokuments = DokumentenType.Anschlussdokumente Then
                sql &= " And STUFE='ANHANG'"
            Else
                sql &= " And STUFE IN ('DOKUMENT','ANHANG')"
            End If

            If isPublicView Then
                sql &= " And PUBLICVIEW='1'"
            End If

            ' The title is matched anywhere in TITEL, unlike the ID prefix match in GetDokumente;
            ' pFilterForTitle must not be Nothing.
            If pFilterForTitle.Length <> 0 Then
                sql &= " And TITEL Like '%" & SqlText(pFilterForTitle) & "%'"
            End If


            sql &= " ORDER BY ID"

            Return sql

        End Function

        ''' <summary>
        ''' Returns the stored file data of one row, or Nothing when no row matches. Callers read
        ''' the columns under the aliases FileFriendlyName (the title) and FileNameUrl (the URL).
        ''' </summary>
        Public Shared Function GetDocumentContent(ByVal itemId As String,
                                                         ByVal connectString As String) As DataRow

            ' Only these five columns are selected, so the returned row cannot be passed to the
            ' Item constructor, which reads many more columns.
            Dim sql = "SELECT Content, ContentType, ContentSize"
            sql &= ", TITEL As FileFriendlyName"
            sql &= ", URL As FileNameUrl"

            sql &= " FROM Portal_Handbuch"
            sql &= " WHERE ID='" & SqlText(itemId) & "'"
            Dim rst = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
            If Not rst Is Nothing Then
                If rst.Rows.Count <> 0 Then
                    Return rst.Rows(0)
                End If
            End If
            Return Nothing

        End Function

#End Region

#Region "GetValue"

        ''' <summary>
        ''' True as soon as the lookup for this ID returns at least one entry; the LC value itself
        ''' is never inspected.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal dokumentID As String,
                                               ByVal connectString As String) As Boolean
            Get
                Dim sql = "Select LC From Portal_Handbuch"
                sql &= " WHERE ID='" & SqlText(dokumentID) & "'"
                Dim ar = Db.LoadDataArray(sql, connectString)
                If Not ar Is Nothing Then
                    If ar.Count <> 0 Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns the TITEL of the row, or "" when GetValue finds no single value.
        ''' </summary>
        Public Shared ReadOnly Property Bezeichnung(ByVal dokumentID As String,
                                               ByVal connectString As String) As String
            Get
                Dim result = GetValue("TITEL", dokumentID, connectString)
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Reads the stored URL. When returnFullPath is False, a non-empty URL is reduced with
        ''' Extrakt.FileName before it is returned; an empty URL is returned as "".
        ''' </summary>
        Public Shared ReadOnly Property FileName(ByVal dokumentID As String, ByVal returnFullPath As Boolean,
                                               ByVal connectString As String) As String
            Get
                Dim result = GetValue("URL", dokumentID, connectString)
                If result.Length <> 0 Then
                    If Not returnFullPath Then result = Extrakt.FileName(result, False)
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Only the exact text "1" in PUBLISH counts as published, matching the "0"/"1" values that
        ''' Save writes.
        ''' </summary>
        Public Shared ReadOnly Property PublishItem(ByVal dokumentID As String,
                                            ByVal connectString As String) As Boolean
            Get
                Dim result = GetValue("PUBLISH", dokumentID, connectString)
                If result = "1" Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Reads one column of the row with the given ID. The result is non-empty only when the
        ''' lookup returns exactly one element, which is passed through Check.IsVar; zero or several
        ''' results give "".
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String,
                                         ByVal dokumentID As String,
                                         ByVal connectString As String) As String

            Dim Result As String = ""
            ' strColumnBEZ is placed into the SQL as it stands, so callers pass fixed column names
            ' such as "TITEL" or "URL".
            Dim sql As String = "SELECT " & strColumnBEZ & " FROM Portal_Handbuch"
            sql &= " WHERE ID='" & SqlText(dokumentID) & "'"
            Dim ar = Db.LoadDataArray(sql, connectString)
            If Not ar Is Nothing Then
                If ar.Count = 1 Then
                    Result = Check.IsVar(ar.Item(0))
                End If
            End If

            Return Result

        End Function

#End Region

#Region "doExecute"

        ''' <summary>
        ''' Removes a document in three steps: its directory, its QmsPendenz rows and then its
        ''' Portal_Handbuch row. Each failure stops the sequence and leaves the earlier steps in
        ''' effect.
        ''' </summary>
        Public Shared Function Delete(ByVal dokumentID As String,
                                              ByVal params As Mandant.CurrentParameter,
                                              ByVal connectString As String) As String()

            ' The result is always two strings: Msg(0) holds the message and Msg(1) the underlying
            ' error text. Both empty means success.
            Dim Msg(1) As String : Msg(0) = "" : Msg(1) = ""

            If dokumentID.Length = 0 Then
                Msg(0) = "ID Dokument Handbuch nicht definiert." : Return Msg
            End If

            ' The directory step runs only when params is given and the directory can be resolved;
            ' a resolve error or an empty path skips it silently instead of failing.
            If Not params Is Nothing Then
                Dim f = Dateien.GetCurrentFallDirectory("QMS", dokumentID, "", "", params, False)
                If f.ErrMessage.Length = 0 And f.Value.Length <> 0 Then
                    Dim fallDir = f.Value : gFormat.AddDirSep(fallDir)
                    Dim IOErr = Umgebung.DirectoryDelete(fallDir)
                    If IOErr.Length <> 0 Then
                        Msg(0) = "Dokumentenverzeichnis konnte nicht gelöscht werden."
                        Msg(1) = IOErr
                        Return Msg
                    End If
                End If
            End If

            ' Pending QMS entries are keyed by GENR plus the fixed values GEBEREICH='DOCS' and
            ' MODUL='QMS'; databases without that table skip this step.
            If Db.TableExists("QmsPendenz", connectString, Nothing) Then

                Dim sqlDel = "DELETE FROM QmsPendenz"
                sqlDel &= " WHERE GENR='" & SqlText(dokumentID) & "'"
                sqlDel &= " And GEBEREICH='DOCS'"
                sqlDel &= " And MODUL='QMS'"

                Dim iErr = Db.DbsExecuteNoneQuery(sqlDel, connectString)
                If iErr.Length <> 0 Then
                    Msg(0) = "Dokument konnte in der Tabelle QmsPendenz nicht gelöscht werden."
                    Msg(1) = iErr
                    Return Msg
                End If

            End If

            ' The main row is deleted last. Rows of other entries whose REFID points to this ID
            ' are left unchanged.
            Dim keyTable() As String = {"ID"}
            Dim keyValue() As String = {dokumentID}
            Dim err = Db.RecDel(Handbuch.cTableName, keyTable, keyValue, connectString)
            If err.Length <> 0 Then
                Msg(0) = "Dokument konnte in der Tabelle Portal_Handbuch nicht gelöscht werden."
                Msg(1) = err
            End If

            Return Msg

        End Function

        ''' <summary>
        ''' Moves a document from oldValueDocumentID to newValueDocumentID across QmsPendenz, the
        ''' REFID references, the row itself and its directory, in that order, using the same
        ''' two-string result as Delete.
        ''' </summary>
        Public Shared Function Rename(ByVal newValueDocumentID As String,
                                       ByVal oldValueDocumentID As String,
                                              ByVal params As Mandant.CurrentParameter,
                                              ByVal connectString As String) As String()

            Dim Msg(1) As String : Msg(0) = "" : Msg(1) = ""

            If oldValueDocumentID.Length = 0 Then
                Msg(0) = "ID Dokument Handbuch Bisher nicht definiert." : Return Msg
            End If
            If newValueDocumentID.Length = 0 Then
                Msg(0) = "ID Dokument Handbuch Neu nicht definiert." : Return Msg
            End If

            ' A rename onto an ID that already has a row is refused before anything changes.
            Dim keyTable() As String = {"ID"}

            Dim keyValue() As String = {newValueDocumentID}
            Dim pkExists = ""
            If Db.RecIsAdded(Handbuch.cTableName, keyTable, keyValue, connectString, Nothing) Then
                pkExists = "Dokument " & newValueDocumentID & " besteht bereits."
                pkExists &= " Satz kann nicht auf einen bereits bestehenden Datensatz umgeteilt werden."
                Msg(0) = pkExists
                Return Msg
            End If


            ' Every step from here on stops at the first error, so a failure leaves the earlier
            ' updates in place under the new ID.
            If Db.TableExists("QmsPendenz", connectString, Nothing) Then
                Dim sqlUpd = "UPDATE QmsPendenz"
                sqlUpd &= " SET GENR='" & SqlText(newValueDocumentID) & "'"
                sqlUpd &= " WHERE GENR='" & SqlText(oldValueDocumentID) & "'"
                sqlUpd &= " And GEBEREICH='DOCS'"
                sqlUpd &= " And MODUL='QMS'"
                pkExists = Db.DbsExecuteNoneQuery(sqlUpd, connectString)
                If pkExists.Length <> 0 Then
                    Msg(0) = "Rename: GENR konnte in der Tabelle QmsPendenz nicht aktualisiert werden."
                    Msg(1) = pkExists
                    Return Msg
                End If
            End If


            ' Attachment rows pointing at the old ID through REFID are moved to the new ID before
            ' the row's own ID changes, so they stay attached.
            Dim sqlUpdate = "UPDATE Portal_Handbuch"
            sqlUpdate &= " SET REFID='" & SqlText(newValueDocumentID) & "'"
            sqlUpdate &= " WHERE REFID='" & SqlText(oldValueDocumentID) & "'"
            Dim Err = Db.DbsExecuteNoneQuery(sqlUpdate, connectString)
            If Err.Length <> 0 Then
                Msg(0) = "Rename: REFID konnte in der Tabelle Portal_Handbuch nicht aktualisiert werden."
                Msg(1) = Err
                Return Msg
            End If

            ' Changing the key of the row itself comes after the REFID update; the new ID was
            ' already checked to be free.
            sqlUpdate = "UPDATE Portal_Handbuch"
            sqlUpdate &= " SET ID='" & SqlText(newValueDocumentID) & "'"
            sqlUpdate &= " WHERE ID='" & SqlText(oldValueDocumentID) & "'"
            Err = Db.DbsExecuteNoneQuery(sqlUpdate, connectString)
            If Err.Length <> 0 Then
                Msg(0) = "Rename: ID konnte in der Tabelle Portal_Handbuch nicht aktualisiert werden."
                Msg(1) = Err
                Return Msg
            End If

            ' The directory is looked up by the old ID; only when it exists on disk is the new
            ' path resolved and the directory renamed. If the new path cannot be resolved, the
            ' method still reports success.
            If Not params Is Nothing Then
                Dim f = Dateien.GetCurrentFallDirectory("QMS", oldValueDocumentID, "", "", params, False)
                If f.ErrMessage.Length <> 0 Then
                    Msg(0) = "Dokumentenverzeichnis konnte nicht ermittelt werden."
                    Msg(1) = f.ErrMessage : Return Msg
                End If
                If f.Value.Length <> 0 Then
                    If Umgebung.DirectoryExists(f.Value) Then
                        Dim currDir = f.Value
                        f = Dateien.GetCurrentFallDirectory("QMS", newValueDocumentID, "", "", params, False)
                        If f.ErrMessage.Length = 0 And f.Value.Length <> 0 Then
                            Dim newname = f.Value
                            Err = Umgebung.DirectoryRename(currDir, newname)
                            If Err.Length <> 0 Then
                                Msg(0) = "Dateien konnten nicht umbenannt werden."
                                Msg(1) = Err : Return Msg
                            End If
                        End If
                    End If
                End If
            End If

            Return Msg

        End Function

#End Region


#Region "Classes"

        ''' <summary>
        ''' One Portal_Handbuch row in editable form. It is created empty for a new entry or from a
        ''' DataRow, changed through its properties and written back with Save.
        ''' </summary>
        Public Class Item

            Private _ID As String
            Private _Bezeichnung As String
            Private _Stufe As String
            Private _Gruppe As String
            Private _Ausgabe As String
            Private _Ablauf As String
            Private _Status As String
            Private _Notizen As String
            Private _URL As String
            Private _FileType As String
            Private _FileSize As Long
            ''' <summary>
            ''' Set only through the write-only FileContent property and used by Save only when
            ''' pHasUploadedFile is True.
            ''' </summary>
            Private _FileContent As Byte()
            Private _Hauptdokument As String
            Private _Aktenführer As String
            Private _RegistraturNr As String
            Private _Publizieren As Boolean
            Private _PublicView As Boolean
            Private _AnlageID As String
            Private _AnlageZNR As String
            Private _GebäudeID As String
            Private _GebäudeVersNr As String
            Private _WohnungsNr As String
            Private _MutiertAm As String
            Private _MutiertDurch As String

            Public Property ID As String
                Get
                    Return _ID
                End Get
                Set(ByVal value As String)
                    _ID = value
                End Set
            End Property

            Public Property Bezeichnung As String
                Get
                    Return _Bezeichnung
                End Get
                Set(ByVal value As String)
                    _Bezeichnung = value
                End Set
            End Property

            ''' <summary>
            ''' Read-only because Save derives STUFE from Hauptdokument: DOKUMENT without a REFID,
            ''' ANHANG with one.
            ''' </summary>
            Public ReadOnly Property Stufe As String
                Get
                    Return _Stufe
                End Get
            End Property

            Public Property Gruppe As String
                Get
                    Return _Gruppe
                End Get
                Set(ByVal value As String)
                    _Gruppe = value
                End Set
            End Property

            Public Property Ausgabe As String
                Get
                    Return _Ausgabe
                End Get
                Set(ByVal value As String)
                    _Ausgabe = value
                End Set
            End Property

            Public Property Ablauf As String
                Get
                    Return _Ablauf
                End Get
                Set(ByVal value As String)
                    _Ablauf = value
                End Set
            End Property

            Public Property Status As String
                Get
                    Return _Status
                End Get
                Set(ByVal value As String)
                    _Status = value
                End Set
            End Property

            Public Property Notizen As String
                Get
                    Return _Notizen
                End Get
                Set(ByVal value As String)
                    _Notizen = value
                End Set
            End Property

            Public Property URL As String
                Get
                    Return _URL
                End Get
                Set(ByVal value As String)
                    _URL = value
                End Set
            End Property

            Public Property FileType As String
                Get
                    Return _FileType
                End Get
                Set(ByVal value As String)
                    _FileType = value
                End Set
            End Property

            Public Property FileSize As Long
                Get
                    Return _FileSize
                End Get
                Set(ByVal value As Long)
                    _FileSize = value
                End Set
            End Property

            ''' <summary>
            ''' Write-only; the bytes are kept only to be handed to InsertDokument during Save.
            ''' </summary>
            Public WriteOnly Property FileContent As Byte()
                Set(ByVal value As Byte())
                    _FileContent = value
                End Set
            End Property

            Public Property Hauptdokument As String
                Get
                    Return _Hauptdokument
                End Get
                Set(ByVal value As String)
                    _Hauptdokument = value
                End Set
            End Property

            Public Property Aktenführer As String
                Get
                    Return _Aktenführer
                End Get
                Set(ByVal value As String)
                    _Aktenführer = value
                End Set
            End Property

            Public Property RegistraturNr As String
                Get
                    Return _RegistraturNr
                End Get
                Set(ByVal value As String)
                    _RegistraturNr = value
                End Set
            End Property

            Public Property Publish As Boolean
                Get
                    Return _Publizieren
                End Get
                Set(ByVal value As Boolean)
                    _Publizieren = value
                End Set
            End Property

            Public Property PublicView As Boolean
                Get
                    Return _PublicView
                End Get
                Set(ByVal value As Boolean)
                    _PublicView = value
                End Set
            End Property

            Public Property AnlageID As String
                Get
                    Return _AnlageID
                End Get
                Set(ByVal value As String)
                    _AnlageID = value
                End Set
            End Property

            Public Property AnlageZNR As String
                Get
                    Return _AnlageZNR
                End Get
                Set(ByVal value As String)
                    _AnlageZNR = value
                End Set
            End Property

            Public Property GebäudeID As String
                Get
                    Return _GebäudeID
                End Get
                Set(ByVal value As String)
                    _GebäudeID = value
                End Set
            End Property

            ''' <summary>
            ''' Backed by _GebäudeVersNr, which is saved to GEBNR. A non-empty value makes Save
            ''' overwrite GebäudeID with the ID looked up from it.
            ''' </summary>
            Public Property GebäudeNr As String
                Get
                    Return _GebäudeVersNr
                End Get
                Set(ByVal value As String)
                    _GebäudeVersNr = value
                End Set
            End Property

            Public Property WohnungsNr As String
                Get
                    Return _WohnungsNr
                End Get
                Set(ByVal value As String)
                    _WohnungsNr = value
                End Set
            End Property

            ''' <summary>
            ''' MutiertAm and MutiertDurch are filled only from a row (MDATUM and BENUTZER); Save
            ''' never writes these columns from the item.
            ''' </summary>
            Public ReadOnly Property MutiertAm As String
                Get
                    Return _MutiertAm
                End Get
            End Property

            Public ReadOnly Property MutiertDurch As String
                Get
                    Return _MutiertDurch
                End Get
            End Property

            ''' <summary>
            ''' Every text field starts as an empty string, so the Length checks in Save cannot meet
            ''' Nothing on a new item unless a property is set to Nothing.
            ''' </summary>
            Public Sub New()
                _ID = String.Empty : _Bezeichnung = String.Empty : _Stufe = String.Empty : _Gruppe = String.Empty
                _Ausgabe = String.Empty : _Ablauf = "" : _Status = "" : _Notizen = ""
                _URL = String.Empty : _FileType = String.Empty : _FileSize = 0
                _Hauptdokument = "" : _Aktenführer = "" : _RegistraturNr = ""
                _Publizieren = False : _PublicView = False
                _AnlageID = "" : _AnlageZNR = ""
                _GebäudeID = "" : _GebäudeVersNr = "" : _WohnungsNr = ""
                _MutiertAm = "" : _MutiertDurch = ""
            End Sub
            ''' <summary>
            ''' Resets all fields like the parameterless constructor, then fills them from the row.
            ''' The row must contain every column CollectData reads, as a SELECT * on
            ''' Portal_Handbuch does; a missing column makes the DataRow indexer throw.
            ''' </summary>
            Friend Sub New(ByVal dr As DataRow)
                _ID = String.Empty : _Bezeichnung = String.Empty : _Stufe = String.Empty : _Gruppe = String.Empty
                _Ausgabe = String.Empty : _Ablauf = "" : _Status = "" : _Notizen = ""
                _URL = String.Empty : _FileType = String.Empty : _FileSize = 0
                _Hauptdokument = "" : _Aktenführer = "" : _RegistraturNr = ""
                _Publizieren = False : _PublicView = False
                _AnlageID = "" : _AnlageZNR = ""
                _GebäudeID = "" : _GebäudeVersNr = "" : _WohnungsNr = ""
                _MutiertAm = "" : _MutiertDurch = ""
                CollectData(dr)
            End Sub
#Region "Helper"

            ''' <summary>
            ''' Copies each column through Check.IsVar into the matching field; booleans and the
            ''' file size are converted separately below.
            ''' </summary>
            Private Sub CollectData(ByVal dr As DataRow)
                _ID = Check.IsVar(dr(Handbuch.DefTbl.ID))
                _Stufe = Check.IsVar(dr(Handbuch.DefTbl.STUFE))
                _Bezeichnung = Check.IsVar(dr(Handbuch.DefTbl.TITEL))
                _Gruppe = Check.IsVar(dr(Handbuch.DefTbl.GRUPPE))

                _Ausgabe = Check.IsVar(dr(Handbuch.DefTbl.AUSGABE))
                _Ablauf = Check.IsVar(dr(Handbuch.DefTbl.ABLAUF))
                _Status = Check.IsVar(dr(Handbuch.DefTbl.STATUS))
                _Notizen = Check.IsVar(dr(Handbuch.DefTbl.NOTIZ))

                _URL = Check.IsVar(dr(Handbuch.DefTbl.URL))
                _FileType = Check.IsVar(dr(Handbuch.DefTbl.ContentType))
                ' FileSize is taken only when Check.IsLong accepts the ContentSize value;
                ' otherwise it stays at 0.
                If Check.IsLong(dr(Handbuch.DefTbl.ContentSize)) Then
                    _FileSize = Convert.ToInt64(dr(Handbuch.DefTbl.ContentSize))
                End If

                _Hauptdokument = Check.IsVar(dr(Handbuch.DefTbl.REFID))
                _Aktenführer = Check.IsVar(dr(Handbuch.DefTbl.AKTENFÜHRER))
                _RegistraturNr = Check.IsVar(dr(Handbuch.DefTbl.REGNR))

                ' PUBLISH and PUBLICVIEW count as True only for the text "1"; any other value,
                ' including an empty one, gives False.
                _Publizieren = False
                Dim PublishingItem = Check.IsVar(dr(Handbuch.DefTbl.PUBLISH))
                If PublishingItem = "1" Then _Publizieren = True
                _PublicView = False
                Dim PublicView = Check.IsVar(dr(Handbuch.DefTbl.PUBLICVIEW))
                If PublicView = "1" Then _PublicView = True

                _AnlageID = Check.IsVar(dr(Handbuch.DefTbl.ANLAGE))
                _AnlageZNR = Check.IsVar(dr(Handbuch.DefTbl.ZNR))
                _GebäudeID = Check.IsVar(dr(Handbuch.DefTbl.GEBID))
                _GebäudeVersNr = Check.IsVar(dr(Handbuch.DefTbl.GEBNR))
                _WohnungsNr = Check.IsVar(dr(Handbuch.DefTbl.WHGHR))

                _MutiertAm = Check.IsVar(dr(Handbuch.DefTbl.MDATUM))
                _MutiertDurch = Check.IsVar(dr(Handbuch.DefTbl.BENUTZER))

            End Sub

#End Region

#Region "doExecute"

            ''' <summary>
            ''' Validates and completes the fields, inserts or updates the row, then optionally
            ''' stores the uploaded file and copies the file into the document directory. It returns
            ''' "" on success or the first error text.
            ''' </summary>
            Public Function Save(ByVal params As Mandant.CurrentParameter,
                     ByVal pHasUploadedFile As Boolean, ByVal benutzerID As String,
                     ByVal areaID As String, ByVal connectString As String) As String

                ' IDs "", "-" and "--" are rejected before anything is written.
                If _ID.Length = 0 Or _ID = "-" Or _ID = "--" Then
                    Return "ID nicht definiert"
                End If
                ' Defaults: an empty title takes the ID, and an empty Ausgabe takes today's date
                ' in day.month.year form with two-digit day and month.
                If _Bezeichnung.Length = 0 Then _Bezeichnung = _ID

                If _Ausgabe.Length = 0 Then _Ausgabe = Date.Today.ToString("dd.MM.yyyy")

                ' The level follows the REFID: with no Hauptdokument the row is a DOKUMENT,
                ' otherwise an ANHANG.
                If _Hauptdokument.Length = 0 Then
                    _Stufe = Handbuch.DefStufe.Dokument
                Else
                    _Stufe = Handbuch.DefStufe.Anhang
                End If
                ' An empty Gruppe is saved as "p1".
                If _Gruppe.Length = 0 Then _Gruppe = "p1"

                ' Linking to an Anlage requires an areaID, because AREAID is saved along with the
                ' row.
                If _AnlageID.Length <> 0 And areaID.Length = 0 Then
                    Return "AREAID nicht definiert."
                End If

                ' *************************************************************************
                ' Kennung der übergeordneten/uebersetzen Tabelle(n)
                ' *************************************************************************
                If _GebäudeVersNr.Length <> 0 Then
                    ' The result of the lookup replaces any GebäudeID already set, even when it is
                    ' empty.
                    _GebäudeID = Gebäude.GetIdByGebäudeNr(_GebäudeVersNr, "", "", connectString)
                End If

                ' *************************************************************************
                ' Kennung des Datensatzes
                ' *************************************************************************
                Dim Err As String = ""

                Dim keyTable() As String = {Handbuch.DefTbl.ID}
                Dim keyValue() As String = {_ID}

                ' Twenty parallel entries, indexes 0 to 19; columns(i) and values(i) must stay
                ' paired when columns are added.
                Dim columns(19) As String
                Dim values(19) As String

                columns(0) = Handbuch.DefTbl.ID : values(0) = _ID
                columns(1) = Handbuch.DefTbl.STUFE : values(1) = _Stufe
                columns(2) = Handbuch.DefTbl.TITEL : values(2) = _Bezeichnung
                columns(3) = Handbuch.DefTbl.GRUPPE : values(3) = _Gruppe

                columns(4) = Handbuch.DefTbl.AUSGABE : values(4) = _Ausgabe
                columns(5) = Handbuch.DefTbl.ABLAUF : values(5) = _Ablauf
                columns(6) = Handbuch.DefTbl.STATUS : values(6) = _Status
                columns(7) = Handbuch.DefTbl.NOTIZ : values(7) = _Notizen

                columns(8) = Handbuch.DefTbl.URL : values(8) = _URL

                columns(9) = Handbuch.DefTbl.REFID : values(9) = _Hauptdokument
                columns(10) = Handbuch.DefTbl.AKTENFÜHRER : values(10) = _Aktenführer
                columns(11) = Handbuch.DefTbl.REGNR : values(11) = _RegistraturNr

                ' Booleans are stored as the text "1" or "0", the same form CollectData and
                ' PublishItem read back.
                columns(12) = Handbuch.DefTbl.PUBLISH : values(12) = "0"
                If _Publizieren Then values(12) = "1"
                columns(13) = Handbuch.DefTbl.PUBLICVIEW : values(13) = "0"
                If _PublicView Then values(13) = "1"

                columns(14) = Handbuch.DefTbl.ANLAGE : values(14) = _AnlageID
                columns(15) = Handbuch.DefTbl.ZNR : values(15) = _AnlageZNR
                columns(16) = Handbuch.DefTbl.GEBID : values(16) = _GebäudeID
                columns(17) = Handbuch.DefTbl.GEBNR : values(17) = _GebäudeVersNr
                columns(18) = Handbuch.DefTbl.WHGHR : values(18) = _WohnungsNr

                columns(19) = Handbuch.DefTbl.AREAID : values(19) = areaID

                Err = ""
                ' Insert or update is chosen by whether a row with this ID already exists;
                ' benutzerID is handed to both branches.
                Dim pkExists = Db.RecIsAdded(Handbuch.cTableName, keyTable, keyValue, connectString)
                If pkExists Then
                    Err = Db.RecEdit(Handbuch.cTableName, columns, values, keyTable, keyValue, benutzerID, connectString)
                Else
                    Err = Db.RecAdd(Handbuch.cTableName, columns, values, benutzerID, connectString)
                End If
                If Err.Length <> 0 Then Return Err

                ' The file is stored only after the row exists, because InsertDokument updates the
                ' row by its ID.
                If pHasUploadedFile Then
                    Err = Me.InsertDokument(_ID, _URL, _FileSize, _FileType, _FileContent, connectString)
                    If Err.Length <> 0 Then Return Err
                End If

                ' The copy into the document directory runs on every successful save, not only
                ' after an upload; its error text becomes the result of Save.
                Err = CopyDokument(_ID, _URL, params)
                Return Err

            End Function

            Private Function InsertDokument(ByVal dokumentID As String,
                                                 ByVal fileName As String,
                                                 ByVal fileSize As Long,
                                                 ByVal fileType As String,
                                                 ByVal fileContent As Byte(),
                                                 ByVal connectString As String) As String
                If fileSize <> 0 Then
                    Dim sql = "UPDATE Portal_Handbuch"
                    sql &= " SET Content=@CONTENT"
                    sql &= ", URL='" & SqlText(fileName) & "'"
                    ' ContentType is taken from the extension of fileName; the FileType property
                    ' is not used here.
                    sql &= ", ContentType='" & SqlText(Extrakt.FileExtension(fileName)) & "'"
                    sql &= ", ContentSize=" & fileSize.ToString
                    sql &= " WHERE ID='" & SqlText(dokumentID) & "'"
                    Dim err = Db.InsertBlobObject(sql, fileContent, connectString)
                    Return err
                ElseIf fileName.Length <> 0 Then
                    Dim err = Db.InsertBlob_Objekt(Handbuch.cTableName, dokumentID, fileName, connectString)
                    Return err
                End If
                Return String.Empty
            End Function

            ''' <summary>
            ''' Copies the file into the QMS directory of the document when params and a file name
            ''' are given. The final True argument lets the directory lookup create the directory,
            ''' unlike the False passed in Delete and Rename.
            ''' </summary>
            Private Function CopyDokument(ByVal dokumentID As String,
                                          ByVal fileName As String, ByVal params As Mandant.CurrentParameter) As String

                If Not params Is Nothing And fileName.Length <> 0 Then
                    Dim p = Dateien.GetCurrentFallDirectory("QMS", dokumentID, "", "", params, True)
                    If p.ErrMessage.Length = 0 And p.Value.Length <> 0 Then
                        Dim destFallDir = p.Value : gFormat.AddDirSep(destFallDir)
                        ' Both paths go through gFormat.AddDirSep before the comparison, so a file
                        ' that already lies in the target directory is not copied again.
                        Dim currDir = Extrakt.FilePath(fileName) : gFormat.AddDirSep(currDir)
                        If currDir <> destFallDir Then
                            Dim iErr = Umgebung.FileCopy(fileName, destFallDir, "")
                            Return iErr
                        End If
                    End If
                End If
                Return ""
            End Function

#End Region

        End Class

        ''' <summary>
        ''' Typed list over CollectionBase: the indexer casts each entry back to Handbuch.Item.
        ''' </summary>
        Public Class ItemsCollection
            Inherits CollectionBase

            Default Public Property Item(ByVal index As Integer) As Handbuch.Item
                Get
                    Return CType(List(index), Handbuch.Item)
                End Get
                Set(ByVal value As Handbuch.Item)
                    List(index) = value
                End Set
            End Property

            ''' <summary>
            ''' Friend, so entries can be added only from inside this assembly, as Items.Read does.
            ''' </summary>
            Friend Function Add(ByVal value As Handbuch.Item) As Integer
                Return (List.Add(value))
            End Function

        End Class

        ''' <summary>
        ''' Loads Items from Portal_Handbuch into its ItemsCollection.
        ''' </summary>
        Public Class Items

            Private _items As New Handbuch.ItemsCollection

            Public Property List() As Handbuch.ItemsCollection
                Get
                    Return Me._items
                End Get
                Set(ByVal value As Handbuch.ItemsCollection)
                    Me._items = value
                End Set
            End Property

            Public Sub New()

            End Sub

            ''' <summary>
            ''' Appends one Item per returned row to List without clearing it first, so calling Read
            ''' twice keeps the earlier rows and adds the new ones.
            ''' </summary>
            Public Sub Read(ByVal filterExpression As String,
                            ByVal sortExpression As String,
                            ByVal connectString As String)

                ' An empty sortExpression sorts by ID.
                If sortExpression.Length = 0 Then sortExpression = Handbuch.DefTbl.ID

                Dim sql = "SELECT * FROM Portal_Handbuch"
                If filterExpression.Length <> 0 Then
                    ' filterExpression and sortExpression are placed into the SQL text as they
                    ' stand, without quote doubling, so callers pass complete SQL fragments.
                    sql &= " WHERE " & filterExpression
                End If
                sql &= " ORDER BY " & sortExpression

                Dim rst = Db.GetDataTable(sql, connectString, Db.ConnectionType.Missing)
                If Not rst Is Nothing Then
                    ' Each row goes through the DataRow constructor of Item, which needs every
                    ' column listed in DefTbl; SELECT * supplies them.
                    For Each dr As DataRow In rst.Rows
                        Dim P As New Handbuch.Item(dr)
                        Me.List.Add(P)
                    Next
                End If
            End Sub

        End Class

#End Region

    End Class

End Namespace
