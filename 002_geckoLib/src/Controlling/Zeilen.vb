' Reads and maintains the rows of the cfCockpitZeile table, together with the cfCockpitData rows
' that refer to them through CINDIKATOR. Shared members look up single values, test whether an ID
' exists, list rows, and build code lists for a module. They also copy, delete and rename rows,
' and report failure through the returned string. The nested Item class maps one row to properties
' through CollectData and writes it back through Save. Items.Read fills an ItemsCollection with
' Item objects. Copy ties these together: it reads the source row through Items, changes its ID,
' and calls Save.
Imports gecko.lib.Runtime.Check
Imports gecko.lib.Data.Db
Imports gecko.lib.Karteien.InternCode

Namespace Controlling


Public Class Zeilen

#Region "Eigenschaften"


    ''' <summary>
    ''' SQL IN list holding the two data-row kinds, "0" (Datenzeile) and "2" (per Stichtag), ready
    ''' to be appended after an IN keyword.
    ''' </summary>
    Public Const InRangeZeilenartWerte As String = "('0','2')"

#End Region

    ''' <summary>
    ''' Doubles every apostrophe so that a value placed between single quotes in SQL text stays one
    ''' literal, e.g. it's becomes it''s.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

#Region "Liste und Items"

    ''' <summary>
    ''' Returns the line kinds as code/label items; the codes 0, 2, 7 and 9 match the constants in
    ''' ArtCd.
    ''' </summary>
    Public Shared Function GetZeilenArten() As ArrayList
        Dim ar As New ArrayList
        ar.Add(New gecko.lib.Runtime.myItems("0", "Datenzeile", ""))
        ar.Add(New gecko.lib.Runtime.myItems("2", "Datenzeile per Stichtag", ""))
        ar.Add(New gecko.lib.Runtime.myItems("7", "Kalkulationszeile", ""))
        ar.Add(New gecko.lib.Runtime.myItems("9", "Titel, Überschrift", ""))

        Return ar
    End Function

    Public Shared ReadOnly Property ID_NotUsed(pSteuerCode As String, connectString As String) As String
        Get
            ' The property name carries NotUsed, but it returns the ID of the row whose REFCODE
            ' equals pSteuerCode, or "" when none matches.
            Dim strReturn As String = GetValue(pSteuerCode, "ID", connectString)
            Return strReturn
        End Get
    End Property

    Public Shared ReadOnly Property Steuercode(pZeilenID As String, connectString As String) As String
        Get
            ' Reverse of the lookup above: returns the REFCODE of the row with this ID.
            Dim strReturn As String = GetValue(pZeilenID, "REFCODE", connectString)
            Return strReturn
        End Get
    End Property

    ''' <summary>
    ''' Looks up in both directions. If colName is ID, the search is by REFCODE; for any other
    ''' column it is by ID. It returns only the first element of the loaded array, and "" when the
    ''' query yields nothing. colName is inserted into the SQL as it stands, so it must be a real
    ''' column name.
    ''' </summary>
    Private Shared Function GetValue(ByVal id As String, colName As String, connectString As String) As String
        Dim strReturn As String = ""

        Dim strSql As String
        Dim ar As ArrayList

        strSql = "SELECT " & colName & " FROM cfCockpitZeile"
        If colName.ToUpper = "ID" Then
            strSql = strSql & " Where REFCODE='" & SqlText(id) & "'"
        Else
            strSql = strSql & " Where ID='" & SqlText(id) & "'"
        End If

        ' A Nothing result and an empty list are both treated as not found.
        ar = LoadDataArray(strSql, connectString)
        If ar IsNot Nothing Then
            If ar.Count <> 0 Then
                strReturn = IsVar(ar(0))
            End If
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' True as soon as at least one cfCockpitZeile row has this ID. Copy and Rename use it to
    ''' refuse a target ID that is already taken.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(ByVal strID As String, connectString As String) As Boolean
        Get
            Dim strSql As String = "Select LC From cfCockpitZeile"
            strSql = strSql & " Where ID='" & SqlText(strID) & "'"

            Dim ar As ArrayList = LoadDataArray(strSql, connectString)
            If ar IsNot Nothing Then
                If ar.Count <> 0 Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds the selectable codes for one module; referenzID becomes part of every generated key.
    ''' A modulID outside QMS, RAPP, PEKO and BAKO returns an empty list.
    ''' </summary>
    Public Shared Function GetSteuercodes(ByVal modulID As String, ByVal referenzID As String, connectString As String) As ArrayList
        Dim ar As New ArrayList

        If modulID = "QMS" Then
            Dim lst As List(Of KeyValuePair(Of String, String))
            ' Each QINDIKATOR entry filtered by referenzID becomes key + "_MT", with the entry's
            ' value as its label.
            lst = ToList("QINDIKATOR", connectString, False, referenzID)
            For Each element As KeyValuePair(Of String, String) In lst
                ar.Add(New gecko.lib.Runtime.myItems(element.Key & "_MT", element.Value, ""))
            Next
        ElseIf modulID = "RAPP" Then
            ' Four fixed RAPP codes carry referenzID as a suffix, e.g. referenzID "X" gives
            ' STDU_X, TAGU_X, STDG_X and STDP_X.
            ar.Add(New gecko.lib.Runtime.myItems("STDU_" & referenzID, "Ferienguthaben Std.", ""))
            ar.Add(New gecko.lib.Runtime.myItems("TAGU_" & referenzID, "Ferienguthaben Tage", ""))
            ar.Add(New gecko.lib.Runtime.myItems("STDG_" & referenzID, "Zeitguthaben", ""))
            ar.Add(New gecko.lib.Runtime.myItems("STDP_" & referenzID, "Arbeitspensum %", ""))

            Dim dt As DataTable = GetCodes("KTOKLASSE", connectString)
            If dt IsNot Nothing Then
                For Each dr As DataRow In dt.Rows
                    Dim kz As String = IsVar(dr("OPTION3"))
                    ' Only KTOKLASSE codes with a non-empty OPTION3 add entries. A nonzero length
                    ' converts to True. With OPTION3 "A" and referenzID "X" this adds STD_A_X and
                    ' STDM_A_X.
                    If kz.Length Then
                        ar.Add(New gecko.lib.Runtime.myItems("STD_" & kz & "_" & referenzID, "Std IST->" & kz, ""))
                        ar.Add(New gecko.lib.Runtime.myItems("STDM_" & kz & "_" & referenzID, "Std Mittelwert->" & kz, ""))
                    End If
                Next
            End If
        ElseIf modulID = "PEKO" Then
            Dim withReggrp As Boolean = False
            ' Register groups are read from the code table named REGGRP_ plus referenzID. Any row
            ' there switches to per-group codes; otherwise the single-group fallback further below
            ' is used.
            Dim dt As DataTable = gecko.lib.Karteien.InternCode.LoadCodes("REGGRP_" & referenzID, True, connectString, "", False)
            If dt IsNot Nothing Then
                If dt.Rows.Count Then withReggrp = True
            End If

            If withReggrp = True Then
                Dim reggrp_Old As String = ""
                For Each dr As DataRow In dt.Rows
                    Dim reggrp As String = IsVar(dr("OPTION2"))
                    ' Duplicates are only skipped when they follow each other: OPTION2 values A,
                    ' A, B give one set for A and one for B, but A, B, A give A twice. Rows with
                    ' an empty OPTION2 are ignored.
                    If Not (reggrp.Length = 0) And Not (reggrp = reggrp_Old) Then
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_GE", reggrp & ": Eingegangene Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_GP", reggrp & ": Pendente Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_GT", reggrp & ": Bestand Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_GF", reggrp & ": Erledigte Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_GF%", reggrp & ": Erledigungsstand", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_BE", reggrp & ": Bewilligte Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_AB", reggrp & ": Abgelehnte Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_AN", reggrp & ": Annullierte Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_SI", reggrp & ": Sistierte Geschäfte", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_DLZ", reggrp & ": Durchlaufzeit (Arbeitstage)", ""))
                        ar.Add(New gecko.lib.Runtime.myItems(reggrp & "_DLZ%", reggrp & ": Durchlaufzeit (Anteil in %)", ""))
                        reggrp_Old = reggrp
                    End If
                Next
            Else
                ' Without register groups, referenzID is the prefix. This list has ten codes and
                ' no _DLZ% entry, unlike the eleven per group above.
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_GE", "Eingegangene Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_GP", "Pendente Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_GT", "Bestand Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_GF", "Erledigte Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_GF%", "Erledigungsstand", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_BE", "Bewilligte Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_AB", "Abgelehnte Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_AN", "Annullierte Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_SI", "Sistierte Geschäfte", ""))
                ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_DLZ", "Durchlaufzeit", ""))
            End If
        ElseIf modulID = "BAKO" Then
            ' BAKO has a fixed set of six codes, all prefixed by referenzID.
            ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_GE", "Eingegangene Gesuche", ""))
            ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_BE", "Bewilligungen", ""))
            ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_DLZ", "Durchlaufzeit (Arbeitstage)", ""))
            ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_DLZ%", "Durchlaufzeit (Anteil in %)", ""))
            ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_KOS", "Baukosten", ""))
            ar.Add(New gecko.lib.Runtime.myItems(referenzID & "_AGF", "Anrechenbare Geschossfläche (Neubauten)", ""))
        End If

        Return ar
    End Function

