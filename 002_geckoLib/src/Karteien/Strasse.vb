Imports gecko.runtime
Imports gecko.runtime.DataLayer

Namespace Karteien
''' <summary>
''' Shared members build SQL text for the Strasse table and run it through the DataLayer helpers.
''' Nested classes hold one row (Item), a list of rows (Items, ItemsCollection) and a tab-separated
''' file import (Import). Rows whose LC column is 'J' count as deleted, and many of the reads here
''' leave them out.
''' </summary>
Public Class Strasse
    ''' <summary>
    ''' Table name handed to the DataLayer row helpers (RowIsAdded, DeleteRow, UpdateRow). The SQL
    ''' text built elsewhere in this class writes "Strasse" literally, so a rename must touch both.
    ''' </summary>
    Private Const mTableName As String = "Strasse"
    ''' <summary>
    ''' Provider passed to every DataLayer call in this class; the generated SQL relies on the SQL
    ''' Server form TOP (...).
    ''' </summary>
    Private Shared pt As ProviderType = ProviderType.SqlServer

    ''' <summary>
    ''' Language codes as numbers. STRSPRACHE stores them as four-character text, and SetDefaults
    ''' falls back to "9901", the German value.
    ''' </summary>
    Public Enum SprachCode
        German = 9901
        French = 9902
        Italian = 9903
    End Enum

    ''' <summary>
    ''' Column name constants for the Strasse table. In two cases the constant name and the column
    ''' text differ: STROFFIZIEL1 holds "STROFFIZIEL" and ESTRSX1_ALT holds "ESTRSX_ALT". STRVAL,
    ''' STRFLAG and LC are used below as literals and have no constant here.
    ''' </summary>
    Structure DefTbl
        Const ID As String = "ID" 'ID, UniqueIdentifier, Not NULL
        Const OBJEKT_ID As String = "OBJEKT_ID" 'Defaultwert , char(16)
        Const ESID As String = "ESID" 'EidgStrasseName, char(30)
        Const ESTRID As String = "ESTRID" 'EidgStrasseIndex, char(10)
        Const ESTRSX As String = "ESTRSX" 'EidgStrasseIndex1, char(1)
        Const STRNAME1 As String = "STRNAME1" 'StrasseNameLang, char(30)
        Const STRNAMK1 As String = "STRNAMK1" 'StrasseName1 (Kurz), char(12)
        Const STRINDX1 As String = "STRINDX1" 'StrasseIndex1, char(30)
        Const GDEKT As String = "GDEKT" 'Kanton, char(2)
        Const GDENR As String = "GDENR" 'Gemeindenummer, char(4)
        Const STRSPRACHE As String = "STRSPRACHE" 'Sprache,char(4)
        Const STROFFIZIEL1 As String = "STROFFIZIEL" 'Offizieller Strassenname, varchar(?)
        ''' <summary>
        ''' ESTRID_ALT and ESTRSX_ALT receive the previous federal index in ChangeESTRID, so
        ''' StrassenIdByEstrid can still find a record by its old index.
        ''' </summary>
        Const ESTRID_ALT As String = "ESTRID_ALT"
        Const ESTRSX1_ALT As String = "ESTRSX_ALT"
        Const SPLZ As String = "SPLZ" 'LandPLZNr, char(5), Beispiel: CH894
        Const SPLZZ As String = "SPLZZ" 'LandPLZNrZ, char(4), Wert "0" ist erlaubt, bei CH-PLZ ist LandPLZNrZ = 0. DBNull.Value ist nicht erlaubt
        Const SPLZNAME As String = "SPLZNAME" 'PLZ, varchar
        Const STRANR As String = "STRANR" 'Amtliche Strassennummer
        Const STRGEO As String = "STRGEO" 'Georeferenzdaten
        Const STRNUM As String = "STRNUM" 'Type of Numbering
        Const BENUTZER As String = "BENUTZER" 'Nachgeführt von Benutzer ...
        Const MDATUM As String = "MDATUM" 'Nachgeführt am ...
    End Structure

    'GWR required fields 
    Public Class GWR
        ''' <summary>
        ''' Structure fields have no initializers, so every field here starts as Nothing rather than
        ''' an empty string.
        ''' </summary>
        Structure StreetLocalisation
            Dim PlzNr As String
            Dim PlzZusatz As String
            Dim PlzName As String
            Dim AmtlicheStrassenNr As String
        End Structure
        Structure Adresse
            Dim Strassenname As String
            Dim GemeindeNr As String
            Dim Postleitzahl As String
        End Structure
    End Class

    'Escapes a text value for use inside a SQL string literal.
    Private Shared Function SqlText(ByVal value As String) As String
        ' Doubling each single quote keeps the value inside its quoted literal, e.g. O'Brien
        ' becomes O''Brien. Nothing yields an empty literal, so the comparison is then against ''.
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

#Region " Strassen Get "

    ''' <summary>
    ''' Search criteria for SqlSelectCommand. Each field defaults to "", and an empty field adds no
    ''' condition; a field set to Nothing would fail on its Length check.
    ''' </summary>
    Public Class SelectFilter
        Public Name As String = ""
        Public Plz As String = ""
        Public MutiertAm As String = ""
        Public MutiertDurch As String = ""
    End Class

    ''' <summary>
    ''' Returns SQL text only; the caller executes it. Example: Name "Haupt", Plz "8000",
    ''' sortByColumn "" and setTopX 50 give SELECT TOP (50) Strasse.ID, … FROM Strasse WHERE
    ''' Strasse.LC&lt;&gt;'J' AND Strasse.STRNAME1 LIKE 'Haupt%' AND Strasse.SPLZ='8000' ORDER BY
    ''' Strasse.STRNAME1, Strasse.ESTRSX.
    ''' </summary>
    Public Shared Function SqlSelectCommand(ByVal f As SelectFilter,
                                            ByVal sortByColumn As String,
                                            Optional ByVal setTopX As Integer = 0) As String
        Dim cmd As String
        cmd = "SELECT "
        ' The default 0 leaves the row count unlimited. Any other value, negative ones included,
        ' is written into TOP (...) as given.
        If setTopX <> 0 Then
            cmd &= "TOP (" & setTopX.ToString & ") "
        End If
        cmd &= "Strasse.ID"
        cmd &= ", Strasse.ESID"
        cmd &= ", Strasse.SPLZ"
        cmd &= ", Strasse.ESTRID"
        cmd &= ", Strasse.ESTRSX"
        ' STRNAME1 comes back under the alias BEZ, which is why the sort branch below treats "BEZ"
        ' like an empty sort column.
        cmd &= ", Strasse.STRNAME1 AS BEZ"
        cmd &= ", Strasse.SPLZNAME"
        cmd &= ", Strasse.STRANR"
        cmd &= ", Strasse.STRGEO"
        cmd &= ", Strasse.GDENR"
        cmd &= ", Strasse.MDATUM"
        cmd &= ", Strasse.BENUTZER"
        cmd &= " FROM Strasse"
        ' LC='J' marks a soft-deleted street (see Delete). Under SQL comparison rules a NULL LC
        ' also fails this test, so such rows are hidden as well.
        cmd &= " WHERE Strasse.LC<>'J'"
        If f.Name.Length <> 0 Then
            ' Name is a prefix match: the trailing % lets "Haupt" find "Hauptstrasse". SqlText
            ' only doubles quotes, so a % or _ inside the name still acts as a LIKE wildcard.
            cmd &= " AND Strasse.STRNAME1 LIKE '" & SqlText(f.Name) & "%'"
        End If
        If f.Plz.Length <> 0 Then
            cmd &= " AND Strasse.SPLZ='" & SqlText(f.Plz) & "'"
        End If
        If f.MutiertAm.Length <> 0 Then
            ' The date filter is a plain equality test on MDATUM against the text as given.
            cmd &= " AND Strasse.MDATUM='" & SqlText(f.MutiertAm) & "'"
        End If
        If f.MutiertDurch.Length <> 0 Then
            cmd &= " AND Strasse.BENUTZER='" & SqlText(f.MutiertDurch) & "'"
        End If
        ' Or evaluates both sides, so sortByColumn must not be Nothing. Any other column name is
        ' inserted unescaped after "Strasse." with STRNAME1 as tiebreaker, e.g. "SPLZ" gives ORDER
        ' BY Strasse.SPLZ, Strasse.STRNAME1, Strasse.ESTRSX.
        If sortByColumn.Length = 0 Or sortByColumn = "BEZ" Then
            cmd &= " ORDER BY Strasse.STRNAME1"
        Else
            cmd &= " ORDER BY Strasse." & sortByColumn
            cmd &= ", Strasse.STRNAME1"
        End If
        ' ESTRSX is always the last sort key, so records of one street name come out in index
        ' order.
        cmd &= ", Strasse.ESTRSX"
        Return cmd
    End Function

    ''' <summary>
    ''' Builds key/value pairs for display. The key is the row ID and the value joins STRNAME1,
    ''' SPLZ, SPLZNAME, ESTRID and ESID, e.g. "Hauptstrasse - 8000 Ort (123 / 456)".
    ''' </summary>
    Public Shared Function ToList(ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
        Dim cmd As String
        Dim dt As DataTable
        Dim al As New List(Of KeyValuePair(Of String, String))
        Dim key As String
        Dim value As String
        cmd = "SELECT ID"
        cmd &= ", STRNAME1"
        cmd &= ", SPLZ"
        cmd &= ", SPLZNAME"
        cmd &= ", ESTRID"
        cmd &= ", ESID"
        cmd &= " FROM Strasse"
        cmd &= " WHERE LC<>'J'"
        cmd &= " ORDER BY STRNAME1"
        dt = GetData(cmd, Nothing, connectString, pt, "", Nothing)
        ' When GetData returns Nothing the method still returns an empty list, never Nothing.
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                key = Format.ToString(dr.Item("ID"))
                value = Format.ToString(dr.Item("STRNAME1"))
                value &= " - " & Format.ToString(dr.Item("SPLZ"))
                value &= " " & Format.ToString(dr.Item("SPLZNAME"))
                value &= " (" & Format.ToString(dr.Item("ESTRID"))
                value &= " / " & Format.ToString(dr.Item("ESID"))
                value &= ")"
                al.Add(New KeyValuePair(Of String, String)(key, value))
            Next
        End If
        Return al
    End Function

    ''' <summary>
    ''' Lists the active records that share one federal identifier. id is compared with ESID when
    ''' searchForESID is True and with ESTRID otherwise; the keys are row IDs.
    ''' </summary>
    Public Shared Function GetIndexes(ByVal id As String,
                                      ByVal searchForESID As Boolean,
                                      ByVal connectString As String) As List(Of KeyValuePair(Of String, String))
        Dim cmd As String
        Dim dt As DataTable
        Dim al As New List(Of KeyValuePair(Of String, String))
        Dim key As String
        Dim value As String
        cmd = "SELECT ID"
        cmd &= ", ESTRSX"
        cmd &= ", SPLZ"
        cmd &= ", SPLZNAME"
        cmd &= " FROM Strasse"
        If searchForESID Then
            cmd &= " WHERE ESID='" & SqlText(id) & "'"
        Else
            cmd &= " WHERE ESTRID='" & SqlText(id) & "'"
        End If
        cmd &= " AND LC<>'J'"
        'Bug 4120: Die Postleitzahl ist massgebend bei der Sortierung.
        If searchForESID Then
            ' The ESID search orders by postal code and the ESTRID search by running index,
            ' matching what each display text shows first.
            cmd &= " ORDER BY SPLZ"
        Else
            cmd &= " ORDER BY ESTRSX"
        End If
        dt = GetData(cmd, Nothing, connectString, pt, "", Nothing)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                key = Format.ToString(dr.Item("ID"))
                value = ""
                'Bug 4120: Bei zweiter Suche ist die PLZ das Kriterium. Es ist daher nicht nötig, ESTRSX einzeln anzeigen.
                If searchForESID = False Then value = (Format.ToString(dr.Item("ESTRSX")) & " - ").PadRight(6, " "c)
                value &= Format.ToString(dr.Item("SPLZ")) & " " & Format.ToString(dr.Item("SPLZNAME"))
                al.Add(New KeyValuePair(Of String, String)(key, value))
            Next
        End If
        Return al
    End Function

    ''' <summary>
    ''' Returns "STRNAME1, SPLZ SPLZNAME", e.g. "Hauptstrasse, 8000 Ort", or "" when no row comes
    ''' back. The query has no LC condition, so a soft-deleted street still yields its address.
    ''' </summary>
    Public Shared Function Adresse(ByVal pStrassenID As String, ByVal connectString As String) As String
        Dim cmd As String
        Dim dr As DataRow
        Dim result As String = ""
        cmd = "SELECT STRNAME1, SPLZ, SPLZNAME"
        cmd &= " FROM Strasse"
        cmd &= " WHERE ID='" & SqlText(pStrassenID) & "'"
        dr = GetDataRow(cmd, Nothing, connectString, pt, True, "", Nothing)
        If dr IsNot Nothing Then
            result = Format.ToString(dr.Item("STRNAME1"))
            result &= ", " & Format.ToString(dr.Item("SPLZ"))
            result &= " " & Format.ToString(dr.Item("SPLZNAME"))
        End If
        Return result
    End Function

    Public Shared Function IsExisting(ByVal strassenID As String,
                                      ByVal connectString As String) As Boolean
        ' Existence is checked through RowIsAdded on the ID column alone.
        Dim feldName As String() = {DefTbl.ID}
        Dim feldwerte As String() = {strassenID}
        Return RowIsAdded(mTableName,
                          feldName,
                          feldwerte,
                          connectString,
                          pt,
                          True)
    End Function

    'Deletes a Strasse
    Public Shared Function Delete(ByVal strStrasseID As String, ByVal setLöschCode As Boolean,
                                  ByVal connectString As String) As String()
        ' The two-element result is (message, database detail). Both stay "" on success, and a
        ' validation failure fills only element 0.
        Dim result(1) As String
        result(0) = ""
        result(1) = ""
        'StrassenID
        If strStrasseID.Length = 0 Then
            result(0) = "ID Strasse nicht definiert."
            Return result
        End If

        'Checks if EidgStrasse has an reference in database. Mustn't be null.
        Dim strTableName As String = HasReferenzItems(strStrasseID,
                                                      connectString)
        If strTableName.Length <> 0 Then
            result(0) = "Bei dieser Strasse sind Referenzen in der Tabelle '" & strTableName & "' vorhanden. Strasse kann nicht entfernt werden."
            Return result
        End If

        ' setLöschCode chooses a soft delete over removing the row with DeleteRow. The soft delete
        ' sets LC='J', keeps the row and hides it from reads that filter on LC.
        If setLöschCode = True Then
            Dim cmd As String
            Dim oprDb As DbOperationResult
            cmd = "UPDATE Strasse"
            cmd &= " SET LC='J'"
            cmd &= " WHERE ID='" & SqlText(strStrasseID) & "'"
            oprDb = ExecuteSqlCommand(cmd, connectString, pt)
            ' A non-empty ErrorMessage from the database call is reported with a fixed message in
            ' element 0 and the database text in element 1.
            If oprDb.ErrorMessage.Length <> 0 Then
                result(0) = "Löschcode konnte in der Datenbank nicht gesetzt werden."
                result(1) = oprDb.ErrorMessage
                Return result
            End If
        Else
            Dim feldName As String() = {DefTbl.ID}
            Dim feldwerte As String() = {strStrasseID}
            Dim oprDb As DbOperationResult
            oprDb = DeleteRow(mTableName,
                              feldName,
                              feldwerte,
                              connectString,
                              pt)
            If oprDb.ErrorMessage.Length <> 0 Then
                result(0) = "Strasse konnte in der Datenbank nicht gelöscht werden."
                result(1) = oprDb.ErrorMessage
                Return result
            End If
        End If
        Return result
    End Function

    'Checks if EidgStrasse has an reference in database. Mustn't be null.
    Public Shared Function HasReferenzItems(ByVal strStrasseID As String,
                                            ByVal connectString As String) As String
        ' Parallel arrays: arrColumnIDName(i) is the column of arrTableName(i) that holds a
        ' Strasse ID, so a new table needs its column at the same position.
        Dim arrTableName() As String =
            {"GebEingang"}
        Dim arrColumnIDName() As String =
            {"STRID"}
        Dim cmd As String
        Dim result As String
        For i As Integer = 0 To arrTableName.Length - 1
            ' A table is queried only when DbTableExists confirms it, with the LC column name
            ' passed along. A table that is not there is skipped rather than treated as an error.
            If DbTableExists(arrTableName(i), connectString, pt, "LC") = True Then
                cmd = "SELECT TOP 1 LC FROM " & arrTableName(i)
                cmd &= " WHERE " & arrColumnIDName(i) & "='" & SqlText(strStrasseID) & "'"
                cmd &= " AND LC<>'J'" 'Kein DBNull.Value zulässig.
                result = GetSingleStringValue(cmd,
                                              Nothing,
                                              connectString,
                                              pt,
                                              "",
                                              Nothing)
                ' Any non-empty LC value means an active referencing row exists. The first such
                ' table name is returned and later tables are not queried; "" means no reference
                ' was found.
                If result.Length <> 0 Then Return arrTableName(i)
            End If
        Next
        Return ""
    End Function

    'Resolves StrassenID from an Estrid (Estrid, Estrsx, StrasseNameLang, StrasseNameKurz). 
    Public Shared ReadOnly Property StrassenIdByEstrid(ByVal eStrID As String,
                                                       ByVal eStrSX As String,
                                                       ByVal connectString As String) As String
        Get
            ' Matches either the current index (ESTRID, ESTRSX) or the previous one kept in
            ' ESTRID_ALT/ESTRSX_ALT. An empty eStrSX drops the index condition from both halves.
            ' Example: "123" and "0" give WHERE (ESTRID='123' AND ESTRSX='0') OR (ESTRID_ALT='123'
            ' AND ESTRSX_ALT='0').
            Dim cmd As String
            Dim result As String
            cmd = "SELECT ID FROM Strasse"
            cmd &= " WHERE (ESTRID='" & SqlText(eStrID) & "'"
            If eStrSX.Length <> 0 Then cmd &= " AND ESTRSX='" & SqlText(eStrSX) & "'"
            cmd &= ")"
            cmd &= " OR (ESTRID_ALT='" & SqlText(eStrID) & "'"
            If eStrSX.Length <> 0 Then cmd &= " AND ESTRSX_ALT='" & SqlText(eStrSX) & "'"
            cmd &= ")"
            cmd &= " ORDER BY ESTRSX ASC" ' sort by active index first
            result = GetSingleStringValue(cmd,
                                          Nothing,
                                          connectString,
                                          pt,
                                          "",
                                          Nothing)
            Return result
        End Get
    End Property

    'Resolves StrassenID from a ESID (ESID, PLZ, StrasseNameLang, StrasseNameKurz)
    Public Shared ReadOnly Property StrassenIdByESID(ByVal esid As String,
                                                     ByVal plz As String,
                                                     ByVal connectString As String) As String
        Get
            ' An empty plz searches every postal code of the ESID. With several matches, the ID of
            ' the row whose SPLZ text sorts first is taken. There is no LC condition here.
            Dim cmd As String
            Dim result As String
            cmd = "SELECT ID FROM Strasse"
            cmd &= " WHERE ESID='" & SqlText(esid) & "'"
            If plz.Length <> 0 Then cmd &= " AND SPLZ='" & SqlText(plz) & "'"
            cmd &= " ORDER BY SPLZ ASC" 'Bug 4121: Sort by PLZ.
            result = GetSingleStringValue(cmd,
                                       Nothing,
                                       connectString,
                                       pt,
                                       "",
                                       Nothing)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Input for ResolveStrassenID. ESTRSX is an Integer, so even its default 0 becomes the text
    ''' "0" and always adds an ESTRSX condition on the ESTRID path.
    ''' </summary>
    Public Class ResolveStrassenIdRequest
        Public ESID As String = ""
        Public ESTRID As String = ""
        Public ESTRSX As Integer = 0
        Public StrassennameKurz As String = ""
        Public StrassennameLang As String = ""
        Public StrassennameOffiziell As Boolean = False
        Public Kürzel As String = ""
        Public Art As String = ""
        Public AmtlicheStrassenNr As String = ""
        Public Postleitzahl As String = ""
        Public PostleitzahlZusatz As String = ""
        Public PostleitzahlOrtschaftNameLang As String = ""
        Public PostleitzahlOrtschaftNameKurz As String = ""
        Public GemeindeBfsNr As String = ""
    End Class

    'Gets intern StrassenID from GWR-object
    'Note: In case of multiple possibilities, return the newest (highest) value
    Public Class ResolveStrassenIdResponse
        ''' <summary>
        ''' An empty StrassenID means no record was found. ErrorMessage is filled only when an index
        ''' update after a name match fails.
        ''' </summary>
        Public StrassenID As String = ""
        Public ErrorMessage As String = ""
    End Class

    'Resolves StrassenID from GWR-object. 
    'First it tries to resolve the StrassenId from ESID or from (ESTRID, ESTRSX).
    'Then, if possible, tries it from StrassennameKurz and/or StrassennameLang.
    Public Shared Function ResolveStrassenID(ByVal req As ResolveStrassenIdRequest,
                                             ByVal connectString As String) As ResolveStrassenIdResponse
        Dim cp As New ResolveStrassenIdResponse
        cp.ErrorMessage = ""

        ' A non-empty ESID takes precedence, and ESTRID and ESTRSX are then ignored for the first
        ' lookup. Postleitzahl narrows the ESID search only when set.
        If req.ESID.Length <> 0 Then
            cp.StrassenID = StrassenIdByESID(req.ESID,
                                             req.Postleitzahl,
                                             connectString)
        Else
            ' req.ESTRSX.ToString is never empty, so StrassenIdByEstrid always filters on the
            ' running index here.
            cp.StrassenID = StrassenIdByEstrid(req.ESTRID,
                                               req.ESTRSX.ToString,
                                               connectString)
        End If

        ' The name fallback runs only when the index lookup found nothing and a long name is
        ' present. And evaluates both operands, so neither string may be Nothing.
        If cp.StrassenID.Length = 0 And req.StrassennameLang.Length <> 0 Then
            'Keine Strasse mit Index gefunden. Suche nach Strassenname.
            Dim searchForEstrid As Boolean = False
            ' The flag is True when ESID is set; it is passed as StrassenIdByName's searchForESID
            ' and chooses its ESTRID-only ordering.
            If req.ESID.Length <> 0 Then searchForEstrid = True
            cp.StrassenID = StrassenIdByName(req.Postleitzahl,
                                             req.PostleitzahlZusatz,
                                             req.StrassennameKurz,
                                             req.StrassennameLang,
                                             searchForEstrid,
                                             connectString)
            'Replacement strategy (outdated index) with possible ESID change.
            If cp.StrassenID.Length <> 0 And req.ESID.Length <> 0 Then
                ' A street found by name gets the request's ESID written onto it, so the next ESID
                ' lookup finds it directly. A failed update is reported in ErrorMessage while
                ' StrassenID stays set.
                cp.ErrorMessage = ChangeESID(cp.StrassenID,
                                             req.ESID,
                                             req.Postleitzahl,
                                             connectString)
            Else
                'Replacement strategy (outdated index) with possible ESTRID change.
                If cp.StrassenID.Length <> 0 And req.ESTRID.Length <> 0 Then
                    ' The found record's current index moves to the _ALT columns and the request's
                    ' index replaces it. Example: a record on 123/0 matched by name for request
                    ' 456/1 ends with ESTRID 456, ESTRSX 1, ESTRID_ALT 123 and ESTRSX_ALT 0.
                    cp.ErrorMessage = ChangeESTRID(cp.StrassenID,
                                                   req.ESTRID,
                                                   req.ESTRSX,
                                                   connectString)
                End If
            End If
        End If
        Return cp
    End Function

    ''' <summary>
    ''' Finds a street by postal code, postal code addition and name. plzZusatz is compared exactly,
    ''' so an empty value matches only rows whose SPLZZ is empty text, not the "0" that SetDefaults
    ''' stores.
    ''' </summary>
    Private Shared ReadOnly Property StrassenIdByName(ByVal plz As String, ByVal plzZusatz As String, ByVal strasseNameKurz As String, ByVal strasseNameLang As String, ByVal searchForESID As Boolean, ByVal connectString As String) As String
        Get
            Dim cmd As String
            Dim result As String
            cmd = "SELECT ID"
            cmd &= " FROM Strasse"
            cmd &= " WHERE SPLZ='" & SqlText(plz) & "'"
            cmd &= " AND SPLZZ='" & SqlText(plzZusatz) & "'"
            ' With both names either one may match; with neither name, every row of that postal
            ' code and addition qualifies. And evaluates both sides, so neither name may be
            ' Nothing.
            If strasseNameKurz.Length <> 0 And strasseNameLang.Length <> 0 Then
                cmd &= " AND (STRNAMK1='" & SqlText(strasseNameKurz) & "'"
                cmd &= " OR STRNAME1='" & SqlText(strasseNameLang) & "')"
            ElseIf strasseNameLang.Length <> 0 Then
                cmd &= " AND STRNAME1='" & SqlText(strasseNameLang) & "'"
            ElseIf strasseNameKurz.Length <> 0 Then
                cmd &= " AND STRNAMK1='" & SqlText(strasseNameKurz) & "'"
            End If
            ' With several matches the highest ESTRID, compared as text, comes first. Without ESID
            ' the lowest ESTRSX of that ESTRID then wins, e.g. rows 456/1, 456/0 and 123/0 give
            ' the ID of 456/0.
            If searchForESID Then
                cmd &= " ORDER BY ESTRID DESC"
            Else
                cmd &= " ORDER BY ESTRID DESC, ESTRSX ASC" ' sort descending by ESTRID and then ascending by ESTRSX (active index first)
            End If
            result = GetSingleStringValue(cmd,
                                          Nothing,
                                          connectString,
                                          pt,
                                          "",
                                          Nothing)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The two updates must run in this order. Copying ESTRID/ESTRSX into the _ALT columns first
    ''' keeps the old index, and the second update runs only if the copy succeeded. The returned
    ''' text is the error of the last statement run, "" on success.
    ''' </summary>
    Private Shared Function ChangeESTRID(ByVal strassenID As String, ByVal estrIdNeu As String, ByVal estrSxNeu As Integer, ByVal connectString As String) As String
        Dim cmd As String
        Dim oprDb As DbOperationResult
        cmd = "UPDATE Strasse"
        cmd &= " SET ESTRID_ALT=ESTRID"
        cmd &= ", ESTRSX_ALT=ESTRSX"
        cmd &= " WHERE ID='" & SqlText(strassenID) & "'"
        oprDb = ExecuteSqlCommand(cmd,
                                  connectString,
                                  pt)
        If oprDb.ErrorMessage.Length = 0 Then
            cmd = "UPDATE Strasse"
            cmd &= " SET ESTRID='" & SqlText(estrIdNeu) & "'"
            ' estrSxNeu is an Integer, so its decimal text needs no escaping.
            cmd &= ", ESTRSX='" & estrSxNeu.ToString & "'"
            cmd &= " WHERE ID='" & SqlText(strassenID) & "'"
            oprDb = ExecuteSqlCommand(cmd, connectString, pt)
        End If
        Return oprDb.ErrorMessage
    End Function

    ''' <summary>
    ''' Overwrites ESID on the one record with this ID and returns the database error text, "" on
    ''' success.
    ''' </summary>
    Private Shared Function ChangeESID(ByVal strassenID As String, ByVal esid As String, ByVal plz As String, ByVal connectString As String) As String
        Dim cmd As String
        Dim oprDb As DbOperationResult
        cmd = "UPDATE Strasse"
        cmd &= " SET ESID='" & SqlText(esid) & "'"
        cmd &= " WHERE ID='" & SqlText(strassenID) & "'"
        oprDb = ExecuteSqlCommand(cmd, connectString, pt)
        Return oprDb.ErrorMessage
    End Function

    ''' <summary>
    ''' ESTRID, Ortschaft and Name each read one column of an active record through GetValue and
    ''' return its text.
    ''' </summary>
    Public Shared ReadOnly Property ESTRID(ByVal strassenID As String, ByVal connectString As String) As String
        Get
            Dim result As String = GetValue(DefTbl.ESTRID, strassenID, connectString)
            Return result
        End Get
    End Property

    Public Shared ReadOnly Property Ortschaft(ByVal strassenID As String,
                                              ByVal connectString As String) As String
        Get
            Dim result As String = GetValue(DefTbl.SPLZNAME,
                                            strassenID,
                                            connectString)
            Return result
        End Get
    End Property

    Public Shared ReadOnly Property Name(ByVal strassenID As String,
                                         ByVal connectString As String) As String
        Get
            Dim result As String = GetValue(DefTbl.STRNAME1,
                                            strassenID,
                                            connectString)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' strColumnBEZ is placed unquoted into the SELECT list, so it must be a real column name. All
    ''' callers in this class pass a DefTbl constant.
    ''' </summary>
    Private Shared Function GetValue(ByVal strColumnBEZ As String,
                                     ByVal strStrasseID As String,
                                     ByVal connectString As String) As String
        Dim cmd As String
        Dim result As String
        cmd = "SELECT " & strColumnBEZ & " FROM Strasse"
        cmd &= " WHERE ID='" & SqlText(strStrasseID) & "'"
        cmd &= " And LC<>'J'"
        result = GetSingleStringValue(cmd,
                                      Nothing,
                                      connectString,
                                      pt,
                                      "",
                                      Nothing)
        Return result
    End Function

    'Updates the SPLZNAME from the PLZ-Table.
    Public Shared Function UpdatePLZName_TOCHECK(ByVal connectString As String, Optional ByVal queryTablePLZ As DataTable = Nothing) As String
        ' Each active row's place name is looked up from SPLZ and SPLZZ, in queryTablePLZ when one
        ' is passed and through the database otherwise. The name is written back only when the
        ' lookup returns text.
        Dim dt As DataTable
        Dim sPLZ As String
        Dim sPLZZ As String
        Dim sPLZNeu As String
        Dim sStrID As String
        Dim cmd As String
        cmd = "SELECT ID"
        cmd &= ", SPLZ"
        cmd &= ", SPLZZ"
        cmd &= " FROM Strasse"
        cmd &= " WHERE LC<>'J'"
        cmd &= " ORDER BY SPLZ, SPLZZ"
        dt = GetData(cmd, Nothing, connectString, pt, "", Nothing)
        If dt IsNot Nothing Then
            For Each dr As DataRow In dt.Rows
                sStrID = Format.ToString(dr.Item(DefTbl.ID))
                sPLZ = Format.ToString(dr.Item(DefTbl.SPLZ))
                sPLZZ = Format.ToString(dr.Item(DefTbl.SPLZZ))
                sPLZNeu = ""
                If queryTablePLZ Is Nothing Then
                    sPLZNeu = PLZ.Ortsname(sPLZ,
                                           sPLZZ,
                                           connectString)
                Else
                    sPLZNeu = PLZ.Ortsname_TOCHECK(sPLZ,
                                                   sPLZZ,
                                                   queryTablePLZ)
                End If

                ' An empty lookup leaves the stored SPLZNAME as it is rather than clearing it.
                If sPLZNeu.Length <> 0 Then
                    Dim regionCmd As String = "UPDATE Strasse"
                    regionCmd &= " SET SPLZNAME='" & SqlText(sPLZNeu) & "'"
                    regionCmd &= " WHERE ID='" & SqlText(sStrID) & "'"
                    Dim rslt As DbOperationResult = ExecuteSqlCommand(regionCmd,
                                                                      connectString,
                                                                      pt)
                    ' The loop stops at the first failed update and returns its message; rows
                    ' updated before it keep their new place name.
                    If rslt.ErrorMessage.Length <> 0 Then Return rslt.ErrorMessage
                End If
            Next
        End If
        Return ""
    End Function

#Region " GetStreets "

    ''' <summary>
    ''' Result holder. Strassen starts as Nothing, not as an empty list, until a caller assigns one.
    ''' </summary>
    Public Class GetStreetsResult
        Public Property MessageShort As String = ""
        Public Property MessageLong As String = ""
        Public Strassen As List(Of Item)
    End Class

