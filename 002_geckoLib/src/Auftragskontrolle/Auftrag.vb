' Manages the task and deadline rows of the QmsPendenz table, each tied to a case by module code
' (MODUL), case number (GENR), number suffix (GEZNR) and area (GEBEREICH). The shared methods
' build SQL as text, pass string values through SqlText, and run the text through DataLayer with
' the provider type held in pt; most write operations return the DataLayer error text as a String
' instead of throwing. The nested Item class carries one row: Items.Read_TOCHECK fills Items from
' query results, and Item.Save writes one back, which is how AddFrist stores a new entry. The
' Hauptfrist methods copy a deadline into the module's own case table, and Pendenzenliste turns
' the result of GetPendingItems into a printable DataTable.
Imports gecko.runtime

Namespace Auftragskontrolle
Public Class Auftrag
    ''' <summary>
    ''' Only Delete and Item.Save use this constant; every other statement in the class writes
    ''' "QmsPendenz" literally into its SQL text, so renaming the table means editing those strings
    ''' as well.
    ''' </summary>
    Private Const mTableName As String = "QmsPendenz"
    Private Shared ws As Object
    ''' <summary>
    ''' Passed as the provider argument to each DataLayer call in this class, so every query and
    ''' command here is built for SQL Server syntax.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer

    ''' <summary>
    ''' These structures only hold string constants; the dummy field exists because a Visual Basic
    ''' Structure must declare at least one instance member.
    ''' </summary>
    Public Structure Empfänger
        Public dummy As String
        Public Const Bauamt = "Bauamt"
    End Structure
    Public Structure Ressort
        Public dummy As String
        Public Const Bauvorhaben = "Bauvorhaben"
        Public Const Projekte = "Projekt"
        Public Const Dokumente = "Dokument"
        Public Const Anlagen = "Anlage"
        Public Const Gebäude = "Gebäude"
    End Structure
    ''' <summary>
    ''' These values are stored in the RESSOURCE column. Fristen and Prozesse form the IN list used
    ''' by GetItems, GetPendingItems and AbfrageItemsCount.SetItems, and AddFrist falls back to
    ''' Fristen when no sheet is given.
    ''' </summary>
    Public Structure Kontrollblatt
        Public dummy As String
        Public Const GK = "Geschäftskontrolle"
        Public Const Fristen = "Fristenkontrolle"
        Public Const Prozesse = "Prozesskontrolle"
        Public Const Alle = "Alle"
    End Structure
    ''' <summary>
    ''' Values of the STATUS column: SetStatus and SetAsErledigt write these constants,
    ''' GetPendingItems excludes rows whose STATUS is 'J', and Item.Save derives the same two
    ''' letters from ErledigtAm.
    ''' </summary>
    Public Structure Status
        Public dummy As String
        Public Const Pendent = "N"
        Public Const Erledigt = "J"
    End Structure
    ''' <summary>
    ''' Values of the ART column, which IsExisting, DeleteFristen and UpdateHauptfrist take as their
    ''' fristenCode filter.
    ''' </summary>
    Public Structure FristenCode
        Public dummy As String
        Public Const Selbstdeklaration = "Selbstdeklaration"
        Public Const Auflage = "Auflage"
        Public Const Betreibung = "Betreibung"
        Public Const Grabesruhe = "Grabesruhe"
        Public Const Berichtsablage = "Berichtsablage"
        Public Const Revision = "Revision"
        Public Const Einreichung = "Einreichung"
    End Structure
    Public Structure Bereich
        Public dummy As String
        Public Const Handbuch1 = "DOCS"
        Public Const Anlagen = "OBJ"
        Public Const Gebäude = "GEB"
    End Structure
#Region "Tabellendefinition"
    ''' <summary>
    ''' Column names of QmsPendenz. Item.CollectData, Item.Save, Delete and ChangeRolle reference
    ''' these constants, while the hand-written SQL elsewhere uses the same names as literals.
    ''' </summary>
    Public Structure DefTbl
        Private Dummy As String
        Public Const ID = "ID"
        Public Const MODUL = "MODUL"
        Public Const GENR = "GENR"
        Public Const GEZNR = "GEZNR"
        Public Const GEBEREICH = "GEBEREICH"
        Public Const RESSOURCE = "RESSOURCE"
        Public Const BETREFF = "BETREFF"
        Public Const BEZ = "BEZ"
        Public Const NOTIZ = "NOTIZ"
        Public Const EMPFANG = "EMPFANG"
        Public Const STATUS = "STATUS"
        Public Const AUSGANG = "AUSGANG"
        Public Const FRIST = "FRIST"
        Public Const MAHNUNG = "MAHNUNG"
        Public Const EINGANG = "EINGANG"
        Public Const FERTIG = "FERTIG"
        Public Const ART = "ART"
        Public Const FRTAGE = "FRTAGE"
        Public Const KPUNKT = "KPUNKT"
        Public Const INFOAN = "INFOAN"
        Public Const OLENTRYID = "OLENTRYID"
        Public Const DATSORT = "DATSORT"
        Public Const FRISTSORT = "FRISTSORT"
        Public Const AREAID = "AREAID"
        Public Const MDATUM = "MDATUM"
        Public Const BENUTZER = "BENUTZER"
    End Structure
#End Region

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal; for example it's
    ''' becomes it''s. The surrounding quotes are added by the callers, and this is the only
    ''' escaping applied before values are concatenated into SQL.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

