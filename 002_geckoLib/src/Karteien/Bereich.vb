Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports gecko.lib.Data

Namespace Karteien

	Public Class Bereich

        ''' <summary>
        ''' Table name passed to the generic record helpers RecDel, RecIsAdded, RecEdit and RecAdd.
        ''' The hand-written SQL elsewhere in this class spells "Bereich" literally, so a change of
        ''' table name has to be made in both places.
        ''' </summary>
        Private Const cTableName As String = "Bereich"

        ''' <summary>
        ''' Column-name constants for the Bereich table, used by Delete, Item.CollectData and
        ''' Item.Save to address fields. GÜLTIGVON and GÜLTIGBIS hold the column names GULTIGVON and
        ''' GULTIGBIS without the umlaut, the same spelling that GetSql and LoadBereiche use
        ''' directly.
        ''' </summary>
        Structure DefTbl
            ''' <summary>
            ''' A VB Structure must declare at least one instance field or event, and constants do
            ''' not count, so this private field is what lets the structure compile.
            ''' </summary>
            Private Dummy As String

            Public Const MODUL As String = "MODUL"
            Public Const ID As String = "ID"
            Public Const BEZ As String = "BEZ"

            Public Const KONTO1 As String = "KONTO1"
            Public Const KONTO2 As String = "KONTO2"
            Public Const KONTO3 As String = "KONTO3"
            Public Const KONTO4 As String = "KONTO4"

            Public Const OPTIONEN As String = "OPTIONEN"
            Public Const FRISTVERN As String = "FRISTVERN"
            Public Const SOLLTAGE As String = "SOLLTAGE"

            Public Const INFO0 As String = "INFO0"
            Public Const INFO1 As String = "INFO1"
            Public Const INFO2 As String = "INFO2"
            Public Const INFO3 As String = "INFO3"
            Public Const INFO4 As String = "INFO4"
            Public Const INFO5 As String = "INFO5"
            Public Const INFO6 As String = "INFO6"

            Public Const BEZPRINT As String = "BEZPRINT"
            Public Const GÜLTIGVON As String = "GULTIGVON"
            Public Const GÜLTIGBIS As String = "GULTIGBIS"

            Public Const BENUTZER As String = "BENUTZER"
            Public Const MDATUM As String = "MDATUM"

            Public Const INFO As String = "INFO"
        End Structure

        ''' <summary>
        ''' Returns the GetSql result table unchanged: ID, BEZ, GULTIGBIS, MDATUM and BENUTZER for
        ''' one module, ordered by ID, or by BEZ when sortByName is True. Unlike LoadBereiche, it
        ''' keeps rows that have a GULTIGBIS value.
        ''' </summary>
        Public Shared Function GetBereiche(ByVal modulID As String, ByVal connectString As String, _
                                   Optional ByVal sortByName As Boolean = False) As DataTable

            Dim dtBereiche As DataTable
            Dim strSql As String = GetSql(modulID, sortByName)

            dtBereiche = Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            Return dtBereiche

        End Function
        ''' <summary>
        ''' Runs the same query as GetBereiche but hands it to GetDataToMyItems with the field names
        ''' ID and BEZ, and returns that helper's ArrayList. The order of the entries follows
        ''' sortByName exactly as in GetBereiche.
        ''' </summary>
        Public Shared Function GetBereicheToMyArrayList(ByVal modulID As String, ByVal connectString As String, _
                                                Optional ByVal sortByName As Boolean = False) As ArrayList

            Dim aList As ArrayList

            Dim strSql As String = GetSql(modulID, sortByName)
            Dim strFields As String() = New String() {"ID", "BEZ"}

            aList = gecko.lib.Data.Db.GetDataToMyItems(strSql, Nothing, strFields, connectString)

            Return aList

        End Function
        ''' <summary>
        ''' Always sorted by ID. Only for module BAKO is the loaded table filtered afterwards. Every
        ''' other module gets the query result as it came back, including rows that have a GULTIGBIS
        ''' value.
        ''' </summary>
        Public Shared Function LoadBereiche(ByVal modulID As String, ByVal connectString As String) As DataTable

            Dim dtBereiche As DataTable
            Dim drBereich As DataRow

            Dim strSql As String = GetSql(modulID, False)

            dtBereiche = gecko.lib.Data.Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            ' AndAlso keeps the loop from running when GetDataTable gave Nothing; that Nothing is
            ' then returned to the caller unchanged.
            If modulID = "BAKO" AndAlso Not dtBereiche Is Nothing Then
                For Each drBereich In dtBereiche.Rows
                    ' Any non-empty GULTIGBIS removes the row, whether the date lies in the past
                    ' or in the future. Only rows whose value IsVar turns into an empty string
                    ' remain.
                    If gecko.lib.Runtime.Check.IsVar(drBereich("GULTIGBIS")).Length <> 0 Then
                        ' On a row that came from the database, Delete only marks it as Deleted
                        ' and leaves it in Rows. That is why For Each over the same collection can
                        ' go on; removing rows here would change the collection during
                        ' enumeration.
                        drBereich.Delete()
                    End If
                Next
                ' AcceptChanges physically drops the rows marked Deleted. Without it they would
                ' stay in Rows and still count, and reading a field of one of them throws
                ' DeletedRowInaccessibleException.
                dtBereiche.AcceptChanges()
            End If

            Return dtBereiche

        End Function
        ''' <summary>
        ''' Builds the shared list query for GetBereiche, GetBereicheToMyArrayList and LoadBereiche.
        ''' Example: modulID "RAPP" with sortByName True gives SELECT ID, BEZ, GULTIGBIS, MDATUM,
        ''' BENUTZER From Bereich WHERE MODUL='RAPP' AND LC&lt;&gt;'J' ORDER BY BEZ.
        ''' </summary>
        Private Shared Function GetSql(ByVal modulID As String, ByVal sortByName As Boolean) As String

            Dim strSql As String = "SELECT ID, BEZ, GULTIGBIS, MDATUM, BENUTZER From Bereich"
            strSql = strSql & " WHERE MODUL='" & SqlText(modulID) & "'"
            ' Rows whose LC is 'J' are left out. In standard SQL a row whose LC is NULL also fails
            ' this comparison and is left out as well.
            strSql = strSql & " AND LC<>'J'"
            If sortByName Then
                strSql = strSql & " ORDER BY BEZ"
            Else
                strSql = strSql & " ORDER BY ID"
            End If

            Return strSql

        End Function
        ''' <summary>
        ''' Doubles every single quote so the value can sit inside a '...' literal: it's becomes
        ''' it''s. The DataTable.Select filter syntax uses the same doubling, which is why
        ''' IstHilfskostenstelle reuses this helper.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String

            Return Replace(value, "'", "''")

        End Function
        ''' <summary>
        ''' Loads the KONTO1 column of every RAPP Bereich whose LC is not 'J', with no other key
        ''' column. IstHilfskostenstelle takes exactly this table, so one query can serve any number
        ''' of later checks done in memory.
        ''' </summary>
        Public Shared Function HilfskostenstellenPersonal(ByVal connectString As String) As DataTable

            Dim strSql As String
            Dim dtKonten As DataTable

            strSql = "SELECT KONTO1 FROM Bereich"
            strSql = strSql & " WHERE MODUL='RAPP'"
            strSql = strSql & " AND LC<>'J'"

            dtKonten = Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            Return dtKonten

        End Function
        ''' <summary>
        ''' True when at least one row of dtKonten has KONTO1 equal to koreNr. The search runs in
        ''' memory with DataTable.Select, so dtKonten must have a KONTO1 column and must not be
        ''' Nothing. The DataTable string comparison is case-insensitive unless the table's
        ''' CaseSensitive is set.
        ''' </summary>
        Public Shared Function IstHilfskostenstelle(ByVal koreNr As String, ByVal dtKonten As DataTable) As Boolean

            Dim strFilter As String
            Dim drRows() As DataRow
            Dim retVal As Boolean = False

            strFilter = "KONTO1='" & SqlText(koreNr) & "'"
            drRows = dtKonten.Select(strFilter)

            If drRows.Length <> 0 Then
                retVal = True
            End If

            Return retVal

        End Function
        ''' <summary>
        ''' Returns the full row for one module and ID pair whose LC is not 'J'. Being a
        ''' parameterised property, every read runs the query again, so callers that need several
        ''' fields should keep the returned row.
        ''' </summary>
        Public Shared ReadOnly Property GetBereich(ByVal modulID As String, ByVal bereichID As String, ByVal connectString As String) As DataRow
            Get
                Dim strSql As String
                Dim dt As DataTable
                Dim drBereich As DataRow = Nothing

                strSql = "Select * From Bereich"
                strSql = strSql & " Where MODUL='" & SqlText(modulID) & "'"
                strSql = strSql & " And ID='" & SqlText(bereichID) & "'"
                strSql = strSql & " And LC<>'J'"

                dt = Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

                ' Both no match and more than one match yield Nothing, so the caller cannot tell a
                ' missing row from a duplicated key.
                If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
                    drBereich = dt.Rows(0)
                End If

                Return drBereich
            End Get
        End Property
        ''' <summary>
        ''' Collects the non-empty INFO0 to INFO6 texts of BAKO Bereich rows as myItems keyed
        ''' "BAKOINFO" plus the column index. A text is kept only the first time it occurs across
        ''' all rows and columns. Example: row A has INFO0 "Fläche", row B has INFO0 "Fläche" and
        ''' INFO2 "Zone"; the result is BAKOINFO0/Fläche and BAKOINFO2/Zone. Keys can repeat when
        ''' different rows hold different texts in the same column.
        ''' </summary>
        Public Shared Function GetInfoLabels1(ByVal bereichID As String, ByVal connectString As String) As ArrayList

            Dim dt As DataTable
            Dim arlInfoLabels As ArrayList = New ArrayList
            Dim strSql As String
            Dim drBereich As DataRow
            Dim i As Integer
            Dim strItemString As String
            Dim arlUsed As ArrayList  ' keine doppelten info labels ausgeben


            ' Builds the column list INFO0, INFO1 … INFO6. A comma goes before every column except
            ' the first, so the list never begins or ends with one.
            strSql = "SELECT "
            For i = 0 To 6
                If i <> 0 Then strSql = strSql & ", "
                strSql = strSql & "INFO" & i.ToString
            Next
            strSql = strSql & " FROM Bereich"
            strSql = strSql & " WHERE MODUL='BAKO'"
            ' bereichID must not be Nothing, because its Length is read. An empty string leaves
            ' out the ID condition, so the labels of all BAKO rows are gathered.
            If bereichID.Length <> 0 Then strSql = strSql & " AND ID='" & SqlText(bereichID) & "'"
            strSql = strSql & " And LC<>'J'"

            dt = Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

            If Not dt Is Nothing AndAlso dt.Rows.Count <> 0 Then

                arlUsed = New ArrayList

                For Each drBereich In dt.Rows
                    For i = 0 To 6
                        strItemString = gecko.lib.Runtime.Check.IsVar(drBereich("INFO" & i.ToString))
                        ' ArrayList.IndexOf compares with Equals, so the duplicate test is exact
                        ' and case-sensitive: "Zone" and "zone" both end up in the list.
                        If strItemString.Length <> 0 AndAlso arlUsed.IndexOf(strItemString) = -1 Then
                            arlInfoLabels.Add(New gecko.lib.Runtime.myItems("BAKOINFO" & i.ToString, strItemString, ""))
                            arlUsed.Add(strItemString)
                        End If
                    Next
                Next

            End If

            Return arlInfoLabels

        End Function
        ''' <summary>
        ''' This and the following lookup properties each call GetValue with a fixed column, so
        ''' every read goes through Basis.GetValue again. Cache the value if it is read repeatedly.
        ''' </summary>
        Public Shared ReadOnly Property Name(ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("BEZ", strID, strModulID, connectString)
                Return strValue
            End Get
        End Property
        Public Shared ReadOnly Property NameToPrint(ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("BEZPRINT", strID, strModulID, connectString)
                Return strValue
            End Get
        End Property
        Public Shared ReadOnly Property Leistungsart(ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("KONTO3", strID, strModulID, connectString)
                Return strValue
            End Get
        End Property
        ''' <summary>
        ''' The three Register_ properties fix the module to PEKO and read KONTO4, KONTO1 and KONTO2
        ''' respectively. The caller passes only the ID.
        ''' </summary>
        Public Shared ReadOnly Property Register_KategorieDMS(ByVal strID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("KONTO4", strID, "PEKO", connectString)
                Return strValue
            End Get
        End Property
        Public Shared ReadOnly Property Register_Kostenträger(ByVal strID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("KONTO1", strID, "PEKO", connectString)
                Return strValue
            End Get
        End Property
        Public Shared ReadOnly Property Register_Aktenführer(ByVal strID As String, ByVal connectString As String) As String
            Get
                Dim strValue As String = GetValue("KONTO2", strID, "PEKO", connectString)
                Return strValue
            End Get
        End Property
        ''' <summary>
        ''' Converts FRISTVERN to an Integer only when Check.IsNumeric accepts the text. An empty or
        ''' non-numeric value yields 0, so 0 cannot be told apart from a missing value. Bau_Solltage
        ''' below does the same with SOLLTAGE.
        ''' </summary>
        Public Shared ReadOnly Property Bau_FristVernehmlassung(ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As Integer
            Get
                Dim intValue As Integer = 0
                Dim strValue As String = GetValue("FRISTVERN", strID, strModulID, connectString)
                If gecko.lib.Runtime.Check.IsNumeric(strValue) Then intValue = CInt(strValue)
                Return intValue
            End Get
        End Property
        Public Shared ReadOnly Property Bau_Solltage(ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As Integer
            Get
                Dim intValue As Integer = 0
                Dim strValue As String = GetValue("SOLLTAGE", strID, strModulID, connectString)
                If gecko.lib.Runtime.Check.IsNumeric(strValue) Then intValue = CInt(strValue)
                Return intValue
            End Get
        End Property
        ''' <summary>
        ''' Single path for all named lookups. It asks Basis.GetValue for Kartei type Bereich with
        ''' an empty project ID and an empty last argument, and returns its text unchanged.
        ''' </summary>
        Private Shared Function GetValue(ByVal strColumnBEZ As String, ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As String

            Dim strProjektID As String = ""
            Dim strValue As String = Basis.GetValue(Basis.typeOfKartei.Bereich, strColumnBEZ, strID, strProjektID, connectString, strModulID, "")

            Return strValue

        End Function
        ''' <summary>
        ''' Delegates to Basis.IsExisting with the same empty project ID. Rename relies on this to
        ''' refuse a new ID that is already taken in the module.
        ''' </summary>
        Public Shared ReadOnly Property IsExisting(ByVal strID As String, ByVal strModulID As String, ByVal connectString As String) As Boolean
            Get
                Dim strProjektID As String = ""
                Dim ret As Boolean = Basis.IsExisting(Basis.typeOfKartei.Bereich, strID, strProjektID, connectString, strModulID, "")
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Returns two strings: element 0 holds the user message and element 1 the database error
        ''' text, and both are empty on success. ID and MODUL are checked first, then references,
        ''' then the ZugriffBereich and KPunkt rows are deleted before the Bereich row itself. A
        ''' failure in either of those tables is recorded but does not stop the next delete, so when
        ''' several fail, the last message wins.
        ''' </summary>
        Public Shared Function Delete(ByVal bereichID As String, ByVal modulID As String, ByVal connectString As String) As String()

            Dim msg As String
            Dim aryWhereFields As String()
            Dim aryWhereValues As String()
            Dim ret() As String = {"", ""}
            Dim strSql As String

            ' bereichID and modulID must not be Nothing, since their Length is read directly.
            If bereichID.Length = 0 Then
                ret(0) = "ID nicht definiert"
                Return ret
            End If

            If modulID.Length = 0 Then
                ret(0) = "MODUL nicht definiert"
                Return ret
            End If

            ' If any reference is found, nothing at all is deleted, not even the ZugriffBereich or
            ' KPunkt rows.
            If HasReferenzItems(bereichID, modulID, connectString) Then
                ret(0) = "Für " & bereichID & " sind Referenzen vorhanden. Satz kann nicht entfernt werden."
                Return ret
            End If

            msg = ""

            ' The TableExists test lets the same code run against databases that lack this table;
            ' the delete is then simply skipped.
            If gecko.lib.Data.Db.TableExists("ZugriffBereich", connectString, Nothing) Then
                strSql = "DELETE FROM ZugriffBereich"
                strSql = strSql & " WHERE BEREICH='" & SqlText(bereichID) & "'"
                strSql = strSql & " AND MODUL='" & SqlText(modulID) & "'"
                msg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)
                If msg.Length <> 0 Then
                    ret(0) = bereichID & " konnte in der Tabelle ZugriffBereich nicht gelöscht werden."
                    ret(1) = msg
                End If
            End If

            If gecko.lib.Data.Db.TableExists("KPunkt", connectString, Nothing) Then
                strSql = "DELETE FROM KPunkt"
                strSql = strSql & " WHERE BEREICH='" & SqlText(bereichID) & "'"
                strSql = strSql & " AND MODUL='" & SqlText(modulID) & "'"
                msg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)
                If msg.Length <> 0 Then
                    ret(0) = bereichID & " konnte in der Tabelle KPunkt nicht gelöscht werden."
                    ret(1) = msg
                End If
            End If

            ' ReDim with upper bound 1 gives two elements. Fields and values are paired by
            ' position, so ID must stay at index 0 in both arrays, and MODUL at index 1.
            ReDim aryWhereFields(1)
            ReDim aryWhereValues(1)

            aryWhereFields(0) = DefTbl.ID
            aryWhereFields(1) = DefTbl.MODUL

            aryWhereValues(0) = bereichID
            aryWhereValues(1) = modulID

            ' Deletes by ID and MODUL together, so a Bereich with the same ID in another module is
            ' kept.
            msg = gecko.lib.Data.Db.RecDel(cTableName, aryWhereFields, aryWhereValues, connectString)

            If msg.Length <> 0 Then
                ret(0) = bereichID & " konnte in der Datenbank nicht gelöscht werden."
                ret(1) = msg
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Returns True at the first reference found. First the module's own table (RAPP Stunden,
        ''' BAKO PenKopf, PEKO Pendenz, QMS Meldung) is searched by BEREICH alone, without a MODUL
        ''' filter or an existence test. Then, for RAPP and BAKO only, Faktura and Buchung are
        ''' searched by BEREICH and MODUL if those tables exist. Any other module, PROJ for
        ''' instance, always gets False.
        ''' </summary>
        Private Shared Function HasReferenzItems(ByVal pBereichID As String, ByVal pModulID As String, ByVal connectString As String) As Boolean

            Dim strTableRef As String = String.Empty

            If pModulID = "RAPP" Then
                strTableRef = "Stunden"
            ElseIf pModulID = "BAKO" Then
                strTableRef = "PenKopf"
            ElseIf pModulID = "PEKO" Then
                strTableRef = "Pendenz"
            ElseIf pModulID = "QMS" Then
                strTableRef = "Meldung"
            End If

            If Not strTableRef.Length = 0 Then

                ' Only LC is selected because the content does not matter; what counts is whether
                ' LoadDataArray returns any row whose LC is not 'J'.
                Dim strSQL As String = "SELECT LC FROM " & strTableRef
                strSQL &= " WHERE BEREICH='" & SqlText(pBereichID) & "'"
                strSQL &= " AND LC<>'J'"

                Dim al As ArrayList = Data.Db.LoadDataArray(strSQL, connectString)

                If Not al Is Nothing AndAlso al.Count <> 0 Then
                    Return True
                End If

            End If

            If pModulID = "RAPP" Or pModulID = "BAKO" Then

                Dim strTables() As String = {"Faktura", "Buchung"}
                Dim iTable As Integer

                For iTable = 0 To strTables.Length - 1

                    If Data.Db.TableExists(strTables(iTable), connectString, Nothing) Then

                        Dim strSQL As String = "SELECT LC FROM " & strTables(iTable)
                        strSQL &= " WHERE BEREICH='" & SqlText(pBereichID) & "'"
                        strSQL &= " AND LC<>'J'"
                        strSQL &= " AND MODUL='" & SqlText(pModulID) & "'"

                        Dim al As ArrayList = Data.Db.LoadDataArray(strSQL, connectString)

                        If Not al Is Nothing AndAlso al.Count <> 0 Then
                            Return True
                        End If

                    End If

                Next

            End If

            Return False

        End Function
        ''' <summary>
        ''' Gives a Bereich a new ID by first rewriting the references in the tables used by its
        ''' module, and then the Bereich row last. Each UPDATE runs on its own through DbsExecuteX.
        ''' On the first failure the method returns at once; updates that already ran stay in place,
        ''' and the Bereich row keeps the old ID. The return array follows the same two-element
        ''' convention as Delete.
        ''' </summary>
        Public Shared Function Rename(ByVal strID_Old As String, ByVal strID_New As String, ByVal strModulID As String, ByVal connectString As String) As String()
            'Zweck: Sekundärschlüssel aktualisieren.

            Dim strSql As String
            Dim ret() As String = {"", ""}
            Dim strMsg As String = ""

            If strModulID.Length = 0 Then
                ret(0) = "MODUL nicht definiert"
                Return ret
            End If

            If strID_Old.Length = 0 Then
                ret(0) = "ID ALT nicht definiert"
                Return ret
            End If

            If strID_New.Length = 0 Then
                ret(0) = "ID NEU nicht definiert"
                Return ret
            End If

            ' Only the new ID is checked. If the old ID does not exist, the UPDATE statements
            ' simply match no rows and the call still reports success.
            If IsExisting(strID_New, strModulID, connectString) Then
                ret(0) = "Datensatz " & strID_New & " besteht bereits."
                Return ret
            End If

            ' Buchung and Faktura carry a MODUL column, so only the rows of this module are moved
            ' to the new ID.
            If strModulID = "RAPP" Or strModulID = "BAKO" Then

                Dim strTables() As String = {"Buchung", "Faktura"}
                Dim iTable As Integer

                For iTable = 0 To strTables.Length - 1

                    If Data.Db.TableExists(strTables(iTable), connectString, Nothing) Then

                        strSql = "Update " & strTables(iTable)
                        strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                        strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"
                        strSql = strSql & " And MODUL='" & SqlText(strModulID) & "'"

                        strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                        If strMsg.Length <> 0 Then
                            ret(0) = "Rename: BEREICH konnte in der Tabelle " & strTables(iTable) & " nicht aktualisiert werden."
                            ret(1) = strMsg
                            Return ret
                        End If

                    End If

                Next

            End If

            ' Stamm rows are chosen by TYP instead of MODUL: RAPP moves TYP K, Z and M, BAKO moves
            ' TYP C, and other modules skip this step. The In list is literal text, for example
            ' ('K','Z','M').
            Dim strFilter As String = String.Empty

            If strModulID = "RAPP" Then
                strFilter = "('K',"
                strFilter &= "'Z',"
                strFilter &= "'M')"
            ElseIf strModulID = "BAKO" Then
                strFilter = "('C')"
            End If

            If Not strFilter.Length = 0 Then

                ' This Stamm update has no TableExists guard, so for RAPP and BAKO the Stamm table
                ' must exist or the method stops here with an error.
                strSql = "Update Stamm"
                strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"
                strSql = strSql & " And TYP In " & strFilter

                strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                If strMsg.Length <> 0 Then
                    ret(0) = "Rename: BEREICH konnte in der Tabelle Stamm nicht aktualisiert werden."
                    ret(1) = strMsg
                    Return ret
                End If

            End If

            ' For BAKO, PEKO and PROJ, four tables are updated with a MODUL filter: KPunkt,
            ' Verfahren, QmsPendenz and Baurecht. Each is skipped if the table does not exist.
            If strModulID = "BAKO" Or strModulID = "PEKO" Or strModulID = "PROJ" Then

                If gecko.lib.Data.Db.TableExists("KPunkt", connectString, Nothing) Then

                    strSql = "Update KPunkt"
                    strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                    strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"
                    strSql = strSql & " And MODUL='" & SqlText(strModulID) & "'"

                    strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                    If strMsg.Length <> 0 Then
                        ret(0) = "Rename: BEREICH konnte in der Tabelle KPunkt nicht aktualisiert werden."
                        ret(1) = strMsg
                        Return ret
                    End If

                End If

                If gecko.lib.Data.Db.TableExists("Verfahren", connectString, Nothing) Then

                    strSql = "Update Verfahren"
                    strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                    strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"
                    strSql = strSql & " And MODUL='" & SqlText(strModulID) & "'"

                    strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                    If strMsg.Length <> 0 Then
                        ret(0) = "Rename: BEREICH konnte in der Tabelle Verfahren nicht aktualisiert werden."
                        ret(1) = strMsg
                        Return ret
                    End If

                End If

                If Data.Db.TableExists("QmsPendenz", connectString, Nothing) Then

                    ' In QmsPendenz the Bereich key is held in the column GEBEREICH rather than
                    ' BEREICH.
                    strSql = "Update QmsPendenz"
                    strSql &= " Set GEBEREICH='" & SqlText(strID_New) & "'"
                    strSql &= " Where GEBEREICH='" & SqlText(strID_Old) & "'"
                    strSql &= " And MODUL='" & SqlText(strModulID) & "'"

                    strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                    If strMsg.Length <> 0 Then
                        ret(0) = "Rename: GEBEREICH konnte in der Tabelle QmsPendenz nicht aktualisiert werden."
                        ret(1) = strMsg
                        Return ret
                    End If

                End If

                If gecko.lib.Data.Db.TableExists("Baurecht", connectString, Nothing) Then

                    ' In Baurecht the Bereich key is held in the column ID, which is why this
                    ' update matches on ID and not BEREICH.
                    strSql = "Update Baurecht"
                    strSql = strSql & " Set ID='" & SqlText(strID_New) & "'"
                    strSql = strSql & " Where ID='" & SqlText(strID_Old) & "'"
                    strSql = strSql & " And MODUL='" & SqlText(strModulID) & "'"

                    strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                    If strMsg.Length <> 0 Then
                        ret(0) = "Rename: ID konnte in der Tabelle Baurecht nicht aktualisiert werden."
                        ret(1) = strMsg
                        Return ret
                    End If

                End If

            End If

            ' For PROJ only: ProjRessource is updated by BEREICH without a MODUL filter, and Stamm
            ' rows of TYP F by GRUPPE3.
            If strModulID = "PROJ" Then

                If gecko.lib.Data.Db.TableExists("ProjRessource", connectString, Nothing) Then

                    ' ProjRessource has no MODUL condition here or in the RAPP list below. Any row
                    ' with the old value is renamed, whichever module it belongs to.
                    strSql = "Update ProjRessource"
                    strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                    strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"

                    strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                    If strMsg.Length <> 0 Then
                        ret(0) = "Rename: BEREICH konnte in der Tabelle ProjRessource nicht aktualisiert werden."
                        ret(1) = strMsg
                        Return ret
                    End If

                End If

                If gecko.lib.Data.Db.TableExists("Stamm", connectString, Nothing) Then

                    strSql = "Update Stamm"
                    strSql = strSql & " Set GRUPPE3='" & SqlText(strID_New) & "'"
                    strSql = strSql & " Where GRUPPE3='" & SqlText(strID_Old) & "'"
                    strSql &= " And TYP='F'"

                    strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                    If strMsg.Length <> 0 Then
                        ret(0) = "Rename: GRUPPE3 konnte in der Tabelle Stamm nicht aktualisiert werden."
                        ret(1) = strMsg
                        Return ret
                    End If

                End If

            End If

            Dim intTable As Integer

            ' For BAKO, the five Pen tables are updated by BEREICH alone, each only if it exists.
            If strModulID = "BAKO" Then

                ' Dim with upper bound 4 declares five elements, indexes 0 to 4, matching the five
                ' assignments below.
                Dim strTables(4) As String

                strTables(0) = "PenKopf"
                strTables(1) = "PenPos"
                strTables(2) = "PenPosFolge"
                strTables(3) = "PenAufgabe"
                strTables(4) = "PenStatus"

                For intTable = 0 To strTables.Length - 1

                    If gecko.lib.Data.Db.TableExists(strTables(intTable), connectString, Nothing) Then

                        strSql = "Update " & strTables(intTable)
                        strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                        strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"

                        strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                        If strMsg.Length <> 0 Then
                            ret(0) = "Rename: BEREICH konnte in der Tabelle " & strTables(intTable) & " nicht aktualisiert werden."
                            ret(1) = strMsg
                            Return ret
                        End If

                    End If

                Next

            End If

            ' For RAPP, ProjRessource, StdSatz and Stunden are updated by BEREICH alone. Upper
            ' bound 2 gives three elements.
            If strModulID = "RAPP" Then

                Dim strTables(2) As String

                strTables(0) = "ProjRessource"
                strTables(1) = "StdSatz"
                strTables(2) = "Stunden"

                For intTable = 0 To strTables.Length - 1

                    If gecko.lib.Data.Db.TableExists(strTables(intTable), connectString, Nothing) Then

                        strSql = "Update " & strTables(intTable)
                        strSql = strSql & " Set BEREICH='" & SqlText(strID_New) & "'"
                        strSql = strSql & " Where BEREICH='" & SqlText(strID_Old) & "'"

                        strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

                        If strMsg.Length <> 0 Then
                            ret(0) = "Rename: BEREICH konnte in der Tabelle " & strTables(intTable) & " nicht aktualisiert werden."
                            ret(1) = strMsg
                            Return ret
                        End If

                    End If

                Next

            End If

            ' The Bereich row is renamed last and only within its module. This step needs no early
            ' return because nothing follows it.
            strSql = "Update Bereich"
            strSql = strSql & " Set ID='" & SqlText(strID_New) & "'"
            strSql = strSql & " Where ID='" & SqlText(strID_Old) & "'"
            strSql = strSql & " And MODUL='" & SqlText(strModulID) & "'"

            strMsg = gecko.lib.Data.Db.DbsExecuteX(strSql, connectString)

            If strMsg.Length <> 0 Then
                ret(0) = "Rename: ID konnte in der Tabelle Bereich nicht aktualisiert werden."
                ret(1) = strMsg
            End If

            Return ret

        End Function
        ''' <summary>
        ''' In-memory copy of one Bereich row. It is filled either from a DataRow by the constructor
        ''' or through the properties, and written back by Save. MutiertAm and MutiertDurch are
        ''' read-only and get a value only from a row.
        ''' </summary>
        Public Class Item

            Private _id As String = String.Empty
            Private _bezeichnung As String = String.Empty
            Private _modulID As String = ""
            Private _konto_Referenz1 As String = ""
            Private _konto_Referenz2 As String = ""
            Private _konto_Referenz3 As String = ""
            Private _konto_Referenz4 As String = ""
            Private _gültigVon As String = ""
            Private _gültigBis As String = ""
            Private _fristVernehmlassung As Integer = 0
            Private _sollTage As Integer = 0
            Private _printName As String = String.Empty

            Private _INFO0 As String = String.Empty
            Private _INFO1 As String = String.Empty
            Private _INFO2 As String = String.Empty
            Private _INFO3 As String = String.Empty
            Private _INFO4 As String = String.Empty
            Private _INFO5 As String = String.Empty
            Private _INFO6 As String = String.Empty
            ''' <summary>
            ''' Decides whether Save includes INFO0 to INFO6 in the field list. While it is False,
            ''' which is the default, those columns are not passed to RecEdit or RecAdd at all.
            ''' </summary>
            Private _addInfoFelder As Boolean = False

            ''' <summary>
            ''' Unlike the other fields these have no initializer, so they stay Nothing on an Item
            ''' created with the empty constructor.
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
            Public Property Bezeichnung() As String
                Get
                    Return _bezeichnung
                End Get
                Set(ByVal Value As String)
                    _bezeichnung = Value
                End Set
            End Property
            Public Property ModulID() As String
                Get
                    Return _modulID
                End Get
                Set(ByVal Value As String)
                    _modulID = Value
                End Set
            End Property
            Public Property Konto_Referenz1() As String
                Get
                    Return _konto_Referenz1
                End Get
                Set(ByVal Value As String)
                    _konto_Referenz1 = Value
                End Set
            End Property
            Public Property Konto_Referenz2() As String
                Get
                    Return _konto_Referenz2
                End Get
                Set(ByVal Value As String)
                    _konto_Referenz2 = Value
                End Set
            End Property
            Public Property Konto_Referenz3() As String
                Get
                    Return _konto_Referenz3
                End Get
                Set(ByVal Value As String)
                    _konto_Referenz3 = Value
                End Set
            End Property
            Public Property Konto_Referenz4() As String
                Get
                    Return _konto_Referenz4
                End Get
                Set(ByVal Value As String)
                    _konto_Referenz4 = Value
                End Set
            End Property
            Public Property GültigVon() As String
                Get
                    Return _gültigVon
                End Get
                Set(ByVal Value As String)
                    _gültigVon = Value
                End Set
            End Property
            Public Property GültigBis() As String
                Get
                    Return _gültigBis
                End Get
                Set(ByVal Value As String)
                    _gültigBis = Value
                End Set
            End Property
            Public Property FristVernehmlassung() As Integer
                Get
                    Return _fristVernehmlassung
                End Get
                Set(ByVal Value As Integer)
                    _fristVernehmlassung = Value
                End Set
            End Property
            Public Property SollTage() As Integer
                Get
                    Return _sollTage
                End Get
                Set(ByVal Value As Integer)
                    _sollTage = Value
                End Set
            End Property
            Public Property PrintName() As String
                Get
                    Return _printName
                End Get
                Set(ByVal Value As String)
                    _printName = Value
                End Set
            End Property
            Public Property AddInfoFelder() As Boolean
                Get
                    Return _addInfoFelder
                End Get
                Set(ByVal Value As Boolean)
                    _addInfoFelder = Value
                End Set
            End Property
            Public Property INFO0() As String
                Get
                    Return _INFO0
                End Get
                Set(ByVal Value As String)
                    _INFO0 = Value
                End Set
            End Property
            Public Property INFO1() As String
                Get
                    Return _INFO1
                End Get
                Set(ByVal Value As String)
                    _INFO1 = Value
                End Set
            End Property
            Public Property INFO2() As String
                Get
                    Return _INFO2
                End Get
                Set(ByVal Value As String)
                    _INFO2 = Value
                End Set
            End Property
            Public Property INFO3() As String
                Get
                    Return _INFO3
                End Get
                Set(ByVal Value As String)
                    _INFO3 = Value
                End Set
            End Property
            Public Property INFO4() As String
                Get
                    Return _INFO4
                End Get
                Set(ByVal Value As String)
                    _INFO4 = Value
                End Set
            End Property
            Public Property INFO5() As String
                Get
                    Return _INFO5
                End Get
                Set(ByVal Value As String)
                    _INFO5 = Value
                End Set
            End Property
            Public Property INFO6() As String
                Get
                    Return _INFO6
                End Get
                Set(ByVal Value As String)
                    _INFO6 = Value
                End Set
            End Property
            Public ReadOnly Property MutiertAm As String
                Get
                    Return _mutiertAm
                End Get
            End Property
            Public ReadOnly Property MutiertDurch As String
                Get
                    Return _mutiertDurch
                End Get
            End Property

            ''' <summary>
            ''' Leaves all strings empty except MutiertAm and MutiertDurch, which stay Nothing, and
            ''' both integers at 0. The caller sets at least ID and ModulID before calling Save.
            ''' </summary>
            Public Sub New()
            End Sub
            ''' <summary>
            ''' The row must contain every column that CollectData reads; a missing column makes
            ''' DataRow throw an ArgumentException. Rows from SELECT *, as in GetBereich and
            ''' Items.Read, qualify. Rows from GetSql, which selects only five columns, do not.
            ''' </summary>
            Public Sub New(ByVal dr As DataRow)
                CollectData(dr)
            End Sub

            Private Sub CollectData(ByVal dr As DataRow)

                _id = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.ID))
                _bezeichnung = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.BEZ))
                _modulID = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.MODUL))

                _konto_Referenz1 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.KONTO1))
                _konto_Referenz2 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.KONTO2))
                _konto_Referenz3 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.KONTO3))
                _konto_Referenz4 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.KONTO4))

                _gültigVon = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.GÜLTIGVON))
                _gültigBis = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.GÜLTIGBIS))

                _printName = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.BEZPRINT))

                _INFO0 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO0))
                _INFO1 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO1))
                _INFO2 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO2))
                _INFO3 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO3))
                _INFO4 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO4))
                _INFO5 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO5))
                _INFO6 = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.INFO6))

                ' FRISTVERN and SOLLTAGE are taken only when Check.IsInteger accepts the raw
                ' value. Otherwise the fields keep their initial 0.
                If gecko.lib.Runtime.Check.IsInteger(dr(Bereich.DefTbl.FRISTVERN)) Then _fristVernehmlassung = CType(dr(Bereich.DefTbl.FRISTVERN), Int32)
                If gecko.lib.Runtime.Check.IsInteger(dr(Bereich.DefTbl.SOLLTAGE)) Then _sollTage = CType(dr(Bereich.DefTbl.SOLLTAGE), Int32)

                _mutiertAm = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.MDATUM))
                _mutiertDurch = gecko.lib.Runtime.Check.IsVar(dr(Bereich.DefTbl.BENUTZER))

            End Sub
            ''' <summary>
            ''' Checks the key, normalises values, builds parallel field and value arrays, and then
            ''' asks RecIsAdded about the ID and MODUL key. When it returns True the row is updated
            ''' through RecEdit, otherwise it is inserted through RecAdd. Returns the validation
            ''' text, or whatever those helpers return.
            ''' </summary>
            Public Function Save(ByVal benutzerID As String, ByVal connectString As String) As String

                Dim isAdded As Boolean
                Dim aryKeyFields As String()
                Dim aryKeyValues As String()
                Dim aFields As String()
                Dim aValues As String()
                Dim msg As String

                'Eingabe prüfen
                If _id.Length = 0 Or _id = "-" Or _id = "--" Then
                    Return "ID nicht definiert"
                End If
                If _modulID.Length = 0 Or _modulID = "-" Or _modulID = "--" Then
                    Return "MODUL nicht definiert"
                End If

                ' An empty Bezeichnung is replaced by the ID on the object itself, so after Save
                ' the property shows the ID.
                If _bezeichnung.Length = 0 Then _bezeichnung = ID

                ' Values that Check.IsDate rejects are cleared to "" on the object before saving,
                ' so the validity dates are written either as a date or as empty text.
                If Not gecko.lib.Runtime.Check.IsDate(_gültigVon) Then _gültigVon = ""
                If Not gecko.lib.Runtime.Check.IsDate(_gültigBis) Then _gültigBis = ""

                ReDim aryKeyFields(1)
                ReDim aryKeyValues(1)

                aryKeyFields(0) = Bereich.DefTbl.ID
                aryKeyFields(1) = Bereich.DefTbl.MODUL

                aryKeyValues(0) = _id
                aryKeyValues(1) = _modulID

                ' Upper bound 11 gives 12 slots, and 18 gives 19 when the INFO columns are
                ' included. The second ReDim discards the first array, which is harmless because
                ' nothing has been written yet. Every index in aFields must match the same index
                ' in aValues.
                ReDim aFields(11)
                ReDim aValues(11)

                If _addInfoFelder Then

                    ReDim aFields(18)
                    ReDim aValues(18)

                End If

                aFields(0) = Bereich.DefTbl.ID
                aFields(1) = Bereich.DefTbl.BEZ
                aFields(2) = Bereich.DefTbl.MODUL

                aFields(3) = Bereich.DefTbl.KONTO1
                aFields(4) = Bereich.DefTbl.KONTO2
                aFields(5) = Bereich.DefTbl.KONTO3
                aFields(6) = Bereich.DefTbl.KONTO4

                aFields(7) = Bereich.DefTbl.FRISTVERN
                aFields(8) = Bereich.DefTbl.SOLLTAGE

                aFields(9) = Bereich.DefTbl.BEZPRINT
                aFields(10) = Bereich.DefTbl.GÜLTIGVON
                aFields(11) = Bereich.DefTbl.GÜLTIGBIS

                If _addInfoFelder Then

                    aFields(12) = Bereich.DefTbl.INFO0
                    aFields(13) = Bereich.DefTbl.INFO1
                    aFields(14) = Bereich.DefTbl.INFO2
                    aFields(15) = Bereich.DefTbl.INFO3
                    aFields(16) = Bereich.DefTbl.INFO4
                    aFields(17) = Bereich.DefTbl.INFO5
                    aFields(18) = Bereich.DefTbl.INFO6

                End If

                aValues(0) = _id
                aValues(1) = _bezeichnung
                aValues(2) = _modulID

                aValues(3) = _konto_Referenz1
                aValues(4) = _konto_Referenz2
                aValues(5) = _konto_Referenz3
                aValues(6) = _konto_Referenz4

                ' The integers are written as text through ToString, so a value that was never set
                ' is stored as "0".
                aValues(7) = _fristVernehmlassung.ToString
                aValues(8) = _sollTage.ToString

                aValues(9) = _printName
                aValues(10) = _gültigVon
                aValues(11) = _gültigBis

                If _addInfoFelder Then

                    aValues(12) = _INFO0
                    aValues(13) = _INFO1
                    aValues(14) = _INFO2
                    aValues(15) = _INFO3
                    aValues(16) = _INFO4
                    aValues(17) = _INFO5
                    aValues(18) = _INFO6

                End If

                isAdded = gecko.lib.Data.Db.RecIsAdded(Bereich.cTableName, aryKeyFields, aryKeyValues, connectString, Nothing)

                If isAdded Then
                    msg = Data.Db.RecEdit(Bereich.cTableName, aFields, aValues, aryKeyFields, aryKeyValues, benutzerID, connectString, False)
                Else
                    msg = Data.Db.RecAdd(Bereich.cTableName, aFields, aValues, benutzerID, connectString, False)
                End If

                Return msg

            End Function

        End Class
        ''' <summary>
        ''' Loads a list of Item objects for one module into the collection exposed by List.
        ''' </summary>
        Public Class Items
            Private _items As New ItemsCollection
            ''' <summary>
            ''' The setter replaces the whole collection. After that, Read adds to the new one.
            ''' </summary>
            Public Property List() As ItemsCollection
                Get
                    Return _items
                End Get
                Set(ByVal Value As ItemsCollection)
                    _items = Value
                End Set
            End Property
            Public Sub New()

            End Sub
            ''' <summary>
            ''' Selects all columns for the module and appends filterExpression and sortExpression
            ''' verbatim as SQL text, without escaping. Neither may be Nothing, since their Length
            ''' is read. Rows with LC 'J' are included unless the filter excludes them. New items
            ''' are appended without clearing List, so calling Read twice yields each row twice.
            ''' </summary>
            Public Sub Read(ByVal modulID As String, ByVal filterExpression As String, ByVal sortExpression As String, ByVal connectString As String)

                Dim strSql As String
                Dim drBereich As DataRow
                Dim dt As DataTable

                strSql = "SELECT * FROM Bereich"
                strSql += " WHERE MODUL='" & SqlText(modulID) & "'"
                If filterExpression.Length <> 0 Then strSql += " AND " & filterExpression
                If sortExpression.Length <> 0 Then strSql += " ORDER BY " & sortExpression

                dt = Db.GetDataTable(strSql, connectString, gecko.lib.Data.Db.ConnectionType.Missing)

                If Not dt Is Nothing Then

                    For Each drBereich In dt.Rows

                        ' A row from SELECT * has every column CollectData needs, which is why the
                        ' Item constructor can be used directly here.
                        Dim aItem As New Bereich.Item(drBereich)

                        List.Add(aItem)

                    Next

                End If

            End Sub
        End Class
        ''' <summary>
        ''' Typed wrapper over CollectionBase. The indexer casts each stored object back to
        ''' Bereich.Item, and an index outside the range throws ArgumentOutOfRangeException. Add is
        ''' Friend, so only code in this assembly, such as Items.Read, can append, while outside
        ''' code can still replace an entry through the indexer.
        ''' </summary>
        Public Class ItemsCollection
            Inherits System.Collections.CollectionBase
            Public Default Property Item(ByVal index As Integer) As Bereich.Item
                Get
                    Return CType(MyBase.List.Item(index), Bereich.Item)
                End Get

                Set(ByVal Value As Bereich.Item)
                    MyBase.List.Item(index) = Value
                End Set
            End Property

            ''' <summary>
            ''' Returns the index at which the new item was stored, which is the count before the
            ''' call.
            ''' </summary>
            Friend Function Add(ByVal value As Bereich.Item) As Integer
                Return MyBase.List.Add(value)
            End Function
        End Class

	End Class

End Namespace