#End Region

#End Region

#Region " Item "

    ''' <summary>
    ''' Holds one Strasse record in private fields. A DataRow from SELECT * on Strasse fills it, and
    ''' one of the three public save methods writes a chosen set of columns back to the row with its
    ''' ID.
    ''' </summary>
    Public Class Item
        Private _strasseID As String = String.Empty
        Private _esid As String = String.Empty
        Private _estrid As String = String.Empty
        Private _strasseNameLang As String = String.Empty
        Private _strasseNameKurz As String = String.Empty
        Private _strasseIndex As String = String.Empty
        Private _sprache As String = ""
        Private _validator As String = String.Empty
        Private _verwendungGWR As String = String.Empty
        Private _kanton As String = String.Empty
        Private _gemeindeNr As String = String.Empty
        ''' <summary>
        ''' Holds the ESTRSX running index as a number. It stays 0 when the column text is not an
        ''' integer.
        ''' </summary>
        Private _eidgStrasseLaufNr As Integer = 0
        Private _plz As String = String.Empty
        Private _plzZusatz As String = String.Empty
        Private _plzName As String = String.Empty
        Private _nummerierung As String = String.Empty
        Private _geometrie As String = String.Empty
        Private _amtlicheStrassenNr As String = String.Empty
        Private _strasseNameOffiziell1 As Boolean = False
        Private _mDatum As String = ""
        Private _mBenutzer As String = ""

#Region " Sub New "
        ''' <summary>
        ''' Leaves every field at its default so the object can be filled through the properties.
        ''' </summary>
        Sub New()
        End Sub

        Sub New(ByVal dr As DataRow)
            CollectData(dr)
        End Sub