#Region "Transition to TO_CHECK"
    ''' <summary>
    ''' Builds the list of control sheets a user may pick: "Alle", then the user's own login, then
    ''' either every code of group QKTRLBLATT (site master) or only those codes listed for the login
    ''' in QmsPenZugriff. Each entry is a myItems built from an ID and a label.
    ''' </summary>
    Public Shared Function GetKontrollblätter(
                    ByVal strCurrentBenutzerLogin As String,
                    ByVal siteMaster As Boolean,
                    connectString As String) As ArrayList
        Dim returnValues As New ArrayList
        returnValues.Add(New myItems("Alle", "Alle"))
        returnValues.Add(New myItems(strCurrentBenutzerLogin, strCurrentBenutzerLogin))

        Dim dtSource As DataTable
        Dim sqlCmd As String = "SELECT ID"
        sqlCmd &= ", BEZ"
        sqlCmd &= " FROM MyInternCode" &
                " WHERE GRUPPE='QKTRLBLATT'" &
                " ORDER BY ID"
        ' The code table is read for both kinds of user: site masters take all of its rows, and
        ' other users need it as the lookup for the label of each granted ID.
        dtSource = DataLayer.GetData(sqlCmd, Nothing, connectString, pt, "", Nothing)
        If dtSource IsNot Nothing Then
            If siteMaster Then
                For Each e As DataRow In dtSource.Rows
                    returnValues.Add(
                            New myItems(
                                Format.ToString(e.Item("ID")),
                                Format.ToString(e.Item("BEZ"))
                            )
                        )
                Next
            End If
        End If
        ' If the code table could not be read, a non-master user gets only the two fixed entries,
        ' because the access loop below needs dtSource for the labels.
        If Not siteMaster Then
            'Kontrollblätter der aktuellen Ressource
            sqlCmd = "Select ID From QmsPenZugriff"
            sqlCmd &= " Where RESSOURCE='" & SqlText(strCurrentBenutzerLogin) & "'"
            sqlCmd &= " Order By ID"
            ' QmsPenZugriff lists the sheet IDs granted to a login, ordered by ID so the added
            ' entries follow that order.
            Dim dtZugriff As DataTable = DataLayer.GetData(sqlCmd, Nothing, connectString, pt, "", Nothing)
            If dtZugriff IsNot Nothing AndAlso dtSource IsNot Nothing Then
                For Each r As DataRow In dtZugriff.Rows
                    Dim strID As String = Format.ToString(r.Item("ID"))
                    ' The filter is evaluated by DataTable.Select against the in-memory code
                    ' table, not by the database.
                    Dim strFilter As String = "ID='" & strID & "'"
                    Dim arRows() As DataRow = dtSource.Select(strFilter)
                    ' An ID is added only when exactly one code row matches it; a granted ID that
                    ' is missing from the code table, or present twice, is skipped.
                    If arRows IsNot Nothing AndAlso arRows.Length = 1 Then
                        If returnValues.IndexOf(strID) = -1 Then
                            Dim dRow As DataRow = arRows(0)
                            returnValues.Add(
                                    New myItems(
                                        Format.ToString(dRow.Item("ID")),
                                        Format.ToString(dRow.Item("BEZ"))
                                 )
                            )
                        End If
                    End If
                Next
            End If
        End If
        Return returnValues
    End Function


#End Region


#Region "Transition to TO_CHECK"
    ''' <summary>
    ''' Maps a module code to the table that holds its cases; an unknown code gives "".
    ''' ModulID_TOCHECK below is the exact reverse, so the four pairs must be kept in step in both
    ''' properties.
    ''' </summary>
    Public Shared ReadOnly Property TableName_TOCHECK(ByVal pModulID As String) As String
        Get
            If pModulID = "BAKO" Then
                Return "PenKopf"
            ElseIf pModulID = "PEKO" Then
                Return "Pendenz"
            ElseIf pModulID = "ANBU" Then
                Return "Inventar"
            ElseIf pModulID = "QMS" Then
                Return "Portal_Handbuch"
            End If
            Return ""
        End Get
    End Property
    Public Shared ReadOnly Property ModulID_TOCHECK(ByVal pTableName As String) As String
        Get
            If pTableName = "PenKopf" Then
                Return "BAKO"
            ElseIf pTableName = "Pendenz" Then
                Return "PEKO"
            ElseIf pTableName = "Inventar" Then
                Return "ANBU"
            ElseIf pTableName = "Portal_Handbuch" Then
                Return "QMS"
            End If
            Return ""
        End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns open tasks of the Fristen and Prozesse sheets for one module in one of two shapes:
    ''' without fallID only the GENR and GEZNR pairs (the form HasItems searches), with fallID the
    ''' task columns under the display names Aufgabe, Datiert, Frist and Verantwortlich.
    ''' </summary>
    Public Shared Function GetItems(
                    ByVal modulID As String,
                    ByVal bereichID As String,
                    connectString As String,
                    Optional ByVal fallID As String = "",
                    Optional ByVal fallZNR As String = "") As DataTable
        Dim dtPendenzen As DataTable

        ' Produces the text ('Fristenkontrolle','Prozesskontrolle') for the IN clause below.
        Dim strSqlInCodeGruppe As String = "('" &
            Auftrag.Kontrollblatt.Fristen &
            "','" &
            Auftrag.Kontrollblatt.Prozesse &
            "')"
        Dim strSQLcmd As String = "SELECT "
        ' The column list depends on fallID alone; a given fallZNR only narrows the rows and does
        ' not change the shape of the result.
        If fallID.Length = 0 Then
            strSQLcmd &= "GENR, GEZNR"
        Else
            strSQLcmd &= "NOTIZ AS Aufgabe"
            strSQLcmd &= ", AUSGANG AS Datiert"
            strSQLcmd &= ", FRIST AS Frist"
            strSQLcmd &= ", EMPFANG AS Verantwortlich"

        End If
        strSQLcmd &= " FROM QmsPendenz"
        strSQLcmd &= " WHERE RESSOURCE IN " & strSqlInCodeGruppe
        ' A task counts as open while FERTIG holds a placeholder: SetStatus(False) writes '-',
        ' while SetStatus(True) writes a date, which drops the row from this result.
        strSQLcmd &= " And FERTIG IN ('--', '-')"
        strSQLcmd &= " And MODUL='" & SqlText(modulID) & "'"
        ' An Integer used as a condition is True when non-zero, so the filter is added only for
        ' non-empty text; callers must pass "" rather than Nothing, since .Length on Nothing
        ' throws.
        If bereichID.Length Then
            strSQLcmd &= " And GEBEREICH='" & SqlText(bereichID) & "'"
        End If
        If fallID.Length Then
            strSQLcmd &= " And GENR='" & SqlText(fallID) & "'"
        End If
        If fallZNR.Length Then
            strSQLcmd &= " And GEZNR='" & SqlText(fallZNR) & "'"
        End If
        dtPendenzen = DataLayer.GetData(strSQLcmd, Nothing, connectString, Auftrag.pt, "", Nothing)
        Return dtPendenzen
    End Function
    ''' <summary>
    ''' Collects open tasks for display: builds a WHERE fragment and a sort list here, then lets
    ''' Items.Read_TOCHECK add the module join and its own row filter. Unlike GetItems, "open" here
    ''' means STATUS is not 'J' rather than a FERTIG placeholder.
    ''' </summary>
    Public Shared Function GetPendingItems(
                    ByVal pModulID As String,
                    ByVal pBereichID As String,
                    ByVal areaID As String,
                    connectString As String,
                    Optional ByVal pFristAb As String = "",
                    Optional ByVal pFristBis As String = "",
                    Optional ByVal pVerantwortlich As String = "",
                    Optional ByVal pAufgabeLike As String = "") As Auftrag.Items
        Dim arLst As Auftrag.Items


        Dim strSqlInCodeGruppe As String = "('" &
                    Auftrag.Kontrollblatt.Fristen &
                    "','" &
                    Auftrag.Kontrollblatt.Prozesse &
                    "')"
        ' Every column is prefixed with QmsPendenz because Read_TOCHECK may join a module table
        ' that also has columns such as ID, ZNR and BEREICH.
        Dim strWhere As String = "QmsPendenz.RESSOURCE IN " & strSqlInCodeGruppe
        strWhere &= " And QmsPendenz.STATUS<>'J'"
        If pModulID.Length Then
            strWhere &= " And QmsPendenz.MODUL='" & SqlText(pModulID) & "'"
        End If
        ' For ANBU the area filter is always added, so an empty areaID then matches only rows
        ' whose AREAID is the empty string; for other modules it is added only when an area is
        ' given.
        If pModulID = "ANBU" Then
            strWhere &= " And QmsPendenz.AREAID='" & SqlText(areaID) & "'"
        ElseIf areaID.Length Then
            strWhere &= " And QmsPendenz.AREAID='" & SqlText(areaID) & "'"
        End If
        If pBereichID.Length Then
            strWhere &= " And QmsPendenz.GEBEREICH='" & SqlText(pBereichID) & "'"
        End If
        If pVerantwortlich.Length Then
            strWhere &= " And QmsPendenz.EMPFANG='" & SqlText(pVerantwortlich) & "'"
        End If
        ' Both dates are parsed with Convert.ToDateTime under the current culture and rewritten
        ' year first, so the plain text comparison against FRISTSORT follows calendar order, which
        ' day-first text would not. An input that is empty or fails Validation.IsDate adds no
        ' bound.
        If Not pFristAb.Length = 0 And gecko.runtime.Validation.IsDate(pFristAb) Then
            Dim strFristDatumVon As String = Convert.ToDateTime(pFristAb).ToString("yyyy.MM.dd")
            strWhere &= " And QmsPendenz.FRISTSORT>='" & strFristDatumVon & "'"
        End If
        If Not pFristBis.Length = 0 And gecko.runtime.Validation.IsDate(pFristBis) Then
            Dim strFristDatumBis As String = Convert.ToDateTime(pFristBis).ToString("yyyy.MM.dd")
            strWhere &= " And QmsPendenz.FRISTSORT<='" & strFristDatumBis & "'"
        End If
        ' The search text is escaped for quotes only, so % or _ typed by the user still act as
        ' LIKE wildcards.
        If pAufgabeLike.Length Then
            strWhere &= " And QmsPendenz.NOTIZ LIKE '%" & SqlText(pAufgabeLike) & "%'"
        End If

        ' Earliest deadline first, then grouped by module, area, case number and suffix.
        Dim strSort As String = "QmsPendenz.FRISTSORT,QmsPendenz.MODUL"
        strSort &= ",QmsPendenz.GEBEREICH,QmsPendenz.GENR,QmsPendenz.GEZNR"

        ' A fresh Items is created per call because Read_TOCHECK appends to its list.
        arLst = New Auftrag.Items
        arLst.Read_TOCHECK(strWhere, strSort, connectString, pModulID)
        Return arLst
    End Function
    ''' <summary>
    ''' Tests a table returned by GetItems (the form without fallID) for a row of the given case
    ''' number; an empty strZNR matches any suffix, and a Nothing table gives False.
    ''' </summary>
    Public Shared ReadOnly Property HasItems(dt As DataTable,
                ByVal strID As String,
                ByVal strZNR As String
                ) As Boolean
        Get
            Dim bolReturn As Boolean
            bolReturn = False
            If dt IsNot Nothing Then
                Dim strFilter As String = "GENR='" & strID & "'"
                If strZNR.Length Then
                    strFilter &= " AND GEZNR='" & strZNR & "'"
                End If
                ' DataTable.Select works on the rows already in memory, so this property makes no
                ' database call.
                Dim arRows() As DataRow = dt.Select(strFilter)
                If arRows.Length Then
                    bolReturn = True
                End If
            End If
            Return bolReturn
        End Get
    End Property