#End Region

    ''' <summary>
    ''' Returns the overview columns for one card, or for all cards when karteID is empty. The order
    ''' is CKARTE, Z1S1, ID, so rows of one card stay together and follow Z1S1.
    ''' </summary>
    Public Shared Function GetData(ByVal karteID As String, connectString As String) As DataTable

        Dim strSql As String = "Select ID, BEZ, CKARTE, Z1S1, REFCODE, ME, ART From cfCockpitZeile"
        If karteID.Length Then
            strSql = strSql & " Where CKARTE='" & SqlText(karteID) & "'"
        End If
        strSql = strSql & " Order By CKARTE, Z1S1, ID"

        Dim dt As DataTable = GetDataTable(strSql, connectString, ConnectionType.Missing)
        Return dt
    End Function

    ''' <summary>
    ''' Copies one row of card karteID to a new ID. It returns "" on success, otherwise the message
    ''' from validation or from Save.
    ''' </summary>
    Public Shared Function Copy(ByVal strID_OLD As String, strID_New As String, karteID As String, benutzerLogin As String, connectString As String) As String
        '-------------------------------
        'static member
        '-------------------------------

        If strID_OLD.Length = 0 Then
            Return "ID Zeile OLD nicht definiert"
        End If
        If strID_New.Length = 0 Then
            Return "ID Zeile NEW nicht definiert"
        End If

        If karteID.Length = 0 Then
            Return "ID Karte nicht definiert"
        End If

        ' The new ID must be free. Save then sees no existing row for it, so the copy is added
        ' rather than overwriting another row.
        If IsExisting(strID_New, connectString) Then
            Return "Identifikation '" & strID_New & "' bereits vorhanden."
        End If

        Dim acItems As New Items
        Dim strWhere As String, strReturn As String
        strWhere = "cfCockpitZeile.CKARTE='" & SqlText(karteID) & "'"
        strWhere = strWhere & " And cfCockpitZeile.ID='" & SqlText(strID_OLD) & "'"
        ' The filter names both card and ID. A source ID that exists only on another card gives
        ' zero rows and fails the uniqueness check below.
        acItems.Read(strWhere, "", connectString)

        If acItems.List Is Nothing Then
            Return "Objekt konnte nicht erstellt werden. Aktion abgebrochen."
        End If
        If acItems.List.Count <> 1 Then
            Return "Objekt nicht eindeutig. Aktion abgebrochen."
        End If

        ' The read Item itself is changed and saved; only its ID differs from the source row, and
        ' every other column is written unchanged.
        Dim copyItem As New Item
        copyItem = acItems.List(0)
        copyItem.ZeileID = strID_New
        strReturn = copyItem.Save(benutzerLogin, connectString)

        Return strReturn
    End Function

    ''' <summary>
    ''' Removes a line and its data. cfCockpitData rows with CINDIKATOR equal to the ID are deleted
    ''' first, then the cfCockpitZeile row. A non-empty message from either step stops the method
    ''' and is returned.
    ''' </summary>
    Public Shared Function Delete(ByVal strID As String, connectString As String) As String
        '-------------------------------
        'static member
        '-------------------------------

        Dim strReturn As String

        If strID.Length = 0 Then
            Return "ID nicht definiert"
        End If

        Dim strSql As String
        strSql = "Delete From cfCockpitData"
        strSql = strSql & " Where CINDIKATOR='" & SqlText(strID) & "'"
        strReturn = DbsExecuteNoneQuery(strSql, connectString)
        If strReturn.Length Then
            Return strReturn
        End If

        ' RecDel takes parallel arrays of key columns and values; here a single-element pair for
        ' the ID key.
        Dim strColumnsPrimKey() As String = New String(0) {}
        Dim strValuesPrimKey() As String = New String(0) {}
        strColumnsPrimKey(0) = "ID"
        strValuesPrimKey(0) = strID

        strReturn = RecDel("cfCockpitZeile", strColumnsPrimKey, strValuesPrimKey, connectString)

        If strReturn.Length Then
            Return strReturn
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Renames a line ID and returns two strings. Element 0 holds a readable message and element 1
    ''' the underlying error text; both are "" on success. Validation failures fill element 0 only.
    ''' </summary>
    Public Shared Function Rename(ByVal strID_Old As String, strID_New As String, connectString As String) As String()
        '-------------------------------
        'static member
        '-------------------------------

        Dim strReturn As String
        Dim strValues(1) As String
        strValues(0) = ""
        strValues(1) = ""
        If strID_Old.Length = 0 Then
            strValues(0) = "ID ALT nicht definiert"
            Return strValues
        End If
        If strID_New.Length = 0 Then
            strValues(0) = "ID NEU nicht definiert"
            Return strValues
        End If

        If IsExisting(strID_New, connectString) Then
            strValues(0) = "Datensatz " & strID_New & " besteht bereits."
            Return strValues
        End If

        'update          ===========================================================

        Dim strTables() As String = New String(0) {}
        Dim strSql As String
        Dim i As Integer

        ' Referencing tables are listed in strTables and updated before cfCockpitZeile; a table
        ' that does not exist is skipped. Adding another referencing table means growing this
        ' array.
        strTables(0) = "cfCockpitData"
        For i = 0 To strTables.Length - 1
            If TableExists(strTables(i), connectString, Nothing) Then
                strSql = "Update " & strTables(i)
                strSql = strSql & " Set CINDIKATOR='" & SqlText(strID_New) & "'"
                strSql = strSql & " Where CINDIKATOR='" & SqlText(strID_Old) & "'"
                strReturn = DbsExecuteNoneQuery(strSql, connectString)
                If strReturn.Length Then
                    strValues(0) = "Rename: CINDIKATOR konnte in der Tabelle " & strTables(i) & " nicht aktualisiert werden."
                    strValues(1) = strReturn
                    Return strValues
                End If
            End If
        Next

        ' The line row itself is renamed last, after its references already point to the new ID.
        strSql = "Update cfCockpitZeile"
        strSql = strSql & " Set ID='" & SqlText(strID_New) & "'"
        strSql = strSql & " Where ID='" & SqlText(strID_Old) & "'"
        strReturn = DbsExecuteNoneQuery(strSql, connectString)
        If strReturn.Length Then
            strValues(0) = "Rename: ID konnte in der Tabelle cfCockpitZeile nicht aktualisiert werden."
            strValues(1) = strReturn
        End If

        Return strValues
    End Function

    ''' <summary>
    ''' Symbolic names for the ART codes. The dummy field is there because a VB structure must
    ''' declare at least one instance member. Saldozeile is "2", which GetZeilenArten labels as per
    ''' Stichtag.
    ''' </summary>
    Public Structure ArtCd
        Dim dummy As String
        Public Const Datenzeile As String = "0"
        Public Const Saldozeile As String = "2"
        Public Const Kalkulationszeile As String = "7"
        Public Const Titel As String = "9"
    End Structure