#End Region

        ''' <summary>
        ''' The row must contain every column read here, including STRVAL and STRFLAG, which have no
        ''' DefTbl constant. A missing column makes dr.Item throw.
        ''' </summary>
        Private Sub CollectData(ByVal dr As DataRow)
            _strasseID = Format.ToString(dr.Item(DefTbl.ID))
            _esid = Format.ToString(dr.Item(DefTbl.ESID))
            _estrid = Format.ToString(dr.Item(DefTbl.ESTRID))
            If Validation.IsGanzzahl(dr.Item(DefTbl.ESTRSX)) Then
                _eidgStrasseLaufNr = CInt(dr.Item(DefTbl.ESTRSX))
            End If
            _plz = Format.ToString(dr.Item(DefTbl.SPLZ))
            _plzZusatz = Format.ToString(dr.Item(DefTbl.SPLZZ))
            _plzName = Format.ToString(dr.Item(DefTbl.SPLZNAME))
            _kanton = Format.ToString(dr.Item(DefTbl.GDEKT))
            _gemeindeNr = Format.ToString(dr.Item(DefTbl.GDENR))
            _strasseNameLang = Format.ToString(dr.Item(DefTbl.STRNAME1))
            _strasseNameKurz = Format.ToString(dr.Item(DefTbl.STRNAMK1))
            Dim offiziell As String = Format.ToString(dr.Item(DefTbl.STROFFIZIEL1))
            ' Only the exact text "1" sets the official-name flag; any other value, empty
            ' included, leaves it False.
            If offiziell = "1" Then
                _strasseNameOffiziell1 = True
            End If
            _strasseIndex = Format.ToString(dr.Item(DefTbl.STRINDX1))
            _validator = Format.ToString(dr.Item("STRVAL"))
            _verwendungGWR = Format.ToString(dr.Item("STRFLAG"))
            _geometrie = Format.ToString(dr.Item(DefTbl.STRGEO))
            _nummerierung = Format.ToString(dr.Item(DefTbl.STRNUM))
            _amtlicheStrassenNr = Format.ToString(dr.Item(DefTbl.STRANR))
            _sprache = Format.ToString(dr.Item(DefTbl.STRSPRACHE))
            _mDatum = Format.ToString(dr.Item(DefTbl.MDATUM))
            _mBenutzer = Format.ToString(dr.Item(DefTbl.BENUTZER))
        End Sub

        ''' <summary>
        ''' A new GUID is assigned before the ESID check, so the object keeps it even when the
        ''' method returns the error. This path writes ESID and the official-name flag but not
        ''' ESTRID, ESTRSX, GDEKT, STRVAL or STRNUM.
        ''' </summary>
        Public Function SaveFromREST(ByVal benutzerID As String,
                               ByVal connectString As String) As String

            If _strasseID.Length = 0 Then
                _strasseID = FormatValue.NewGUID
            End If

            If _esid.Length = 0 Then
                Return "ESID nicht definiert."
            End If

            SetDefaults(connectString)
            Dim result As String
            ' feldName(i) and feldWert(i) belong together. Arrays declared with bound 12 hold 13
            ' entries, so a new column means raising both bounds.
            Dim feldName(12) As String
            Dim feldWert(12) As String
            feldName(0) = DefTbl.ESID
            feldName(1) = DefTbl.SPLZ
            feldName(2) = DefTbl.SPLZZ
            feldName(3) = DefTbl.SPLZNAME
            feldName(4) = DefTbl.STRNAME1
            feldName(5) = DefTbl.STRNAMK1
            feldName(6) = DefTbl.STRINDX1
            feldName(7) = DefTbl.STRANR
            feldName(8) = DefTbl.STRGEO
            feldName(9) = DefTbl.STRSPRACHE
            feldName(10) = "STRFLAG"
            feldName(11) = DefTbl.GDENR
            feldName(12) = DefTbl.STROFFIZIEL1
            feldWert(0) = _esid
            feldWert(1) = _plz
            feldWert(2) = _plzZusatz
            feldWert(3) = _plzName
            feldWert(4) = _strasseNameLang
            feldWert(5) = _strasseNameKurz
            feldWert(6) = _strasseIndex
            feldWert(7) = _amtlicheStrassenNr
            feldWert(8) = _geometrie
            feldWert(9) = _sprache
            feldWert(10) = _verwendungGWR
            feldWert(11) = _gemeindeNr
            ' The flag is written as "1" or "0", the same text CollectData tests for.
            feldWert(12) = "0"
            If _strasseNameOffiziell1 = True Then
                feldWert(12) = "1"
            End If

            result = Save(
                feldName,
                feldWert,
                benutzerID,
                connectString)
            Return result
        End Function

        ''' <summary>
        ''' ID handling matches SaveFromREST, but ESTRID is required. This path writes ESTRSX,
        ''' GDEKT, STRVAL and STRNUM and leaves ESID and the official flag alone. queryTablePLZ goes
        ''' to SetDefaults for the place-name lookup.
        ''' </summary>
        Public Function SaveFromService2OrTXT(ByVal benutzerID As String,
                                              ByVal connectString As String,
                                              Optional ByVal queryTablePLZ As DataTable = Nothing) As String
            If _strasseID.Length = 0 Then
                _strasseID = FormatValue.NewGUID
            End If

            If _estrid.Length = 0 Then
                Return "ESTRID nicht definiert."
            End If

            SetDefaults(connectString, queryTablePLZ)
            Dim result As String
            Dim feldName(15) As String
            Dim feldWert(15) As String
            feldName(0) = DefTbl.ESTRID
            feldName(1) = DefTbl.ESTRSX
            feldName(2) = DefTbl.GDEKT
            feldName(3) = DefTbl.SPLZ
            feldName(4) = DefTbl.SPLZZ
            feldName(5) = DefTbl.SPLZNAME
            feldName(6) = DefTbl.STRNAME1
            feldName(7) = DefTbl.STRNAMK1
            feldName(8) = DefTbl.STRINDX1
            feldName(9) = DefTbl.STRANR
            feldName(10) = DefTbl.GDENR
            feldName(11) = DefTbl.STRGEO
            feldName(12) = DefTbl.STRSPRACHE
            feldName(13) = "STRVAL"
            feldName(14) = "STRFLAG"
            feldName(15) = DefTbl.STRNUM
            feldWert(0) = _estrid
            ' The running index is stored as its decimal text, e.g. 0 becomes "0".
            feldWert(1) = _eidgStrasseLaufNr.ToString
            feldWert(2) = _kanton
            feldWert(3) = _plz
            feldWert(4) = _plzZusatz
            feldWert(5) = _plzName
            feldWert(6) = _strasseNameLang
            feldWert(7) = _strasseNameKurz
            feldWert(8) = _strasseIndex
            feldWert(9) = _amtlicheStrassenNr
            feldWert(10) = _gemeindeNr
            feldWert(11) = _geometrie
            feldWert(12) = _sprache
            feldWert(13) = _validator
            feldWert(14) = _verwendungGWR
            feldWert(15) = _nummerierung

            result = Save(
                feldName,
                feldWert,
                benutzerID,
                connectString)
            ' _estrid is already known to be non-empty here. What decides is a successful save and
            ' a present long name.
            If result.Length = 0 And _estrid.Length <> 0 And _strasseNameLang.Length <> 0 Then
                'Update all street records with this ESTRID, in case the name or index changed.
                Dim cmd As String
                Dim oprDb As DbOperationResult
                cmd = "UPDATE Strasse"
                cmd &= " SET STRNAME1='" & SqlText(_strasseNameLang) & "'"
                ' The short name and index join the SET only when present, so an empty incoming
                ' value does not blank them on sibling records, while the long name is always
                ' written. Example: no short name and index "ABC" give UPDATE Strasse SET
                ' STRNAME1='…', STRINDX1='ABC' WHERE ESTRID='…'.
                If _strasseNameKurz.Length <> 0 Then
                    cmd &= ", STRNAMK1='" & SqlText(_strasseNameKurz) & "'"
                End If
                If _strasseIndex.Length <> 0 Then
                    cmd &= ", STRINDX1='" & SqlText(_strasseIndex) & "'"
                End If
                ' The WHERE has no LC condition, so soft-deleted records with this ESTRID are
                ' renamed as well.
                cmd &= " WHERE ESTRID='" & SqlText(_estrid) & "'"
                oprDb = ExecuteSqlCommand(cmd,
                                          connectString,
                                          pt)
                ' The result becomes the bulk update's error text, "" on success.
                result = oprDb.ErrorMessage
            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes ten address and name columns. It touches none of ESID, ESTRID, ESTRSX,
        ''' STRSPRACHE, STRVAL or STRFLAG.
        ''' </summary>
        Public Function Save(ByVal benutzerID As String,
                       ByVal connectString As String) As String
            If _strasseID.Length = 0 Then
                _strasseID = FormatValue.NewGUID
            End If
            SetDefaults(connectString)
            Dim result As String
            Dim feldName(9) As String
            Dim feldWert(9) As String
            feldName(0) = DefTbl.SPLZ
            feldName(1) = DefTbl.SPLZZ
            feldName(2) = DefTbl.SPLZNAME
            feldName(3) = DefTbl.STRNAME1
            feldName(4) = DefTbl.STRNAMK1
            feldName(5) = DefTbl.STRINDX1
            feldName(6) = DefTbl.STRANR
            feldName(7) = DefTbl.GDENR
            feldName(8) = DefTbl.STRGEO
            feldName(9) = DefTbl.GDEKT
            feldWert(0) = _plz
            feldWert(1) = _plzZusatz
            feldWert(2) = _plzName
            feldWert(3) = _strasseNameLang
            feldWert(4) = _strasseNameKurz
            feldWert(5) = _strasseIndex
            feldWert(6) = _amtlicheStrassenNr
            feldWert(7) = _gemeindeNr
            feldWert(8) = _geometrie
            feldWert(9) = _kanton

            result = Save(
                feldName,
                feldWert,
                benutzerID,
                connectString)
            Return result
        End Function

        ''' <summary>
        ''' Every save calls this before filling its arrays, so each saved record gets these
        ''' defaults. _plzZusatz is defaulted before the place-name lookup, so the lookup uses "0"
        ''' when no addition was given.
        ''' </summary>
        Private Sub SetDefaults(ByVal connectString As String, Optional ByVal queryTablePLZ As DataTable = Nothing)
            'Bug 4332: Check if the PLZZ is empty and set it to 0.
            If _plzZusatz.Length = 0 Then _plzZusatz = "0"
            If _validator.Length = 0 Then _validator = "2"
            If _verwendungGWR.Length = 0 Then _verwendungGWR = "1"
            If _sprache.Length = 0 Then _sprache = "9901"
            ' GDENR is char(4): a longer value is cut to its first four characters, e.g. "12345"
            ' becomes "1234".
            If _gemeindeNr.Length > 4 Then _gemeindeNr = _gemeindeNr.Substring(0, 4)
            If _amtlicheStrassenNr Is Nothing Then _amtlicheStrassenNr = ""
            'Bug 4402: Check for empty places.
            If _plzName.Length = 0 And _plz.Length <> 0 Then
                If queryTablePLZ IsNot Nothing Then
                    _plzName = PLZ.Ortsname_TOCHECK(_plz,
                                  _plzZusatz,
                                  queryTablePLZ)
                Else
                    _plzName = PLZ.Ortsname(_plz,
                                  _plzZusatz,
                                  connectString)
                End If
            End If
        End Sub

        ''' <summary>
        ''' All three public saves end here. It writes the given columns to the row whose ID equals
        ''' _strasseID through UpdateRow, passing benutzerID along, and returns the error text, ""
        ''' on success.
        ''' </summary>
        Private Function Save(ByVal feldName() As String, ByVal feldWert() As String, ByVal benutzerID As String, ByVal connectString As String) As String
            Dim prüfFeldName(0) As String
            Dim prüfFeldWert(0) As String
            prüfFeldName(0) = DefTbl.ID
            prüfFeldWert(0) = _strasseID
            Dim oprDb As DbOperationResult

            oprDb = UpdateRow(
                mTableName,
                prüfFeldName,
                prüfFeldWert,
                feldName,
                feldWert,
                benutzerID,
                connectString,
                pt,
                False,
                False)
            Return oprDb.ErrorMessage
        End Function

        Public Property StrassenID() As String
            Get
                Return _strasseID
            End Get
            Set(ByVal Value As String)
                _strasseID = Value
            End Set
        End Property

        Public Property ESID() As String
            Get
                Return _esid
            End Get
            Set(ByVal Value As String)
                _esid = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to the ESTRID column, which SaveFromService2OrTXT requires and which its sibling
        ''' update uses as key.
        ''' </summary>
        Public Property EidgStrasseID() As String
            Get
                Return _estrid
            End Get
            Set(ByVal Value As String)
                _estrid = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to ESTRSX, written only by SaveFromService2OrTXT.
        ''' </summary>
        Public Property EidgStrasseLaufNr As Integer
            Get
                Return _eidgStrasseLaufNr
            End Get
            Set(value As Integer)
                _eidgStrasseLaufNr = value
            End Set
        End Property

        Public Property Kanton() As String
            Get
                Return _kanton
            End Get
            Set(ByVal Value As String)
                _kanton = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to GDENR; values longer than four characters are cut when saved.
        ''' </summary>
        Public Property GemeindeBfsNr() As String
            Get
                Return _gemeindeNr
            End Get
            Set(ByVal Value As String)
                _gemeindeNr = Value
            End Set
        End Property

        Public Property StrassenNameLang() As String
            Get
                Return _strasseNameLang
            End Get
            Set(ByVal Value As String)
                _strasseNameLang = Value
            End Set
        End Property

        Public Property StrassenNameKurz() As String
            Get
                Return _strasseNameKurz
            End Get
            Set(ByVal Value As String)
                _strasseNameKurz = Value
            End Set
        End Property

        ''' <summary>
        ''' Written to STROFFIZIEL only by SaveFromREST.
        ''' </summary>
        Public Property StrasseNameOffiziell1() As Boolean
            Get
                Return _strasseNameOffiziell1
            End Get
            Set(ByVal value As Boolean)
                _strasseNameOffiziell1 = value
            End Set
        End Property

        Public Property StrassenIndex() As String
            Get
                Return _strasseIndex
            End Get
            Set(ByVal Value As String)
                _strasseIndex = Value
            End Set
        End Property

        Public Property PlzNr() As String
            Get
                Return _plz
            End Get
            Set(ByVal Value As String)
                _plz = Value
            End Set
        End Property

        ''' <summary>
        ''' An empty value is replaced by "0" before any save.
        ''' </summary>
        Public Property PlzZusatz() As String
            Get
                Return _plzZusatz
            End Get
            Set(ByVal Value As String)
                _plzZusatz = Value
            End Set
        End Property

        Public Property PlzName() As String
            Get
                Return _plzName
            End Get
            Set(ByVal Value As String)
                _plzName = Value
            End Set
        End Property

        ''' <summary>
        ''' An empty value is replaced by "9901" before any save.
        ''' </summary>
        Public Property Sprache() As String
            Get
                Return _sprache
            End Get
            Set(ByVal Value As String)
                _sprache = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to STRVAL. An empty value becomes "2" before saving, and only SaveFromService2OrTXT
        ''' writes it.
        ''' </summary>
        Public Property Validator() As String
            Get
                Return _validator
            End Get
            Set(ByVal Value As String)
                _validator = Value
            End Set
        End Property

        ''' <summary>
        ''' Maps to STRFLAG. An empty value becomes "1" before saving; SaveFromREST and
        ''' SaveFromService2OrTXT write it.
        ''' </summary>
        Public Property VerwendungGWR() As String
            Get
                Return _verwendungGWR
            End Get
            Set(ByVal Value As String)
                _verwendungGWR = Value
            End Set
        End Property

        Public Property Nummerierung() As String
            Get
                Return _nummerierung
            End Get
            Set(ByVal Value As String)
                _nummerierung = Value
            End Set
        End Property

        Public Property Geometrie() As String
            Get
                Return _geometrie
            End Get
            Set(ByVal Value As String)
                _geometrie = Value
            End Set
        End Property

        Public Property AmtlicheStrassenNr() As String
            Get
                Return _amtlicheStrassenNr
            End Get
            Set(ByVal Value As String)
                _amtlicheStrassenNr = Value
            End Set
        End Property

        ''' <summary>
        ''' Joins MDATUM and BENUTZER as loaded by CollectData; an object not read from a row
        ''' returns " - ".
        ''' </summary>
        Public ReadOnly Property LastUpdate As String
            Get
                Return _mDatum & " - " & _mBenutzer
            End Get
        End Property
    End Class
#End Region

#Region " Items "
    ''' <summary>
    ''' Loads active Strasse records into a collection of Item objects.
    ''' </summary>
    Public Class Items
        Private _items As New ItemsCollection
        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal Value As ItemsCollection)
                _items = Value
            End Set
        End Property

        ''' <summary>
        ''' filterExpression is appended verbatim after AND and sortExpression after ORDER BY, so
        ''' both must be valid SQL over the Strasse columns. An empty sort falls back to STRNAME1.
        ''' </summary>
        Public Sub Read(ByVal filterExpression As String,
                        ByVal sortExpression As String,
                        ByVal connectString As String)
            Dim cmd As String
            Dim dt As DataTable
            Dim feldSortExpression As String = sortExpression
            If feldSortExpression.Length = 0 Then feldSortExpression = DefTbl.STRNAME1
            ' SELECT * supplies every column that CollectData reads.
            cmd = "SELECT * FROM Strasse"
            cmd &= " WHERE LC<>'J'" 'Kein DBNull.Value zulässig.
            If filterExpression.Length <> 0 Then cmd &= " AND " & filterExpression
            cmd &= " ORDER BY " & feldSortExpression
            dt = GetData(cmd,
                         Nothing,
                         connectString,
                         pt,
                         "",
                         Nothing)
            If dt IsNot Nothing Then
                Dim drStrasse As DataRow
                Dim strasse As Item
                For Each drStrasse In dt.Rows
                    strasse = New Item(drStrasse)
                    ' Rows are appended to the current List, so a second Read without a new
                    ' collection holds both results.
                    List.Add(strasse)
                Next
            End If
        End Sub

    End Class