#End Region
#Region "Methods"
    ''' <summary>
    ''' Removes one task by its ID through DataLayer.DeleteRow and returns that call's error text;
    ''' an empty ID returns a German message without touching the database.
    ''' </summary>
    Public Shared Function Delete(
            ByVal pendenzID As String,
            connectString As String
            ) As String
        If pendenzID.Length = 0 Then
            Return "ID nicht definiert"
        End If
        Dim arColumns() As String = {DefTbl.ID}
        Dim arValues() As String = {pendenzID}
        Dim result As DataLayer.DbOperationResult
        result = DataLayer.DeleteRow(mTableName, arColumns, arValues, connectString, Auftrag.pt)
        Return result.ErrorMessage
    End Function
    ''' <summary>
    ''' Reads the OLENTRYID stored for a task. With an ID given it reads that row directly; without
    ''' one it first finds the ID from module, case number, suffix and control point, with the area
    ''' added only when given.
    ''' </summary>
    Public Shared ReadOnly Property OlEntryID(
                    ByVal pendenzID As String,
                    connectString As String,
                    Optional ByVal modulID As String = "",
                    Optional ByVal fallID As String = "",
                    Optional ByVal fallZNR As String = "",
                    Optional ByVal fallBereichID As String = "",
                    Optional ByVal kpunktID As String = ""
                    ) As String
        Get
            If pendenzID.Length = 0 Then
                Dim strSql As String = "SELECT ID FROM QmsPendenz"
                strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
                strSql &= " AND GENR='" & SqlText(fallID) & "'"
                strSql &= " AND GEZNR='" & SqlText(fallZNR) & "'"
                If fallBereichID.Length Then
                    strSql &= " AND GEBEREICH='" & SqlText(fallBereichID) & "'"
                End If
                ' KPUNKT is always part of the lookup, so an empty kpunktID finds only tasks whose
                ' KPUNKT is empty.
                strSql &= " AND KPUNKT='" & SqlText(kpunktID) & "'"
                ' pendenzID is ByVal, so this assignment changes only the local copy used below.
                pendenzID = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            End If
            Dim strReturn As String = ""
            ' If the lookup found nothing, the property returns "" without a second query.
            If pendenzID.Length Then
                strReturn = GetValue(pendenzID, "OLENTRYID", connectString)
            End If
            Return strReturn
        End Get
    End Property
    ''' <summary>
    ''' True when the task's KPUNKT column holds any text, read via GetValue.
    ''' </summary>
    Public Shared ReadOnly Property HasKontrollaufgabe(
                    ByVal pendenzID As String,
                    connectString As String
                    ) As Boolean
        Get
            Dim strKPunkt As String = GetValue(pendenzID, "KPUNKT", connectString)
            If strKPunkt.Length Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads one column of one task by ID. The column name goes into the SQL unescaped, so it must
    ''' come from code; the only callers here pass the literals OLENTRYID and KPUNKT.
    ''' </summary>
    Private Shared ReadOnly Property GetValue(
                ByVal pendenzID As String,
                ByVal pColName As String,
                connectString As String
                    ) As String
        Get
            Dim strSql As String = "SELECT " & pColName
            strSql &= " FROM QmsPendenz"
            strSql &= " WHERE ID='" & SqlText(pendenzID) & "'"
            Dim strReturn As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, Auftrag.pt, "", Nothing)
            Return strReturn
        End Get
    End Property
    ''' <summary>
    ''' Toggles one task between done and open. Done writes today's date as dd.MM.yyyy into FERTIG
    ''' with STATUS 'J'; reopening writes the '-' placeholder with STATUS 'N', which GetItems and
    ''' AbfrageItemsCount treat as open again.
    ''' </summary>
    Public Shared Function SetStatus(
                ByVal pendenzID As String,
                ByVal setAsErledigt As Boolean,
                connectString As String
                ) As String
        If pendenzID.Length = 0 Then
            Return "ID nicht definiert"
        End If
        Dim cmdResult As DataLayer.DbOperationResult
        Dim sqlCmd As String = "UPDATE QmsPendenz"
        If setAsErledigt Then
            sqlCmd &= " SET FERTIG='" & Date.Today.ToString("dd.MM.yyyy") & "'"
            sqlCmd &= ", STATUS='" & Auftrag.Status.Erledigt & "'"
        Else
            sqlCmd &= " SET FERTIG='-'"
            sqlCmd &= ", STATUS='" & Auftrag.Status.Pendent & "'"
        End If
        sqlCmd &= " WHERE ID='" & SqlText(pendenzID) & "'"
        cmdResult = DataLayer.ExecuteSqlCommand(sqlCmd, connectString, Auftrag.pt)
        Return cmdResult.ErrorMessage
    End Function
    ''' <summary>
    ''' Closes tasks matched by case keys instead of by ID. Without kPunktID every task of that case
    ''' in the module (and area, if given) is closed at once.
    ''' </summary>
    Public Shared Function SetAsErledigt(
                ByVal modulID As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                ByVal kPunktID As String,
                connectString As String
                ) As String
        ' Missing module, case number or suffix returns "" with no update, the same value a
        ' successful command would be read as by a caller checking for an empty error text.
        If modulID.Length = 0 Or fallID.Length = 0 Or fallZNR.Length = 0 Then
            Return ""
        End If
        Dim cmdResult As DataLayer.DbOperationResult
        Dim strSql As String = "UPDATE QmsPendenz"
        strSql &= " SET FERTIG='" & Date.Today.ToString("dd.MM.yyyy") & "'"
        strSql &= ", STATUS='" & Auftrag.Status.Erledigt & "'"
        strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
        strSql &= " And GENR='" & SqlText(fallID) & "'"
        strSql &= " And GEZNR='" & SqlText(fallZNR) & "'"
        If fallBereichID.Length Then
            strSql &= " And GEBEREICH='" & SqlText(fallBereichID) & "'"
        End If
        If kPunktID.Length Then
            strSql &= " And KPUNKT='" & SqlText(kPunktID) & "'"
        End If
        cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
        Return cmdResult.ErrorMessage
    End Function

    ''' <summary>
    ''' Stores the OLENTRYID for one task; an empty task ID exits at once, and the command result is
    ''' not passed back to the caller.
    ''' </summary>
    Public Shared Sub SetOutlookEntryID(
                    ByVal pPendenzID As String,
                    ByVal olEntryID As String,
                    connectString As String
                    )
        If pPendenzID.Length = 0 Then
            Exit Sub
        End If
        Dim cmdResult As DataLayer.DbOperationResult
        Dim strSql As String = "UPDATE QmsPendenz"
        strSql &= " SET OLENTRYID='" & SqlText(olEntryID) & "'"
        strSql &= " WHERE ID='" & SqlText(pPendenzID) & "'"
        cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
    End Sub
    ''' <summary>
    ''' Replaces one login by another across all tasks, either in EMPFANG (responsibility, when
    ''' pIsVerantwortlichkeit is True) or in BENUTZER. Both values must be non-empty, else nothing
    ''' is changed and "" is returned.
    ''' </summary>
    Public Shared Function ChangeRolle(ByVal pIsVerantwortlichkeit As Boolean,
                        ByVal pValueOld As String,
                        ByVal pValueNew As String,
                        connectString As String) As String
        If pValueOld.Length = 0 Or pValueNew.Length = 0 Then
            Return ""
        End If
        Dim strChangeFldName As String = DefTbl.BENUTZER
        ' The column name comes from the DefTbl constants, so only the two values need SqlText.
        If pIsVerantwortlichkeit Then
            strChangeFldName = DefTbl.EMPFANG
        End If
        Dim cmdResult As DataLayer.DbOperationResult
        Dim strSql As String = "UPDATE QmsPendenz"
        strSql &= " SET " & strChangeFldName & "='" & SqlText(pValueNew) & "'"
        strSql &= " WHERE " & strChangeFldName & "='" & SqlText(pValueOld) & "'"
        cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
        Return cmdResult.ErrorMessage
    End Function
    ''' <summary>
    ''' Deletes the tasks of one control point of a case; all of module, case number, suffix and
    ''' kPunktID are required, while the area narrows the match only when given.
    ''' </summary>
    Public Shared Function DeleteFrist(
                ByVal modulID As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                ByVal kPunktID As String,
                connectString As String) As String
        If modulID.Length = 0 Or fallID.Length = 0 Or fallZNR.Length = 0 Or kPunktID.Length = 0 Then
            Return ""
        End If
        Dim cmdResult As DataLayer.DbOperationResult
        Dim strSql As String = "DELETE FROM QmsPendenz"
        strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
        strSql &= " And GENR='" & SqlText(fallID) & "'"
        strSql &= " And GEZNR='" & SqlText(fallZNR) & "'"
        If fallBereichID.Length Then
            strSql &= " And GEBEREICH='" & SqlText(fallBereichID) & "'"
        End If
        strSql &= " And KPUNKT='" & SqlText(kPunktID) & "'"
        cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
        Return cmdResult.ErrorMessage
    End Function
    ''' <summary>
    ''' Deletes tasks of a case by deadline type. Here the area is required, unlike in DeleteFrist,
    ''' and an empty fristenCode deletes every task of that case in that area.
    ''' </summary>
    Public Shared Function DeleteFristen(
                ByVal modulID As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                ByVal fristenCode As String,
                connectString As String) As String
        If modulID.Length = 0 Or fallBereichID.Length = 0 Or fallID.Length = 0 Or fallZNR.Length = 0 Then
            Return ""
        End If
        Dim cmdResult As DataLayer.DbOperationResult
        Dim strSql As String = "DELETE FROM QmsPendenz"
        strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
        strSql &= " And GENR='" & SqlText(fallID) & "'"
        strSql &= " And GEZNR='" & SqlText(fallZNR) & "'"
        strSql &= " And GEBEREICH='" & SqlText(fallBereichID) & "'"
        If fristenCode.Length Then
            strSql &= " And ART='" & SqlText(fristenCode) & "'"
        End If
        cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
        Return cmdResult.ErrorMessage
    End Function
    ''' <summary>
    ''' Creates one deadline entry for a case: checks the four case keys, fills defaults, copies the
    ''' arguments into a new Item and stores it with Item.Save. The deadline date itself is left
    ''' empty, so Save computes it from datum plus frist days.
    ''' </summary>
    Public Shared Function AddFrist(
                    ByVal itemID As String,
                    ByVal kontrollBlattID As String,
                    ByVal modulID As String,
                    ByVal fallID As String,
                    ByVal fallZNR As String,
                    ByVal fallBEZ As String,
                    ByVal fallBereichID As String,
                    ByVal aktenführer As String,
                    ByVal notizen As String,
                    ByVal datum As String,
                    ByVal frist As Integer,
                    ByVal kPunktID As String,
                    ByVal pFristenCode As String,
                    ByVal userLogin As String,
                    ByVal areaID As String,
                    connectString As String) As String
        Dim errMsg As String
        If modulID.Length = 0 Then
            Return "MODUL nicht definiert"
        End If
        If fallID.Length = 0 Then
            Return "GENR nicht definiert"
        End If
        If fallZNR.Length = 0 Then
            Return "GEZNR nicht definiert"
        End If
        If fallBereichID.Length = 0 Then
            Return "GEBEREICH nicht definiert"
        End If
        ' Defaults: the sheet becomes Fristenkontrolle, the responsible person the saving user,
        ' and the ID a new GUID from FormatValue.NewGUID.
        If kontrollBlattID.Length = 0 Then
            kontrollBlattID = Auftrag.Kontrollblatt.Fristen
        End If
        If aktenführer.Length = 0 Then
            aktenführer = userLogin
        End If
        If itemID.Length = 0 Then
            itemID = FormatValue.NewGUID
        End If

        Dim v As New Item
        v.ID = itemID
        v.ModulID = modulID
        v.GeschäftsNr = fallID
        v.GeschäftsNrZusatz = fallZNR
        v.GeschäftsBereich = fallBereichID
        v.Kontrollblatt = kontrollBlattID
        ' BAKO tasks get the fixed subject "Bauvorhaben"; other modules take the group label that
        ' Registerkontrolle.Akte.GruppenBezeichnung returns for the area.
        If modulID = "BAKO" Then
            v.Betreff = "Bauvorhaben"
        Else
            v.Betreff = gecko.lib.Registerkontrolle.Akte.GruppenBezeichnung(fallBereichID, False, False)
        End If
        v.Bezeichnung = fallBEZ
        v.Notizen = notizen
        v.Empfänger = aktenführer
        ' The AusgangAm setter normalizes a valid date to dd.MM.yyyy and turns any other text into
        ' "", which Save then replaces with today.
        v.AusgangAm = datum
        v.FristTage = frist
        v.KPunkt = kPunktID
        v.Fristenart = pFristenCode

        ' isWindows True makes Save also write KPUNKT, INFOAN and AREAID; for module ANBU an empty
        ' areaID makes Save return an error instead of writing.
        errMsg = v.Save(True, userLogin, areaID, connectString)

        Return errMsg
    End Function
    ''' <summary>
    ''' Copies a deadline into the case row of the Pendenz table (module PEKO), keyed by BEREICH, ID
    ''' and ZNR, storing both the given text and its yyyy.MM.dd sort form. Other modules and invalid
    ''' dates return "" with no change.
    ''' </summary>
    Public Shared Function SetHauptfrist(
                ByVal modulID As String,
                ByVal datumFrist As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                connectString As String) As String
        If Not Validation.IsDate(datumFrist) Then
            Return ""
        End If
        If modulID = "PEKO" Then
            Dim cmdResult As DataLayer.DbOperationResult
            Dim strSql As String = "UPDATE Pendenz"
            strSql &= " SET FRIST='" & SqlText(datumFrist) & "'"
            strSql &= ", FRISTSORT='" & Convert.ToDateTime(datumFrist).ToString("yyyy.MM.dd") & "'"

            strSql &= " WHERE BEREICH='" & SqlText(fallBereichID) & "'"
            strSql &= " And ID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
            Return cmdResult.ErrorMessage
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Clears the deadline of the case row by writing the '-' placeholder to FRIST and FRISTSORT:
    ''' for PEKO in Pendenz (by area, ID and suffix), for QMS in Portal_Handbuch by ID alone. Other
    ''' modules return "".
    ''' </summary>
    Public Shared Function ResetHauptfrist(
                ByVal modulID As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                connectString As String) As String
        If modulID = "PEKO" Then

            Dim cmdResult As DataLayer.DbOperationResult
            Dim strSql As String = "UPDATE Pendenz"
            strSql &= " SET FRIST='-'"
            strSql &= ", FRISTSORT='-'"
            strSql &= " WHERE BEREICH='" & SqlText(fallBereichID) & "'"
            strSql &= " And ID='" & SqlText(fallID) & "'"
            strSql &= " And ZNR='" & SqlText(fallZNR) & "'"
            cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
            Return cmdResult.ErrorMessage
        ElseIf modulID = "QMS" Then

            Dim cmdResult As DataLayer.DbOperationResult
            Dim strSql As String = "UPDATE Portal_Handbuch"
            strSql &= " SET FRIST='-', FRISTSORT='-'"
            strSql &= " WHERE ID='" & SqlText(fallID) & "'"
            cmdResult = DataLayer.ExecuteSqlCommand(strSql, connectString, Auftrag.pt)
            Return cmdResult.ErrorMessage
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Moves an existing deadline task to a new date and then mirrors the date into the case table.
    ''' Only the task of sheet Fristenkontrolle with the given ART is changed; if none exists, or
    ''' the date is invalid, "" is returned and nothing is written.
    ''' </summary>
    Public Shared Function UpdateHauptfrist(
                ByVal modulID As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                ByVal pFristenCode As String,
                ByVal pDatumFrist As String,
                connectString As String) As String
        If Not Validation.IsDate(pDatumFrist) Then
            Return ""
        End If
        Dim itemID As String = IsExisting(modulID, Auftrag.Kontrollblatt.Fristen, fallID, fallZNR, fallBereichID, pFristenCode, connectString)
        If itemID.Length = 0 Then
            Return ""
        End If

        Dim cmdResult As DataLayer.DbOperationResult
        Dim sqlCmd As String = ""
        ' The task is re-dated from today: AUSGANG becomes today and FRTAGE the days remaining,
        ' for example 14 for a deadline two weeks ahead, or a negative count for a past date.
        Dim pAusgangAm As String = Date.Today.ToString("dd.MM.yyyy")
        ' TimeSpan.Days keeps only whole days of the difference.
        Dim pFristTage As Integer = CDate(pDatumFrist).Subtract(Date.Today).Days

        sqlCmd = "UPDATE QmsPendenz"
        sqlCmd &= " SET AUSGANG='" & pAusgangAm & "'"
        sqlCmd &= ", DATSORT='" & CDate(pAusgangAm).ToString("yyyy.MM.dd") & "'"
        sqlCmd &= ", FRTAGE=" & pFristTage.ToString
        sqlCmd &= ", FRIST='" & SqlText(pDatumFrist) & "'"
        sqlCmd &= ", FRISTSORT='" & CDate(pDatumFrist).ToString("yyyy.MM.dd") & "'"
        sqlCmd &= " Where ID='" & SqlText(itemID) & "'"
        cmdResult = DataLayer.ExecuteSqlCommand(sqlCmd, connectString, Auftrag.pt)
        ' The task row is updated first; if that fails the error is returned and the case table is
        ' left unchanged.
        If cmdResult.ErrorMessage.Length Then
            Return cmdResult.ErrorMessage
        End If
        Dim errMsg As String
        'Haupfrist anpassen
        errMsg = SetHauptfrist(modulID, pDatumFrist, fallID, fallZNR, fallBereichID, connectString)
        Return errMsg

    End Function
    ''' <summary>
    ''' Returns the ID of the task matching module, case number, suffix, ART and sheet (area only
    ''' when given), as read by GetSingleStringValue; UpdateHauptfrist treats an empty result as no
    ''' match.
    ''' </summary>
    Public Shared ReadOnly Property IsExisting(
                ByVal modulID As String,
                ByVal kontrollBlatt As String,
                ByVal fallID As String,
                ByVal fallZNR As String,
                ByVal fallBereichID As String,
                ByVal fristenCode As String,
                connectString As String) As String
        Get
            Dim strSql As String = "SELECT ID FROM QmsPendenz"
            strSql &= " WHERE MODUL='" & SqlText(modulID) & "'"
            strSql &= " And GENR='" & SqlText(fallID) & "'"
            strSql &= " And GEZNR='" & SqlText(fallZNR) & "'"
            If fallBereichID.Length Then
                strSql &= " And GEBEREICH='" & SqlText(fallBereichID) & "'"
            End If
            strSql &= " And ART='" & SqlText(fristenCode) & "'"
            strSql &= " And RESSOURCE='" & SqlText(kontrollBlatt) & "'"
            Dim strReturn As String = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
            Return strReturn
        End Get
    End Property
    ''' <summary>
    ''' Finds a case by its name (BEZ) in the module's case table, with PEKO also matched on area,
    ''' then writes the found ID into GENR of task pItemID and returns it. Modules other than BAKO,
    ''' PEKO and ANBU, or a name with no match, return "" and change nothing.
    ''' </summary>
    Public Shared Function GetAndUpdateMissingFallID(
            ByVal pModulID As String,
            ByVal pItemID As String,
            ByVal pFallName As String,
            ByVal pFallBereichID As String,
            connectString As String
            ) As String

        Dim strFallID As String = ""
        Dim strTableName As String = ""
        If pModulID = "BAKO" Then
            strTableName = "PenKopf"
        ElseIf pModulID = "PEKO" Then
            strTableName = "Pendenz"
        ElseIf pModulID = "ANBU" Then
            strTableName = "Inventar"
        End If
        ' The table name comes from the fixed choices above, so it is concatenated without
        ' SqlText.
        If strTableName.Length Then
            Dim strSql As String = "SELECT ID FROM " & strTableName
            strSql &= " WHERE BEZ='" & SqlText(pFallName) & "'"
            If pModulID = "PEKO" Then
                strSql &= " And BEREICH='" & SqlText(pFallBereichID) & "'"
            End If
            Dim strID As String = DataLayer.GetSingleStringValue(
                    strSql,
                    Nothing,
                    connectString,
                    pt,
                    "",
                    Nothing
            )
            ' The result of the update is not checked; the found ID is returned even if writing it
            ' failed.
            If strID.Length Then
                strFallID = strID
                Dim result As DataLayer.DbOperationResult
                strSql = "UPDATE QmsPendenz"
                strSql &= " SET GENR='" & SqlText(strFallID) & "'"
                strSql &= " WHERE ID='" & SqlText(pItemID) & "'"
                result = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
            End If
        End If


        Return strFallID
    End Function


#Region "Classes"
    ''' <summary>
    ''' In-memory copy of one QmsPendenz row. Date properties hold dd.MM.yyyy text, and their
    ''' setters normalize input, but CollectData assigns the fields directly, so values loaded from
    ''' the database keep their stored form, such as the '-' placeholder.
    ''' </summary>
    Public Class Item
        Inherits Object
        Private _id As String
        Private _bezeichnung As String
        Private _modulID As String
        Private _kontrollBlatt As String
        Private _betreff As String
        Private _empfänger As String
        Private _infoAnBeiAbschluss As String
        Private _notiz As String      'ist der Betreff aus DMS
        Private _fristenart As String
        Private _GeschäftsNr As String
        Private _GeschäftsNrZusatz As String
        Private _GeschäftsBereich As String
        Private _ausgangAm As String
        Private _fristDatum As String
        ''' <summary>
        ''' Number of days that Save adds to the reminder or outgoing date when no valid deadline
        ''' date is set.
        ''' </summary>
        Private _fristTage As Integer
        Private _erinnerungAm As String
        Private _eingangAm As String
        Private _erledigtAm As String
        Private _kpunktID As String
        Private _status As String
        Private _unterTitel As String
        Private _mutiertAm As String
        Private _mutiertDurch As String

        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal value As String)
                _id = value
            End Set
        End Property
        Public Property Bezeichnung() As String
            Get
                Return _bezeichnung
            End Get
            Set(ByVal value As String)
                _bezeichnung = value
            End Set
        End Property
        ''' <summary>
        ''' Filled only by CollectData from the UNTERTITEL column that Read_TOCHECK adds through its
        ''' module join; otherwise "".
        ''' </summary>
        Public ReadOnly Property Untertitel() As String
            Get
                Return _unterTitel
            End Get
        End Property
        Public Property Kontrollblatt() As String
            Get
                Return _kontrollBlatt
            End Get
            Set(ByVal value As String)
                _kontrollBlatt = value
            End Set
        End Property
        Public Property Betreff() As String
            Get
                Return _betreff
            End Get
            Set(ByVal value As String)
                _betreff = value
            End Set
        End Property
        Public Property Empfänger() As String
            Get
                Return _empfänger
            End Get
            Set(ByVal value As String)
                _empfänger = value
            End Set
        End Property
        Public Property InfoBeiAbschluss() As String
            Get
                Return _infoAnBeiAbschluss
            End Get
            Set(ByVal value As String)
                _infoAnBeiAbschluss = value
            End Set
        End Property
        Public Property Notizen() As String
            Get
                Return _notiz
            End Get
            Set(ByVal value As String)
                _notiz = value
            End Set
        End Property
        Public Property Fristenart() As String
            Get
                Return _fristenart
            End Get
            Set(ByVal value As String)
                _fristenart = value
            End Set
        End Property
        Public Property GeschäftsNr() As String
            Get
                Return _GeschäftsNr
            End Get
            Set(ByVal value As String)
                _GeschäftsNr = value
            End Set
        End Property
        Public Property GeschäftsNrZusatz() As String
            Get
                Return _GeschäftsNrZusatz
            End Get
            Set(ByVal value As String)
                _GeschäftsNrZusatz = value
            End Set
        End Property
        Public Property GeschäftsBereich() As String
            Get
                Return _GeschäftsBereich
            End Get
            Set(ByVal value As String)
                _GeschäftsBereich = value
            End Set
        End Property
        Public Property ModulID() As String
            Get
                Return _modulID
            End Get
            Set(ByVal value As String)
                _modulID = value
            End Set
        End Property
        Public Property KPunkt() As String
            Get
                Return _kpunktID
            End Get
            Set(ByVal value As String)
                _kpunktID = value
            End Set
        End Property

        ''' <summary>
        ''' Any input that is not a date clears the value to "", which Save later replaces with
        ''' today's date.
        ''' </summary>
        Public Property AusgangAm() As String
            Get
                Return _ausgangAm
            End Get
            Set(ByVal value As String)
                If Validation.IsDate(value) Then
                    _ausgangAm = (Convert.ToDateTime(value)).ToString("dd.MM.yyyy")
                Else
                    _ausgangAm = ""
                End If
            End Set
        End Property
        Public Property FristTage() As Integer
            Get
                Return _fristTage
            End Get
            Set(ByVal value As Integer)
                _fristTage = value
            End Set
        End Property
        ''' <summary>
        ''' A cleared deadline is not stored empty: Save turns it into the '-' placeholder or a date
        ''' computed from FristTage.
        ''' </summary>
        Public Property FristDatum() As String
            Get
                Return _fristDatum
            End Get
            Set(ByVal value As String)
                If Validation.IsDate(value) Then
                    _fristDatum = (Convert.ToDateTime(value)).ToString("dd.MM.yyyy")
                Else
                    _fristDatum = ""
                End If
            End Set
        End Property
        Public Property ErinnerungAm() As String
            Get
                Return _erinnerungAm
            End Get
            Set(ByVal value As String)
                If Validation.IsDate(value) Then
                    _erinnerungAm = (Convert.ToDateTime(value)).ToString("dd.MM.yyyy")
                Else
                    _erinnerungAm = ""
                End If
            End Set
        End Property
        Public Property EingangAm() As String
            Get
                Return _eingangAm
            End Get
            Set(ByVal value As String)
                If Validation.IsDate(value) Then
                    _eingangAm = (Convert.ToDateTime(value)).ToString("dd.MM.yyyy")
                Else
                    _eingangAm = ""
                End If
            End Set
        End Property
        Public Property ErledigtAm() As String
            Get
                Return _erledigtAm
            End Get
            Set(ByVal value As String)
                If Validation.IsDate(value) Then
                    _erledigtAm = (Convert.ToDateTime(value)).ToString("dd.MM.yyyy")
                Else
                    _erledigtAm = ""
                End If
            End Set
        End Property
        ''' <summary>
        ''' Save does not write this value; it derives STATUS from ErledigtAm instead.
        ''' </summary>
        Public Property Status() As String
            Get
                Return _status
            End Get
            Set(ByVal Value As String)
                _status = Value
            End Set
        End Property
        ''' <summary>
        ''' Read-only copies of MDATUM and BENUTZER from the loaded row; Save does not write these
        ''' columns itself.
        ''' </summary>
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

        ''' <summary>
        ''' Starting every text field at an empty string lets Save call .Length on any of them
        ''' without a Nothing check.
        ''' </summary>
        Public Sub New()
            _id = String.Empty
            _bezeichnung = String.Empty
            _modulID = String.Empty
            _kontrollBlatt = String.Empty
            _betreff = String.Empty
            _empfänger = String.Empty
            _infoAnBeiAbschluss = String.Empty
            _notiz = String.Empty
            _fristenart = String.Empty
            _GeschäftsNr = String.Empty
            _GeschäftsNrZusatz = String.Empty
            _GeschäftsBereich = String.Empty
            _ausgangAm = String.Empty
            _fristDatum = String.Empty
            _fristTage = 0
            _erinnerungAm = String.Empty
            _eingangAm = String.Empty
            _erledigtAm = String.Empty
            _kpunktID = String.Empty
            _status = ""
            _unterTitel = ""
            _mutiertAm = ""
            _mutiertDurch = ""
        End Sub

        ''' <summary>
        ''' Used by Items.Read_TOCHECK. bHasUntertitel must be True only when the row has an
        ''' UNTERTITEL column, since DataRow.Item throws ArgumentException for a missing column
        ''' name.
        ''' </summary>
        Friend Sub New(ByVal dr As DataRow, ByVal bHasUntertitel As Boolean)
            Me.New()
            CollectData(dr, bHasUntertitel)
        End Sub
        Private Sub CollectData(ByVal dr As DataRow, ByVal bHasUntertitel As Boolean)
            _id = Format.ToString(dr.Item(Auftrag.DefTbl.ID))
            _bezeichnung = Format.ToString(dr.Item(Auftrag.DefTbl.BEZ))
            _kontrollBlatt = Format.ToString(dr.Item(Auftrag.DefTbl.RESSOURCE))
            _status = Format.ToString(dr.Item(Auftrag.DefTbl.STATUS))
            _betreff = Format.ToString(dr.Item(Auftrag.DefTbl.BETREFF))
            _empfänger = Format.ToString(dr.Item(Auftrag.DefTbl.EMPFANG))
            _notiz = Format.ToString(dr.Item(Auftrag.DefTbl.NOTIZ))
            _GeschäftsNr = Format.ToString(dr.Item(Auftrag.DefTbl.GENR))
            _GeschäftsNrZusatz = Format.ToString(dr.Item(Auftrag.DefTbl.GEZNR))
            _GeschäftsBereich = Format.ToString(dr.Item(Auftrag.DefTbl.GEBEREICH))
            _fristDatum = Format.ToString(dr.Item(Auftrag.DefTbl.FRIST))
            _ausgangAm = Format.ToString(dr.Item(Auftrag.DefTbl.AUSGANG))
            _erinnerungAm = Format.ToString(dr.Item(Auftrag.DefTbl.MAHNUNG))
            _eingangAm = Format.ToString(dr.Item(Auftrag.DefTbl.EINGANG))
            _erledigtAm = Format.ToString(dr.Item(Auftrag.DefTbl.FERTIG))
            _fristenart = Format.ToString(dr.Item(Auftrag.DefTbl.ART))
            _modulID = Format.ToString(dr.Item(Auftrag.DefTbl.MODUL))
            _kpunktID = Format.ToString(dr.Item(Auftrag.DefTbl.KPUNKT))
            _fristTage = Validation.ToInteger(dr.Item(Auftrag.DefTbl.FRTAGE))
            ' INFOAN alone is guarded: a row without that column yields "" instead of an
            ' exception, while every other column read here must exist.
            Try
                _infoAnBeiAbschluss = Format.ToString(dr.Item(Auftrag.DefTbl.INFOAN))
            Catch
                _infoAnBeiAbschluss = ""
            End Try
            _unterTitel = ""
            If bHasUntertitel Then
                _unterTitel = Format.ToString(dr.Item("UNTERTITEL"))
            End If

            _mutiertAm = Format.ToString(dr.Item(Auftrag.DefTbl.MDATUM))
            _mutiertDurch = Format.ToString(dr.Item(Auftrag.DefTbl.BENUTZER))
        End Sub

        ''' <summary>
        ''' Writes the item to QmsPendenz through DataLayer.UpdateRow keyed by ID and returns its
        ''' error text. Before that it checks required fields, trims long texts, fills defaults and
        ''' derives the deadline, sort and status columns, changing this object's fields as it goes.
        ''' </summary>
        Public Function Save(
                    ByVal isWindows As Boolean,
                    ByVal userLogin As String,
                    ByVal areaID As String,
                    connectString As String
                    ) As String
            If _id.Length = 0 Then
                Return "ID nicht definiert."
            End If
            If _kontrollBlatt.Length = 0 Then
                Return "RESSOURCE nicht definiert."
            End If
            ' ANBU rows need an area, because GetPendingItems always filters ANBU tasks by AREAID.
            If _modulID = "ANBU" And areaID.Length = 0 Then
                Return "AREAID nicht definiert."
            End If
            ' Truncation is applied to the object's own fields, so after Save the item keeps the
            ' shortened texts.
            If _bezeichnung.Length > 100 Then
                _bezeichnung = _bezeichnung.Substring(0, 100)
            End If
            If _betreff.Length > 100 Then
                _betreff = _betreff.Substring(0, 100)
            End If
            If _empfänger.Length > 100 Then
                _empfänger = _empfänger.Substring(0, 100)
            End If
            If _notiz.Length > 250 Then
                _notiz = _notiz.Substring(0, 250)
            End If
            ' An empty suffix is stored as "00".
            If _GeschäftsNrZusatz.Length = 0 Then
                _GeschäftsNrZusatz = "00"
            End If

            Dim result As DataLayer.DbOperationResult
            Dim datValue As Date
            If _ausgangAm.Length = 0 Then
                _ausgangAm = Date.Today.ToString("dd.MM.yyyy")
            End If
            ' Deadline rule: if no valid deadline date is set, it becomes '-' when FristTage is 0;
            ' otherwise the reminder date plus FristTage if that is a date, else the outgoing date
            ' plus FristTage. Example: outgoing date defaulted to today with FristTage 30 gives a
            ' deadline 30 days from today.
            If Not Validation.IsDate(_fristDatum) Then

                _fristDatum = "-"
                If Not _fristTage = 0 Then
                    If Validation.IsDate(_erinnerungAm) Then
                        datValue = CDate(_erinnerungAm)
                        Dim datkn As Date = datValue.AddDays(_fristTage)
                        _fristDatum = datkn.ToString("dd.MM.yyyy")
                    ElseIf Validation.IsDate(_ausgangAm) Then
                        datValue = CDate(_ausgangAm)
                        Dim datkn As Date = datValue.AddDays(_fristTage)
                        _fristDatum = datkn.ToString("dd.MM.yyyy")
                    End If

                End If
            End If

            Dim arColumns() As String = {Auftrag.DefTbl.ID}
            Dim arValues() As String = {_id}

            ' ReDim takes the upper bound, so 18 gives 19 slots (0 to 18) for the common columns
            ' and 21 gives 22 slots for the three extra columns; arFld and arVal must stay aligned
            ' index by index.
            Dim arFld() As String = {}
            Dim arVal() As String = {}
            ReDim Preserve arFld(18)
            ReDim Preserve arVal(18)
            If isWindows Then
                ReDim Preserve arFld(21)
                ReDim Preserve arVal(21)
            End If

            arFld(0) = Auftrag.DefTbl.BEZ
            arFld(1) = Auftrag.DefTbl.RESSOURCE
            arFld(2) = Auftrag.DefTbl.BETREFF
            arFld(3) = Auftrag.DefTbl.EMPFANG
            arFld(4) = Auftrag.DefTbl.NOTIZ
            arFld(5) = Auftrag.DefTbl.ART
            arFld(6) = Auftrag.DefTbl.GENR
            arFld(7) = Auftrag.DefTbl.GEZNR
            arFld(8) = Auftrag.DefTbl.GEBEREICH
            arFld(9) = Auftrag.DefTbl.AUSGANG
            arFld(10) = Auftrag.DefTbl.DATSORT
            arFld(11) = Auftrag.DefTbl.FRTAGE
            arFld(12) = Auftrag.DefTbl.FRIST
            arFld(13) = Auftrag.DefTbl.FRISTSORT
            arFld(14) = Auftrag.DefTbl.MAHNUNG
            arFld(15) = Auftrag.DefTbl.EINGANG
            arFld(16) = Auftrag.DefTbl.FERTIG
            arFld(17) = Auftrag.DefTbl.STATUS
            arFld(18) = Auftrag.DefTbl.MODUL
            If isWindows Then
                arFld(19) = Auftrag.DefTbl.KPUNKT
                arFld(20) = Auftrag.DefTbl.INFOAN
                arFld(21) = Auftrag.DefTbl.AREAID
            End If

            arVal(0) = _bezeichnung
            arVal(1) = _kontrollBlatt
            arVal(2) = _betreff
            arVal(3) = _empfänger
            arVal(4) = _notiz
            arVal(5) = _fristenart
            arVal(6) = _GeschäftsNr
            arVal(7) = _GeschäftsNrZusatz
            arVal(8) = _GeschäftsBereich
            arVal(9) = _ausgangAm
            ' DATSORT is the outgoing date rewritten year first, or "" when AUSGANG is not a date.
            arVal(10) = ""
            If Validation.IsDate(_ausgangAm) Then
                arVal(10) = (Convert.ToDateTime(_ausgangAm)).ToString("yyyy.MM.dd")
            End If
            arVal(11) = _fristTage.ToString
            arVal(12) = _fristDatum
            ' FRISTSORT is left "" whenever Validation.IsDate rejects the deadline text, such as
            ' the '-' placeholder set above.
            arVal(13) = ""
            If Validation.IsDate(_fristDatum) Then
                arVal(13) = (Convert.ToDateTime(_fristDatum)).ToString("yyyy.MM.dd")
            End If
            arVal(14) = _erinnerungAm
            arVal(15) = _eingangAm
            arVal(16) = _erledigtAm
            ' STATUS is 'J' exactly when ErledigtAm holds a date, otherwise 'N', matching the
            ' Status constants.
            arVal(17) = "N"
            If Validation.IsDate(_erledigtAm) Then
                arVal(17) = "J"
            End If
            arVal(18) = _modulID
            If isWindows Then
                arVal(19) = _kpunktID
                arVal(20) = _infoAnBeiAbschluss
                arVal(21) = areaID
            End If

            ' arColumns and arValues name the key column ID and its value; arFld and arVal carry
            ' the columns to write.
            result = DataLayer.UpdateRow(
                    mTableName,
                    arColumns, arValues,
                    arFld, arVal, userLogin,
                    connectString, Auftrag.pt, False, False)

            Return result.ErrorMessage
        End Function

    End Class
    ''' <summary>
    ''' Typed wrapper over CollectionBase; the indexer casts with DirectCast, so anything in List
    ''' that is not an Auftrag.Item throws InvalidCastException when read.
    ''' </summary>
    Public Class ItemsCollection
        Inherits Collections.CollectionBase
        Default Public Property Item(ByVal index As Integer) As Auftrag.Item
            Get
                Return DirectCast(MyBase.List(index), Auftrag.Item)
            End Get
            Set(ByVal value As Auftrag.Item)
                MyBase.List(index) = value
            End Set
        End Property
        Friend Function Add(value As Auftrag.Item) As Integer
            Return MyBase.List.Add(value)
        End Function
    End Class
    ''' <summary>
    ''' Holds the result of Read_TOCHECK in List.
    ''' </summary>
    Public Class Items
        Dim _items As ItemsCollection
        Sub New()
            _items = New ItemsCollection
        End Sub
        ''' <summary>
        ''' The setter replaces the whole collection; Read_TOCHECK then appends to whatever
        ''' collection is set.
        ''' </summary>
        Public Property List() As ItemsCollection
            Get
                Return _items
            End Get
            Set(ByVal value As ItemsCollection)
                _items = value
            End Set
        End Property
        ''' <summary>
        ''' Appends to List without clearing it, so a second call on the same instance adds the rows
        ''' again.
        ''' </summary>
        Public Sub Read_TOCHECK(
                    ByVal filterExpression As String,
                    ByVal sortExpression As String,
                    connectString As String,
                    Optional ByVal modulID As String = ""
                    )
            ' Chooses the case table joined for the subtitle: PEKO joins Pendenz and reads INFO2,
            ' BAKO joins PenKopf and reads BEZ2; other modules run without a join and without
            ' UNTERTITEL.
            Dim modulTableName As String = ""
            Dim strTableNameKey As String = "ID"
            Dim strTableNameReturnCol As String = "BEZ2"
            If modulID = "PEKO" Then
                modulTableName = "Pendenz"
                strTableNameReturnCol = "INFO2"
            ElseIf modulID = "BAKO" Then
                modulTableName = "PenKopf"
            End If

            Dim strSqlOrderBy As String = sortExpression
            If strSqlOrderBy.Length = 0 Then
                strSqlOrderBy = "QmsPendenz.DATSORT"
            End If

            Dim strSQLcmd As String = "SELECT QmsPendenz.*"
            If modulTableName.Length Then
                strSQLcmd &= ", " & modulTableName & "." & strTableNameReturnCol & " AS UNTERTITEL"
            End If
            strSQLcmd &= " FROM QmsPendenz"
            ' It is an INNER JOIN, so tasks whose case row no longer exists in the module table
            ' are left out of the result.
            If modulTableName.Length Then
                'Untertitel aus Pendenzverknüpfung ermitteln
                strSQLcmd &= " INNER JOIN " & modulTableName
                strSQLcmd &= " ON QmsPendenz.GENR=" & modulTableName & "." & strTableNameKey
                strSQLcmd &= " AND QmsPendenz.GEZNR=" & modulTableName & ".ZNR"
                ' Only Pendenz cases are also keyed by area, so that join also matches GEBEREICH
                ' to BEREICH.
                If modulTableName = "Pendenz" Then
                    strSQLcmd &= " AND QmsPendenz.GEBEREICH=" & modulTableName & ".BEREICH"
                End If
            End If
            ' The LC<>'J' condition is always applied; filterExpression is appended unchanged, so
            ' any value in it must already be escaped, as GetPendingItems does with SqlText.
            strSQLcmd &= " WHERE QmsPendenz.LC<>'J'"

            If filterExpression.Length Then
                strSQLcmd &= " AND " & filterExpression
            End If
            strSQLcmd &= " ORDER BY " & strSqlOrderBy

            Dim dtTable As DataTable
            dtTable = DataLayer.GetData(strSQLcmd, Nothing, connectString, Auftrag.pt, "", Nothing)
            If dtTable IsNot Nothing Then
                ' Must match whether the SELECT added the UNTERTITEL alias, because Item reads
                ' that column only when this flag is True.
                Dim blnHasUnterTitel As Boolean = False
                If modulTableName.Length Then
                    blnHasUnterTitel = True
                End If
                For Each r As DataRow In dtTable.Rows
                    Dim newItem As New Item(r, blnHasUnterTitel)
                    Me.List.Add(newItem)
                Next
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Caches counts of open tasks per case number and suffix. SetItems must run first; until then,
    ''' or if the query failed, Total returns 0 for every case.
    ''' </summary>
    Public Class AbfrageItemsCount
        Private mDtSourceTable As DataTable

        Public Sub SetItems(ByVal modulID As String, ByVal bereichID As String, connectString As String)
            Dim strSqlInCodeGruppe As String = "('" &
                        Auftrag.Kontrollblatt.Fristen &
                        "','" &
                        Auftrag.Kontrollblatt.Prozesse &
                        "')"

            ' Count(LC) counts rows whose LC is not NULL; because the filter below also requires
            ' LC<>'J', which is never true for NULL, every row that reaches the count is counted.
            Dim sqlCmd As String = "SELECT GENR, GEZNR, Count(LC) AS TOTAL"
            sqlCmd &= " FROM QmsPendenz"
            sqlCmd &= " WHERE RESSOURCE IN " & strSqlInCodeGruppe
            ' Same open-task rule as GetItems: FERTIG must still hold a placeholder.
            sqlCmd &= " AND FERTIG IN ('--', '-')"
            sqlCmd &= " AND MODUL='" & SqlText(modulID) & "'"
            If bereichID.Length Then
                sqlCmd &= " AND GEBEREICH='" & SqlText(bereichID) & "'"
            End If
            sqlCmd &= " AND LC<>'J'"
            sqlCmd &= " GROUP BY GENR, GEZNR"
            mDtSourceTable = DataLayer.GetData(
                      sqlCmd,
                      Nothing,
                      connectString,
                      Auftrag.pt,
                      "",
                      Nothing)
        End Sub
        ''' <summary>
        ''' Looks up the cached count for a case. With a suffix the match is one group; with an
        ''' empty suffix several groups may match and only the first row's TOTAL is returned, e.g.
        ''' groups (A,00,3) and (A,01,2) give 3 or 2 depending on row order.
        ''' </summary>
        Default Public ReadOnly Property Total(ByVal strID As String, ByVal strZNR As String) As Integer
            Get
                Dim r As Integer = 0
                If mDtSourceTable IsNot Nothing Then
                    Dim strFilter As String = "GENR='" & strID & "'"
                    If strZNR.Length Then
                        strFilter &= " AND GEZNR='" & strZNR & "'"
                    End If
                    Dim rs() As DataRow = mDtSourceTable.Select(strFilter)
                    If rs.Length Then
                        ' A TOTAL that Validation.IsGanzzahl rejects leaves the result at 0.
                        If Validation.IsGanzzahl(rs(0).Item("TOTAL")) Then
                            r = Convert.ToInt32(rs(0).Item("TOTAL"))
                        End If
                    End If
                End If
                Return r
            End Get
        End Property
    End Class
#Region "Print"
    ''' <summary>
    ''' Builds the printed task list: CreatePrintOutputTable1 defines the columns, CreatePrintOutput
    ''' fills them, and CreatePrintOutputSetFriendlyName renames them for display. Renaming must
    ''' come last, because filling addresses columns by the ColName constants.
    ''' </summary>
    Public Class Pendenzenliste
        Public Structure ColName
            Private Dummy As String
            Public Const FallNr = "FallNr"
            Public Const BEREICH = "BEREICH"
            Public Const BEZ = "BEZ"
            Public Const AUFGABE = "AUFGABE"
            Public Const FRIST = "FRIST"
            Public Const VERANTW = "VERANTW"
            Public Const MILESTONES = "MILESTONES"
        End Structure

        Public Function CreatePrintOutputTable1() As DataTable
            Dim dtReport As New DataTable("Report")
            dtReport.Columns.Add(ColName.FallNr, Type.GetType("System.String"))
            dtReport.Columns.Add(ColName.BEREICH, Type.GetType("System.String"))
            dtReport.Columns.Add(ColName.BEZ, Type.GetType("System.String"))
            dtReport.Columns.Add(ColName.AUFGABE, Type.GetType("System.String"))
            dtReport.Columns.Add(ColName.FRIST, Type.GetType("System.String"))
            dtReport.Columns.Add(ColName.VERANTW, Type.GetType("System.String"))
            dtReport.Columns.Add(ColName.MILESTONES, Type.GetType("System.String"))
            Return dtReport
        End Function
        ''' <summary>
        ''' Renames the columns of the given table in place and returns the same table. A second
        ''' call fails, since the original names no longer exist and the column lookup returns
        ''' Nothing.
        ''' </summary>
        Public Function CreatePrintOutputSetFriendlyName(dt As DataTable) As DataTable
            dt.Columns(Auftrag.Pendenzenliste.ColName.FallNr).ColumnName = "Dossier"
            dt.Columns(Auftrag.Pendenzenliste.ColName.BEREICH).ColumnName = "Bereich"
            dt.Columns(Auftrag.Pendenzenliste.ColName.BEZ).ColumnName = "Bezeichnung"
            dt.Columns(Auftrag.Pendenzenliste.ColName.AUFGABE).ColumnName = "Aufgabe"
            dt.Columns(Auftrag.Pendenzenliste.ColName.FRIST).ColumnName = "Frist"
            dt.Columns(Auftrag.Pendenzenliste.ColName.VERANTW).ColumnName = "Verantwortlich"
            dt.Columns(Auftrag.Pendenzenliste.ColName.MILESTONES).ColumnName = "Nächste Termine"
            Return dt
        End Function

        ''' <summary>
        ''' One width per report column, in the order CreatePrintOutputTable1 adds them; the array
        ''' has seven slots, indexes 0 to 6.
        ''' </summary>
        Public Function GetColumnWidth() As Integer()
            Dim intValue(6) As Integer
            intValue(0) = 9
            intValue(1) = 11
            intValue(2) = 35
            intValue(3) = 35
            intValue(4) = 12
            intValue(5) = 17
            intValue(6) = 15
            Return intValue
        End Function
        ''' <summary>
        ''' Fills the report with open tasks from GetPendingItems (no lower deadline bound), then,
        ''' for BAKO and PEKO unless excluded, appends pending procedure steps from
        ''' Verfahren.Basis.GetPendenteSchritte1. The second group is added after the first without
        ''' merging or re-sorting.
        ''' </summary>
        Public Function CreatePrintOutput(
                    ByVal pModulID As String,
                    ByVal pBereichID As String,
                    ByVal pExcludeVerfahrensfristen As Boolean,
                    ByVal areaID As String,
                    connectString As String,
                    Optional ByVal pFristBis As String = "",
                    Optional ByVal pVerantwortlich As String = "",
                    Optional ByVal pAufgabeLike As String = ""
                    ) As DataTable
            Dim dtReport As DataTable = CreatePrintOutputTable1()
            Dim objItems As Auftrag.Items = Auftrag.GetPendingItems(
                    pModulID, pBereichID,
                    areaID, connectString,
                    "", pFristBis, pVerantwortlich, pAufgabeLike
            )
            For Each objItem As Auftrag.Item In objItems.List
                Dim drRow As DataRow = dtReport.NewRow()
                Dim strName As String = objItem.Bezeichnung
                ' The subtitle from the module join goes on a second line under the case name.
                If objItem.Untertitel.Length Then
                    strName &= Environment.NewLine & objItem.Untertitel
                End If
                ' The displayed case number is built by Format.FallNr from case number and suffix.
                drRow(ColName.FallNr) = Format.FallNr(objItem.GeschäftsNr, objItem.GeschäftsNrZusatz)
                drRow(ColName.BEREICH) = objItem.GeschäftsBereich
                drRow(ColName.BEZ) = strName
                drRow(ColName.AUFGABE) = objItem.Notizen
                drRow(ColName.FRIST) = objItem.FristDatum
                drRow(ColName.VERANTW) = objItem.Empfänger
                ' Task rows leave the milestone column empty; only procedure-step rows fill it.
                drRow(ColName.MILESTONES) = ""
                dtReport.Rows.Add(drRow)
            Next

            If Not pExcludeVerfahrensfristen Then
                If pModulID = "BAKO" Or pModulID = "PEKO" Then
                    'Geschäftskontrolle, aktuelle Geschäfte aus Verfahrensmanagement
                    Dim dtPendingCases As DataTable
                    ' The same upper deadline bound and area are passed on; each row must supply
                    ' the columns read below, since a missing column name makes DataRow.Item
                    ' throw.
                    dtPendingCases = gecko.lib.Verfahren.Basis.GetPendenteSchritte1(pModulID, connectString, pFristBis, pBereichID)
                    If dtPendingCases IsNot Nothing Then
                        For Each dr As DataRow In dtPendingCases.Rows
                            Dim strUntertitel As String = Format.ToString(dr.Item("UNTERTITEL"))
                            Dim strName As String = Format.ToString(dr.Item("FALLBEZ"))
                            If strUntertitel.Length Then
                                strName &= Environment.NewLine & strUntertitel
                            End If
                            Dim objRow As DataRow = dtReport.NewRow()
                            objRow(ColName.FallNr) = Format.FallNr(
                                    Format.ToString(dr.Item("FALLID")),
                                    Format.ToString(dr.Item("ZNR")))
                            objRow(ColName.BEREICH) = Format.ToString(dr.Item("BEREICH"))
                            objRow(ColName.BEZ) = strName
                            objRow(ColName.AUFGABE) = Format.ToString(dr.Item("Notizen"))
                            objRow(ColName.FRIST) = Format.ToString(dr.Item("DATUM"))
                            objRow(ColName.VERANTW) = Format.ToString(dr.Item("VERANTW"))
                            objRow(ColName.MILESTONES) = Format.ToString(dr.Item("MILESTONES"))
                            dtReport.Rows.Add(objRow)
                        Next
                    End If
                End If
            End If

            Return dtReport
        End Function
    End Class
#End Region
#End Region
#End Region
End Class
End Namespace