#Region "class Item"

    ''' <summary>
    ''' One cfCockpitZeile row. It is filled by the DataRow constructor or by assigning properties,
    ''' and written back with Save.
    ''' </summary>
    Public Class Item

#Region "Constructors and destructors"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Friend so only code in this assembly, such as Items.Read, builds items from data rows.
        ''' The row must contain every column CollectData reads.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow)
            CollectData(dr)
        End Sub

#End Region

#Region "Eigenschaften"

        '.............................      Eigenschaften     .........................
#Region "Eigenschaften"

        Public Property KarteID() As String = String.Empty
        Public Property ZeileID() As String = String.Empty
        Public Property Bezeichnung() As String = String.Empty
        Public Property Z1S1() As String = String.Empty
        Public Property Einheit() As String = String.Empty
        Public Property SteuerCode() As String = String.Empty
        Public Property ZeilenArt() As String = String.Empty
        Public Property Berechnung() As String = String.Empty

        ''' <summary>
        ''' Maps the stored NOPRINT text to a flag. Only "1" reads as True; the setter always writes
        ''' "0" or "1".
        ''' </summary>
        Public Property ZeileNichtDrucken() As Boolean
            Get
                If _noPrint = "1" Then Return True
                Return False
            End Get
            Set(value As Boolean)
                _noPrint = "0"
                If value = True Then
                    _noPrint = "1"
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only text "BENUTZER - MDATUM" built when the row was loaded; for an item created
        ''' with New it stays "".
        ''' </summary>
        Public ReadOnly Property Mutation() As String
            Get
                Return _mutiertDurchAm
            End Get
        End Property

        Private _noPrint As String = "0"
        Private _mutiertDurchAm As String = ""

#End Region

#End Region

        '.............................      Methode     .........................
#Region "CollectData"

        Private Sub CollectData(dr As DataRow)

            ' Each column value passes through IsVar before it is stored in the string properties.
            KarteID = IsVar(dr("CKARTE"))
            ZeileID = IsVar(dr("ID"))
            Bezeichnung = IsVar(dr("BEZ"))
            Z1S1 = IsVar(dr("Z1S1"))
            Einheit = IsVar(dr("ME"))
            SteuerCode = IsVar(dr("REFCODE"))
            ZeilenArt = IsVar(dr("ART"))
            ' ART "D" is read as "0", the Datenzeile code, so callers only see the codes listed in
            ' GetZeilenArten.
            If ZeilenArt = "D" Then ZeilenArt = "0"
            Berechnung = IsVar(dr("BERECHNUNG"))
            _noPrint = IsVar(dr("NOPRINT"))

            _mutiertDurchAm = IsVar(dr("BENUTZER"))
            ' The separator is always added, so missing user and date give " - ".
            _mutiertDurchAm = _mutiertDurchAm & " - " & IsVar(dr("MDATUM"))

        End Sub

#End Region

        '.............................      save     .........................
#Region "Save"

        ''' <summary>
        ''' Validates, fills defaults, then inserts or updates by the ID key. It returns "" or the
        ''' message from RecAdd or RecEdit, and a validation text when a check fails. "-" counts as
        ''' undefined for card and ID.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String, connectString As String) As String
            Dim strReturn As String
            If KarteID.Length = 0 Or KarteID = "-" Then
                Return "CKARTE nicht definiert"
            End If
            If ZeileID.Length = 0 Or ZeileID = "-" Then
                Return "ID nicht definiert"
            End If
            If Bezeichnung.Length = 0 Then
                ' An empty label takes the ID. A label longer than 50 characters keeps its first
                ' 50, e.g. 60 characters become 50. Both changes stay on the object after the
                ' call.
                Bezeichnung = ZeileID
            End If
            If Bezeichnung.Length > 50 Then
                Bezeichnung = Bezeichnung.Substring(0, 50)
            End If
            If ZeilenArt.Length = 0 Then
                ZeilenArt = "0"
            End If
            If _noPrint.Length = 0 Then
                _noPrint = "0"
            End If

            Dim columNames As String()
            Dim columValues As String()
            ' The key is ID alone, so the same ID on another card counts as the same row.
            Dim primkeyColumNames() As String = New String(0) {}
            Dim primKeyValues() As String = New String(0) {}
            primkeyColumNames(0) = "ID"
            primKeyValues(0) = ZeileID

            ' New String(8) makes nine elements, indices 0 to 8, one per column below; names and
            ' values are matched by index.
            columNames = New String(8) {}
            columValues = New String(8) {}

            columNames(0) = "CKARTE"
            columNames(1) = "ID"
            columNames(2) = "BEZ"
            columNames(3) = "Z1S1"
            columNames(4) = "REFCODE"
            columNames(5) = "ME"
            columNames(6) = "ART"
            columNames(7) = "BERECHNUNG"
            columNames(8) = "NOPRINT"

            columValues(0) = KarteID
            columValues(1) = ZeileID
            columValues(2) = Bezeichnung
            columValues(3) = Z1S1
            columValues(4) = SteuerCode
            columValues(5) = Einheit
            columValues(6) = ZeilenArt
            columValues(7) = Berechnung
            columValues(8) = _noPrint

            strReturn = ""
            ' An existing row with this ID is edited, otherwise a new row is added.
            If RecIsAdded("cfCockpitZeile", primkeyColumNames, primKeyValues, connectString, Nothing) Then
                strReturn = RecEdit("cfCockpitZeile", columNames, columValues, primkeyColumNames, primKeyValues, benutzerID, connectString, False)
            Else
                strReturn = RecAdd("cfCockpitZeile", columNames, columValues, benutzerID, connectString, False)
            End If

            Return strReturn
        End Function


#End Region

    End Class

#End Region

#Region "class Items"

    ''' <summary>
    ''' Loads cfCockpitZeile rows into List as Item objects.
    ''' </summary>
    Public Class Items


        '-- items  -------------------
        Private _items As New ItemsCollection
        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal value As ItemsCollection)
                _items = value
            End Set
        End Property


        'public method  -------------------------------------------------------------------
        Public Sub Read(ByVal filterExpression As String, sortExpression As String, connectString As String)

            ' An empty sort falls back to Z1S1.
            Dim sortKey As String = sortExpression
            If sortKey.Length = 0 Then sortKey = "Z1S1"

            ' filterExpression and sortExpression go into the SQL as given, so callers must pass
            ' complete, quoted SQL fragments, as Copy does.
            Dim strSql As String = "Select * From cfCockpitZeile"
            If filterExpression.Length Then
                strSql = strSql & " Where " & filterExpression
            End If
            strSql = strSql & " Order By " & sortKey

            Dim dt As DataTable = GetDataTable(strSql, connectString, ConnectionType.Missing)
            ' When no table comes back, List is left as it was.
            If dt Is Nothing Then Exit Sub

            Dim dr As DataRow
            ' Items are appended without clearing List, so a second Read adds to the rows of the
            ' first.
            For Each dr In dt.Rows
                Dim objItem As New Item(dr)
                List.Add(objItem)
            Next

        End Sub


    End Class

    ''' <summary>
    ''' Typed collection over CollectionBase; the indexer casts the stored objects back to Item.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase

        Public Sub New()
            MyBase.New()
        End Sub

        Default Public Property Item(ByVal index As Integer) As Item
            Get
                Return DirectCast(List.Item(index), Item)
            End Get
            Set(ByVal value As Item)
                List.Item(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Friend, so outside the assembly items can be read or replaced by index but not added.
        ''' </summary>
        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function

    End Class


#End Region

End Class

End Namespace