#End Region

#Region " ItemsCollection "
    ''' <summary>
    ''' CollectionBase subclass typed for Item; the indexer casts stored objects back to Item. Add
    ''' is Friend, so code outside this assembly can read and replace entries but not append them.
    ''' </summary>
    Public Class ItemsCollection
        Inherits CollectionBase
        Public Default Property Item(ByVal index As Integer) As Item
            Get
                Return CType(List(index), Item)
            End Get
            Set(ByVal value As Item)
                List(index) = value
            End Set
        End Property

        Friend Function Add(ByVal value As Item) As Integer
            Return (List.Add(value))
        End Function
    End Class
#End Region

#Region " Import - Export"
    ''' <summary>
    ''' Imports a tab-separated street file in two steps. GetFile parses it into a DataTable of text
    ''' columns, then the caller passes each row to ReadRecord, which resolves the existing record
    ''' and saves it. The login, connection string and optional PLZ table from the constructor serve
    ''' every row.
    ''' </summary>
    Public Class Import
#Region " Import TXT+ => eCH geprüft"
        Public Structure ImportResult
            Dim ErrorMessage As String
            Dim DataTable As DataTable
        End Structure

        ''' <summary>
        ''' Column names of the DataTable built by GetFile and read by ReadRecord and SaveRecord;
        ''' STRSP carries the language code.
        ''' </summary>
        Private Structure colName
            Const ESTRID As String = "ESTRID"
            Const ESTRSX As String = "ESTRSX"
            Const STRSP As String = "STRSP"
            Const GDEKT As String = "GDEKT"
            Const GDENR As String = "GDENR"
            Const SPLZ As String = "SPLZ"
            Const SPLZZ As String = "SPLZZ"
            Const STRNAME1 As String = "STRNAME1"
            Const STRNAMK1 As String = "STRNAMK1"
            Const STRINDX1 As String = "STRINDX1"
            Const STRVAL As String = "STRVAL"
            Const STRFLAG As String = "STRFLAG"
            Const STRGEO As String = "STRGEO"
            Const STRNUM As String = "STRNUM"
            Const STRANR As String = "STRANR"
        End Structure

        Private _userLogin As String = ""
        Private _connectString As String = ""
        ''' <summary>
        ''' Nothing means place names are looked up in the database rather than in a preloaded
        ''' table.
        ''' </summary>
        Private _queryTablePLZ As DataTable = Nothing

        Sub New(userLogin As String, connectString As String, Optional queryTablePLZ As DataTable = Nothing)
            _userLogin = userLogin
            _connectString = connectString
            _queryTablePLZ = queryTablePLZ
        End Sub

        ''' <summary>
        ''' Each non-blank line must hold at least 15 tab-separated fields, in the order ESTRID,
        ''' ESTRSX, STRSP, GDEKT, GDENR, SPLZ, SPLZZ, STRNAME1, STRNAMK1, STRINDX1, STRVAL, STRFLAG,
        ''' STRGEO, STRNUM, STRANR; extra fields are ignored. A shorter line raises an index error
        ''' that ends the whole read with that message and no table.
        ''' </summary>
        Public Function GetFile(filePathAndName As String) As ImportResult
            Dim result As New ImportResult
            result.ErrorMessage = ""
            result.DataTable = Nothing
            Dim dt As New DataTable
            With dt
                .Columns.Add(colName.ESTRID, Type.GetType("System.String"))
                .Columns.Add(colName.ESTRSX, Type.GetType("System.String"))
                .Columns.Add(colName.STRSP, Type.GetType("System.String"))
                .Columns.Add(colName.GDEKT, Type.GetType("System.String"))
                .Columns.Add(colName.GDENR, Type.GetType("System.String"))
                .Columns.Add(colName.SPLZ, Type.GetType("System.String"))
                .Columns.Add(colName.SPLZZ, Type.GetType("System.String"))
                .Columns.Add(colName.STRNAME1, Type.GetType("System.String"))
                .Columns.Add(colName.STRNAMK1, Type.GetType("System.String"))
                .Columns.Add(colName.STRINDX1, Type.GetType("System.String"))
                .Columns.Add(colName.STRVAL, Type.GetType("System.String"))
                .Columns.Add(colName.STRFLAG, Type.GetType("System.String"))
                .Columns.Add(colName.STRGEO, Type.GetType("System.String"))
                .Columns.Add(colName.STRNUM, Type.GetType("System.String"))
                .Columns.Add(colName.STRANR, Type.GetType("System.String"))
            End With

            Dim sr As System.IO.StreamReader = Nothing
            Try
                ' The file is read as UTF-8. If opening fails, the exception text is returned
                ' before any line is read.
                Dim fs As System.IO.Stream = IO.File.OpenRead(filePathAndName)
                sr = New System.IO.StreamReader(fs, System.Text.Encoding.UTF8)
                sr.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            Catch ex As Exception
                If sr IsNot Nothing Then sr.Close()
                If dt IsNot Nothing Then dt.Dispose()
                result.ErrorMessage = ex.Message.ToString
                Return result
            End Try

            Dim iLine As Integer = 0
            Dim myLine As String
            Dim arrString As String()
            Dim dr As DataRow

            Try
            ' Peek returns -1 once the stream has no more characters, which ends the loop.
            Do While sr.Peek() > -1
                myLine = sr.ReadLine
                ' Blank lines, such as one at the end of the file, are skipped.
                If myLine.Trim.Length = 0 Then Continue Do
                ' Fields are split on tabs only and each is trimmed, so spaces around a value are
                ' dropped.
                arrString = myLine.Split(vbTab)
                dr = dt.NewRow
                dr.Item(colName.ESTRID) = arrString(0).Trim
                dr.Item(colName.ESTRSX) = arrString(1).Trim
                dr.Item(colName.STRSP) = arrString(2).Trim
                dr.Item(colName.GDEKT) = arrString(3).Trim
                dr.Item(colName.GDENR) = arrString(4).Trim
                dr.Item(colName.SPLZ) = arrString(5).Trim
                dr.Item(colName.SPLZZ) = arrString(6).Trim
                dr.Item(colName.STRNAME1) = arrString(7).Trim
                dr.Item(colName.STRNAMK1) = arrString(8).Trim
                dr.Item(colName.STRINDX1) = arrString(9).Trim
                dr.Item(colName.STRVAL) = arrString(10).Trim
                dr.Item(colName.STRFLAG) = arrString(11).Trim
                dr.Item(colName.STRGEO) = arrString(12).Trim
                dr.Item(colName.STRNUM) = arrString(13).Trim
                dr.Item(colName.STRANR) = arrString(14).Trim
                dt.Rows.Add(dr)
            Loop
            Catch ex As Exception
                If dt IsNot Nothing Then dt.Dispose()
                result.ErrorMessage = ex.Message.ToString
                Return result
            Finally
                ' Finally closes the reader on both success and failure, even though the Catch
                ' returns.
                sr.Close()
            End Try

            If dt Is Nothing Then
                result.ErrorMessage = "DataTable is null"
            Else
                ' A file holding only blank lines yields no table, just the message that the table
                ' has no rows.
                If dt.Rows.Count = 0 Then
                    result.ErrorMessage = "Datentabelle enthält keine Zeilen."
                Else
                    result.DataTable = dt
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Only rows whose ESTRSX text is an integer are processed; any other row returns "" with
        ''' no message. The request has no ESID, so ResolveStrassenID looks up by ESTRID and ESTRSX,
        ''' then falls back to the long name, possibly moving the found record to the new index.
        ''' </summary>
        Public Function ReadRecord(dr As DataRow) As String
            Dim sEstrid As String = Format.ToString(dr.Item(colName.ESTRID))
            Dim sEstrsx As String = Format.ToString(dr.Item(colName.ESTRSX))

            If Validation.IsGanzzahl(sEstrsx) Then
                Dim reqStrasse As New ResolveStrassenIdRequest
                reqStrasse.ESTRID = sEstrid
                reqStrasse.ESTRSX = Convert.ToInt32(sEstrsx)
                reqStrasse.StrassennameLang = Format.ToString(dr.Item(colName.STRNAME1))
                reqStrasse.StrassennameKurz = Format.ToString(dr.Item(colName.STRNAMK1))
                reqStrasse.Postleitzahl = Format.ToString(dr.Item(colName.SPLZ))
                reqStrasse.PostleitzahlZusatz = Format.ToString(dr.Item(colName.SPLZZ))

                ' An empty StrassenID from the lookup makes SaveFromService2OrTXT assign a new
                ' GUID, so an unmatched row becomes a new record.
                Dim respGetStrasse As ResolveStrassenIdResponse = ResolveStrassenID(reqStrasse, _connectString)
                ' A failed index update stops the row before anything is saved.
                If respGetStrasse.ErrorMessage.Length <> 0 Then
                    Return respGetStrasse.ErrorMessage
                End If

                'Save record.
                Dim result As String = SaveRecord(respGetStrasse.StrassenID, reqStrasse.ESTRID, reqStrasse.ESTRSX, dr)
                If result.Length <> 0 Then
                    Return result
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Copies every file column into a new Item. PlzName is left empty so SetDefaults fills it
        ''' from the postal code, and the save then also renames every record that shares the
        ''' ESTRID.
        ''' </summary>
        Private Function SaveRecord(strassenId As String, estrid As String, estrsx As Integer, dr As DataRow) As String
            Dim strasse As New Item
            strasse.StrassenID = strassenId
            strasse.EidgStrasseID = estrid
            strasse.EidgStrasseLaufNr = estrsx
            strasse.Kanton = Format.ToString(dr.Item(colName.GDEKT))
            strasse.GemeindeBfsNr = Format.ToString(dr.Item(colName.GDENR))
            strasse.PlzNr = Format.ToString(dr.Item(colName.SPLZ))
            strasse.PlzZusatz = Format.ToString(dr.Item(colName.SPLZZ))
            strasse.StrassenNameLang = Format.ToString(dr.Item(colName.STRNAME1))
            strasse.StrassenNameKurz = Format.ToString(dr.Item(colName.STRNAMK1))
            strasse.StrassenIndex = Format.ToString(dr.Item(colName.STRINDX1))
            strasse.AmtlicheStrassenNr = Format.ToString(dr.Item(colName.STRANR))
            strasse.Geometrie = Format.ToString(dr.Item(colName.STRGEO))
            strasse.Sprache = Format.ToString(dr.Item(colName.STRSP))
            strasse.Validator = Format.ToString(dr.Item(colName.STRVAL))
            strasse.VerwendungGWR = Format.ToString(dr.Item(colName.STRFLAG))
            strasse.Nummerierung = Format.ToString(dr.Item(colName.STRNUM))
            Dim result As String = strasse.SaveFromService2OrTXT(_userLogin, _connectString, _queryTablePLZ)
            Return result
        End Function
#End Region
    End Class
#End Region

End Class
End Namespace
