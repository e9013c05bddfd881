Imports gecko.runtime.DataLayerSchema
Imports gecko.runtime.DataLayer
Imports gecko.lib.Runtime

Namespace Data
''' <summary>
''' Builds CREATE TABLE statements from a fixed catalogue of column lists, keyed by table name, and
''' runs them on the backend the connection string names. All members are Shared. The only state is
''' the connection string that GetColumns keeps for type mapping.
''' </summary>
Public Class DbAll
    ''' <summary>
    ''' Written by GetColumns and read by CDtype. Every caller in the process shares this field.
    ''' </summary>
    Private Shared _connectString As String = ""

#Region "Create / Update"
    'Tabellen erstellen -----------------------------------------------
    Friend Shared Function CreateTable(ByVal pTableName As String, ByVal connectString As String,
                                       Optional ByVal pTableSchema As DataTable = Nothing) As String
        'Ergebnisstring
        Dim strError = ""

        'Wenn noch nicht gegeben, prüfen ob Tabelle bereits besteht.
        If Not gecko.lib.Data.Db.TableExists(pTableName, connectString, pTableSchema) Then
            ' Creates the table only if it is missing and reports the outcome as text. The
            ' statement is built before the backend is known, so on Oracle GetColumns still runs
            ' and overwrites the shared connection string before the refusal below. An empty
            ' statement means either no definition for the name or an empty connection string, and
            ' both are reported as a missing definition.
            Dim strExecute As String = GetSqlNewTable(pTableName, connectString)
            ' GetSqlNewTable returns a string on every path and never Nothing, so this Length test
            ' cannot fail. A zero length here leads to the missing-definition message. That
            ' message is also what an empty connection string produces, because GetColumns gives
            ' an empty column list when it has no connection string.
            If strExecute.Length = 0 Then
                ' No driver object is created on this path. For example, CreateTable("Unknown",
                ' cs) returns "Für Tabelle 'Unknown' ist keine Definition hinterlegt." and runs no
                ' CREATE statement, even on a SQL Server connection.
                Return "Für Tabelle '" & pTableName & "' ist keine Definition hinterlegt."
            End If
            'Ausführungsziele
            Dim ex As System.Exception
            ' The order of these tests decides the driver: SQL Server first, then Oracle, then
            ' ODBC. Any connection string that none of them recognises is sent to OLE DB.
            If Check.IsSqlServer(connectString) Then
                ' Each call builds its own dbMsSql wrapper from the same connection string, and
                ' nothing outside this branch holds it. GetSqlNewTable made the same IsSqlServer
                ' test when it built the statement, so the text run here carries the [dbo].
                ' prefix.
                Dim db As New dbMsSql(connectString)
                ' ex is declared without a value. Every branch that does not return assigns it
                ' from Execute, so the Nothing test after End If always sees the result of the
                ' statement that ran.
                ex = db.Execute(strExecute)
            ElseIf Check.IsOracle(connectString) Then
                ' Oracle is refused after the existence check and after the statement was built,
                ' so nothing is executed against it.
                Return "Methode wird nicht unterstützt."
            ElseIf Check.IsODBC(connectString) Then
                ' This branch is reached only when IsSqlServer and IsOracle were both false and
                ' IsODBC is true. GetSqlNewTable saw the same false SQL Server test, so the
                ' statement names the table without a schema prefix.
                Dim db As New dbODBC(connectString)
                ' The ODBC wrapper follows the same contract as the SQL Server one: it returns an
                ' exception object on failure and Nothing on success. The result is handled by the
                ' same test below.
                ex = db.Execute(strExecute)
            Else
                ' This is the catch-all for any connection string that none of the three checks
                ' recognised. Such a string still drives the type names, because GetColumns stored
                ' it before CDtype passed it to Db.MapDataType.
                Dim db As New dbOLEDB(connectString)
                ' Whatever the OLE DB provider reports, such as a syntax error in the generated
                ' statement, comes back through ex. Its Message text becomes the method's return
                ' value.
                ex = db.Execute(strExecute)
            End If

            ' Execute returns an exception object on failure and Nothing on success. Nothing
            ' leaves strError empty, which is the success result; otherwise the provider's message
            ' text is returned.
            If ex IsNot Nothing Then strError = ex.Message.ToString

        Else
            ' An existing table yields a non-empty message, so an empty return means only that the
            ' table was just created.
            strError = "Tabelle '" & pTableName & "' besteht bereits."
        End If
        ' Return contract: an empty string on success, otherwise a German message or the
        ' provider's exception text. This method does not throw on an SQL failure.
        Return strError
    End Function
    '------------------------------------------------------------------
    Public Shared Function GetSqlNewTable(ByVal strTableName As String, ByVal connectString As String) As String

        ' Null is turned into an empty string so that ToUpper and Length below cannot fail on
        ' Nothing. An empty name returns an empty string without consulting GetColumns.
        strTableName = If(strTableName Is Nothing, "", strTableName)
        ' A name made only of spaces passes this test, because its length is not zero. It then
        ' reaches GetColumns, where it matches no definition and gets an empty column list, so the
        ' final result is empty all the same.
        If strTableName.Length = 0 Then Return ""

        ' The columns are looked up before the name is changed, and the Mandant_OLD rename below
        ' depends on this order. An empty result means either an unknown name or an empty
        ' connection string, and both produce an empty statement.
        Dim strColumns As String = GetColumns(strTableName, connectString)

        'Historische Namen korrigieren
        If strTableName.ToUpper = "Mandant".ToUpper & "_OLD" Then
            ' GetColumns has already run with the name as given, so a request for Mandant_OLD (in
            ' any case) takes the Mandant_OLD column list but creates a table named Mandant. For
            ' example, "mandant_old" on SQL Server gives "CREATE TABLE [dbo].Mandant (ID
            ' VarChar(20), MODUL VarChar(20), FELD0 VarChar(20), FELD1 VarChar(30), ...". If the
            ' rename moved above the GetColumns call, the current Mandant layout would be chosen
            ' instead.
            strTableName = "Mandant"
        End If

        ' This return comes before Check.IsSqlServer, so a null or empty connection string never
        ' reaches that check: GetColumns has already turned both into an empty column list.
        If strColumns.Length = 0 Then
            ' An empty statement tells CreateTable that nothing can be created, and CreateTable
            ' turns it into the German missing-definition message. No partial CREATE TABLE text is
            ' ever returned.
            Return String.Empty
        End If

        ' Both branches below assign strSQL, so its initial value is never part of the result.
        Dim strSQL As String = ""
        ' Only SQL Server gets the dbo schema prefix; ODBC, OLE DB and Oracle get the bare name.
        ' The name is neither quoted nor bracketed, so it appears exactly as the caller spelled
        ' it. Only names that matched a definition, ignoring case, get this far, plus Mandant from
        ' the rename above.
        If Check.IsSqlServer(connectString) Then
            ' For example, "Settings" on a SQL Server connection gives "CREATE TABLE
            ' [dbo].Settings (ANWENDER VarChar(150), REGISTER VarChar(20), SUBREGISTER
            ' VarChar(100), EINTRAG VarChar(100), WERT VarChar(100), AREAID VarChar(20), BENUTZER
            ' VarChar(150), MDATUM VarChar(10), LC VarChar(1))".
            strSQL = "CREATE TABLE [dbo]." & strTableName
        Else
            ' For example, "KPunktVerteiler" on an ODBC connection gives "CREATE TABLE
            ' KPunktVerteiler (MODUL VarChar(20), BEREICH VarChar(20), KPUNKT VarChar(20), PERSON
            ' VarChar(20), AREAID ...". No column of that table goes through CDtype, so the text
            ' is the same on OLE DB.
            strSQL = "CREATE TABLE " & strTableName
        End If

        ' strColumns starts with a space and an opening parenthesis and ends with the closing one,
        ' so plain concatenation yields a complete statement. For example, "Portal_UserRoles" on
        ' SQL Server gives "CREATE TABLE [dbo].Portal_UserRoles (UserID VarChar(40), RoleID
        ' VarChar(40), AREAID VarChar(20), BENUTZER VarChar(150), MDATUM VarChar(10), LC
        ' VarChar(1))".
        strSQL += strColumns

        ' Besides the two empty-string exits above, this is the only way out of the method. A
        ' statement returned here always has the CREATE TABLE prefix, the table name and a
        ' parenthesised column list.
        Return strSQL

    End Function
    '------------------------------------------------------------------
    Private Shared Function CDtype(ByVal pType As Db.DbType) As String
        ' Maps the abstract type using the connection string that GetColumns stored last, not one
        ' passed in, so the result depends on which GetColumns call ran most recently. The third
        ' argument is passed through unchanged.
        Dim result As String = Db.MapDataType(pType, _connectString, 1)
        ' The mapped type name is returned without surrounding spaces or separators. Every call
        ' site therefore adds its own leading column name and trailing comma, and CDtype must stay
        ' free of such punctuation.
        Return result
    End Function
    ' --------------------------------------------------------------
    Public Shared Function GetColumns(strTableName As String, connectString As String) As String
        ' Null and empty names are both treated as "no definition": the function returns an empty
        ' string instead of throwing. Both sides of every comparison below go through ToUpper, so
        ' matching ignores case.
        strTableName = If(strTableName Is Nothing, "", strTableName)
        ' GetColumns(Nothing, cs) and GetColumns("", cs) both return an empty string here, before
        ' the connection string is even looked at. The shared field keeps whatever an earlier call
        ' stored.
        If strTableName.Length = 0 Then Return ""
        ' Without a connection string CDtype cannot pick a backend type, so an empty result is
        ' returned here too. This happens before the shared field is written, so the field keeps
        ' its previous value.
        connectString = If(connectString Is Nothing, "", connectString)
        ' The name has not been matched yet at this point. A known name with an empty connection
        ' string therefore gives the same empty result as an unknown name, and callers cannot tell
        ' the two apart.
        If connectString.Length = 0 Then Return ""

        ' CDtype has no connection-string parameter and reads this shared field instead, so the
        ' field must be set before any branch below calls CDtype. Because the field is Shared, it
        ' holds whatever string the latest GetColumns call stored, for every caller in the
        ' process. An early return above leaves the previously stored string in place.
        _connectString = connectString
        ' VarChar and SmallInt are written as literal type names for every backend. Only columns
        ' built through CDtype get a backend-specific type. A column declared with sSmallInt
        ' therefore reads SmallInt on ODBC and OLE DB too, and skips the mapping that
        ' CDtype(Db.DbType.dbInt16) applies.
        Const sVarChar As String = "VarChar"
        ' sSmallInt is used only by the GwrProject and GwrZuweisung branches. Every other Int16
        ' column in the catalogue is produced through CDtype(Db.DbType.dbInt16).
        Const sSmallInt As String = "SmallInt"
        ' s starts empty, so the first append of the matching branch puts " (" at the very start
        ' of the result. Only one branch runs per call, so no two tables' columns can end up in
        ' one list.
        Dim s As String = ""
        '-------------------------------------------------------------------
        'SteuerMandanten 
        '-------------------------------------------------------------------
        If strTableName.ToUpper = "Settings".ToUpper Then
            ' Each branch opens the list with " (" and ends every fragment with a comma. The
            ' shared tail after the If chain supplies the last four columns and the closing
            ' parenthesis. A branch that dropped the trailing comma, or added its own ")", would
            ' produce an invalid statement.
            s = s & " (ANWENDER " & sVarChar & "(150)" & ", REGISTER " & sVarChar & "(20)" & ","
            ' Settings has its five own columns (ANWENDER, REGISTER, SUBREGISTER, EINTRAG, WERT)
            ' plus the four shared ones, nine in all. All of them are literal VarChar, so the
            ' column text is the same on every backend.
            s = s & " SUBREGISTER " & sVarChar & "(100)" & ","
            ' EINTRAG and WERT are both VarChar(100), the same width as SUBREGISTER, while
            ' REGISTER is only VarChar(20).
            s = s & " EINTRAG " & sVarChar & "(100)" & ", WERT " & sVarChar & "(100)" & ","
        ElseIf strTableName.ToUpper = "Portal_Areas".ToUpper Then
            ' DEFAREA is a single-character column.
            s = s & " (ID " & sVarChar & "(150)" & ", BEZ " & sVarChar & "(50)" & ", DEFAREA " & sVarChar & "(1)" & ","
        ElseIf strTableName.ToUpper = "Portal_Users".ToUpper Then
            ' Portal_Users ends up with 17 own columns plus the 4 shared ones, 21 in all. Seven of
            ' them (AUTHUSER, WEBUSER, the three dates, CONTENTSIZE and CONTENT) take their type
            ' text from Db.MapDataType.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ","
            ' KENNWORT is VarChar(50), the same width as in Portal_Guests, and EMAIL is
            ' VarChar(150), as in Portal_Guests, Adresse and AdrKontakt.
            s = s & " KENNWORT " & sVarChar & "(50)" & ", EMAIL " & sVarChar & "(150)" & ","
            ' ACCOUNT is VarChar(20), the same width as the ACCOUNT columns in
            ' Portal_UserAccounts, Portal_Zugriff and cfBenchmarkStd.
            s = s & " ACCOUNT " & sVarChar & "(20)" & ", GRUPPE " & sVarChar & "(20)" & ","
            ' RoleID is VarChar(40), the width of Portal_Roles.RoleID and Portal_UserRoles.RoleID.
            s = s & " RoleID " & sVarChar & "(40)" & ","
            ' AUTHUSER and WEBUSER are Int16 and the three dates are dbDate, all through CDtype,
            ' so their type names depend on the connection's backend.
            s = s & " AUTHUSER " & CDtype(Db.DbType.dbInt16) & ","
            ' WEBUSER uses the same dbInt16 mapping as AUTHUSER, so both flags get the same type
            ' name on a given backend.
            s = s & " WEBUSER " & CDtype(Db.DbType.dbInt16) & ","
            ' ApplicationName is VarChar(50) here and in Portal_Guests.
            s = s & " ApplicationName " & sVarChar & "(50)" & ","
            ' CreationDate is stored with a date type, unlike most dates in this catalogue, which
            ' are VarChar(10) text.
            s = s & " CreationDate " & CDtype(Db.DbType.dbDate) & ","
            ' LastLoginDate takes the same dbDate mapping as CreationDate.
            s = s & " LastLoginDate " & CDtype(Db.DbType.dbDate) & ","
            ' LastActivityDate is the third dbDate column of this table. The same three date
            ' columns appear in Portal_Guests.
            s = s & " LastActivityDate " & CDtype(Db.DbType.dbDate) & ","
            ' LastRequest is VarChar(255), the widest literal text width used in this table.
            s = s & " LastRequest " & sVarChar & "(255)" & ","
            ' CONTENTTYPE is VarChar(255) wherever it appears in the catalogue.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32 through CDtype, while the other integer columns of this table
            ' are Int16.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENTTYPE, CONTENTSIZE and CONTENT occur together in every table that stores file
            ' content here, with CONTENTSIZE as Int32 and CONTENT as dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","
        ElseIf strTableName.ToUpper = "Portal_Roles".ToUpper Then
            ' Portal_Roles has RoleID, BEZ and PortalID plus the four shared columns, seven in
            ' all.
            s = s & " (RoleID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ","
            ' PortalID is the only column of Portal_Roles whose type text depends on the backend.
            s = s & " PortalID " & CDtype(Db.DbType.dbInt16) & ","
        ElseIf strTableName.ToUpper = "Portal_UserRoles".ToUpper Then
            ' UserID and RoleID are VarChar(40), the same widths as Portal_Users.ID and
            ' Portal_Roles.RoleID.
            s = s & " (UserID " & sVarChar & "(40)" & ", RoleID " & sVarChar & "(40)" & ","
        ElseIf strTableName.ToUpper = "Portal_UserAccounts".ToUpper Then
            ' Portal_UserAccounts has three VarChar columns plus the shared four, seven in all.
            ' FriendUserID is VarChar(40), the same width as UserID in the same row.
            s = s & " (UserID " & sVarChar & "(40)" & ", ACCOUNT " & sVarChar & "(20)" & ", FriendUserID " & sVarChar & "(40)" & ","

        ElseIf strTableName.ToUpper = "Zugriff".ToUpper Then
            ' UserID is VarChar(40) here and in ZugriffBereich and ZugriffDokument, matching
            ' Portal_Users.ID. The X columns are VarChar(2).
            s = s & " (UserID " & sVarChar & "(40)" & ", FUNKTION " & sVarChar & "(20)" & ","
            ' The two leading spaces on this and the next three lines add only whitespace after
            ' the previous comma. CODE is one character, while each X column holds up to two.
            s = s & "  MODUL " & sVarChar & "(20)" & ", CODE " & sVarChar & "(1)" & ", XEXEC " & sVarChar & "(2)" & ","
            ' XADD and XEDIT follow XEXEC with the same VarChar(2) width.
            s = s & "  XADD " & sVarChar & "(2)" & ", XEDIT " & sVarChar & "(2)" & ","
            ' XDEL and XVIEW complete the five X columns. Zugriff ends up with 10 own columns plus
            ' the 4 shared ones, 14 in all.
            s = s & "  XDEL " & sVarChar & "(2)" & ", XVIEW " & sVarChar & "(2)" & ","
            ' BEREICH is VarChar(20), the width used for BEREICH across the catalogue and for
            ' Bereich.ID.
            s = s & "  BEREICH " & sVarChar & "(20)" & ","
        ElseIf strTableName.ToUpper = "ZugriffBereich".ToUpper Then
            ' ZugriffBereich has UserID, MODUL and BEREICH plus the shared four, seven columns.
            ' None goes through CDtype, so the text is the same on every backend.
            s = s & " (UserID " & sVarChar & "(40)" & ", MODUL " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
        ElseIf strTableName.ToUpper = "ZugriffDokument".ToUpper Then
            ' ZugriffDokument has only UserID and DOKGRUPPE of its own, six columns with the
            ' shared tail.
            s = s & " (UserID " & sVarChar & "(40)" & ", DOKGRUPPE " & sVarChar & "(20)" & ","

        ElseIf strTableName.ToUpper = "Portal_Zugriff".ToUpper Then
            ' ID is VarChar(20) here, while Portal_Users.ID is VarChar(40).
            s = s & " (ID " & sVarChar & "(20)" & ", ACCOUNT " & sVarChar & "(20)" & ","
            ' COCKPIT is a single character. Portal_Zugriff has ID, ACCOUNT and COCKPIT plus the
            ' shared four, seven columns.
            s = s & " COCKPIT " & sVarChar & "(1)" & ","
            '------------------------------------------------------------
            'Portal_Guests    
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Portal_Guests".ToUpper Then
            ' Portal_Guests ends up with 12 own columns plus the 4 shared ones, 16 in all. EMAIL
            ' and KENNWORT have the same widths as in Portal_Users.
            s = s & " (ID " & sVarChar & "(40)" & ", EMAIL " & sVarChar & "(150)" & ","
            ' ADRESS_ID is VarChar(40), the width of Adresse.ID.
            s = s & " KENNWORT " & sVarChar & "(50)" & ", ADRESS_ID " & sVarChar & "(40)" & ","
            ' PasswordQuestion and PasswordAnswer are both VarChar(50).
            s = s & " PasswordQuestion " & sVarChar & "(50)" & ", PasswordAnswer " & sVarChar & "(50)" & ","
            ' LastHostAdress is VarChar(50), the same width as ApplicationName.
            s = s & " ApplicationName " & sVarChar & "(50)" & ", LastHostAdress " & sVarChar & "(50)" & ","
            ' This is the first of four dbDate columns here, each mapped through CDtype.
            s = s & " CreationDate " & CDtype(Db.DbType.dbDate) & ","
            ' LastLoginDate uses the same dbDate mapping as in Portal_Users.
            s = s & " LastLoginDate " & CDtype(Db.DbType.dbDate) & ","
            ' LastActivityDate takes the same mapping as the two dates before it.
            s = s & " LastActivityDate " & CDtype(Db.DbType.dbDate) & ","
            ' LastPasswordChangedDate is the only date column that Portal_Guests has and
            ' Portal_Users lacks.
            s = s & " LastPasswordChangedDate " & CDtype(Db.DbType.dbDate) & ","
            '----------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "v_land".ToUpper Then
            '----------------------------------------------------------------------
            s = s & " (ID " & CDtype(Db.DbType.dbInt32) & ","
            ' v_land has 7 own columns plus the shared 4, 11 in all. ID is the only column whose
            ' type text comes from CDtype.
            s = s & " BEZ " & sVarChar & "(64)" & ","
            ' ALPHA_CODE is VarChar(16) and UMSYSTEM_CODE is VarChar(20).
            s = s & " ALPHA_CODE " & sVarChar & "(16)" & ", UMSYSTEM_CODE " & sVarChar & "(20)" & ","
            ' GULTIGVON and GULTIGBIS are VarChar(10) text, here and in every other table that has
            ' this pair. Validity dates are therefore compared as strings, not as date values.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' CODE is VarChar(5) here, while the CODE column in Zugriff is a single character.
            s = s & " CODE " & sVarChar & "(5)" & ","
            '----------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "v_kanton".ToUpper Then
            '----------------------------------------------------------------------
            s = s & " (ID " & CDtype(Db.DbType.dbInt32) & ","
            ' BEZ is VarChar(5) here and NAME holds the long text at 128 characters. v_kanton has
            ' ID, BEZ, NAME and the validity pair plus the shared four, nine columns.
            s = s & " BEZ " & sVarChar & "(5)" & ", NAME " & sVarChar & "(128)" & ","
            ' This is the same VarChar(10) validity pair as in v_land.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "v_gemeinde".ToUpper Then
            '----------------------------------------------------------------------
            s = s & " (ID " & CDtype(Db.DbType.dbInt32) & ","
            ' KANTON is VarChar(5), the same width as v_kanton.BEZ, and it sits alongside the
            ' numeric KANTON_ID.
            s = s & " BEZ " & sVarChar & "(128)" & ", KANTON " & sVarChar & "(5)" & ","
            ' KANTON_ID is Int32 through CDtype, the same mapping that v_kanton.ID uses.
            s = s & " KANTON_ID " & CDtype(Db.DbType.dbInt32) & ","
            ' v_gemeinde ends with the validity pair, which gives 6 own columns plus 4 shared, 10
            ' in all.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "v_plz".ToUpper Then
            '----------------------------------------------------------------------
            s = s & " (ID " & sVarChar & "(5)" & ", ZNR " & sVarChar & "(2)" & ","
            ' Unlike v_land, v_kanton and v_gemeinde, whose ID is Int32, v_plz has an ID of type
            ' VarChar(5).
            s = s & " ORT " & sVarChar & "(30)" & ", ORTSNAME_LANG " & sVarChar & "(30)" & ","
            ' KANTON is VarChar(5), the width of v_kanton.BEZ, and LAND is VarChar(20), as in
            ' Adresse and AdrKontakt.
            s = s & " KANTON " & sVarChar & "(5)" & ", LAND " & sVarChar & "(20)" & ","
            ' PLZ_ID_BFS is VarChar(10), the same width as the ZVR_PLZ_ID, UST_PLZ_ID and
            ' AUF_PLZ_ID columns in sh_Personen.
            s = s & " PLZ_ID_BFS " & sVarChar & "(10)" & ","
            ' NAME_POLITISCH is VarChar(255), the widest text in this table.
            s = s & " NAME_POLITISCH " & sVarChar & "(255)" & ","
            ' ORDNUNGSNUMMER_POST is Int32 through CDtype, one of the two numeric columns of
            ' v_plz.
            s = s & " ORDNUNGSNUMMER_POST " & CDtype(Db.DbType.dbInt32) & ","
            ' GEMEINDE_ID is Int32, the same type that v_gemeinde.ID gets, and
            ' sh_Dossier.GEMEINDE_ID uses the same type.
            s = s & " GEMEINDE_ID " & CDtype(Db.DbType.dbInt32) & ","
            ' With the validity pair, v_plz has 12 own columns plus the shared 4, 16 in all.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            '------------------------------------------------------------
            'Interne Ablagen
            'MyInternCode
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "MyInternCode".ToUpper Then
            ' MyInternCode ends up with 25 own columns plus the shared four, 29 in all. GRUPPE and
            ' ID are both VarChar(20).
            s = s & " (GRUPPE " & sVarChar & "(20)" & ", ID " & sVarChar & "(20)" & ","
            ' BEZ is VarChar(50), the most common BEZ width in the catalogue.
            s = s & " BEZ " & sVarChar & "(50)" & ","
            ' This is the same VarChar(10) validity pair used by the reference tables.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' The OPTION columns do not share one width: OPTION1 is VarChar(20), OPTION2 to
            ' OPTION4 are VarChar(50), and OPTION5 and OPTION6 are VarChar(255).
            s = s & " OPTION1 " & sVarChar & "(20)" & ", OPTION2 " & sVarChar & "(50)" & ","
            ' OPTION3 and OPTION4 continue the VarChar(50) run that OPTION2 started.
            s = s & " OPTION3 " & sVarChar & "(50)" & ", OPTION4 " & sVarChar & "(50)" & ","
            ' OPTION5 and OPTION6 are the widest OPTION columns at 255 characters.
            s = s & " OPTION5 " & sVarChar & "(255)" & ", OPTION6 " & sVarChar & "(255)" & ","
            ' SWOT_MATRIX and SWOT_PUNKTE are Int16, and INFO is a memo.
            s = s & " SWOT_MATRIX " & CDtype(Db.DbType.dbInt16) & ","
            ' SWOT_PUNKTE takes the same Int16 mapping as SWOT_MATRIX.
            s = s & " SWOT_PUNKTE " & CDtype(Db.DbType.dbInt16) & ","
            ' INFO is a memo, so its type text comes entirely from Db.MapDataType.
            s = s & " INFO " & CDtype(Db.DbType.dbMemo) & ","
            ' URL_TRAILER is VarChar(255).
            s = s & " URL_TRAILER " & sVarChar & "(255)" & ","
            ' BILD_NAME is VarChar(255) and comes just before its size and content columns.
            s = s & " BILD_NAME " & sVarChar & "(255)" & ","
            ' BILD_CONTENTSIZE is Int32, the type every CONTENTSIZE-style column in this catalogue
            ' uses.
            s = s & " BILD_CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' BILD_CONTENT is a dbBlob and BILD_CONTENTSIZE an Int32, the same pair as CONTENT and
            ' CONTENTSIZE in the document tables.
            s = s & " BILD_CONTENT " & CDtype(Db.DbType.dbBlob) & ","
            ' The six LABEL_INFO columns are all VarChar(30) and are declared two per line in
            ' numeric order.
            s = s & " LABEL_INFO1 " & sVarChar & "(30)" & ", LABEL_INFO2 " & sVarChar & "(30)" & ","
            ' LABEL_INFO3 and LABEL_INFO4 follow the same pattern.
            s = s & " LABEL_INFO3 " & sVarChar & "(30)" & ", LABEL_INFO4 " & sVarChar & "(30)" & ","
            ' LABEL_INFO5 and LABEL_INFO6 complete the six label columns.
            s = s & " LABEL_INFO5 " & sVarChar & "(30)" & ", LABEL_INFO6 " & sVarChar & "(30)" & ","
            ' MODUL is the last own column of MyInternCode and is VarChar(20), as in most tables
            ' that have it.
            s = s & " MODUL " & sVarChar & "(20)" & ","
            '------------------------------------------------------------
            'Bestehende Ablagen
            'Mandant
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Mandant".ToUpper Then
            ' ID and MODUL are both VarChar(20). They are the only Mandant columns declared
            ' outside the three loops.
            s = s & " (ID " & sVarChar & "(20)" & ", MODUL " & sVarChar & "(20)" & ","
            ' FELD0 to FELD9 are VarChar(20) and FELD10 to FELD19 are VarChar(255), 20 FELD
            ' columns in all. The numbers carry no zero padding, so the names run FELD0 ...
            ' FELD19.
            For i = 0 To 9
                ' Convert.ToString(i) gives "0" to "9" without padding, so i = 3 appends " FELD3
                ' VarChar(20),".
                s = s & " FELD" & Convert.ToString(i) & " " & sVarChar & "(20)" & ","
            Next
            ' The second loop continues the numbering where the first stopped, so no FELD name is
            ' generated twice.
            For i = 10 To 19
                ' For i = 10 this appends " FELD10 VarChar(255),". The width change from 20 to 255
                ' happens exactly at index 10.
                s = s & " FELD" & Convert.ToString(i) & " " & sVarChar & "(255)" & ","
            Next
            ' FLAG and FAKTOR are interleaved by index, so the order runs FLAG1, FAKTOR1, FLAG2,
            ' FAKTOR2 ... FLAG9, FAKTOR9, which is 18 columns. With ID, MODUL and the four shared
            ' columns the table has 2 + 20 + 18 + 4 = 44 columns.
            For i = 1 To 9
                ' For i = 1 the two appends give " FLAG1 VarChar(1), FAKTOR1 " followed by the
                ' mapped double type and a comma.
                s = s & " FLAG" & Convert.ToString(i) & " " & sVarChar & "(1)" & ","
                ' Each FAKTOR column calls CDtype once, so the nine calls all read the same stored
                ' connection string and give the same type name.
                s = s & " FAKTOR" & Convert.ToString(i) & " " & CDtype(Db.DbType.dbDouble) & ","
            Next

            '------------------------------------------------------------
            'Bereich    
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Bereich".ToUpper Then
            ' Bereich ends up with 24 own columns plus the shared 4, 28 in all. MODUL comes before
            ' ID here, while KPunkt starts with BEREICH and then ID.
            s = s & " (MODUL " & sVarChar & "(20)" & ", ID " & sVarChar & "(20)" & ","
            ' SHOWINFO is a one-character flag next to the 50-character BEZ.
            s = s & " BEZ " & sVarChar & "(50)" & ", SHOWINFO " & sVarChar & "(1)" & ","
            ' KONTO1 to KONTO4 are all VarChar(20), the common account width in this catalogue.
            s = s & " KONTO1 " & sVarChar & "(20)" & ", KONTO2 " & sVarChar & "(20)" & ","
            ' KONTO3 and KONTO4 complete the four account columns.
            s = s & " KONTO3 " & sVarChar & "(20)" & ", KONTO4 " & sVarChar & "(20)" & ","
            ' This is the same VarChar(10) validity pair as in the reference tables.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' INFO0 to INFO9 are ten VarChar(20) columns, numbered from 0, unlike the INFO columns
            ' in Pendenz, which start at 1.
            s = s & " INFO0 " & sVarChar & "(20)" & ", INFO1 " & sVarChar & "(20)" & ","
            ' INFO2 and INFO3 continue the VarChar(20) run.
            s = s & " INFO2 " & sVarChar & "(20)" & ", INFO3 " & sVarChar & "(20)" & ","
            ' INFO4 and INFO5 continue the same run.
            s = s & " INFO4 " & sVarChar & "(20)" & ", INFO5 " & sVarChar & "(20)" & ","
            ' INFO6 and INFO7 continue the same run.
            s = s & " INFO6 " & sVarChar & "(20)" & ", INFO7 " & sVarChar & "(20)" & ","
            ' INFO8 and INFO9 end the ten INFO columns.
            s = s & " INFO8 " & sVarChar & "(20)" & ", INFO9 " & sVarChar & "(20)" & ","
            ' BEZPRINT is VarChar(255), wider than BEZ in the same table.
            s = s & " BEZPRINT " & sVarChar & "(255)" & ","
            ' FRISTVERN, SOLLTAGE and OPTIONEN are Int16, while the rest of the table is VarChar.
            s = s & " FRISTVERN " & CDtype(Db.DbType.dbInt16) & ","
            ' SOLLTAGE takes the same Int16 mapping as FRISTVERN.
            s = s & " SOLLTAGE " & CDtype(Db.DbType.dbInt16) & ","
            ' OPTIONEN is the last of the three Int16 columns and the last own column before the
            ' shared tail.
            s = s & " OPTIONEN " & CDtype(Db.DbType.dbInt16) & ","
            '------------------------------------------------------------
            'KPunkt     
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "KPunkt".ToUpper Then
            ' KPunkt ends up with 21 own columns plus the shared 4, 25 in all. BEREICH and ID
            ' together lead the list, each VarChar(20).
            s = s & " (BEREICH " & sVarChar & "(20)" & ", ID " & sVarChar & "(20)" & ","
            ' FOLGE is VarChar(2) here, while FOLGE is VarChar(3) in AkteFlow and VarChar(20) in
            ' PenAufgabe and PendenzAdr.
            s = s & " FOLGE " & sVarChar & "(2)" & ", BEZ " & sVarChar & "(50)" & ","
            ' FRIST is VarChar(5) here, while the FRIST columns in Pendenz, QmsPendenz, KeyInhaber
            ' and Portal_Handbuch are VarChar(10). MSTEIN is a one-character flag.
            s = s & " FRIST " & sVarChar & "(5)" & ", MSTEIN " & sVarChar & "(1)" & ", FARBCODE " & sVarChar & "(10)" & ","
            ' VERANTW is VarChar(20) here and in Prozess, but VarChar(50) in PenPos, PenAufgabe
            ' and PendenzPos.
            s = s & " VERANTW " & sVarChar & "(20)" & ", CHKDLZ " & sVarChar & "(1)" & ","
            ' ACODE is one character, as in PenAufl, and AUFGABE is VarChar(20).
            s = s & " ACODE " & sVarChar & "(1)" & ", AUFGABE " & sVarChar & "(20)" & ","
            ' VERTEILER holds up to 255 characters, next to the 20-character MODUL.
            s = s & " VERTEILER " & sVarChar & "(255)" & ", MODUL " & sVarChar & "(20)" & ","
            ' This is the validity pair in its usual VarChar(10) form.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' KPUNKTVOR and PROZESS_ID are VarChar(20), the width of KPunkt.ID and Prozess.ID.
            s = s & " KPUNKTVOR " & sVarChar & "(20)" & ", PROZESS_ID " & sVarChar & "(20)" & ","
            ' KPUNKT_ID_TOP and KALENDER_ID are VarChar(20) as well.
            s = s & " KPUNKT_ID_TOP " & sVarChar & "(20)" & ", KALENDER_ID " & sVarChar & "(20)" & ","
            ' NOTIZ gets its type from the memo mapping.
            s = s & " NOTIZ " & CDtype(Db.DbType.dbMemo) & ","
            ' NOTIZ is a memo here, while in Prozess NOTIZ is VarChar(255).
            s = s & " DLZ " & CDtype(Db.DbType.dbInt16) & ","
            '------------------------------------------------------------
            'Prozess     
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Prozess".ToUpper Then
            ' Prozess ends up with 13 own columns plus the shared 4, 17 in all, on Oracle and on
            ' the other backends alike.
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' AUSGABE and ABLAUF are VarChar(10), the same width as in Portal_Handbuch.
            s = s & " AUSGABE " & sVarChar & "(10)" & ", ABLAUF " & sVarChar & "(10)" & ","
            ' NOTIZ is literal VarChar(255) here, so it is the same on every backend.
            s = s & " VERANTW " & sVarChar & "(20)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' DLZ is Int16 through CDtype, the same mapping as KPunkt.DLZ.
            s = s & " DLZ " & CDtype(Db.DbType.dbInt16) & ","
            ' On Oracle, CreateTable still builds this text but returns before executing it. The
            ' Oracle list declares PROZESS_DO before PROZESS_IN, while the other backends declare
            ' PROZESS_IN first. Column positions in this table therefore differ between the two,
            ' and anything reading the columns by position sees a different order.
            If Check.IsOracle(connectString) Then
                ' The Oracle list writes three literal VarChar(4000) columns in one append, with
                ' no CDtype call, so these columns do not depend on Db.MapDataType there.
                s = s & " PROZESS_DO " & sVarChar & "(4000)" & ", PROZESS_IN " & sVarChar & "(4000)" & ", PROZESS_OUT " & sVarChar & "(4000)" & ","
            Else
                ' On the other backends each of the three columns is a memo, mapped through CDtype
                ' one at a time.
                s = s & " PROZESS_IN " & CDtype(Db.DbType.dbMemo) & ","
                ' PROZESS_DO comes second in this branch.
                s = s & " PROZESS_DO " & CDtype(Db.DbType.dbMemo) & ","
                ' PROZESS_OUT closes the three process columns in both branches.
                s = s & " PROZESS_OUT " & CDtype(Db.DbType.dbMemo) & ","
            End If
            ' From here on both backends get the same content columns, as in AdresseDok and
            ' DokVorlage.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32, as in every table that has it.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is the dbBlob column and the last own column of Prozess.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","
            '------------------------------------------------------------
            'KPunktVerteiler
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "KPunktVerteiler".ToUpper Then
            ' KPunktVerteiler has four VarChar(20) columns and no CDtype call, eight columns with
            ' the shared tail.
            s = s & " (MODUL " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' KPUNKT and PERSON complete the list. PERSON is VarChar(20) here, while the PERSON
            ' columns in Org_Mitglieder, SitzTeilnehmer and KeyInhaber are VarChar(40).
            s = s & " KPUNKT " & sVarChar & "(20)" & ", PERSON " & sVarChar & "(20)" & ","

            '------------------------------------------------------------
            'Verfahren  
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Verfahren".ToUpper Then
            ' Verfahren ends up with 10 own columns plus the shared 4, 14 in all. FALLID is
            ' VarChar(40) and ZNR VarChar(2), the pairing most case tables use.
            s = s & " (FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' MODUL and BEREICH are both VarChar(20).
            s = s & " MODUL " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' VIEWORDER is VarChar(3) text, as in TraktandenPos and Stamm.
            s = s & " ID " & sVarChar & "(20)" & ", VIEWORDER " & sVarChar & "(3)" & ","
            ' DATUM and DATSORT are both VarChar(10). This pair recurs in many tables and stores
            ' both values as text.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' STATUS is a single character here.
            s = s & " STATUS " & sVarChar & "(1)" & ","
            ' DAUER is the only column in Verfahren whose type comes from CDtype.
            s = s & " DAUER " & CDtype(Db.DbType.dbInt16) & ","
            '------------------------------------------------------------
            'TraktandenKopf  
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "TraktandenKopf".ToUpper Then
            ' TraktandenKopf has seven own columns plus the shared four, 11 in all, and none goes
            ' through CDtype. BEZ is VarChar(100) here.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(100)" & ","
            ' MODUL and BEREICH keep their usual VarChar(20) width.
            s = s & " MODUL " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' The DATUM and DATSORT pair is the same as in Verfahren.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' STATUS is one character, as in Verfahren.
            s = s & " STATUS " & sVarChar & "(1)" & ","
            '------------------------------------------------------------
            'TraktandenPos 
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "TraktandenPos".ToUpper Then
            ' TraktandenPos ends up with 10 own columns plus the shared 4, 14 in all. TLISTE_ID is
            ' VarChar(40), the width of TraktandenKopf.ID.
            s = s & " (ID " & sVarChar & "(40)" & ", TLISTE_ID " & sVarChar & "(40)" & ","
            ' MODUL and BEREICH are VarChar(20).
            s = s & " MODUL " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' FALLID and ZNR have the same widths as in Verfahren.
            s = s & " FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ANTRAG is a one-character flag next to VIEWORDER.
            s = s & " VIEWORDER " & sVarChar & "(3)" & ", ANTRAG " & sVarChar & "(1)" & ","
            ' THEMA is VarChar(20).
            s = s & " THEMA " & sVarChar & "(20)" & ","
            If Check.IsOracle(connectString) Then
                s = s & " FESTSTELLUNG " & CDtype(Db.DbType.dbMemo) & ","
            Else
                s = s & " FESTSTELLUNG " & CDtype(Db.DbType.dbMemo) & ","
            End If
            '------------------------------------------------------------
            'Stamm         
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Stamm".ToUpper Then
            ' Stamm ends up with 36 own columns plus the shared 4, 40 in all. TYP is one character
            ' and ID is VarChar(20).
            s = s & " (TYP " & sVarChar & "(1)" & ", ID " & sVarChar & "(20)" & ","
            ' This is the VarChar(10) validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' BEREICH and BEZ take their usual widths of 20 and 50.
            s = s & " BEREICH " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' FIBUKTO is VarChar(20), the same width as in Faktura.
            s = s & " MODUL " & sVarChar & "(20)" & ", FIBUKTO " & sVarChar & "(20)" & ","
            ' VCODE is one character, as in Faktura.
            s = s & " VCODE " & sVarChar & "(1)" & ","
            ' BASIS is one character and ME is VarChar(10); Faktura declares both with the same
            ' widths.
            s = s & " BASIS " & sVarChar & "(1)" & ", ME " & sVarChar & "(10)" & ", TAXID " & sVarChar & "(20)" & ","
            ' The GRUPPE widths differ: GRUPPE1 is VarChar(40), GRUPPE2 VarChar(150) and GRUPPE3
            ' VarChar(20).
            s = s & " GRUPPE1 " & sVarChar & "(40)" & ", GRUPPE2 " & sVarChar & "(150)" & ", GRUPPE3 " & sVarChar & "(20)" & ","
            ' GRUPPE4 and GRUPPE5 are VarChar(20), like GRUPPE3.
            s = s & " GRUPPE4 " & sVarChar & "(20)" & ", GRUPPE5 " & sVarChar & "(20)" & ","
            ' KORE is one character here, while cfBenchmarkStd.KORE is VarChar(20).
            s = s & " KORE " & sVarChar & "(1)" & ", KONTO " & sVarChar & "(20)" & ","
            ' AUFTRAG and PROJEKT are VarChar(20), and STATUS is one character.
            s = s & " AUFTRAG " & sVarChar & "(20)" & ", PROJEKT " & sVarChar & "(20)" & ", STATUS " & sVarChar & "(1)" & ","
            ' NOTIZ is literal VarChar(255) here, while INFO further down is a memo.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", LOHNKTO " & sVarChar & "(20)" & ","
            ' PERSNR and KATEGORIE are both VarChar(20).
            s = s & " PERSNR " & sVarChar & "(20)" & ", KATEGORIE " & sVarChar & "(20)" & ","
            ' VSATZ is a double, as in StammJahr, ProjRessource and StdSatz.
            s = s & " VSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' BUDGET is a double.
            s = s & " BUDGET " & CDtype(Db.DbType.dbDouble) & ","
            ' This line begins the seven doubles from EsFERIEN to EsMAZ.
            s = s & " EsFERIEN " & CDtype(Db.DbType.dbDouble) & ","
            ' EsFerienStd keeps its mixed-case spelling in the statement, because names are
            ' emitted exactly as written.
            s = s & " EsFerienStd " & CDtype(Db.DbType.dbDouble) & ","
            ' EsGLZ is a double.
            s = s & " EsGLZ " & CDtype(Db.DbType.dbDouble) & ","
            ' EsKOMP is a double.
            s = s & " EsKOMP " & CDtype(Db.DbType.dbDouble) & ","
            ' EsMAZ is the last of the seven Es columns.
            s = s & " EsMAZ " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO is a memo through CDtype.
            s = s & " INFO " & CDtype(Db.DbType.dbMemo) & ","
            ' VIEWORDER is VarChar(3), as in Verfahren and TraktandenPos.
            s = s & " VIEWORDER " & sVarChar & "(3)" & ","
            ' URL is VarChar(150) here, as in KeyPlan and Portal_Handbuch, while the URL columns
            ' of the document tables are VarChar(255).
            s = s & " URL " & sVarChar & "(150)" & ","
            '------------------------------------------------------------
            'StammJahr     
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StammJahr".ToUpper Then
            ' StammJahr ends up with 13 own columns plus the shared 4, 17 in all. JAHR is
            ' VarChar(4) text, the form JAHR takes throughout the catalogue.
            s = s & " (JAHR " & sVarChar & "(4)" & ", ID " & sVarChar & "(20)" & ","
            ' STDPLAN is VarChar(20), the same width as StdZuschlag.STDPLAN.
            s = s & " TYP " & sVarChar & "(1)" & ", STDPLAN " & sVarChar & "(20)" & ","
            ' PENSUM begins a run of nine doubles that fills the rest of this table.
            s = s & " PENSUM " & CDtype(Db.DbType.dbDouble) & ","
            ' FERIENSTD is a double.
            s = s & " FERIENSTD " & CDtype(Db.DbType.dbDouble) & ","
            ' FERIEN is a double.
            s = s & " FERIEN " & CDtype(Db.DbType.dbDouble) & ","
            ' VSATZ is a double, as in Stamm.
            s = s & " VSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' LOHN is a double.
            s = s & " LOHN " & CDtype(Db.DbType.dbDouble) & ","
            ' STDSOLL is a double, as in StammMonat.
            s = s & " STDSOLL " & CDtype(Db.DbType.dbDouble) & ","
            ' MAXGLZ is a double; SollStd declares the same MAXGLZ and MINGLZ pair.
            s = s & " MAXGLZ " & CDtype(Db.DbType.dbDouble) & ","
            ' MINGLZ is a double.
            s = s & " MINGLZ " & CDtype(Db.DbType.dbDouble) & ","
            ' TMPVSATZ is the last of the nine doubles.
            s = s & " TMPVSATZ " & CDtype(Db.DbType.dbDouble) & ","
            '------------------------------------------------------------
            'StammMonat     
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StammMonat".ToUpper Then
            ' StammMonat has six own columns plus the shared four, ten in all. MONAT is VarChar(2)
            ' text.
            s = s & " (JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' TYP and ID keep the widths they have in Stamm.
            s = s & " TYP " & sVarChar & "(1)" & ", ID " & sVarChar & "(20)" & ","
            ' PENSUM is a double, as in StammJahr.
            s = s & " PENSUM " & CDtype(Db.DbType.dbDouble) & ","
            ' STDSOLL is a double and is the last own column.
            s = s & " STDSOLL " & CDtype(Db.DbType.dbDouble) & ","
            '------------------------------------------------------------
            'StammWoche     
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StammWoche".ToUpper Then
            ' StammWoche starts with the same four key columns as StammMonat.
            s = s & " (JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' TYP is one character and ID is VarChar(20).
            s = s & " TYP " & sVarChar & "(1)" & ", ID " & sVarChar & "(20)" & ","
            ' Seven unpadded columns, WOTAG1 to WOTAG7.
            For WOTAG = 1 To 7
                ' WOTAG.ToString is not padded, so WOTAG = 3 gives " WOTAG3 " followed by the
                ' mapped double type and a comma. With the four key columns and the shared four,
                ' the table has 15 columns.
                s = s & " WOTAG" & WOTAG.ToString & " " & CDtype(Db.DbType.dbDouble) & ","
            Next
            '------------------------------------------------------------
            'ProjRessource     
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "ProjRessource".ToUpper Then
            ' ProjRessource has four own columns plus the shared four, eight in all.
            s = s & " (AUFTRAG " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' RESSOURCE is VarChar(20) here.
            s = s & " RESSOURCE " & sVarChar & "(20)" & ","
            ' VSATZ is the only CDtype column of ProjRessource.
            s = s & " VSATZ " & CDtype(Db.DbType.dbDouble) & ","

            '------------------------------------------------------------
            'Fibu 
            'Adresse   
            '------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Adresse".ToUpper Then
            ' ID is VarChar(40). The columns named ADRESSE_ID or ADRESSID in AdresseDok,
            ' AdrGruppe, ParzRechte, PenRecht, PendenzRecht and the sh tables use the same width.
            s = s & " (ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ","
            ' Adresse ends up with 83 own columns plus the shared 4, 87 in all, the longest list
            ' in this method. BEZ1 is VarChar(255), wider than BEZ, BEZ0, BEZ2, BEZ3 and BEZ4.
            s = s & " BEZ " & sVarChar & "(50)" & ", BEZ0 " & sVarChar & "(50)" & ", BEZ1 " & sVarChar & "(255)" & ","
            ' BEZ2 to BEZ4 are VarChar(50), the same width as BEZ.
            s = s & " BEZ2 " & sVarChar & "(50)" & ", BEZ3 " & sVarChar & "(50)" & ", BEZ4 " & sVarChar & "(50)" & ","
            ' PLZ is VarChar(15) and ORT VarChar(30). AdrKontakt and Meldung use the same widths.
            s = s & " STRASSE " & sVarChar & "(50)" & ", ORT " & sVarChar & "(30)" & ", PLZ " & sVarChar & "(15)" & ","
            ' TEL, FAX and NATEL are all VarChar(20).
            s = s & " TEL " & sVarChar & "(20)" & ", FAX " & sVarChar & "(20)" & ", NATEL " & sVarChar & "(20)" & ","
            ' HTML is VarChar(50).
            s = s & " EMAIL " & sVarChar & "(150)" & ", HTML " & sVarChar & "(50)" & ","
            ' VERSAND is a one-character flag. KANTON is VarChar(5), the width of v_kanton.BEZ.
            s = s & " VERSAND " & sVarChar & "(1)" & ", KANTON " & sVarChar & "(5)" & ", DEBITOR " & sVarChar & "(20)" & ","
            ' BANK, BANKKTO and PCKONTO are all VarChar(50).
            s = s & " BANK " & sVarChar & "(50)" & ", BANKKTO " & sVarChar & "(50)" & ", PCKONTO " & sVarChar & "(50)" & ","
            ' RABATTGRUPPE is VarChar(20) and REFERENZ VarChar(50).
            s = s & " RABATTGRUPPE " & sVarChar & "(20)" & ", REFERENZ " & sVarChar & "(50)" & ","
            ' INFO1 and INFO2 are VarChar(255).
            s = s & " INFO1 " & sVarChar & "(255)" & ", INFO2 " & sVarChar & "(255)" & ","
            ' INFO3 to INFO5 are VarChar(100), narrower than INFO1 and INFO2.
            s = s & " INFO3 " & sVarChar & "(100)" & ", INFO4 " & sVarChar & "(100)" & ", INFO5 " & sVarChar & "(100)" & ","
            ' DATUM1 to DATUM3 are VarChar(10) text dates.
            s = s & " DATUM1 " & sVarChar & "(10)" & ", DATUM2 " & sVarChar & "(10)" & ", DATUM3 " & sVarChar & "(10)" & ","
            ' POSTADR holds up to 255 characters.
            s = s & " BRANCHE " & sVarChar & "(20)" & ", POSTADR " & sVarChar & "(255)" & ","
            ' SB1, SB2 and KONZERN are VarChar(20).
            s = s & " SB1 " & sVarChar & "(20)" & ", SB2 " & sVarChar & "(20)" & ", KONZERN " & sVarChar & "(20)" & ","
            ' VORNAME is VarChar(100) here, while AdrKontakt.VORNAME is VarChar(30).
            s = s & " NACHNAME " & sVarChar & "(30)" & ", VORNAME " & sVarChar & "(100)" & ", TITEL " & sVarChar & "(30)" & ","
            ' AHVNR is VarChar(16), the same width as VERSICHERTENNR further down. GEBDATUM and
            ' TODESDATUM are text dates.
            s = s & " AHVNR " & sVarChar & "(16)" & ", GEBDATUM " & sVarChar & "(10)" & ", TODESDATUM " & sVarChar & "(10)" & ","
            ' LAND and NATION are VarChar(20).
            s = s & " LAND " & sVarChar & "(20)" & ", NATION " & sVarChar & "(20)" & ","
            ' FUNKTION is VarChar(50) and INSTITUTION VarChar(255).
            s = s & " FUNKTION " & sVarChar & "(50)" & ", INSTITUTION " & sVarChar & "(255)" & ","
            ' The three HEIMATORT columns are VarChar(50).
            s = s & " HEIMATORT1 " & sVarChar & "(50)" & ", HEIMATORT2 " & sVarChar & "(50)" & ", HEIMATORT3 " & sVarChar & "(50)" & ","
            ' REFID is VarChar(40), the same width as ID.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ", REFID " & sVarChar & "(40)" & ","
            ' USEPFADR is VarChar(2), like KENNUNG below.
            s = s & " RUFNAME " & sVarChar & "(30)" & ", POSTFACH " & sVarChar & "(10)" & ", USEPFADR " & sVarChar & "(2)" & ","
            ' PFPLZ and PFORT have the same widths as PLZ and ORT.
            s = s & " PFPLZ " & sVarChar & "(15)" & ", PFORT " & sVarChar & "(30)" & ", KONTO " & sVarChar & "(20)" & ","
            ' VERSICHERTENNR is VarChar(16).
            s = s & " ZIVILSTAND " & sVarChar & "(20)" & ", VERSICHERTENNR " & sVarChar & "(16)" & ","
            ' KONFESSION and AUFENTHALTSSTATUS are VarChar(20).
            s = s & " KONFESSION " & sVarChar & "(20)" & ", AUFENTHALTSSTATUS " & sVarChar & "(20)" & ","
            ' GESCHLECHT is one character, as in sh_v_beruf.
            s = s & " GESCHLECHT " & sVarChar & "(1)" & ", AUSWEISNR " & sVarChar & "(30)" & ","
            ' KENNUNG is VarChar(2) here, while GwrZuweisung.KENNUNG is VarChar(1).
            s = s & " KENNUNG " & sVarChar & "(2)" & ","
            ' ADRNREXT is VarChar(20), as in GwrZuweisung.
            s = s & " ADRNREXT " & sVarChar & "(20)" & ", ADRNREXT2 " & sVarChar & "(20)" & ","
            ' OLENTRYID is VarChar(255), as in Stunden, Jumbo and QmsPendenz.
            s = s & " OLENTRYID " & sVarChar & "(255)" & ","
            ' NOTIZ is one of only three columns in Adresse whose type comes from CDtype.
            s = s & " NOTIZ " & CDtype(Db.DbType.dbMemo) & ","
            ' MERKMALE is VarChar(255).
            s = s & " MERKMALE " & sVarChar & "(255)" & ","
            ' STEINKOMMEN is a double.
            s = s & " STEINKOMMEN " & CDtype(Db.DbType.dbDouble) & ","
            ' STVERMOEGEN is a double. It is the last CDtype column of Adresse.
            s = s & " STVERMOEGEN " & CDtype(Db.DbType.dbDouble) & ","
            ' IN_GEMEINDE is a one-character flag paired with a VarChar(10) date.
            s = s & " IN_GEMEINDE " & sVarChar & "(1)" & ", IN_GEMEINDE_SEIT " & sVarChar & "(10)" & ","
            ' BUERGER_GEMEINDE_ID and ZUZUG_GEM_GEMEINDE_ID are VarChar(5) text, while
            ' v_gemeinde.ID is Int32.
            s = s & " BUERGER_GEMEINDE_ID " & sVarChar & "(5)" & ", ZUZUG_GEM_GEMEINDE_ID " & sVarChar & "(5)" & ","
            ' ZUZUG_GEM_GEMEINDE_LAND is VarChar(20), like LAND.
            s = s & " ZUZUG_GEM_GEMEINDE_LAND " & sVarChar & "(20)" & ","
            ' IM_KANTON follows the same flag-plus-date pattern as IN_GEMEINDE.
            s = s & " IM_KANTON " & sVarChar & "(1)" & ", IM_KANTON_SEIT " & sVarChar & "(10)" & ","
            ' ZUZUG_KANT_KANTON is VarChar(3), narrower than KANTON's five.
            s = s & " ZUZUG_KANT_KANTON " & sVarChar & "(3)" & ", IN_CH_SEIT " & sVarChar & "(10)" & ","
            ' ANREDE is VarChar(255) here, while AdrKontakt.ANREDE is VarChar(50) and
            ' MeldungIdee.ANREDE is VarChar(10).
            s = s & " ANREDE " & sVarChar & "(255)" & ","

            '----------------------------------------------------------
            'AdresseDok
            '----------------------------------------------------------
        ElseIf strTableName.ToUpper = "AdresseDok".ToUpper Then
            ' AdresseDok ends up with 16 own columns plus the shared 4, 20 in all. ID and
            ' ADRESSE_ID are both VarChar(40).
            s = s & " (ID " & sVarChar & "(40)" & ", ADRESSE_ID " & sVarChar & "(40)" & ","
            ' TYP is VarChar(20) and BEZ VarChar(160), the same widths as in PenDok, PendenzDok
            ' and InventarDok.
            s = s & " TYP " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(160)" & ","
            ' EINGANG is a VarChar(10) text date.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", EINGANG " & sVarChar & "(10)" & ","
            ' DATIERUNG and BEWILLIGT are VarChar(10) text dates.
            s = s & " DATIERUNG " & sVarChar & "(10)" & ", BEWILLIGT " & sVarChar & "(10)" & ","
            ' The same document columns, with DOCPATH at 215 characters, appear in PenDok,
            ' PendenzDok and InventarDok, so a width change here applies to those too.
            s = s & " URL " & sVarChar & "(255)" & ", DOCPATH " & sVarChar & "(215)" & ", DOCFNAME " & sVarChar & "(255)" & ","
            ' INFO1 and INFO2 are VarChar(50) in all four document tables.
            s = s & " INFO1 " & sVarChar & "(50)" & ", INFO2 " & sVarChar & "(50)" & ","
            ' CONTENTTYPE starts the three content columns.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is a dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","
            '----------------------------------------------------------
            'AdrKontakt
            '----------------------------------------------------------
        ElseIf strTableName.ToUpper = "AdrKontakt".ToUpper Then
            ' AdrKontakt has 17 own columns plus the shared 4, 21 in all. Every one is literal
            ' VarChar, so the list does not change with the backend. GRUPPE is VarChar(2) here.
            s = s & " (ID " & sVarChar & "(40)" & ", ID2 " & sVarChar & "(40)" & ", GRUPPE " & sVarChar & "(2)" & ","
            ' ZUSATZ is VarChar(100), as in Debitor.
            s = s & " BEZ " & sVarChar & "(50)" & ", VORNAME " & sVarChar & "(30)" & ", ZUSATZ " & sVarChar & "(100)" & ","
            ' STRASSE, PLZ and ORT have the same widths as in Adresse.
            s = s & " STRASSE " & sVarChar & "(50)" & ", PLZ " & sVarChar & "(15)" & ", ORT " & sVarChar & "(30)" & ","
            ' KANTON and LAND have the same widths as in Adresse.
            s = s & " KANTON " & sVarChar & "(5)" & ", LAND " & sVarChar & "(20)" & ","
            ' NATEL and FAX are VarChar(20).
            s = s & " NATEL " & sVarChar & "(20)" & ", FAX " & sVarChar & "(20)" & ","
            ' EMAIL and TEL have the same widths as in Adresse.
            s = s & " EMAIL " & sVarChar & "(150)" & ", TEL " & sVarChar & "(20)" & ","
            ' REFID is VarChar(40), as in Adresse.
            s = s & " ANREDE " & sVarChar & "(50)" & ", REFID " & sVarChar & "(40)" & ","
            '----------------------------------------------------------
            'AdrGruppe
            '----------------------------------------------------------
        ElseIf strTableName.ToUpper = "AdrGruppe".ToUpper Then
            ' AdrGruppe has six own columns plus the shared four, ten in all. LAUFNR is
            ' VarChar(2).
            s = s & " (ID " & sVarChar & "(40)" & ", ADRESSE_ID " & sVarChar & "(40)" & ","
            ' GRUPPE is VarChar(20) here, while AdrKontakt.GRUPPE is VarChar(2).
            s = s & " LAUFNR " & sVarChar & "(2)" & ", GRUPPE " & sVarChar & "(20)" & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","

            '----------------------------------------------------------            
            'Akte        
            '----------------------------------------------------------            
        ElseIf strTableName.ToUpper = "Akte".ToUpper Then
            ' Akte ends up with 14 own columns plus the shared 4, 18 in all, and none goes through
            ' CDtype. ID is VarChar(40) and ZNR VarChar(2).
            s = s & " (BEREICH " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' GRUPPE is VarChar(50) and BEZ VarChar(255), the same widths as in Pendenz.
            s = s & " GRUPPE " & sVarChar & "(50)" & ", BEZ " & sVarChar & "(255)" & ","
            ' DATUM and DATSORT form the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' DATUM2 and DATUM3 are VarChar(10).
            s = s & " DATUM2 " & sVarChar & "(10)" & ", DATUM3 " & sVarChar & "(10)" & ","
            ' REGNR and REGORT are VarChar(50), as in Pendenz.
            s = s & " REGNR " & sVarChar & "(50)" & ", REGORT " & sVarChar & "(50)" & ","
            ' OPTION1 is a single character here. GENR is VarChar(20), while the GENR columns in
            ' Stunden, FibuBuchung and QmsPendenz are VarChar(40).
            s = s & " OPTION1 " & sVarChar & "(1)" & ", GENR " & sVarChar & "(20)" & ","
            ' STATUS is one character.
            s = s & " STATUS " & sVarChar & "(1)" & ","

            '----------------------------------------------------------            
            'AkteJour        
            '----------------------------------------------------------            
        ElseIf strTableName.ToUpper = "AkteJour".ToUpper Then
            ' AkteJour has seven own columns plus the shared four, 11 in all. JOURNR and ID are
            ' both VarChar(40).
            s = s & " (JOURNR " & sVarChar & "(40)" & ", BEREICH " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ","
            ' NOTIZ is VarChar(255) text.
            s = s & " ZNR " & sVarChar & "(2)" & ", NOTIZ " & sVarChar & "(255)" & ", DATUM " & sVarChar & "(10)" & ","
            ' DATSORT is the last own column.
            s = s & " DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------            
            'AkteFlow        
            '----------------------------------------------------------            
        ElseIf strTableName.ToUpper = "AkteFlow".ToUpper Then
            ' AkteFlow has nine own columns plus the shared four, 13 in all. BEREICH, ID and ZNR
            ' have the same widths as in Akte.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ","
            ' FOLGE is VarChar(3) here.
            s = s & " ZNR " & sVarChar & "(2)" & ", FOLGE " & sVarChar & "(3)" & ","
            ' STELLE is VarChar(20).
            s = s & " STELLE " & sVarChar & "(20)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' STATUS is one character.
            s = s & " STATUS " & sVarChar & "(1)" & ","

            '----------------------------------------------------------------------------------------------------
            ' Notiz  
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Notiz".ToUpper Then
            ' Notiz ends up with 11 own columns plus the shared 4, 15 in all. ItemID is
            ' VarChar(40).
            s = s & " (ItemID " & sVarChar & "(40)" & ","
            ' MODUL and GRUPPE are VarChar(20).
            s = s & " MODUL " & sVarChar & "(20)" & ", GRUPPE " & sVarChar & "(20)" & ","
            ' ID is VarChar(40) and ID2 VarChar(20).
            s = s & " ID " & sVarChar & "(40)" & ", ID2 " & sVarChar & "(20)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' JAHR, MONAT and TAG are VarChar(4), (2) and (2). This split date appears with the
            ' same widths in Faktura, Buchung and Meldung.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","
            ' NOTIZ is the memo column and the only CDtype call for this table.
            s = s & " NOTIZ " & CDtype(Db.DbType.dbMemo) & ","

        ElseIf strTableName.ToUpper = "MailVersand".ToUpper Then
            ' MailVersand has ten own columns plus the shared four, 14 in all. ID is VarChar(40).
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' FALLID is VarChar(40) and BEREICH VarChar(20).
            s = s & " FALLID " & sVarChar & "(40)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' MAILTO and MAILFROM are VarChar(150), the same width as the EMAIL columns.
            s = s & " MAILTO " & sVarChar & "(150)" & ", MAILFROM " & sVarChar & "(150)" & ","
            ' BETREFF is VarChar(150).
            s = s & " BETREFF " & sVarChar & "(150)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' ADRESSID_HW is VarChar(40), the width of Adresse.ID.
            s = s & " ADRESSID_HW " & sVarChar & "(40)" & ","
            ' BODY is the memo column and the only CDtype call for this table.
            s = s & " BODY " & CDtype(Db.DbType.dbMemo) & ","

        ElseIf strTableName.ToUpper = "Import".ToUpper Then
            ' Import has nine VarChar columns plus the shared four, 13 in all. The column TYPE is
            ' spelled that way here, while other tables use TYP.
            s = s & " (TYPE " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ","
            ' BEZ1 is VarChar(255) and BEZ2 VarChar(50), the same widths as in Adresse.
            s = s & " BEZ1 " & sVarChar & "(255)" & ", BEZ2 " & sVarChar & "(50)" & ","
            ' NACHNAME and RUFNAME are VarChar(30), as in Adresse.
            s = s & " NACHNAME " & sVarChar & "(30)" & ", RUFNAME " & sVarChar & "(30)" & ","
            ' STRASSE, ORT and PLZ have the same widths as in Adresse.
            s = s & " STRASSE " & sVarChar & "(50)" & ", ORT " & sVarChar & "(30)" & ", PLZ " & sVarChar & "(15)" & ","

            '----------------------------------------------------------
            'Debitor
            '----------------------------------------------------------
        ElseIf strTableName.ToUpper = "Debitor".ToUpper Then
            ' PLZ is VarChar(8) here, against VarChar(15) in Adresse, AdrKontakt, Meldung and the
            ' Pen address tables.
            s = s & " (ID " & sVarChar & "(50)" & ", NAME " & sVarChar & "(100)" & ", ZUSATZ " & sVarChar & "(100)" & ","
            ' Debitor ends up with 24 own columns plus the shared 4, 28 in all. Its ID is
            ' VarChar(50), while Adresse.DEBITOR is VarChar(20) and Buchung.DEBITOR is
            ' VarChar(40).
            s = s & " STRASSE " & sVarChar & "(50)" & ", PLZ " & sVarChar & "(8)" & ","
            ' ORT is VarChar(100) here, while Adresse.ORT is VarChar(30).
            s = s & " ORT " & sVarChar & "(100)" & ", BRANCHE " & sVarChar & "(50)" & ", STATUS " & sVarChar & "(1)" & ","
            ' SPERRSTATUS is VarChar(50) and SPERRDATUM is a text date.
            s = s & " SPERRSTATUS " & sVarChar & "(50)" & ", SPERRDATUM " & sVarChar & "(10)" & ","
            ' SPERRTEXT is VarChar(50).
            s = s & " SPERRTEXT " & sVarChar & "(50)" & ","
            ' SPERRUNGEN is Int16.
            s = s & " SPERRUNGEN " & CDtype(Db.DbType.dbInt16) & ","
            ' BSTUFE is one character and BETREIBUNG VarChar(30).
            s = s & " BSTUFE " & sVarChar & "(1)" & ", BETREIBUNG " & sVarChar & "(30)" & ","
            ' ZAHLZIEL is Int16.
            s = s & " ZAHLZIEL " & CDtype(Db.DbType.dbInt16) & ","
            ' UMSATZLJ is a double.
            s = s & " UMSATZLJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UMSATZVJ is a double.
            s = s & " UMSATZVJ " & CDtype(Db.DbType.dbDouble) & ","
            ' EXTERN and KNDNR are VarChar(50).
            s = s & " EXTERN " & sVarChar & "(50)" & ", KNDNR " & sVarChar & "(50)" & ","
            ' ERFASSTAM and GRUENDUNGAM are text dates.
            s = s & " ERFASSTAM " & sVarChar & "(10)" & ", GRUENDUNGAM " & sVarChar & "(10)" & ","
            ' TELANFRAGE is VarChar(5).
            s = s & " TELANFRAGE " & sVarChar & "(5)" & ","
            ' GEBDATUM and DATUMLASTBA are text dates. They are the last own columns of Debitor.
            s = s & " GEBDATUM " & sVarChar & "(10)" & ", DATUMLASTBA " & sVarChar & "(10)" & ","

            '----------------------------------------------------------------------------------------------------
            ' Faktura
            '----------------------------------------------------------------------------------------------------
        ElseIf (strTableName.ToUpper = "Faktura".ToUpper OrElse strTableName.ToUpper = "Faktura".ToUpper & "_TEMP") Then
            ' Faktura_TEMP uses this same branch, so both tables always share one layout, and a
            ' change here applies to both.
            s = s & " (ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ", POS " & sVarChar & "(4)" & ","
            ' Faktura ends up with 31 own columns plus the shared 4, 35 in all. POS is VarChar(4)
            ' here.
            s = s & " KONTO " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ", AUFTRAG " & sVarChar & "(20)" & ","
            ' ZNR, BEREICH and RESSOURCE have the same widths as in Buchung.
            s = s & " ZNR " & sVarChar & "(2)" & ", BEREICH " & sVarChar & "(20)" & ", RESSOURCE " & sVarChar & "(20)" & ","
            ' PROJEKT, VCODE and BASIS have the same widths as in Stamm.
            s = s & " PROJEKT " & sVarChar & "(20)" & ", VCODE " & sVarChar & "(1)" & ", BASIS " & sVarChar & "(1)" & ","
            ' AKONTO is a one-character flag here, while AKONTO in PenPos, PenAufgabe and
            ' PendenzPos is a double.
            s = s & " FIBUKTO " & sVarChar & "(20)" & ", AKONTO " & sVarChar & "(1)" & ","
            ' MENGE is a double.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' ME is VarChar(10).
            s = s & " ME " & sVarChar & "(10)" & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHDT is a text date and TAXID VarChar(20).
            s = s & " BUCHDT " & sVarChar & "(10)" & ", TAXID " & sVarChar & "(20)" & ","
            ' SMENGE is a double.
            s = s & " SMENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' SANSATZ is a double.
            s = s & " SANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' SOLL is a double.
            s = s & " SOLL " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHTXT is VarChar(255) and VERBUCHT one character.
            s = s & " BUCHTXT " & sVarChar & "(255)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' VERRECHNET is Int16, while the VERRECH flag in Stunden is one character of text.
            s = s & " VERRECHNET " & CDtype(Db.DbType.dbInt16) & ","
            ' DATSORT comes before the JAHR, MONAT and TAG split, as in Buchung.
            s = s & " DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' TAG and MODUL are the last own columns of Faktura.
            s = s & " TAG " & sVarChar & "(2)" & ", MODUL " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            ' 'Buchung  
            '----------------------------------------------------------------------------------------------------
        ElseIf (strTableName.ToUpper = "Buchung".ToUpper OrElse strTableName.ToUpper = "Buchung".ToUpper & "_TEMP") Then
            ' Buchung_TEMP uses this same branch, so both tables always share one layout, and a
            ' change here applies to both.
            s = s & " (ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(2)" & ", MODUL " & sVarChar & "(20)" & ","
            ' Buchung ends up with 30 own columns plus the shared 4, 34 in all. HKTO is
            ' VarChar(20), the same width as KONTO.
            s = s & " KONTO " & sVarChar & "(20)" & ", HKTO " & sVarChar & "(20)" & ","
            ' BEREICH, AUFTRAG and ZNR have the same widths as in Faktura.
            s = s & " BEREICH " & sVarChar & "(20)" & ", AUFTRAG " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' DEBITOR is VarChar(40), the width of Adresse.ID.
            s = s & " RESSOURCE " & sVarChar & "(20)" & ", PROJEKT " & sVarChar & "(20)" & ", DEBITOR " & sVarChar & "(40)" & ","
            ' KTR and KOST are VarChar(20), as in Stunden and FibuBuchung.
            s = s & " KTR " & sVarChar & "(20)" & ", KOST " & sVarChar & "(20)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' MWST is a double, as in InventarBuch and FibuBuchung.
            s = s & " MWST " & CDtype(Db.DbType.dbDouble) & ","
            ' MENGE is a double here.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' ME is VarChar(10).
            s = s & " ME " & sVarChar & "(10)" & ","
            ' BELEGDT and BUCHDT are text dates.
            s = s & " BELEGDT " & sVarChar & "(10)" & ", BUCHDT " & sVarChar & "(10)" & ","
            ' RECHNR is VarChar(20) here, while Pendenz.RECHNR is VarChar(30).
            s = s & " TAXID " & sVarChar & "(20)" & ", BUCHTXT " & sVarChar & "(255)" & ", RECHNR " & sVarChar & "(20)" & ","
            ' ZAHLCODE and ART are one character, and BELEG is VarChar(20).
            s = s & " ZAHLCODE " & sVarChar & "(1)" & ", ART " & sVarChar & "(1)" & ", BELEG " & sVarChar & "(20)" & ","
            ' This is the usual DATSORT plus split date group.
            s = s & " DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' BELEGSORT is VarChar(50) and the last own column of Buchung.
            s = s & " TAG " & sVarChar & "(2)" & ", BELEGSORT " & sVarChar & "(50)" & ","

            '----------------------------------------------------------------------------------------------------
            'Buchhaltung / Forderung Buchhaltung
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "BuchRechnung".ToUpper Then
            ' BuchRechnung ends up with 14 own columns plus the shared 4, 18 in all. ID is
            ' VarChar(20) here.
            s = s & " (MODUL " & sVarChar & "(20)" & ", ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' DEBITOR is VarChar(40), as in Buchung.
            s = s & " DEBITOR " & sVarChar & "(40)" & ", NAME " & sVarChar & "(50)" & ","
            ' ANLASSNR is VarChar(20) and KUNDE VarChar(255).
            s = s & " ANLASSNR " & sVarChar & "(20)" & ", KUNDE " & sVarChar & "(255)" & ","
            ' BETRAG1 to BETRAG3 are three separate doubles.
            s = s & " BETRAG1 " & CDtype(Db.DbType.dbDouble) & ","
            ' BETRAG2 is a double.
            s = s & " BETRAG2 " & CDtype(Db.DbType.dbDouble) & ","
            ' BETRAG3 is a double.
            s = s & " BETRAG3 " & CDtype(Db.DbType.dbDouble) & ","
            ' MWST is a double.
            s = s & " MWST " & CDtype(Db.DbType.dbDouble) & ","
            ' STATUS is one character.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ", STATUS " & sVarChar & "(1)" & ","
            '----------------------------------------------------------------------------------------------------
            'DokVorlage
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "DokVorlage".ToUpper Then
            ' DokVorlage has eight own columns plus the shared four, 12 in all. BEZ is
            ' VarChar(160), as in the document tables.
            s = s & " (ID " & sVarChar & "(40)" & ", MODUL " & sVarChar & "(20)" & ","
            ' BEREICH is VarChar(20).
            s = s & " BEREICH " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(160)" & ","
            ' TYP is VarChar(20).
            s = s & " TYP " & sVarChar & "(20)" & ","
            ' These are the same three content columns as in AdresseDok.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is a dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","
            '----------------------------------------------------------------------------------------------------
            'DokVerteiler
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "DokVerteiler".ToUpper Then
            ' DokVerteiler has seven own columns plus the shared four, 11 in all. VORLAGEID is
            ' VarChar(40), the width of DokVorlage.ID.
            s = s & " (ID " & sVarChar & "(40)" & ", VORLAGEID " & sVarChar & "(40)" & ","
            ' ADRESSID is VarChar(40), the width of Adresse.ID.
            s = s & " ADRESSID " & sVarChar & "(40)" & ","
            ' FALLID is VarChar(40) and ZNR VarChar(2).
            s = s & " FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' BEREICH and MODUL are the last own columns.
            s = s & " BEREICH " & sVarChar & "(20)" & ", MODUL " & sVarChar & "(20)" & ","

            '-----------------------------------------------------------------------------------------------------
            'Meldung
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Meldung".ToUpper Then
            ' Meldung ends up with 36 own columns plus the shared 4, 40 in all, on every backend.
            ' TYP is one character.
            s = s & " (ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ","
            ' KONTO and BEREICH are VarChar(20).
            s = s & " KONTO " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' PROZESS is VarChar(20), the width of Prozess.ID.
            s = s & " AUFTRAG " & sVarChar & "(20)" & ", PROZESS " & sVarChar & "(20)" & ","
            ' KUNDE and ARTIKEL are VarChar(50).
            s = s & " KUNDE " & sVarChar & "(50)" & ", ARTIKEL " & sVarChar & "(50)" & ","
            ' ERSTELLER is VarChar(150).
            s = s & " ERSTELLER " & sVarChar & "(150)" & ", DATUM " & sVarChar & "(10)" & ","
            ' KATEGORIE and WEG are VarChar(50).
            s = s & " KATEGORIE " & sVarChar & "(50)" & ", WEG " & sVarChar & "(50)" & ","
            ' ART is VarChar(50) here.
            s = s & " ART " & sVarChar & "(50)" & ","
            ' FEEDBACK is Int16.
            s = s & " FEEDBACK " & CDtype(Db.DbType.dbInt16) & ","
            ' NAME and FIRMA are VarChar(100).
            s = s & " NAME " & sVarChar & "(100)" & ", FIRMA " & sVarChar & "(100)" & ","
            ' STRASSE and PLZ have the same widths as in Adresse.
            s = s & " STRASSE " & sVarChar & "(50)" & ", PLZ " & sVarChar & "(15)" & ","
            ' ORT and TEL have the same widths as in Adresse.
            s = s & " ORT " & sVarChar & "(30)" & ", TEL " & sVarChar & "(20)" & ","
            ' EMAIL is VarChar(150).
            s = s & " EMAIL " & sVarChar & "(150)" & ","
            ' MENGE is a double.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' ME is VarChar(10).
            s = s & " ME " & sVarChar & "(10)" & ","
            ' KOSTEN is a double.
            s = s & " KOSTEN " & CDtype(Db.DbType.dbDouble) & ","
            ' FFOLGE is VarChar(100).
            s = s & " FFOLGE " & sVarChar & "(100)" & ","
            ' VERBUCHT is one character and BELEG VarChar(20).
            s = s & " VERBUCHT " & sVarChar & "(1)" & ", BELEG " & sVarChar & "(20)" & ","
            ' KARTE and INDIKATOR are VarChar(20).
            s = s & " KARTE " & sVarChar & "(20)" & ", INDIKATOR " & sVarChar & "(20)" & ","
            ' On Oracle NOTIZ is a VarChar(4000) and VORSCHLAG a memo; on the other backends both
            ' are memo. The column order is the same in both branches.
            If Check.IsOracle(connectString) Then
                ' On Oracle, NOTIZ is written as a literal VarChar(4000) and does not go through
                ' CDtype.
                s = s & " NOTIZ " & sVarChar & "(4000)" & ","
                ' VORSCHLAG stays a memo on Oracle too.
                s = s & " VORSCHLAG " & CDtype(Db.DbType.dbMemo) & ","
            Else
                ' On the other backends NOTIZ goes through the memo mapping.
                s = s & " NOTIZ " & CDtype(Db.DbType.dbMemo) & ","
                ' VORSCHLAG uses the same memo mapping in both branches.
                s = s & " VORSCHLAG " & CDtype(Db.DbType.dbMemo) & ","
            End If
            ' STATUS and DATSORT follow the two memo columns on every backend.
            s = s & " STATUS " & sVarChar & "(1)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' This is the split date group, the last own columns of Meldung.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","

            '----------------------------------------------------------------------------------------------------
            'MeldungIdee
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "MeldungIdee".ToUpper Then
            ' MeldungIdee has 21 own columns plus the shared four, 25 in all, and none goes
            ' through CDtype.
            s = s & " (ID " & sVarChar & "(40)" & ", DATUM " & sVarChar & "(10)" & ","
            ' TEAM and ZUSTAND are VarChar(255).
            s = s & " TEAM " & sVarChar & "(255)" & ", ZUSTAND " & sVarChar & "(255)" & ","
            ' IDEE and VORTEIL are VarChar(255).
            s = s & " IDEE " & sVarChar & "(255)" & ", VORTEIL " & sVarChar & "(255)" & ","
            ' ERTRAG and BEILAGE are VarChar(255).
            s = s & " ERTRAG " & sVarChar & "(255)" & ", BEILAGE " & sVarChar & "(255)" & ","
            ' NAME is VarChar(100), as in Meldung.
            s = s & " NAME " & sVarChar & "(100)" & ", STRASSE " & sVarChar & "(50)" & ","
            ' PLZ and ORT have the same widths as in Meldung.
            s = s & " PLZ " & sVarChar & "(15)" & ", ORT " & sVarChar & "(30)" & ","
            ' TEL and EMAIL have the same widths as in Meldung.
            s = s & " TEL " & sVarChar & "(20)" & ", EMAIL " & sVarChar & "(150)" & ","
            ' ANREDE is VarChar(10) here.
            s = s & " ANREDE " & sVarChar & "(10)" & ", STATUS " & sVarChar & "(1)" & ","
            ' VERBUCHT is one character.
            s = s & " VERBUCHT " & sVarChar & "(1)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' JAHR, MONAT and BELEG are the last own columns. There is no TAG column here, unlike
            ' Meldung.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ", BELEG " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Stunden
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Stunden".ToUpper OrElse strTableName.ToUpper = "Stunden".ToUpper & "_TEMP" OrElse
                strTableName.ToUpper = "Stunden".ToUpper & "_ARCHIV" Then
            ' Stunden_TEMP and Stunden_ARCHIV use this same branch, so all three tables share one
            ' layout, and a change here applies to all of them.
            s = s & " (ID " & sVarChar & "(40)" & ", RESSOURCE " & sVarChar & "(20)" & ","
            ' Stunden ends up with 36 own columns plus the shared 4, 40 in all, for each of its
            ' three table names. RESSOURCE is VarChar(20).
            s = s & " KONTO " & sVarChar & "(20)" & ", AUFTRAG " & sVarChar & "(20)" & ","
            ' GENR is VarChar(40) here.
            s = s & " BEREICH " & sVarChar & "(20)" & ", GENR " & sVarChar & "(40)" & ","
            ' GEZNR is VarChar(2) and GEBEREICH VarChar(20). GENR, GEZNR and GEBEREICH have the
            ' same widths in FibuBuchung and QmsPendenz.
            s = s & " GEZNR " & sVarChar & "(2)" & ", GEBEREICH " & sVarChar & "(20)" & ","
            ' GEACCOUNT is VarChar(20).
            s = s & " GEACCOUNT " & sVarChar & "(20)" & ", PROJEKT " & sVarChar & "(20)" & ","
            ' KOST and KTR are VarChar(20).
            s = s & " KOST " & sVarChar & "(20)" & ", KTR " & sVarChar & "(20)" & ","
            ' DATUM is a text date.
            s = s & " DATUM " & sVarChar & "(10)" & ","
            ' MENGE is a double.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' ME is VarChar(10).
            s = s & " ME " & sVarChar & "(10)" & ","
            ' MENGE1 is a second quantity with its own unit column ME1.
            s = s & " MENGE1 " & CDtype(Db.DbType.dbDouble) & ","
            ' ME1 is VarChar(10), like ME.
            s = s & " ME1 " & sVarChar & "(10)" & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHTXT is VarChar(255).
            s = s & " BUCHTXT " & sVarChar & "(255)" & ","
            ' VON and BIS are VarChar(5) here, while PenStatus and PendenzStatus declare them as
            ' VarChar(10).
            s = s & " VON " & sVarChar & "(5)" & ", BIS " & sVarChar & "(5)" & ","
            ' NOTIZ is VarChar(50) here, and VERRECH is one character.
            s = s & " NOTIZ " & sVarChar & "(50)" & ", VERRECH " & sVarChar & "(1)" & ","
            ' VERBUCHT is one character.
            s = s & " VERBUCHT " & sVarChar & "(1)" & ","
            ' ABSCHLUSS is Int16 here, while PenKopf.ABSCHLUSS is one character of text.
            s = s & " ABSCHLUSS " & CDtype(Db.DbType.dbInt16) & ","
            ' This is the usual DATSORT and JAHR pair.
            s = s & " DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ","
            ' MONAT and TAG complete the split date.
            s = s & " MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","
            ' AUFTRAGBEZ is VarChar(100) and OLENTRYID VarChar(255).
            s = s & " AUFTRAGBEZ " & sVarChar & "(100)" & ", OLENTRYID " & sVarChar & "(255)" & ","
            ' The trailing ", " leaves an extra space before MEHRZEIT, and SQL ignores it.
            s = s & " QMSMELDUNGID " & sVarChar & "(40)" & ", "
            ' MEHRZEIT is Int16.
            s = s & " MEHRZEIT " & CDtype(Db.DbType.dbInt16) & ","
            ' ZFAKTOR is a double.
            s = s & " ZFAKTOR " & CDtype(Db.DbType.dbDouble) & ","
            ' GFAKTOR is a double.
            s = s & " GFAKTOR " & CDtype(Db.DbType.dbDouble) & ","
            ' LOHNBUCH is Int16 and the last own column of Stunden.
            s = s & " LOHNBUCH " & CDtype(Db.DbType.dbInt16) & ","

            '----------------------------------------------------------------------------------------------------
            'StdZuschlag
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StdZuschlag".ToUpper Then
            ' StdZuschlag has seven own columns plus the shared four, 11 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ", STDPLAN " & sVarChar & "(20)" & ","
            ' WOCHENTAGE is VarChar(255).
            s = s & " WOCHENTAGE " & sVarChar & "(255)" & ","
            ' VON and BIS are VarChar(5), as in Stunden.
            s = s & " VON " & sVarChar & "(5)" & ", BIS " & sVarChar & "(5)" & ","
            ' ZWERT is a double.
            s = s & " ZWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' GWERT is a double.
            s = s & " GWERT " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'StdZugriff
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StdZugriff".ToUpper Then
            ' StdZugriff has ID and RESSOURCE, both VarChar(20), six columns with the shared tail.
            s = s & " (ID " & sVarChar & "(20)" & ", RESSOURCE " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'SollStd
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "SollStd".ToUpper Then
            ' SollStd ends up with 31 own columns plus the shared 4, 35 in all.
            s = s & " (ID " & sVarChar & "(20)" & ", JAHR " & sVarChar & "(4)" & ","
            ' KALENDER is VarChar(20), the same width as KPunkt.KALENDER_ID.
            s = s & " KALENDER " & sVarChar & "(20)" & ","
            ' MONAT is padded to two digits, giving MONAT01 ... MONAT12.
            For MONAT = 1 To 12
                ' For MONAT = 7, "7".PadLeft(2, "0"c) gives "07", so this appends " MONAT07 "
                ' followed by the mapped double type and a comma. For MONAT = 12 the text is
                ' already two characters and is left as it is.
                s = s & " MONAT" & MONAT.ToString.PadLeft(2, "0"c) & " " & CDtype(Db.DbType.dbDouble) & ","
            Next
            ' TAG is not padded and stops at five, giving TAG1 ... TAG5, unlike the twelve padded
            ' MONAT columns above.
            For TAG = 1 To 5
                ' TAG = 4 gives " TAG4 ", because no padding is applied.
                s = s & " TAG" & TAG.ToString & " " & CDtype(Db.DbType.dbDouble) & ","
            Next
            ' MAXGLZ and MINGLZ repeat the pair from StammJahr.
            s = s & " MAXGLZ " & CDtype(Db.DbType.dbDouble) & ","
            ' MINGLZ is a double.
            s = s & " MINGLZ " & CDtype(Db.DbType.dbDouble) & ","
            ' MAXKOM is a double.
            s = s & " MAXKOM " & CDtype(Db.DbType.dbDouble) & ","
            ' PZBEGIN and PZENDE are VarChar(5).
            s = s & " PZBEGIN " & sVarChar & "(5)" & ", PZENDE " & sVarChar & "(5)" & ","
            ' BZBEGIN1 and BZENDE1 are VarChar(5).
            s = s & " BZBEGIN1 " & sVarChar & "(5)" & ", BZENDE1 " & sVarChar & "(5)" & ","
            ' BZBEGIN2 and BZENDE2 are VarChar(5).
            s = s & " BZBEGIN2 " & sVarChar & "(5)" & ", BZENDE2 " & sVarChar & "(5)" & ","
            ' PZMINMITTAG is Int16.
            s = s & " PZMINMITTAG " & CDtype(Db.DbType.dbInt16) & ","
            ' PZMAXSTD is Int16 and the last own column.
            s = s & " PZMAXSTD " & CDtype(Db.DbType.dbInt16) & ","
            '----------------------------------------------------------------------------------------------------
            'SollStdDt      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "SollStdDt".ToUpper Then
            ' SollStdDt has eight own columns plus the shared four, 12 in all. DATUM and DATUMBIS
            ' are text dates.
            s = s & " (ID " & sVarChar & "(20)" & ", DATUM " & sVarChar & "(10)" & ", DATUMBIS " & sVarChar & "(10)" & ","
            ' SOLL is a double.
            s = s & " SOLL " & CDtype(Db.DbType.dbDouble) & ","
            ' NOTIZ is VarChar(50) here.
            s = s & " NOTIZ " & sVarChar & "(50)" & ", JAHR " & sVarChar & "(4)" & ","
            ' MONAT and TAG complete the split date.
            s = s & " MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","

            '----------------------------------------------------------------------------------------------------
            'Sollzeit      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Sollzeit".ToUpper Then
            ' Sollzeit has four own columns plus the shared four, eight in all.
            s = s & " (JAHR " & sVarChar & "(4)" & ", ZEITGRUPPE " & sVarChar & "(20)" & ","
            ' RESSOURCE is VarChar(20).
            s = s & " RESSOURCE " & sVarChar & "(20)" & ","
            ' SOLL is a double.
            s = s & " SOLL " & CDtype(Db.DbType.dbDouble) & ","

            '----------------------------------------------------------------------------------------------------
            'StdSatz      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StdSatz".ToUpper Then
            ' StdSatz has five own columns plus the shared four, nine in all.
            s = s & " (JAHR " & sVarChar & "(4)" & ", RESSOURCE " & sVarChar & "(20)" & ","
            ' AUFTRAG and BEREICH are VarChar(20).
            s = s & " AUFTRAG " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' VSATZ is a double.
            s = s & " VSATZ " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'StdMonatsWerte      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StdMonatsWerte".ToUpper Then
            ' StdMonatsWerte has five own columns plus the shared four, nine in all.
            s = s & " (RESSOURCE " & sVarChar & "(20)" & ", JAHR " & sVarChar & "(4)" & ","
            ' BUCHCODE is VarChar(3) here and in StdJahresWerte, VarChar(1) in ZeitKarte, and
            ' VarChar(2) in PzStempel and PzMtWerte.
            s = s & " MONAT " & sVarChar & "(2)" & ", BUCHCODE " & sVarChar & "(3)" & ","
            ' SALDO is a double.
            s = s & " SALDO " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'StdJahresWerte      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "StdJahresWerte".ToUpper Then
            ' StdJahresWerte has four own columns plus the shared four, eight in all. It is
            ' StdMonatsWerte without MONAT.
            s = s & " (RESSOURCE " & sVarChar & "(20)" & ", JAHR " & sVarChar & "(4)" & ","
            ' BUCHCODE is VarChar(3).
            s = s & " BUCHCODE " & sVarChar & "(3)" & ","
            ' SALDO is a double.
            s = s & " SALDO " & CDtype(Db.DbType.dbDouble) & ","

            '----------------------------------------------------------------------------------------------------
            'ZeitKarte      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "ZeitKarte".ToUpper OrElse strTableName.ToUpper = "ZeitKarte".ToUpper & "_TEMP" Then
            ' ZeitKarte_TEMP uses this same branch, so both tables always share one layout, and a
            ' change here applies to both.
            s = s & " (ID " & sVarChar & "(40)" & ", RESSOURCE " & sVarChar & "(20)" & ","
            ' ZeitKarte ends up with 18 own columns plus the shared 4, 22 in all, for both of its
            ' table names.
            s = s & " ZEITART " & sVarChar & "(20)" & ", DATUM " & sVarChar & "(10)" & ","
            ' LFNR and TCODE are one character each, and VON is VarChar(5).
            s = s & " LFNR " & sVarChar & "(1)" & ", TCODE " & sVarChar & "(1)" & ", VON " & sVarChar & "(5)" & ","
            ' BIS is VarChar(5) and FZ VarChar(20).
            s = s & " BIS " & sVarChar & "(5)" & ", FZ " & sVarChar & "(20)" & ","
            ' ZIST is a double.
            s = s & " ZIST " & CDtype(Db.DbType.dbDouble) & ","
            ' RIST is a double.
            s = s & " RIST " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHCODE is one character here.
            s = s & " BUCHCODE " & sVarChar & "(1)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' BUCHTXT is VarChar(255).
            s = s & " BUCHTXT " & sVarChar & "(255)" & ", JAHR " & sVarChar & "(4)" & ","
            ' MONAT and TAG are VarChar(2).
            s = s & " MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","
            ' DATSORT is the last own column.
            s = s & " DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'PzStempel      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PzStempel".ToUpper Then
            ' PzStempel has seven own columns plus the shared four, 11 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", RESSOURCE " & sVarChar & "(20)" & ", DATUM " & sVarChar & "(10)" & ","
            ' IST is a double.
            s = s & " IST " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHCODE is VarChar(2).
            s = s & " BUCHCODE " & sVarChar & "(2)" & ","
            ' VERBUCHT is VarChar(2) here and in PzMtWerte, while most tables use one character.
            s = s & " VERBUCHT " & sVarChar & "(2)" & ", DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'PzTgWerte      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PzTgWerte".ToUpper Then
            ' PzTgWerte has eight own columns plus the shared four, 12 in all.
            s = s & " (RESSOURCE " & sVarChar & "(20)" & ", DATUM " & sVarChar & "(10)" & ","
            ' SOLL is a double.
            s = s & " SOLL " & CDtype(Db.DbType.dbDouble) & ","
            ' ISTEFF is a double.
            s = s & " ISTEFF " & CDtype(Db.DbType.dbDouble) & ","
            ' ISTGER is a double.
            s = s & " ISTGER " & CDtype(Db.DbType.dbDouble) & ","
            ' SALDO is a double.
            s = s & " SALDO " & CDtype(Db.DbType.dbDouble) & ","
            ' JAHR and DATSORT are text.
            s = s & " JAHR " & sVarChar & "(4)" & ", DATSORT " & sVarChar & "(10)" & ","

            '----------------------------------------------------------------------------------------------------
            'PzMtWerte      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PzMtWerte".ToUpper Then
            ' PzMtWerte has six own columns plus the shared four, ten in all.
            s = s & " (RESSOURCE " & sVarChar & "(20)" & ", DATUM " & sVarChar & "(10)" & ","
            ' BUCHCODE is VarChar(2), as in PzStempel.
            s = s & " BUCHCODE " & sVarChar & "(2)" & ","
            ' SALDO is a double.
            s = s & " SALDO " & CDtype(Db.DbType.dbDouble) & ","
            ' VERBUCHT is VarChar(2), as in PzStempel.
            s = s & " VERBUCHT " & sVarChar & "(2)" & ", DATSORT " & sVarChar & "(10)" & ","

            '----------------------------------------------------------------------------------------------------
            'Anstoss      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Anstoss".ToUpper Then
            ' Anstoss has three own columns plus the shared four, seven in all.
            s = s & " (ID " & sVarChar & "(20)" & ", ID2 " & sVarChar & "(20)" & ","
            ' ANSTOSSPLAN is VarChar(20), the same width as PenKopf.ANSTOSSPLAN.
            s = s & " ANSTOSSPLAN " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'Parzelle      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Parzelle".ToUpper Then
            ' Parzelle ends up with 29 own columns plus the shared 4, 33 in all. ID is
            ' VarChar(20).
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ", HAUSNR " & sVarChar & "(10)" & ","
            ' STATUS is one character and ORTSTEIL VarChar(30).
            s = s & " STATUS " & sVarChar & "(1)" & ", ORTSTEIL " & sVarChar & "(30)" & ","
            ' The trailing ", " leaves an extra space before KOORDN, and SQL ignores it. KOORD1
            ' and KOORD2 are 7-character text, while KOORDN and KOORDE are doubles.
            s = s & " KOORD1 " & sVarChar & "(7)" & ", KOORD2 " & sVarChar & "(7)" & ", "
            ' KOORDN is a double.
            s = s & " KOORDN " & CDtype(Db.DbType.dbDouble) & ","
            ' KOORDE is a double.
            s = s & " KOORDE " & CDtype(Db.DbType.dbDouble) & ","
            ' M2 is VarChar(10) text, the same as in PendenzParzMut.
            s = s & " M2 " & sVarChar & "(10)" & ", ZONE1 " & sVarChar & "(30)" & ", ORT " & sVarChar & "(50)" & ","
            ' ALTLAST is one character and GRUWAZO VarChar(3), as in PenKopf.
            s = s & " ALTLAST " & sVarChar & "(1)" & ", GRUWAZO " & sVarChar & "(3)" & ","
            ' KATASTERWERT is a double, as in PendenzParzMut.
            s = s & " KATASTERWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' GESTPLAN is VarChar(20).
            s = s & " GESTPLAN " & sVarChar & "(20)" & ","
            ' NEBESITZER is one character and GBKREISNR VarChar(10).
            s = s & " NEBESITZER " & sVarChar & "(1)" & ", GBKREISNR " & sVarChar & "(10)" & ","
            ' PARZNR is Int32 here, whereas GebKataster, Inventar and the Pen tables declare a
            ' PARZNR as VarChar(20).
            s = s & " PARZNR " & CDtype(Db.DbType.dbInt32) & ","
            ' EGRID is VarChar(14).
            s = s & " EGRID " & sVarChar & "(14)" & ", ART " & sVarChar & "(20)" & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' NOTIZ and INFO1 are VarChar(255).
            s = s & " NOTIZ " & sVarChar & "(255)" & ", INFO1 " & sVarChar & "(255)" & ","
            ' INFO2 and INFO3 are VarChar(255).
            s = s & " INFO2 " & sVarChar & "(255)" & ", INFO3 " & sVarChar & "(255)" & ","
            ' ZUORDNUNG is VarChar(20).
            s = s & " ZUORDNUNG " & sVarChar & "(20)" & ","
            ' BAURECHTE is VarChar(255) and the last own column.
            s = s & " BAURECHTE " & sVarChar & "(255)" & ","
            '----------------------------------------------------------------------------------------------------
            'Besitzer      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Besitzer".ToUpper Then
            ' Besitzer has 11 own columns plus the shared four, 15 in all. ID has the width of
            ' Parzelle.ID and ID2 the width of Adresse.ID.
            s = s & " (ID " & sVarChar & "(20)" & ", ID2 " & sVarChar & "(40)" & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILZAEHLER is Int16.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' ART is VarChar(20) and FALLID VarChar(40).
            s = s & " ART " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ","
            ' ZNR and BEREICH have their usual widths.
            s = s & " ZNR " & sVarChar & "(2)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' SORTBIS is VarChar(10), as in ParzRechte.
            s = s & " SORTBIS " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'ParzRechte      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "ParzRechte".ToUpper Then
            ' ParzRechte has 14 own columns plus the shared four, 18 in all. PARZELLE_ID is
            ' VarChar(20), the width of Parzelle.ID.
            s = s & " (ID " & sVarChar & "(40)" & ", PARZELLE_ID " & sVarChar & "(20)" & ","
            ' UEBER_ID and UNTER_ID are VarChar(20).
            s = s & " UEBER_ID " & sVarChar & "(20)" & ", UNTER_ID " & sVarChar & "(20)" & ","
            ' EIGENTUMSART is VarChar(20), as in PendenzAdrParz.
            s = s & " ADRESSE_ID " & sVarChar & "(40)" & ", EIGENTUMSART " & sVarChar & "(20)" & ","
            ' Only this table declares ANTEILZAEHLER before ANTEILNENNER. Besitzer, PenAdr,
            ' PenVern, PendenzAdr, PendenzAdrParz and PendenzVern declare ANTEILNENNER first.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' FALLID is VarChar(40) here.
            s = s & " FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' SORTBIS is VarChar(10).
            s = s & " SORTBIS " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Baurecht     
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Baurecht".ToUpper Then
            ' Baurecht has four own columns plus the shared four, eight in all.
            s = s & " (MODUL " & sVarChar & "(20)" & ", ID " & sVarChar & "(20)" & ", ID2 " & sVarChar & "(40)" & ","
            ' GRUPPE is VarChar(20).
            s = s & " GRUPPE " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'Gebaeude      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "ParzGebäude".ToUpper Then
            ' This branch matches only the spelling with the umlaut, so a request for
            ' "ParzGebaeude" falls through to the Else branch. The table has ID and GEBNR plus the
            ' shared four, six columns.
            s = s & " (ID " & sVarChar & "(20)" & ", GEBNR " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'GebDetail      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "GebDetail".ToUpper Then
            ' GebDetail has ten own columns plus the shared four, 14 in all. GEBID is VarChar(40).
            s = s & " (GEBID " & sVarChar & "(40)" & ", GVZ_DATUM " & sVarChar & "(10)" & ","
            ' GVZ_SCHATZUNG is Int64. The three GVZ amount columns are the only dbInt64 columns in
            ' this method.
            s = s & " GVZ_SCHATZUNG " & CDtype(Db.DbType.dbInt64) & ","
            ' GVZ_BASISWERT is Int64.
            s = s & " GVZ_BASISWERT " & CDtype(Db.DbType.dbInt64) & ","
            ' GVZ_VSSUMME is Int64.
            s = s & " GVZ_VSSUMME " & CDtype(Db.DbType.dbInt64) & ","
            ' GVZ_NOTIZ is VarChar(255).
            s = s & " GVZ_NOTIZ " & sVarChar & "(255)" & ","
            ' GEBR_WASSER is Int32.
            s = s & " GEBR_WASSER " & CDtype(Db.DbType.dbInt32) & ","
            ' GEBR_KEHRICHT1 is Int32.
            s = s & " GEBR_KEHRICHT1 " & CDtype(Db.DbType.dbInt32) & ","
            ' GEBR_KEHRICHT2 is Int32.
            s = s & " GEBR_KEHRICHT2 " & CDtype(Db.DbType.dbInt32) & ","
            ' GEBR_NOTIZ is VarChar(255).
            s = s & " GEBR_NOTIZ " & sVarChar & "(255)" & ","
            '----------------------------------------------------------------------------------------------------
            'ParzMutation      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "ParzMutation".ToUpper Then
            ' ParzMutation has four own columns plus the shared four, eight in all. PARZNEU is
            ' VarChar(20), the width of Parzelle.ID.
            s = s & " (ID " & sVarChar & "(20)" & ", PARZNEU " & sVarChar & "(20)" & ","
            ' QUELLE is one character.
            s = s & " QUELLE " & sVarChar & "(1)" & ", DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Gebaeude      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Gebaeude".ToUpper Then
            ' This column list comes from DbTableColumnList, for the backend connectString names.
            ' Its text sits between " (" and the shared tail, so it has to end with a column
            ' separator and must not close the parenthesis itself.
            s = s & " (" & DbTableColumnList("Gebaeude", If(Check.IsSqlServer(connectString), ProviderType.SqlServer, ProviderType.OLEDB))
        ElseIf strTableName.ToUpper = "GebEingang".ToUpper Then
            ' Same rule as Gebaeude: the returned list must end ready for the shared tail.
            s = s & " (" & DbTableColumnList("GebEingang", If(Check.IsSqlServer(connectString), ProviderType.SqlServer, ProviderType.OLEDB))
        ElseIf strTableName.ToUpper = "Wohnung".ToUpper Then
            ' Same rule as Gebaeude: the returned list must end ready for the shared tail.
            s = s & " (" & DbTableColumnList("Wohnung", If(Check.IsSqlServer(connectString), ProviderType.SqlServer, ProviderType.OLEDB))
        ElseIf strTableName.ToUpper = "Strasse".ToUpper Then
            ' Same rule as Gebaeude: the returned list must end ready for the shared tail.
            s = s & " (" & DbTableColumnList("Strasse", If(Check.IsSqlServer(connectString), ProviderType.SqlServer, ProviderType.OLEDB))
        ElseIf strTableName.ToUpper = "GebKataster".ToUpper Then
            ' Only IsSqlServer is tested here, so Oracle and ODBC connection strings request the
            ' ProviderType.OLEDB column list as well. The name passed in is the literal
            ' "GebKataster", whatever casing the caller used.
            s = s & " (" & DbTableColumnList("GebKataster", If(Check.IsSqlServer(connectString), ProviderType.SqlServer, ProviderType.OLEDB))
            '----------------------------------------------------------------------------------------------------
            'Grundstücke      
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "GwrProject".ToUpper Then
            ' GwrProject ends up with 33 own columns plus the shared 4, 37 in all. EPROID is Int32
            ' through CDtype.
            s = s & " (EPROID " & CDtype(Db.DbType.dbInt32) & ","
            ' PESTNR is Int32.
            s = s & " PESTNR " & CDtype(Db.DbType.dbInt32) & ","
            ' PBABID and PBDNR are VarChar(15).
            s = s & " PBABID " & sVarChar & "(15)" & ", PBDNR " & sVarChar & "(15)" & ","
            ' The SmallInt columns here use the literal type name and are not mapped, while
            ' PESTNR, PKOST and the date columns of the same table go through CDtype.
            s = s & " PBDNRSX " & sSmallInt & ", PBEZ " & sVarChar & "(255)" & ","
            ' PGDENR and PGBKR are literal SmallInt.
            s = s & " PGDENR " & sSmallInt & ", PGBKR " & sSmallInt & ","
            ' PPARZ is VarChar(12).
            s = s & " PPARZ " & sVarChar & "(12)" & ", PBZFLAG " & sSmallInt & ","
            ' PARTBZ and PTYPAG are literal SmallInt.
            s = s & " PARTBZ " & sSmallInt & ", PTYPAG " & sSmallInt & ","
            ' These three columns are also literal SmallInt.
            s = s & " PARTAB " & sSmallInt & ", PARTBW " & sSmallInt & ", PTYPBW " & sSmallInt & ","
            ' PKOST is Int32 through CDtype.
            s = s & " PKOST " & CDtype(Db.DbType.dbInt32) & ","
            ' PSTAT is literal SmallInt.
            s = s & " PSTAT " & sSmallInt & ","
            ' PDATIN is the first of six dbDate columns in this table.
            s = s & " PDATIN " & CDtype(Db.DbType.dbDate) & ","
            ' PDATOK is a dbDate.
            s = s & " PDATOK " & CDtype(Db.DbType.dbDate) & ","
            ' PDATBB is a dbDate.
            s = s & " PDATBB " & CDtype(Db.DbType.dbDate) & ","
            ' PVBD is literal SmallInt, while PDATBE goes through the dbDate mapping.
            s = s & " PVBD " & sSmallInt & ", PDATBE " & CDtype(Db.DbType.dbDate) & ","
            ' PWHGNT and PWHGNF are literal SmallInt. BauPRO's WHGNT and WHGNF go through
            ' CDtype(dbInt16) instead.
            s = s & " PWHGNT " & sSmallInt & ", PWHGNF " & sSmallInt & ","
            ' PGEBMWT and PGEBMWF are literal SmallInt.
            s = s & " PGEBMWT " & sSmallInt & ", PGEBMWF " & sSmallInt & ","
            ' PGEBOWT and PGEBOWF are literal SmallInt.
            s = s & " PGEBOWT " & sSmallInt & ", PGEBOWF " & sSmallInt & ","
            ' PPLAUS is literal SmallInt here, while BauPRO.PPLAUS is VarChar(4).
            s = s & " PGGRFLAG " & sSmallInt & ", PPLAUS " & sSmallInt & ", PGEBT " & sSmallInt & ","
            ' PMUTDAT is a dbDate.
            s = s & " PMUTDAT " & CDtype(Db.DbType.dbDate) & ","
            ' PEXPDAT is a dbDate and the last own column.
            s = s & " PEXPDAT " & CDtype(Db.DbType.dbDate) & ","

            '----------------------------------------------------------------------------------------------------
            'GwrZuweisung    
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "GwrZuweisung".ToUpper Then
            ' GwrZuweisung has ten own columns plus the shared four, 14 in all. GEBID and ADRESSID
            ' are VarChar(40).
            s = s & " (ID " & sVarChar & "(40)" & ", GEBID " & sVarChar & "(40)" & ", ADRESSID " & sVarChar & "(40)" & ","
            ' EGID (9), EDID (2) and EWID (3) have the same widths in BauBuildEnt, BauDwelling and
            ' BauJournal.
            s = s & " EGID " & sVarChar & "(9)" & ", EDID " & sVarChar & "(2)" & ", EWID " & sVarChar & "(3)" & ","
            ' SORTWHG uses the literal SmallInt, like the SmallInt columns in GwrProject, and
            ' bypasses the CDtype mapping.
            s = s & " ADRNREXT " & sVarChar & "(20)" & ", KENNUNG " & sVarChar & "(1)" & ", SORTWHG " & sSmallInt & ","
            ' NOTIZ is VarChar(255) and the last own column.
            s = s & " NOTIZ " & sVarChar & "(255)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenParz            
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenParz".ToUpper Then
            ' The Pen tables declare FALLID as VarChar(20), as do PendenzVern, PendenzRecht and
            ' GrabKonzession. Verfahren, MailVersand and most other Pendenz tables use
            ' VarChar(40), so a value longer than 20 characters fits those but not these.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' PenParz has FALLID, ZNR and ID plus the shared four, seven columns. PendenzParz has
            ' the same three columns with BEREICH in front.
            s = s & " ID " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenParzGeb            
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenParzGeb".ToUpper Then
            ' PenParzGeb has six own columns plus the shared four, ten in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' PARZNR and GEBNR are VarChar(20).
            s = s & " PARZNR " & sVarChar & "(20)" & ", GEBNR " & sVarChar & "(20)" & ","
            ' GEBID and EINGID are VarChar(40), as in BauBuildEnt.
            s = s & " GEBID " & sVarChar & "(40)" & ", EINGID " & sVarChar & "(40)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenAdr            
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenAdr".ToUpper Then
            ' PenAdr has 13 own columns plus the shared four, 17 in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ID is VarChar(40), TYP one character and PARZNR VarChar(20).
            s = s & " ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ", PARZNR " & sVarChar & "(20)" & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILZAEHLER is Int16.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","
            ' DEFADR is one character, as in PendenzAdr.
            s = s & " DEFADR " & sVarChar & "(1)" & ","
            ' BEZ is VarChar(255) and BEZ1 VarChar(50).
            s = s & " BEZ " & sVarChar & "(255)" & ", BEZ1 " & sVarChar & "(50)" & ","
            ' STRASSE, ORT and PLZ have the same widths as in Adresse.
            s = s & " STRASSE " & sVarChar & "(50)" & ", ORT " & sVarChar & "(30)" & ", PLZ " & sVarChar & "(15)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenAufl            
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenAufl".ToUpper Then
            ' PenAufl has 11 own columns plus the shared four, 15 in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ACODE is one character and BEZ VarChar(50).
            s = s & " ID " & sVarChar & "(20)" & ", ACODE " & sVarChar & "(1)" & ", BEZ " & sVarChar & "(50)" & ","
            ' VERSAND is a flag and VERSANDT a text date.
            s = s & " VERSAND " & sVarChar & "(1)" & ", VERSANDT " & sVarChar & "(10)" & ","
            ' ERLEDIGT is a flag and ERLEDIGTDT a text date.
            s = s & " ERLEDIGT " & sVarChar & "(1)" & ", ERLEDIGTDT " & sVarChar & "(10)" & ","
            ' NOTIZ is VarChar(255).
            s = s & " NOTIZ " & sVarChar & "(255)" & ","
            ' NOTIZ_LANG is a memo alongside the short NOTIZ.
            s = s & " NOTIZ_LANG " & CDtype(Db.DbType.dbMemo) & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenDok          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenDok".ToUpper Then
            ' PenDok has 17 own columns plus the shared four, 21 in all. Its FALLID and ZNR take
            ' the place that ID and ADRESSE_ID have in AdresseDok.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' TYP, ID and BEZ have the same widths as in AdresseDok.
            s = s & " TYP " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(160)" & ","
            ' NOTIZ and EINGANG have the same widths as in AdresseDok.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", EINGANG " & sVarChar & "(10)" & ","
            ' DATIERUNG and BEWILLIGT are text dates.
            s = s & " DATIERUNG " & sVarChar & "(10)" & ", BEWILLIGT " & sVarChar & "(10)" & ","
            ' URL, DOCPATH and DOCFNAME have the same widths as in AdresseDok.
            s = s & " URL " & sVarChar & "(255)" & ", DOCPATH " & sVarChar & "(215)" & ", DOCFNAME " & sVarChar & "(255)" & ","
            ' INFO1 and INFO2 are VarChar(50).
            s = s & " INFO1 " & sVarChar & "(50)" & ", INFO2 " & sVarChar & "(50)" & ","
            ' These are the usual three content columns.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is a dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenEins            
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenEins".ToUpper Then
            ' PenEins has 15 own columns plus the shared four, 19 in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ID is VarChar(40) and TYP one character.
            s = s & " ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ","
            ' BEZ and BEZ1 have the same widths as in PenAdr.
            s = s & " BEZ " & sVarChar & "(255)" & ", BEZ1 " & sVarChar & "(50)" & ","
            ' The address columns have the same widths as in PenAdr.
            s = s & " STRASSE " & sVarChar & "(50)" & ", ORT " & sVarChar & "(30)" & ", PLZ " & sVarChar & "(15)" & ","
            ' EINGANGDT is a text date, and ERLEDIGT is one character here, while
            ' PenRecht.ERLEDIGT is VarChar(10).
            s = s & " EINGANGDT " & sVarChar & "(10)" & ", ERLEDIGT " & sVarChar & "(1)" & ","
            ' BUCHTXT is VarChar(255).
            s = s & " ERLEDIGTDT " & sVarChar & "(10)" & ", BUCHTXT " & sVarChar & "(255)" & ","
            ' STNAHME is one character and AUSGANG VarChar(20).
            s = s & " STNAHME " & sVarChar & "(1)" & ", AUSGANG " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenRecht          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenRecht".ToUpper Then
            ' PenRecht has ten own columns plus the shared four, 14 in all. It matches
            ' PendenzRecht apart from BEREICH.
            s = s & " (ID " & sVarChar & "(40)" & ", FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ADRESSID is VarChar(40) and TYP VarChar(20).
            s = s & " ADRESSID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(20)" & ","
            ' BEZ is VarChar(255).
            s = s & " BEZ " & sVarChar & "(255)" & ","
            ' EINGANG and ERLEDIGT are VarChar(10).
            s = s & " EINGANG " & sVarChar & "(10)" & ", ERLEDIGT " & sVarChar & "(10)" & ","
            ' AUSGANG and BUCHTXT are the last own columns.
            s = s & " AUSGANG " & sVarChar & "(20)" & ", BUCHTXT " & sVarChar & "(255)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenStatus          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenStatus".ToUpper Then
            ' PenStatus has ten own columns plus the shared four, 14 in all. It has the same
            ' columns as PendenzStatus but puts BEREICH last.
            s = s & " (ID " & sVarChar & "(40)" & ", FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ART is VarChar(20), and VON is VarChar(10) here.
            s = s & " ART " & sVarChar & "(20)" & ", VON " & sVarChar & "(10)" & ","
            ' BIS is VarChar(10).
            s = s & " BIS " & sVarChar & "(10)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' JAHR and DATSORT are text.
            s = s & " JAHR " & sVarChar & "(4)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' BEREICH is the last own column here.
            s = s & " BEREICH " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenVern          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenVern".ToUpper Then
            ' PenVern has 21 own columns plus the shared four, 25 in all. PendenzVern adds BEREICH
            ' in front.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ID is VarChar(40) and TYP one character.
            s = s & " ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ","
            ' BEZ and BEZ1 are VarChar(50) here.
            s = s & " BEZ " & sVarChar & "(50)" & ", BEZ1 " & sVarChar & "(50)" & ","
            ' The address columns have the usual widths.
            s = s & " STRASSE " & sVarChar & "(50)" & ", ORT " & sVarChar & "(30)" & ", PLZ " & sVarChar & "(15)" & ","
            ' EDATUM is a text date.
            s = s & " EDATUM " & sVarChar & "(10)" & ","
            ' VERSANDT is a date and VERSAND a flag.
            s = s & " VERSANDT " & sVarChar & "(10)" & ", VERSAND " & sVarChar & "(1)" & ","
            ' RETOURDT is a date and RETOUR a flag.
            s = s & " RETOURDT " & sVarChar & "(10)" & ", RETOUR " & sVarChar & "(1)" & ","
            ' PARZNR is VarChar(20).
            s = s & " BUCHTXT " & sVarChar & "(255)" & ", PARZNR " & sVarChar & "(20)" & ","
            ' BAUPARZ is VarChar(20) and INFORM one character.
            s = s & " BAUPARZ " & sVarChar & "(20)" & ", INFORM " & sVarChar & "(1)" & ","
            ' AUSGANG is VarChar(20).
            s = s & " AUSGANG " & sVarChar & "(20)" & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILZAEHLER is Int16 and the last own column.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenKopf          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenKopf".ToUpper Then
            ' ID is VarChar(20) and ZNR VarChar(2); FALLID in the other Pen tables uses the same
            ' width.
            s = s & " (ID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' BEZ is VarChar(50). PenKopf ends up with 92 own columns plus the shared 4, 96 in
            ' all.
            s = s & " BEZ " & sVarChar & "(50)" & ","
            ' BEZ2 is a memo here, while BEZ in the same table is VarChar(50).
            s = s & " BEZ2 " & CDtype(Db.DbType.dbMemo) & ","
            ' BEREICH and PRODUKT are VarChar(20).
            s = s & " BEREICH " & sVarChar & "(20)" & ", PRODUKT " & sVarChar & "(20)" & ","
            ' ABSCHLUSS is one character here.
            s = s & " EINGANG " & sVarChar & "(10)" & ", ABSCHLUSS " & sVarChar & "(1)" & ","
            ' DATUM and JAHR are text.
            s = s & " DATUM " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ","
            ' MONAT and TAG complete the split date.
            s = s & " MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","
            ' STATUSALT and BAUSTAT are flags.
            s = s & " STATUSALT " & sVarChar & "(1)" & ", BAUSTAT " & sVarChar & "(1)" & ","
            ' VERLAM and VERLBIS are text dates.
            s = s & " VERLAM " & sVarChar & "(10)" & ", VERLBIS " & sVarChar & "(10)" & ","
            ' SISTAM and SISTBIS are text dates.
            s = s & " SISTAM " & sVarChar & "(10)" & ", SISTBIS " & sVarChar & "(10)" & ","
            ' AUFLVON and AUFLBIS are text dates.
            s = s & " AUFLVON " & sVarChar & "(10)" & ", AUFLBIS " & sVarChar & "(10)" & ","
            ' OBJADR is VarChar(100) and GRUWAZO VarChar(3).
            s = s & " OBJADR " & sVarChar & "(100)" & ", GRUWAZO " & sVarChar & "(3)" & ","
            ' SCHUTZGEB and BAUZONE are VarChar(10).
            s = s & " SCHUTZGEB " & sVarChar & "(10)" & ", BAUZONE " & sVarChar & "(10)" & ","
            ' ZONE1 to ZONE3 are VarChar(30), the same width as Parzelle.ZONE1.
            s = s & " ZONE1 " & sVarChar & "(30)" & ", ZONE2 " & sVarChar & "(30)" & ", ZONE3 " & sVarChar & "(30)" & ","
            ' ORTSTEIL is VarChar(30), as in Parzelle.
            s = s & " ORTSTEIL " & sVarChar & "(30)" & ","
            ' PARZNRN and GEBNRN are VarChar(50).
            s = s & " PARZNRN " & sVarChar & "(50)" & ", GEBNRN " & sVarChar & "(50)" & ","
            ' ENTSCHEID and BAUBEGINN are text dates.
            s = s & " ENTSCHEID " & sVarChar & "(10)" & ", BAUBEGINN " & sVarChar & "(10)" & ","
            ' REGNR is VarChar(20) here, while Pendenz.REGNR is VarChar(50).
            s = s & " BAUENDE " & sVarChar & "(10)" & ", REGNR " & sVarChar & "(20)" & ", REGNRHRM " & sVarChar & "(20)" & ","
            ' NOTIZ is VarChar(255) and GESTPLAN VarChar(20).
            s = s & " NOTIZ " & sVarChar & "(255)" & ", GESTPLAN " & sVarChar & "(20)" & ","
            ' ANSTOSSPLAN is VarChar(20).
            s = s & " ANSTOSSPLAN " & sVarChar & "(20)" & ","
            ' INFO0 to INFO9 are VarChar(50), numbered from 0 as in Bereich.
            s = s & " INFO0 " & sVarChar & "(50)" & ", INFO1 " & sVarChar & "(50)" & ","
            ' INFO2 and INFO3 continue the run.
            s = s & " INFO2 " & sVarChar & "(50)" & ", INFO3 " & sVarChar & "(50)" & ","
            ' INFO4 and INFO5 continue the run.
            s = s & " INFO4 " & sVarChar & "(50)" & ", INFO5 " & sVarChar & "(50)" & ","
            ' INFO6 and INFO7 continue the run.
            s = s & " INFO6 " & sVarChar & "(50)" & ", INFO7 " & sVarChar & "(50)" & ","
            ' INFO8 and INFO9 end the ten INFO columns.
            s = s & " INFO8 " & sVarChar & "(50)" & ", INFO9 " & sVarChar & "(50)" & ","
            ' SUMME1 is a double.
            s = s & " SUMME1 " & CDtype(Db.DbType.dbDouble) & ","
            ' SUMME2 is a double.
            s = s & " SUMME2 " & CDtype(Db.DbType.dbDouble) & ","
            ' Sixteen unpadded columns, KOSTEN1 ... KOSTEN16, so KOSTEN10 sorts before KOSTEN2 in
            ' any alphabetical column listing.
            For i = 1 To 16
                ' i = 12 gives " KOSTEN12 " followed by the mapped double type and a comma. The
                ' loop makes 16 CDtype calls.
                s = s & " KOSTEN" & i.ToString & " " & CDtype(Db.DbType.dbDouble) & ","
            Next
            ' STA0 to STA4 are VarChar(10).
            s = s & " STA0 " & sVarChar & "(10)" & ", STA1 " & sVarChar & "(10)" & ","
            ' STA2 and STA3 continue the run.
            s = s & " STA2 " & sVarChar & "(10)" & ", STA3 " & sVarChar & "(10)" & ","
            ' STA4 ends the five STA columns.
            s = s & " STA4 " & sVarChar & "(10)" & ","
            ' RESERVE1 and RESERVE2 are VarChar(20).
            s = s & " RESERVE1 " & sVarChar & "(20)" & ", RESERVE2 " & sVarChar & "(20)" & ","
            ' BFSAGEBER and BFSOBJEKT are VarChar(54), the width of BauPRO's AGEBER and OBJEKT.
            s = s & " BFSAGEBER " & sVarChar & "(54)" & ", BFSOBJEKT " & sVarChar & "(54)" & ","
            ' BFSART is VarChar(54), like BauPRO.ART, and BFSKLASSE VarChar(20), like
            ' BauPRO.KLASSE.
            s = s & " BFSART " & sVarChar & "(54)" & ", BFSKLASSE " & sVarChar & "(20)" & ","
            ' PARZSTR1 is declared here, apart from PARZSTR2 to PARZSTR4 at the end.
            s = s & " PARZSTR1 " & sVarChar & "(20)" & ","
            ' RECHNR is VarChar(30) and REGORT VarChar(50), the same widths as in Pendenz.
            s = s & " GEMEINDE " & sVarChar & "(20)" & ", RECHNR " & sVarChar & "(30)" & ", REGORT " & sVarChar & "(50)" & ","
            ' REFID is VarChar(20) here, while most REFID columns are VarChar(40).
            s = s & " PROZESS " & sVarChar & "(20)" & ", KTR " & sVarChar & "(20)" & ", REFID " & sVarChar & "(20)" & ","
            ' KONTO is VarChar(20).
            s = s & " KONTO " & sVarChar & "(20)" & ","
            ' PARZ1 to PARZ4 are Int16.
            s = s & " PARZ1 " & CDtype(Db.DbType.dbInt16) & ","
            ' PARZ2 is Int16.
            s = s & " PARZ2 " & CDtype(Db.DbType.dbInt16) & ","
            ' PARZ3 is Int16.
            s = s & " PARZ3 " & CDtype(Db.DbType.dbInt16) & ","
            ' PARZ4 is Int16.
            s = s & " PARZ4 " & CDtype(Db.DbType.dbInt16) & ","
            ' PARZSTR2 to PARZSTR4 are VarChar(20) and end the own columns.
            s = s & " PARZSTR2 " & sVarChar & "(20)" & ", PARZSTR3 " & sVarChar & "(20)" & ", PARZSTR4 " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenPos          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenPos".ToUpper Then
            ' PenPos has 15 own columns plus the shared four, 19 in all. PendenzPos has no JAHR,
            ' MONAT or TAG.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' FOLGE is VarChar(2) and ID VarChar(20).
            s = s & " FOLGE " & sVarChar & "(2)" & ", ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' VERANTW is VarChar(50).
            s = s & " BEREICH " & sVarChar & "(20)" & ", VERANTW " & sVarChar & "(50)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' AKONTO is a double here.
            s = s & " AKONTO " & CDtype(Db.DbType.dbDouble) & ","
            ' NOTIZ is VarChar(255).
            s = s & " NOTIZ " & sVarChar & "(255)" & ","
            ' This is the split date group.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ", TAG " & sVarChar & "(2)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenPosFolge          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenPosFolge".ToUpper Then
            ' PenPosFolge has eight own columns plus the shared four, 12 in all, the same columns
            ' as PendenzPosFolge.
            s = s & " (ID " & sVarChar & "(40)" & ", FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' KPUNKT is VarChar(20), the width of KPunkt.ID.
            s = s & " BEREICH " & sVarChar & "(20)" & ", KPUNKT " & sVarChar & "(20)" & ","
            ' NOTIZ is VarChar(255).
            s = s & " NOTIZ " & sVarChar & "(255)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            'PenAufgabe          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PenAufgabe".ToUpper Then
            ' PenAufgabe has 13 own columns plus the shared four, 17 in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' FOLGE is VarChar(20) here.
            s = s & " ID " & sVarChar & "(20)" & ", BEREICH " & sVarChar & "(20)" & ", FOLGE " & sVarChar & "(20)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' AKONTO is a double.
            s = s & " AKONTO " & CDtype(Db.DbType.dbDouble) & ","
            ' DATUMIST is a third text date alongside DATUM and DATSORT.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ", DATUMIST " & sVarChar & "(10)" & ","
            ' VERANTW is VarChar(50) and KPUNKT VarChar(20).
            s = s & " NOTIZ " & sVarChar & "(255)" & ", VERANTW " & sVarChar & "(50)" & ", KPUNKT " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen 
            ' Bauwesen / BauPRO          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "BauPRO".ToUpper Then
            ' BauPRO ends up with 39 own columns plus the shared 4, 43 in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' EPROID is 9 characters of text here, as in BauUnbinded and BauJournal, whereas
            ' GwrProject declares EPROID as Int32.
            s = s & " PROJNR " & sVarChar & "(15)" & ", EPROID " & sVarChar & "(9)" & ","
            ' PROJBEZ is VarChar(50), ORT VarChar(6) and PPLAUS VarChar(4).
            s = s & " PROJBEZ " & sVarChar & "(50)" & ", ORT " & sVarChar & "(6)" & ", PPLAUS " & sVarChar & "(4)" & ","
            ' BSJAHR and BSMONAT are text.
            s = s & " BSJAHR " & sVarChar & "(4)" & ", BSMONAT " & sVarChar & "(2)" & ","
            ' BSNR is VarChar(6).
            s = s & " BSNR " & sVarChar & "(6)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' ARBEIT and AGEBER are VarChar(54).
            s = s & " ARBEIT " & sVarChar & "(54)" & ", AGEBER " & sVarChar & "(54)" & ","
            ' OBJEKT and ART are VarChar(54).
            s = s & " OBJEKT " & sVarChar & "(54)" & ", ART " & sVarChar & "(54)" & ","
            ' KONTROLLE is VarChar(54) and KLASSE VarChar(20).
            s = s & " KONTROLLE " & sVarChar & "(54)" & ", KLASSE " & sVarChar & "(20)" & ","
            ' EINGANGDT is a text date and EINGJAHR VarChar(4).
            s = s & " EINGANGDT " & sVarChar & "(10)" & ", EINGJAHR " & sVarChar & "(4)" & ","
            ' PROJKOST is a double.
            s = s & " PROJKOST " & CDtype(Db.DbType.dbDouble) & ","
            ' BZFLAG is Int16.
            s = s & " BZFLAG " & CDtype(Db.DbType.dbInt16) & ","
            ' BARTBZ is VarChar(100).
            s = s & " BARTBZ " & sVarChar & "(100)" & ","
            ' BDATEXP is a text date.
            s = s & " BDATEXP " & sVarChar & "(10)" & ","
            ' WORKDONE is VarChar(20), as in BauBuilding.
            s = s & " WORKDONE " & sVarChar & "(20)" & ","
            ' BAUDAUER is Int16.
            s = s & " BAUDAUER " & CDtype(Db.DbType.dbInt16) & ","
            ' GEBTOT to ABRFER are eight Int16 columns in TOT and FER pairs.
            s = s & " GEBTOT " & CDtype(Db.DbType.dbInt16) & ","
            ' GEBFER is Int16.
            s = s & " GEBFER " & CDtype(Db.DbType.dbInt16) & ","
            ' WHGTOT is Int16.
            s = s & " WHGTOT " & CDtype(Db.DbType.dbInt16) & ","
            ' WHGFER is Int16.
            s = s & " WHGFER " & CDtype(Db.DbType.dbInt16) & ","
            ' UMBTOT is Int16.
            s = s & " UMBTOT " & CDtype(Db.DbType.dbInt16) & ","
            ' UMBFER is Int16.
            s = s & " UMBFER " & CDtype(Db.DbType.dbInt16) & ","
            ' ABRTOT is Int16.
            s = s & " ABRTOT " & CDtype(Db.DbType.dbInt16) & ","
            ' ABRFER is Int16.
            s = s & " ABRFER " & CDtype(Db.DbType.dbInt16) & ","
            ' WHGNT to GEBOWF are six more Int16 columns.
            s = s & " WHGNT " & CDtype(Db.DbType.dbInt16) & ","
            ' WHGNF is Int16.
            s = s & " WHGNF " & CDtype(Db.DbType.dbInt16) & ","
            ' GEBMWT is Int16.
            s = s & " GEBMWT " & CDtype(Db.DbType.dbInt16) & ","
            ' GEBMWF is Int16.
            s = s & " GEBMWF " & CDtype(Db.DbType.dbInt16) & ","
            ' GEBOWT is Int16.
            s = s & " GEBOWT " & CDtype(Db.DbType.dbInt16) & ","
            ' GEBOWF is the last own column.
            s = s & " GEBOWF " & CDtype(Db.DbType.dbInt16) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen 
            ' Bauwesen / BauEST          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "BauEST".ToUpper Then
            ' BSNR is VarChar(6), the same width as BauPRO.BSNR, and all twelve U columns below
            ' are dbDouble.
            s = s & " (BSNR " & sVarChar & "(6)" & ", JAHR " & sVarChar & "(4)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' BauEST has 16 own columns plus the shared four, 20 in all.
            s = s & " UVSTREJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UVSTRFJ is a double.
            s = s & " UVSTRFJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UVTBEJ is a double.
            s = s & " UVTBEJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UVTBFJ is a double.
            s = s & " UVTBFJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UVGEBEJ is a double.
            s = s & " UVGEBEJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UVGEBFJ is a double.
            s = s & " UVGEBFJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UUSTREJ begins the second group of six doubles.
            s = s & " UUSTREJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UUSTRFJ is a double.
            s = s & " UUSTRFJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UUTBEJ is a double.
            s = s & " UUTBEJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UUTBFJ is a double.
            s = s & " UUTBFJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UUGEBEJ is a double.
            s = s & " UUGEBEJ " & CDtype(Db.DbType.dbDouble) & ","
            ' UUGEBFJ is a double.
            s = s & " UUGEBFJ " & CDtype(Db.DbType.dbDouble) & ","
            ' ADATEXP is a text date and the last own column.
            s = s & " ADATEXP " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen 
            ' Bauwesen / BauBuilding / BauBuildEnt /BauDwelling          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "BauBuilding".ToUpper Then
            ' The trailing ", " leaves an extra space before GEBID, and SQL ignores it.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ", "
            ' BauBuilding has 11 own columns plus the shared four, 15 in all.
            s = s & " GEBID " & sVarChar & "(40)" & ", EGID " & sVarChar & "(9)" & ","
            ' JAHR and VERBUCHT have their usual widths.
            s = s & " JAHR " & sVarChar & "(4)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' GDATEXP is a text date and NEU a flag.
            s = s & " GDATEXP " & sVarChar & "(10)" & ", NEU " & sVarChar & "(1)" & ","
            ' ArtDerArbeiten is emitted in mixed case exactly as written.
            s = s & " ArtDerArbeiten " & sVarChar & "(20)" & ","
            ' WORKDONE is VarChar(20).
            s = s & " WORKDONE " & sVarChar & "(20)" & ","
            ' ARBID is Int16 through CDtype, while the other columns of this table are VarChar.
            s = s & " ARBID " & CDtype(Db.DbType.dbInt16) & ","

        ElseIf strTableName.ToUpper = "BauBuildEnt".ToUpper Then
            ' BauBuildEnt has 11 own columns plus the shared four, 15 in all, and no CDtype call.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' EINGNR is VarChar(2).
            s = s & " GEBID " & sVarChar & "(40)" & ", EINGNR " & sVarChar & "(2)" & ","
            ' EGID and EDID are VarChar(9) and VarChar(2).
            s = s & " EGID " & sVarChar & "(9)" & ", EDID " & sVarChar & "(2)" & ","
            ' JAHR and VERBUCHT have their usual widths.
            s = s & " JAHR " & sVarChar & "(4)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' DDATEXP is a text date, following the same pattern as GDATEXP and WDATEXP.
            s = s & " DDATEXP " & sVarChar & "(10)" & ", NEU " & sVarChar & "(1)" & ","
            ' EINGID is VarChar(40).
            s = s & " EINGID " & sVarChar & "(40)" & ","

        ElseIf strTableName.ToUpper = "BauDwelling".ToUpper Then
            ' BauDwelling has 13 own columns plus the shared four, 17 in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' WHGNR is VarChar(3).
            s = s & " GEBID " & sVarChar & "(40)" & ", EINGID " & sVarChar & "(40)" & ", WHGNR " & sVarChar & "(3)" & ","
            ' This is the EGID, EDID and EWID triple.
            s = s & " EGID " & sVarChar & "(9)" & ", EDID " & sVarChar & "(2)" & ", EWID " & sVarChar & "(3)" & ","
            ' JAHR and VERBUCHT have their usual widths.
            s = s & " JAHR " & sVarChar & "(4)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            ' WDATEXP is a text date.
            s = s & " WDATEXP " & sVarChar & "(10)" & ", NEU " & sVarChar & "(1)" & ","
            ' WHGID is VarChar(40).
            s = s & " WHGID " & sVarChar & "(40)" & ","

        ElseIf strTableName.ToUpper = "BauUnbinded".ToUpper Then
            ' The trailing ", " adds only whitespace. BauUnbinded has five own columns plus the
            ' shared four, nine in all.
            s = s & " (FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ", "
            ' GEBID and EGID have the same widths as in BauBuilding.
            s = s & " GEBID " & sVarChar & "(40)" & ", EGID " & sVarChar & "(9)" & ","
            ' EPROID is VarChar(9).
            s = s & " EPROID " & sVarChar & "(9)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen
            ' Bauwesen / Bau / Bewilligungsjournal / BauJournal          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "BauJournal".ToUpper Then
            ' BauJournal has 12 own columns plus the shared four, 16 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' EbeneID and VorgangId are VarChar(20).
            s = s & " EbeneID " & sVarChar & "(20)" & ", VorgangId " & sVarChar & "(20)" & ","
            ' VorgangValue is VarChar(255).
            s = s & " VorgangValue " & sVarChar & "(255)" & ","
            ' VorgangDate is a dbDate.
            s = s & " VorgangDate " & CDtype(Db.DbType.dbDate) & ","
            ' VorgangStatus is VarChar(20).
            s = s & " VorgangStatus " & sVarChar & "(20)" & ","
            ' Description is a memo.
            s = s & " Description " & CDtype(Db.DbType.dbMemo) & ","
            ' EPROID and EGID are VarChar(9).
            s = s & " EPROID " & sVarChar & "(9)" & ", EGID " & sVarChar & "(9)" & ","
            ' EDID and EWID have their usual widths.
            s = s & " EDID " & sVarChar & "(2)" & ", EWID " & sVarChar & "(3)" & ","
            ' MutationID is Int32 and VorgangDate is dbDate. This is one of the few tables here
            ' that stores a date with a date type rather than as VarChar(10) text.
            s = s & " MutationID " & CDtype(Db.DbType.dbInt32) & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen 
            ' HEADERPEN
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "HEADERPEN".ToUpper Then
            ' HEADERPEN has 32 own columns plus the shared four, 36 in all. HEAD_ID is
            ' VarChar(50).
            s = s & " (BEREICH " & sVarChar & "(20)" & ", HEAD_ID " & sVarChar & "(50)" & ","
            ' HEAD_BEZ is VarChar(50).
            s = s & " HEAD_BEZ " & sVarChar & "(50)" & ","
            ' HEAD_DATUM1 to HEAD_DATUM9 are VarChar(50), not the VarChar(10) used by the DATUM
            ' columns in the other tables.
            s = s & " HEAD_DATUM1 " & sVarChar & "(50)" & ", HEAD_DATUM2 " & sVarChar & "(50)" & ","
            ' HEAD_DATUM3 and HEAD_DATUM4 are VarChar(50).
            s = s & " HEAD_DATUM3 " & sVarChar & "(50)" & ", HEAD_DATUM4 " & sVarChar & "(50)" & ","
            ' HEAD_DATUM5 and HEAD_DATUM6 are VarChar(50).
            s = s & " HEAD_DATUM5 " & sVarChar & "(50)" & ", HEAD_DATUM6 " & sVarChar & "(50)" & ","
            ' HEAD_DATUM7 and HEAD_DATUM8 are VarChar(50).
            s = s & " HEAD_DATUM7 " & sVarChar & "(50)" & ", HEAD_DATUM8 " & sVarChar & "(50)" & ","
            ' HEAD_DATUM9 ends the nine date columns.
            s = s & " HEAD_DATUM9 " & sVarChar & "(50)" & ","
            ' HEAD_INFO runs from 1 to 10, one more than HEAD_DATUM.
            s = s & " HEAD_INFO1 " & sVarChar & "(50)" & ", HEAD_INFO2 " & sVarChar & "(50)" & ","
            ' HEAD_INFO3 and HEAD_INFO4 are VarChar(50).
            s = s & " HEAD_INFO3 " & sVarChar & "(50)" & ", HEAD_INFO4 " & sVarChar & "(50)" & ","
            ' HEAD_INFO5 and HEAD_INFO6 are VarChar(50).
            s = s & " HEAD_INFO5 " & sVarChar & "(50)" & ", HEAD_INFO6 " & sVarChar & "(50)" & ","
            ' HEAD_INFO7 and HEAD_INFO8 are VarChar(50).
            s = s & " HEAD_INFO7 " & sVarChar & "(50)" & ", HEAD_INFO8 " & sVarChar & "(50)" & ","
            ' HEAD_INFO9 and HEAD_INFO10 end the INFO run.
            s = s & " HEAD_INFO9 " & sVarChar & "(50)" & ", HEAD_INFO10 " & sVarChar & "(50)" & ","
            ' HEAD_FOLGE1 to HEAD_FOLGE4 are VarChar(2).
            s = s & " HEAD_FOLGE1 " & sVarChar & "(2)" & ", HEAD_FOLGE2 " & sVarChar & "(2)" & ","
            ' HEAD_FOLGE3 and HEAD_FOLGE4 complete the four.
            s = s & " HEAD_FOLGE3 " & sVarChar & "(2)" & ", HEAD_FOLGE4 " & sVarChar & "(2)" & ","
            ' IDAUTO is Int16.
            s = s & " IDAUTO " & CDtype(Db.DbType.dbInt16) & ","
            ' GRUPPE is Int16 here, while GRUPPE is VarChar in the other tables.
            s = s & " GRUPPE " & CDtype(Db.DbType.dbInt16) & ","
            ' INFO is Int16.
            s = s & " INFO " & CDtype(Db.DbType.dbInt16) & ","
            ' LASTDAT is Int16.
            s = s & " LASTDAT " & CDtype(Db.DbType.dbInt16) & ","
            ' REFBEREICH is VarChar(20) and IDFORMAT VarChar(10).
            s = s & " REFBEREICH " & sVarChar & "(20)" & ", IDFORMAT " & sVarChar & "(10)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen 
            ' Pendenz          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Pendenz".ToUpper Then
            ' Pendenz ends up with 49 own columns plus the shared 4, 53 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' GRUPPE and BEZ have the same widths as in Akte.
            s = s & " GRUPPE " & sVarChar & "(50)" & ", BEZ " & sVarChar & "(255)" & ","
            ' DATUM1 to DATUM9 are text dates.
            s = s & " DATUM1 " & sVarChar & "(10)" & ", DATUM2 " & sVarChar & "(10)" & ","
            ' DATUM3 and DATUM4 are VarChar(10).
            s = s & " DATUM3 " & sVarChar & "(10)" & ", DATUM4 " & sVarChar & "(10)" & ","
            ' DATUM5 and DATUM6 are VarChar(10).
            s = s & " DATUM5 " & sVarChar & "(10)" & ", DATUM6 " & sVarChar & "(10)" & ","
            ' DATUM7 and DATUM8 are VarChar(10).
            s = s & " DATUM7 " & sVarChar & "(10)" & ", DATUM8 " & sVarChar & "(10)" & ","
            ' ZEIT1 is VarChar(5).
            s = s & " DATUM9 " & sVarChar & "(10)" & ", ZEIT1 " & sVarChar & "(5)" & ","
            ' INFO1 is VarChar(255).
            s = s & " INFO1 " & sVarChar & "(255)" & ","
            ' INFO2 is a memo, while the other text INFO columns are VarChar(255).
            s = s & " INFO2 " & CDtype(Db.DbType.dbMemo) & ","
            ' INFO3 and INFO4 are VarChar(255).
            s = s & " INFO3 " & sVarChar & "(255)" & ", INFO4 " & sVarChar & "(255)" & ","
            ' After INFO5 the list jumps to INFO9 and INFO10.
            s = s & " INFO5 " & sVarChar & "(255)" & ", INFO9 " & sVarChar & "(255)" & ", INFO10 " & sVarChar & "(255)" & ","
            ' INFO11 to INFO13 are VarChar(255).
            s = s & " INFO11 " & sVarChar & "(255)" & ", INFO12 " & sVarChar & "(255)" & ", INFO13 " & sVarChar & "(255)" & ","
            ' INFO14 to INFO16 are VarChar(255).
            s = s & " INFO14 " & sVarChar & "(255)" & ", INFO15 " & sVarChar & "(255)" & ", INFO16 " & sVarChar & "(255)" & ","
            ' INFO6 to INFO8 are doubles and are declared after INFO16, and INFO2 is a memo. The
            ' INFO columns are therefore not in numeric order: the actual order is INFO1, INFO2,
            ' INFO3, INFO4, INFO5, INFO9 ... INFO16, INFO6, INFO7, INFO8.
            s = s & " INFO6 " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO7 is a double.
            s = s & " INFO7 " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO8 is a double.
            s = s & " INFO8 " & CDtype(Db.DbType.dbDouble) & ","
            ' OPTION1 and OPTION2 are VarChar(50).
            s = s & " OPTION1 " & sVarChar & "(50)" & ", OPTION2 " & sVarChar & "(50)" & ","
            ' REFBEREICH and REFID are VarChar(20) and VarChar(40).
            s = s & " REFBEREICH " & sVarChar & "(20)" & ", REFID " & sVarChar & "(40)" & ","
            ' STATUS, DATSORT and JAHR have their usual widths.
            s = s & " STATUS " & sVarChar & "(1)" & ", DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ","
            ' GEMEINDE is VarChar(20) and RECHNR VarChar(30).
            s = s & " GEMEINDE " & sVarChar & "(20)" & ", KONTO " & sVarChar & "(20)" & ", RECHNR " & sVarChar & "(30)" & ","
            ' REGNR is VarChar(50) here and REGNRHRM VarChar(20).
            s = s & " REGNR " & sVarChar & "(50)" & ", REGNRHRM " & sVarChar & "(20)" & ", REGORT " & sVarChar & "(50)" & ","
            ' The trailing ", " adds only whitespace.
            s = s & " FRIST " & sVarChar & "(10)" & ", FRISTSORT " & sVarChar & "(10)" & ", "
            ' PROZESS and KTR are VarChar(20).
            s = s & " PROZESS " & sVarChar & "(20)" & ", KTR " & sVarChar & "(20)" & ","
            ' PARZSTR1 is the last own column.
            s = s & " PARZSTR1 " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzJahr          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzJahr".ToUpper Then
            ' PendenzJahr has 18 own columns plus the shared four, 22 in all.
            s = s & " (FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' This is the usual DATUM, DATSORT and JAHR group.
            s = s & " JAHR " & sVarChar & "(4)" & ", DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' DATUM1 to DATUM4 are text dates.
            s = s & " DATUM1 " & sVarChar & "(10)" & ", DATUM2 " & sVarChar & "(10)" & ","
            ' DATUM3 and DATUM4 are VarChar(10).
            s = s & " DATUM3 " & sVarChar & "(10)" & ", DATUM4 " & sVarChar & "(10)" & ","
            ' INFO1 to INFO4 are doubles here.
            s = s & " INFO1 " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO2 is a double.
            s = s & " INFO2 " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO3 is a double.
            s = s & " INFO3 " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO4 is a double.
            s = s & " INFO4 " & CDtype(Db.DbType.dbDouble) & ","
            ' INFO5 to INFO8 are VarChar(255).
            s = s & " INFO5 " & sVarChar & "(255)" & ", INFO6 " & sVarChar & "(255)" & ","
            ' INFO7 and INFO8 are the last own columns.
            s = s & " INFO7 " & sVarChar & "(255)" & ", INFO8 " & sVarChar & "(255)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzSteuer          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzSteuer".ToUpper Then
            ' PendenzSteuer has 14 own columns plus the shared four, 18 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' JAHR is text.
            s = s & " JAHR " & sVarChar & "(4)" & ","
            ' BETRAG begins seven doubles.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' BETRAGOP is a double.
            s = s & " BETRAGOP " & CDtype(Db.DbType.dbDouble) & ","
            ' VERZUGSZINS is a double.
            s = s & " VERZUGSZINS " & CDtype(Db.DbType.dbDouble) & ","
            ' VERGUETUNGSZINS is a double.
            s = s & " VERGUETUNGSZINS " & CDtype(Db.DbType.dbDouble) & ","
            ' BUSSEN is a double.
            s = s & " BUSSEN " & CDtype(Db.DbType.dbDouble) & ","
            ' ABSCHREIBUNGEN is a double.
            s = s & " ABSCHREIBUNGEN " & CDtype(Db.DbType.dbDouble) & ","
            ' RUECKERSTATTUNG is a double.
            s = s & " RUECKERSTATTUNG " & CDtype(Db.DbType.dbDouble) & ","
            ' KONTO, RECHNR and NOTIZ end the own columns.
            s = s & " KONTO " & sVarChar & "(20)" & ", RECHNR " & sVarChar & "(30)" & ", NOTIZ " & sVarChar & "(255)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzPflege          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzPflege".ToUpper Then
            ' PendenzPflege has 14 own columns plus the shared four, 18 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' JAHR and MONAT are text.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' DATUM and DATUMBIS are text dates.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATUMBIS " & sVarChar & "(10)" & ","
            ' DATSORT and DATSORTBIS are the sortable counterparts of the DATUM pair.
            s = s & " DATSORT " & sVarChar & "(10)" & ", DATSORTBIS " & sVarChar & "(10)" & ","
            ' TAGE and STUFE are Int16, ANSATZ and BETRAG are dbDouble. STUFE has the same type in
            ' PendenzPflegeStufen.
            s = s & " TAGE " & CDtype(Db.DbType.dbInt16) & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' STUFE is Int16.
            s = s & " STUFE " & CDtype(Db.DbType.dbInt16) & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzPflegeStufen          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzPflegeStufen".ToUpper Then
            ' PendenzPflegeStufen has three own columns plus the shared four, seven in all.
            s = s & " (ADRESSE_ID " & sVarChar & "(40)" & ","
            ' STUFE is Int16.
            s = s & " STUFE " & CDtype(Db.DbType.dbInt16) & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzPos          
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzPos".ToUpper Then
            ' PendenzPos has 12 own columns plus the shared four, 16 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' FOLGE, ID and BEZ have the same widths as in PenPos.
            s = s & " FOLGE " & sVarChar & "(2)" & ", ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' VERANTW is VarChar(50).
            s = s & " DATUM " & sVarChar & "(10)" & ", VERANTW " & sVarChar & "(50)" & ","
            ' DATSORT and NOTIZ are text.
            s = s & " DATSORT " & sVarChar & "(10)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' AKONTO is a double.
            s = s & " AKONTO " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzPosFolge           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzPosFolge".ToUpper Then
            ' PendenzPosFolge has eight own columns plus the shared four, 12 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' BEREICH and KPUNKT are VarChar(20).
            s = s & " BEREICH " & sVarChar & "(20)" & ", KPUNKT " & sVarChar & "(20)" & ","
            ' NOTIZ is VarChar(255).
            s = s & " NOTIZ " & sVarChar & "(255)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzParz           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzParz".ToUpper Then
            ' PendenzParz has four own columns plus the shared four, eight in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ID is VarChar(20).
            s = s & " ID " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzParzMut           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzParzMut".ToUpper Then
            ' PendenzParzMut has nine own columns plus the shared four, 13 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' BEZ is VarChar(150).
            s = s & " ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(150)" & ","
            ' ID2 and BEZ2 mirror ID and BEZ.
            s = s & " ID2 " & sVarChar & "(20)" & ", BEZ2 " & sVarChar & "(150)" & ","
            ' M2 is VarChar(10).
            s = s & " M2 " & sVarChar & "(10)" & ","
            ' KATASTERWERT is a double.
            s = s & " KATASTERWERT " & CDtype(Db.DbType.dbDouble) & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzAdr           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzAdr".ToUpper Then
            ' PendenzAdr has 21 own columns plus the shared four, 25 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ID is VarChar(40) and TYP one character.
            s = s & " ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ","
            ' DEFADR is a flag and BEZ is VarChar(255).
            s = s & " DEFADR " & sVarChar & "(1)" & ", BEZ " & sVarChar & "(255)" & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' DATUM is a text date and NOTIZ VarChar(255).
            s = s & " DATUM " & sVarChar & "(10)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' FOLGE is VarChar(20), and TOPID and OBJEKT_ID are VarChar(40).
            s = s & " FOLGE " & sVarChar & "(20)" & ", TOPID " & sVarChar & "(40)" & ", OBJEKT_ID " & sVarChar & "(40)" & ", GRUPPE " & sVarChar & "(20)" & ","
            ' REFBEREICH, REFFALLID and REFFALLZNR have the widths of BEREICH, FALLID and ZNR in
            ' this table.
            s = s & " REFBEREICH " & sVarChar & "(20)" & ", REFFALLID " & sVarChar & "(40)" & ", REFFALLZNR " & sVarChar & "(2)" & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILZAEHLER is Int16.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzAdrParz           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzAdrParz".ToUpper Then
            ' PendenzAdrParz has 11 own columns plus the shared four, 15 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' TYP is VarChar(2) here.
            s = s & " ID " & sVarChar & "(20)" & ", ID2 " & sVarChar & "(40)" & ", TYP " & sVarChar & "(2)" & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILZAEHLER is Int16.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","
            ' FOLGE and TOPID have the same widths as in PendenzAdr.
            s = s & " FOLGE " & sVarChar & "(20)" & ", TOPID " & sVarChar & "(40)" & ","
            ' EIGENTUMSART is VarChar(20).
            s = s & " EIGENTUMSART " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzTagebuch           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzTagebuch".ToUpper Then
            ' PendenzTagebuch has 18 own columns plus the shared four, 22 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' FALLID and ZNR have their usual widths.
            s = s & " FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' TBDATUM is a text date and TBBELEG VarChar(50).
            s = s & " TBDATUM " & sVarChar & "(10)" & ", TBBELEG " & sVarChar & "(50)" & ","
            ' GGSTFREI and GGSTAUFSCHUB are VarChar(50).
            s = s & " GGSTFREI " & sVarChar & "(50)" & ", GGSTAUFSCHUB " & sVarChar & "(50)" & ","
            ' VERTRAG and BEGINN are VarChar(10).
            s = s & " VERTRAG " & sVarChar & "(10)" & ", BEGINN " & sVarChar & "(10)" & ","
            ' KAUFPREIS is a double.
            s = s & " KAUFPREIS " & CDtype(Db.DbType.dbDouble) & ","
            ' MOBILIAR is a double.
            s = s & " MOBILIAR " & CDtype(Db.DbType.dbDouble) & ","
            ' HANDWERT is a double.
            s = s & " HANDWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' ART and BEFREIUNG are VarChar(20).
            s = s & " ART " & sVarChar & "(20)" & ", BEFREIUNG " & sVarChar & "(20)" & ","
            ' NOTIZ and DATSORT are the last own columns.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzDok           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzDok".ToUpper Then
            ' PendenzDok has 18 own columns plus the shared four, 22 in all. It is PenDok with
            ' BEREICH in front.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' TYP, ID and BEZ have the same widths as in PenDok.
            s = s & " TYP " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(160)" & ","
            ' NOTIZ and EINGANG are text.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", EINGANG " & sVarChar & "(10)" & ","
            ' DATIERUNG and BEWILLIGT are text dates.
            s = s & " DATIERUNG " & sVarChar & "(10)" & ", BEWILLIGT " & sVarChar & "(10)" & ","
            ' DOCPATH is VarChar(215).
            s = s & " URL " & sVarChar & "(255)" & ", DOCPATH " & sVarChar & "(215)" & ", DOCFNAME " & sVarChar & "(255)" & ","
            ' INFO1 and INFO2 are VarChar(50).
            s = s & " INFO1 " & sVarChar & "(50)" & ", INFO2 " & sVarChar & "(50)" & ","
            ' These are the usual three content columns.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is a dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzStatus           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzStatus".ToUpper Then
            ' PendenzStatus has ten own columns plus the shared four, 14 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' FALLID is VarChar(40) here.
            s = s & " FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ART is VarChar(20) and VON VarChar(10).
            s = s & " ART " & sVarChar & "(20)" & ", VON " & sVarChar & "(10)" & ","
            ' BIS is VarChar(10).
            s = s & " BIS " & sVarChar & "(10)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' JAHR and DATSORT are text.
            s = s & " JAHR " & sVarChar & "(4)" & ", DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzVern           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzVern".ToUpper Then
            ' PendenzVern has 22 own columns plus the shared four, 26 in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ID is VarChar(40) and TYP one character.
            s = s & " ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(1)" & ","
            ' BEZ and BEZ1 are VarChar(50).
            s = s & " BEZ " & sVarChar & "(50)" & ", BEZ1 " & sVarChar & "(50)" & ","
            ' The address columns have the usual widths.
            s = s & " STRASSE " & sVarChar & "(50)" & ", ORT " & sVarChar & "(30)" & ", PLZ " & sVarChar & "(15)" & ","
            ' EDATUM is a text date.
            s = s & " EDATUM " & sVarChar & "(10)" & ","
            ' VERSANDT is a date and VERSAND a flag.
            s = s & " VERSANDT " & sVarChar & "(10)" & ", VERSAND " & sVarChar & "(1)" & ","
            ' RETOURDT is a date and RETOUR a flag.
            s = s & " RETOURDT " & sVarChar & "(10)" & ", RETOUR " & sVarChar & "(1)" & ","
            ' PARZNR is VarChar(20).
            s = s & " BUCHTXT " & sVarChar & "(255)" & ", PARZNR " & sVarChar & "(20)" & ","
            ' BAUPARZ is VarChar(20) and INFORM a flag.
            s = s & " BAUPARZ " & sVarChar & "(20)" & ", INFORM " & sVarChar & "(1)" & ","
            ' AUSGANG is VarChar(20).
            s = s & " AUSGANG " & sVarChar & "(20)" & ","
            ' ANTEILNENNER is Int16.
            s = s & " ANTEILNENNER " & CDtype(Db.DbType.dbInt16) & ","
            ' ANTEILZAEHLER is Int16.
            s = s & " ANTEILZAEHLER " & CDtype(Db.DbType.dbInt16) & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen  
            ' PendenzRecht           
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "PendenzRecht".ToUpper Then
            ' PendenzRecht has 11 own columns plus the shared four, 15 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' BEREICH comes before FALLID and ZNR.
            s = s & " BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ADRESSID is VarChar(40) and TYP VarChar(20).
            s = s & " ADRESSID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(20)" & ","
            ' BEZ is VarChar(255).
            s = s & " BEZ " & sVarChar & "(255)" & ","
            ' EINGANG and ERLEDIGT are VarChar(10).
            s = s & " EINGANG " & sVarChar & "(10)" & ", ERLEDIGT " & sVarChar & "(10)" & ","
            ' AUSGANG and BUCHTXT are the last own columns.
            s = s & " AUSGANG " & sVarChar & "(20)" & ", BUCHTXT " & sVarChar & "(255)" & ","

            '----------------------------------------------------------------------------------------------------
            'Grab   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Grab".ToUpper Then
            ' Grab has 16 own columns plus the shared four, 20 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ", GRABNR " & sVarChar & "(20)" & ","
            ' GRABART and SEKTOR are VarChar(20).
            s = s & " GRABART " & sVarChar & "(20)" & ", SEKTOR " & sVarChar & "(20)" & ","
            ' REIHE is Int16.
            s = s & " REIHE " & CDtype(Db.DbType.dbInt16) & ","
            ' STATUS is VarChar(20) here and NOTIZ VarChar(255).
            s = s & " STATUS " & sVarChar & "(20)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' KOORD1 and KOORD2 are VarChar(30) here, while Parzelle uses VarChar(7).
            s = s & " KOORD1 " & sVarChar & "(30)" & ", KOORD2 " & sVarChar & "(30)" & ","
            ' KODTOP and KODBOTTOM are VarChar(100).
            s = s & " KODTOP " & sVarChar & "(100)" & ", KODBOTTOM " & sVarChar & "(100)" & ","
            ' GRABNRALT is VarChar(255) and QUADRANT VarChar(20).
            s = s & " GRABNRALT " & sVarChar & "(255)" & ", QUADRANT " & sVarChar & "(20)" & ","
            ' BESTELLTBEI is VarChar(50) and BESTELLTAM a text date.
            s = s & " BESTELLTBEI " & sVarChar & "(50)" & ", BESTELLTAM " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'GrabKonzession   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "GrabKonzession".ToUpper Then
            ' GrabKonzession has four own columns plus the shared four, eight in all. GRAB_ID is
            ' VarChar(40), the width of Grab.ID.
            s = s & " (ID " & sVarChar & "(40)" & ", GRAB_ID " & sVarChar & "(40)" & ","
            ' ZNR is VarChar(20) here, against VarChar(2) in most tables that pair FALLID with
            ' ZNR.
            s = s & " FALLID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Inkasso   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Inkasso".ToUpper Then
            ' Inkasso has 30 own columns plus the shared four, 34 in all.
            s = s & " (FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' SCHULDFORM is VarChar(2).
            s = s & " ID " & sVarChar & "(40)" & ", SCHULDFORM " & sVarChar & "(2)" & ","
            ' RECHTSFORM and SICHERHEIT are VarChar(2).
            s = s & " RECHTSFORM " & sVarChar & "(2)" & ", SICHERHEIT " & sVarChar & "(2)" & ","
            ' OBJEKT is VarChar(255).
            s = s & " OBJEKT " & sVarChar & "(255)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' ZINS is a double.
            s = s & " ZINS " & CDtype(Db.DbType.dbDouble) & ","
            ' GRUND is VarChar(255) and STATUS VarChar(2).
            s = s & " GRUND " & sVarChar & "(255)" & ", STATUS " & sVarChar & "(2)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' ARREST is VarChar(2) and ARRESTOBJ VarChar(255).
            s = s & " ARREST " & sVarChar & "(2)" & ", ARRESTOBJ " & sVarChar & "(255)" & ","
            ' ARRESTGRUND is VarChar(255).
            s = s & " ARRESTGRUND " & sVarChar & "(255)" & ","
            ' BAPLZ is VarChar(5), while PLZ and PLZ2 in this table are VarChar(15).
            s = s & " BAPLZ " & sVarChar & "(5)" & ", BAORT " & sVarChar & "(30)" & ","
            ' NAME and ZUSATZ are VarChar(50).
            s = s & " NAME " & sVarChar & "(50)" & ", ZUSATZ " & sVarChar & "(50)" & ","
            ' STRASSE and PLZ have the usual widths.
            s = s & " STRASSE " & sVarChar & "(50)" & ", PLZ " & sVarChar & "(15)" & ","
            ' HRNR is VarChar(50) and ADRESSID VarChar(40).
            s = s & " ORT " & sVarChar & "(30)" & ", HRNR " & sVarChar & "(50)" & ", ADRESSID " & sVarChar & "(40)" & ","
            ' NAME2 and STRASSE2 mirror NAME and STRASSE.
            s = s & " NAME2 " & sVarChar & "(50)" & ", STRASSE2 " & sVarChar & "(50)" & ","
            ' PLZ2 and ORT2 are the last own columns.
            s = s & " PLZ2 " & sVarChar & "(15)" & ", ORT2 " & sVarChar & "(30)" & ","

            '----------------------------------------------------------------------------------------------------
            'InkassoPos   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InkassoPos".ToUpper Then
            ' InkassoPos has 11 own columns plus the shared four, 15 in all.
            s = s & " (FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ", BEREICH " & sVarChar & "(20)" & ","
            ' FOLGE is VarChar(2).
            s = s & " ID " & sVarChar & "(40)" & ", FOLGE " & sVarChar & "(2)" & ","
            ' BEZ is VarChar(50).
            s = s & " BEZ " & sVarChar & "(50)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' REFERENZ is VarChar(50) and RV VarChar(2).
            s = s & " REFERENZ " & sVarChar & "(50)" & ", RV " & sVarChar & "(2)" & ","

            '----------------------------------------------------------------------------------------------------
            'sozialhilfe / sh_Dossier  
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "sh_Dossier".ToUpper Then
            ' sh_Dossier ends up with 34 own columns plus the shared 4, 38 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' DOSSIERNR (Int32) and VERSION (Int16) recur with the same types in sh_Personen,
            ' sh_Einkommen, sh_Bedarf, sh_Massnahme and sh_FibuImport, so a change to either type
            ' applies to all of them.
            s = s & " DOSSIERNR " & CDtype(Db.DbType.dbInt32) & ","
            ' VERSION is Int16.
            s = s & " VERSION " & CDtype(Db.DbType.dbInt16) & ","
            ' BEREICH, FALLID and ZNR have their usual widths.
            s = s & " BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' DDATEXP is a text date.
            s = s & " JAHR " & sVarChar & "(4)" & ", DDATEXP " & sVarChar & "(10)" & ","
            ' GEMEINDE_ID is Int32, as in v_plz.
            s = s & " GEMEINDE_ID " & CDtype(Db.DbType.dbInt32) & ","
            ' SLT_ID is Int32, the same type as sh_v_sozialleistungstraeger.ID.
            s = s & " SLT_ID " & CDtype(Db.DbType.dbInt32) & ","
            ' LEISTUNGSART and ANTRAGSART are VarChar(2).
            s = s & " LEISTUNGSART " & sVarChar & "(2)" & ", ANTRAGSART " & sVarChar & "(2)" & ","
            ' FRUEHER_UNTERSTUETZT is a flag.
            s = s & " FRUEHER_UNTERSTUETZT " & sVarChar & "(1)" & ","
            ' DAUER_UNTERSTUETZUNG is Int16.
            s = s & " DAUER_UNTERSTUETZUNG " & CDtype(Db.DbType.dbInt16) & ","
            ' WOHNSITUATION and WOHNZIMMER are VarChar(3).
            s = s & " WOHNSITUATION " & sVarChar & "(3)" & ", WOHNZIMMER " & sVarChar & "(3)" & ","
            ' WOHNKOSTEN is a double.
            s = s & " WOHNKOSTEN " & CDtype(Db.DbType.dbDouble) & ","
            ' PFLEGEFAELLE_HH is Int16.
            s = s & " PFLEGEFAELLE_HH " & CDtype(Db.DbType.dbInt16) & ","
            ' PFLEGER_CD is VarChar(3).
            s = s & " PFLEGER_CD " & sVarChar & "(3)" & ","
            ' PERSONEN_HH is Int16.
            s = s & " PERSONEN_HH " & CDtype(Db.DbType.dbInt16) & ","
            ' PERSONEN_UE is Int16.
            s = s & " PERSONEN_UE " & CDtype(Db.DbType.dbInt16) & ","
            ' VERMOEGENSFREIBETRAG and WOHNEIGENTUM are flags.
            s = s & " VERMOEGENSFREIBETRAG " & sVarChar & "(1)" & ", WOHNEIGENTUM " & sVarChar & "(1)" & ","
            ' GUTHABEN_PK, UEBERBRUECKUNG and B_BER_SKOS_2005 are flags.
            s = s & " GUTHABEN_PK " & sVarChar & "(1)" & ", UEBERBRUECKUNG " & sVarChar & "(1)" & ", B_BER_SKOS_2005 " & sVarChar & "(1)" & ","
            ' BEENDIGUNGSGRUND is VarChar(3) and DAT_ABGESCHLOSSEN a text date.
            s = s & " BEENDIGUNGSGRUND " & sVarChar & "(3)" & ", DAT_ABGESCHLOSSEN " & sVarChar & "(10)" & ","
            ' SEDEX_MESSAGEID is VarChar(40) and SEDEX_LASTDATUM a text date.
            s = s & " SEDEX_MESSAGEID " & sVarChar & "(40)" & ", SEDEX_LASTDATUM " & sVarChar & "(10)" & ","
            ' This line begins four UE_MONATS doubles.
            s = s & " UE_MONATS_ERWERBSEINKOMMEN " & CDtype(Db.DbType.dbDouble) & ","
            ' UE_MONATS_SOZIALVERSLEISTUNGEN is a double.
            s = s & " UE_MONATS_SOZIALVERSLEISTUNGEN " & CDtype(Db.DbType.dbDouble) & ","
            ' UE_MONATS_LEISTUNGENBEDARF is a double.
            s = s & " UE_MONATS_LEISTUNGENBEDARF " & CDtype(Db.DbType.dbDouble) & ","
            ' UE_MONATS_ZUSATZEINKOMMEN is a double.
            s = s & " UE_MONATS_ZUSATZEINKOMMEN " & CDtype(Db.DbType.dbDouble) & ","
            '------------------------------------------------
        ElseIf strTableName.ToUpper = "sh_Personen".ToUpper Then
            ' sh_Personen ends up with 41 own columns plus the shared 4, 45 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' DOSSIERNR is Int32.
            s = s & " DOSSIERNR " & CDtype(Db.DbType.dbInt32) & ","
            ' VERSION is Int16.
            s = s & " VERSION " & CDtype(Db.DbType.dbInt16) & ","
            ' PERSON_NR is Int16.
            s = s & " PERSON_NR " & CDtype(Db.DbType.dbInt16) & ","
            ' ADRESSID is VarChar(40) and PERSON_TYP VarChar(2).
            s = s & " ADRESSID " & sVarChar & "(40)" & ", PERSON_TYP " & sVarChar & "(2)" & ","
            ' ZVR_PLZ_ID, UST_PLZ_ID and AUF_PLZ_ID are all VarChar(10).
            s = s & " ZVR_PLZ_ID " & sVarChar & "(10)" & ", UST_PLZ_ID " & sVarChar & "(10)" & ", AUF_PLZ_ID " & sVarChar & "(10)" & ","
            ' IV_EINGLIEDERUNG is a flag.
            s = s & " IV_EINGLIEDERUNG " & sVarChar & "(1)" & ","
            ' BETRAG_MIETANTEIL is a double.
            s = s & " BETRAG_MIETANTEIL " & CDtype(Db.DbType.dbDouble) & ","
            ' KK_Grund is emitted in mixed case. KK_NAME is VarChar(64).
            s = s & " KK_Grund " & sVarChar & "(1)" & ", KK_ZUSATZ " & sVarChar & "(1)" & ", KK_NAME " & sVarChar & "(64)" & ","
            ' KK_PRM is a double.
            s = s & " KK_PRM " & CDtype(Db.DbType.dbDouble) & ","
            ' KK_ZUSCHUSS is a flag.
            s = s & " KK_ZUSCHUSS " & sVarChar & "(1)" & ","
            ' KK_PRMZUSCHUSS is a double.
            s = s & " KK_PRMZUSCHUSS " & CDtype(Db.DbType.dbDouble) & ","
            ' The trailing ", " after BESCHAEFTIGUNGSGRAD and TEILZEITGRUND adds only whitespace.
            s = s & " ERWERBSSITUATION " & sVarChar & "(3)" & ", BESCHAEFTIGUNGSGRAD " & sVarChar & "(3)" & ", "
            ' TEILZEITGRUND is VarChar(3).
            s = s & " TEILZEITGRUND " & sVarChar & "(3)" & ", "
            ' ARBEITSZEIT is the only dbSingle column in the sh tables; all the amounts next to it
            ' use dbDouble.
            s = s & " ARBEITSZEIT " & CDtype(Db.DbType.dbSingle) & ","
            ' ARBEIT_UNREGELMAESSIG is a flag.
            s = s & " ARBEIT_UNREGELMAESSIG " & sVarChar & "(1)" & ","
            ' STEMPELBEGINN and AUSGESTEUERT_AB are text dates.
            s = s & " STEMPELBEGINN " & sVarChar & "(10)" & ", AUSGESTEUERT " & sVarChar & "(1)" & ", AUSGESTEUERT_AB " & sVarChar & "(10)" & ","
            ' BERUF_ERLERNT and BERUF_AKTUELL are VarChar(20).
            s = s & " BERUF_ERLERNT " & sVarChar & "(20)" & ", BERUF_AKTUELL " & sVarChar & "(20)" & ","
            ' BRANCHE and ARBEITSLOS3J are VarChar(20).
            s = s & " BRANCHE " & sVarChar & "(20)" & ", ARBEITSLOS3J " & sVarChar & "(20)" & ","
            ' AUSBILDUNG is VarChar(20) and AUSBILD_ABG a flag.
            s = s & " AUSBILDUNG " & sVarChar & "(20)" & ", AUSBILD_ABG " & sVarChar & "(1)" & ","
            ' AUSBILD_ABGEBR is VarChar(20).
            s = s & " AUSBILD_ABGEBR " & sVarChar & "(20)" & ","
            ' HILFLOSIGKEITSGRAD and INVALIDITAETSGRAD are VarChar(3).
            s = s & " HILFLOSIGKEITSGRAD " & sVarChar & "(3)" & ", INVALIDITAETSGRAD " & sVarChar & "(3)" & ","
            ' VERWANDTSCHAFTSGRAD is VarChar(3) and DAT_ERSTE_ZAHLUNG a text date.
            s = s & " VERWANDTSCHAFTSGRAD " & sVarChar & "(3)" & ", DAT_ERSTE_ZAHLUNG " & sVarChar & "(10)" & ","
            ' BETRAG_ZUGESPROCHEN is a double.
            s = s & " BETRAG_ZUGESPROCHEN " & CDtype(Db.DbType.dbDouble) & ","
            ' BETRAG_TOT_AUSZAHLUNGEN is a double.
            s = s & " BETRAG_TOT_AUSZAHLUNGEN " & CDtype(Db.DbType.dbDouble) & ","
            ' BEZUG_STICHTAG is a flag and DAT_LETZTE_ZAHLUNG a text date.
            s = s & " BEZUG_STICHTAG " & sVarChar & "(1)" & ", DAT_LETZTE_ZAHLUNG " & sVarChar & "(10)" & ","
            ' B_SEPERATE_UNTERSTUETZUNG is the last own column.
            s = s & " B_SEPERATE_UNTERSTUETZUNG " & sVarChar & "(1)" & ","
            '------------------------------------------------
        ElseIf strTableName.ToUpper = "sh_Einkommen".ToUpper Then
            ' sh_Einkommen has ten own columns plus the shared four, 14 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' DOSSIERNR is Int32.
            s = s & " DOSSIERNR " & CDtype(Db.DbType.dbInt32) & ","
            ' VERSION is Int16.
            s = s & " VERSION " & CDtype(Db.DbType.dbInt16) & ","
            ' ADRESSID and PERSON_TYP have the same widths as in sh_Personen.
            s = s & " ADRESSID " & sVarChar & "(40)" & ", PERSON_TYP " & sVarChar & "(2)" & ","
            ' GRUPPE is VarChar(2) and EINKOMMEN_ID VarChar(3).
            s = s & " GRUPPE " & sVarChar & "(2)" & ", EINKOMMEN_ID " & sVarChar & "(3)" & ","
            ' MASSNAHME_GRUND_ID is VarChar(3) and STATUS a flag.
            s = s & " MASSNAHME_GRUND_ID " & sVarChar & "(3)" & ", STATUS " & sVarChar & "(1)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            '------------------------------------------------
        ElseIf strTableName.ToUpper = "sh_Bedarf".ToUpper Then
            ' sh_Bedarf has seven own columns plus the shared four, 11 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' DOSSIERNR is Int32.
            s = s & " DOSSIERNR " & CDtype(Db.DbType.dbInt32) & ","
            ' VERSION is Int16.
            s = s & " VERSION " & CDtype(Db.DbType.dbInt16) & ","
            ' GRUPPE is VarChar(2) and BEDARFSART_ID VarChar(3).
            s = s & " GRUPPE " & sVarChar & "(2)" & ", BEDARFSART_ID " & sVarChar & "(3)" & ","
            ' STATUS is a flag.
            s = s & " STATUS " & sVarChar & "(1)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
        ElseIf strTableName.ToUpper = "sh_Massnahme".ToUpper Then
            ' sh_Massnahme has six own columns plus the shared four, ten in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' DOSSIERNR is Int32.
            s = s & " DOSSIERNR " & CDtype(Db.DbType.dbInt32) & ","
            ' VERSION is Int16.
            s = s & " VERSION " & CDtype(Db.DbType.dbInt16) & ","
            ' MASSNAHME_ID is VarChar(3), and GRUPPE is VarChar(20) here.
            s = s & " MASSNAHME_ID " & sVarChar & "(3)" & ", GRUPPE " & sVarChar & "(20)" & ","
            ' KOMMENTAR is VarChar(128).
            s = s & " KOMMENTAR " & sVarChar & "(128)" & ","

        ElseIf strTableName.ToUpper = "sh_FibuImport".ToUpper Then
            '------------------------------------------------
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' DOSSIER_ID is VarChar(40), the width of sh_Dossier.ID, and it comes next to the
            ' numeric DOSSIERNR.
            s = s & " DOSSIER_ID " & sVarChar & "(40)" & ","
            ' DOSSIERNR is Int32. sh_FibuImport ends up with 26 own columns plus the shared 4, 30
            ' in all.
            s = s & " DOSSIERNR " & CDtype(Db.DbType.dbInt32) & ","
            ' VERSION is Int16.
            s = s & " VERSION " & CDtype(Db.DbType.dbInt16) & ","

            ' BEREICH, FALLID and ZNR have their usual widths.
            s = s & " BEREICH " & sVarChar & "(20)" & ", FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' ADRESSID is VarChar(40) and TYP VarChar(2).
            s = s & " ADRESSID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(2)" & ","
            ' KLIENTENKONTO_FREMD is VarChar(50).
            s = s & " KONTO " & sVarChar & "(20)" & ", KLIENTENKONTO_FREMD " & sVarChar & "(50)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' MWST is a double.
            s = s & " MWST " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHDT and DATSORT are text dates.
            s = s & " BUCHDT " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' JAHR and MONAT are text.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' BUCHTXT and BELEG have the same widths as in FibuBuchung.
            s = s & " BUCHTXT " & sVarChar & "(255)" & ", BELEG " & sVarChar & "(20)" & ","
            ' DDATIMP is a text date.
            s = s & " DDATIMP " & sVarChar & "(10)" & ","
            ' KTR and KOST are VarChar(20).
            s = s & " KTR " & sVarChar & "(20)" & ", KOST " & sVarChar & "(20)" & ","
            ' BELEGDT is a text date and RECHNR VarChar(20).
            s = s & " BELEGDT " & sVarChar & "(10)" & ", RECHNR " & sVarChar & "(20)" & ","
            ' FIBU_ID is VarChar(40), the width of FibuBuchung.ID.
            s = s & " VERBUCHT " & sVarChar & "(1)" & ", FIBU_ID " & sVarChar & "(40)" & ","
            '----------------------------------------------
        ElseIf strTableName.ToUpper = "sh_v_sozialleistungstraeger".ToUpper Then
            ' ID is Int32, and KANTON and KANTON_ID follow the same pairing as in v_gemeinde.
            s = s & " (ID " & CDtype(Db.DbType.dbInt32) & ","
            ' sh_v_sozialleistungstraeger has four own columns plus the shared four, eight in all.
            s = s & " BEZ " & sVarChar & "(255)" & ", KANTON " & sVarChar & "(5)" & ","
            ' KANTON_ID is Int32.
            s = s & " KANTON_ID " & CDtype(Db.DbType.dbInt32) & ","
        ElseIf strTableName.ToUpper = "sh_v_branche".ToUpper Then
            ' ID is VarChar(10) here and in sh_v_beruf, while sh_v_sozialleistungstraeger uses
            ' Int32.
            s = s & " (ID " & sVarChar & "(10)" & ","
            ' ALPHA_CODE is VarChar(4).
            s = s & " BEZ " & sVarChar & "(255)" & ", ALPHA_CODE " & sVarChar & "(4)" & ","
            ' SORT_REIHENFOLGE is VarChar(4) text.
            s = s & " SORT_REIHENFOLGE " & sVarChar & "(4)" & ","
        ElseIf strTableName.ToUpper = "sh_v_beruf".ToUpper Then
            ' sh_v_beruf has three own columns plus the shared four, seven in all.
            s = s & " (ID " & sVarChar & "(10)" & ", GESCHLECHT " & sVarChar & "(1)" & ","
            ' BEZ is VarChar(255).
            s = s & " BEZ " & sVarChar & "(255)" & ","

            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'Inventar         
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Inventar".ToUpper Then
            ' ZNR is VarChar(3) here, as in the other Inventar tables and in Portal_Handbuch,
            ' against VarChar(2) in the case tables.
            s = s & " (ID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(3)" & ", BEZ " & sVarChar & "(50)" & ","
            ' Inventar ends up with 42 own columns plus the shared 4, 46 in all.
            s = s & " GRUPPE " & sVarChar & "(20)" & ", STANDORT " & sVarChar & "(50)" & ","
            ' The trailing ", " adds only whitespace. EINGANG and ABGANG are text dates.
            s = s & " EINGANG " & sVarChar & "(10)" & ", ABGANG " & sVarChar & "(10)" & ", "
            ' AWERT begins the value doubles.
            s = s & " AWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' WWERT is a double.
            s = s & " WWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' VWERT is a double.
            s = s & " VWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' RWERT is a double.
            s = s & " RWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' BEITRAG is a double.
            s = s & " BEITRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' Every value column from AWERT to INSTALLATION is dbDouble, so amounts are stored as
            ' floating point, not as a fixed-point type.
            s = s & " INSTALLATION " & CDtype(Db.DbType.dbDouble) & ","
            ' VERS and VERSNR are VarChar(30).
            s = s & " VERS " & sVarChar & "(30)" & ", VERSNR " & sVarChar & "(30)" & ","
            ' KLASSE is VarChar(20), the width of InventarKlasse.ID.
            s = s & " KLASSE " & sVarChar & "(20)" & ", KOST " & sVarChar & "(20)" & ","
            ' KATEGORIE is VarChar(20).
            s = s & " KATEGORIE " & sVarChar & "(20)" & ","
            ' TYP is VarChar(2) and BPER VarChar(10).
            s = s & " TYP " & sVarChar & "(2)" & ", BPER " & sVarChar & "(10)" & ","
            ' BWERT is a double.
            s = s & " BWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' SALDO is VarChar(2) here, while SALDO is a double elsewhere.
            s = s & " SALDO " & sVarChar & "(2)" & ", APER " & sVarChar & "(10)" & ","
            ' GRDM2 is a double.
            s = s & " GRDM2 " & CDtype(Db.DbType.dbDouble) & ","
            ' GRDWERT is a double.
            s = s & " GRDWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' GRDPREIS is a double.
            s = s & " GRDPREIS " & CDtype(Db.DbType.dbDouble) & ","
            ' LIEFERANT is VarChar(40).
            s = s & " KONTO " & sVarChar & "(20)" & ", LIEFERANT " & sVarChar & "(40)" & ","
            ' MENGE is a double.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' ME is VarChar(10).
            s = s & " ME " & sVarChar & "(10)" & ","
            ' PREIS is a double.
            s = s & " PREIS " & CDtype(Db.DbType.dbDouble) & ","
            ' RWBERECHNUNG is VarChar(2).
            s = s & " DATSORT " & sVarChar & "(10)" & ", RWBERECHNUNG " & sVarChar & "(2)" & ","
            ' GEBID is VarChar(40) and GEBNR VarChar(20).
            s = s & " GEBID " & sVarChar & "(40)" & ", GEBNR " & sVarChar & "(20)" & ","
            ' PARZNR is VarChar(20).
            s = s & " PARZNR " & sVarChar & "(20)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' HAUPTGRUPPE is VarChar(20) and ABGJAHR VarChar(4).
            s = s & " HAUPTGRUPPE " & sVarChar & "(20)" & ", ABGJAHR " & sVarChar & "(4)" & ","
            ' REFANLAGE and REFZNR have the widths of ID and ZNR in this table.
            s = s & " REFANLAGE " & sVarChar & "(20)" & ", REFZNR " & sVarChar & "(3)" & ","
            ' InventarID is VarChar(40) and the last own column.
            s = s & " InventarID " & sVarChar & "(40)" & ","
            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'InventarKlasse         
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InventarKlasse".ToUpper Then
            ' InventarKlasse has 16 own columns plus the shared four, 20 in all.
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(100)" & ","
            ' AART is VarChar(2).
            s = s & " AART " & sVarChar & "(2)" & ", KATEGORIE " & sVarChar & "(20)" & ","
            ' NDAUER is a double.
            s = s & " NDAUER " & CDtype(Db.DbType.dbDouble) & ","
            ' NDAUERHRM2 is Int32.
            s = s & " NDAUERHRM2 " & CDtype(Db.DbType.dbInt32) & ","
            ' FSATZ is a double.
            s = s & " FSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' KSATZ is a double.
            s = s & " KSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' ZSATZ is a double.
            s = s & " ZSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' KONTO1 to KONTO5 are VarChar(20).
            s = s & " KONTO1 " & sVarChar & "(20)" & ", KONTO2 " & sVarChar & "(20)" & ","
            ' KONTO3 and KONTO4 continue the run.
            s = s & " KONTO3 " & sVarChar & "(20)" & ", KONTO4 " & sVarChar & "(20)" & ","
            ' RWUNTERNULL and ZINSMETHODE are single-character flags. NDAUER is a double, whereas
            ' NDAUERHRM2 is Int32.
            s = s & " KONTO5 " & sVarChar & "(20)" & ", RWUNTERNULL " & sVarChar & "(1)" & ","
            ' ZINSMETHODE is the last own column.
            s = s & " ZINSMETHODE " & sVarChar & "(1)" & ","

            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'InventarBuch         
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InventarBuch".ToUpper Then
            ' InventarBuch has 21 own columns plus the shared four, 25 in all. ANLAGE is
            ' VarChar(20).
            s = s & " (ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(2)" & ", ANLAGE " & sVarChar & "(20)" & ","
            ' ZNR is VarChar(3), matching Inventar.ZNR.
            s = s & " ZNR " & sVarChar & "(3)" & ", KONTO " & sVarChar & "(20)" & ", HKTO " & sVarChar & "(20)" & ","
            ' RECHNR is VarChar(20) and ADRESSID VarChar(40).
            s = s & " RECHNR " & sVarChar & "(20)" & ", ADRESSID " & sVarChar & "(40)" & ","
            ' KTR and KOST are VarChar(20).
            s = s & " KTR " & sVarChar & "(20)" & ", KOST " & sVarChar & "(20)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' MWST is a double.
            s = s & " MWST " & CDtype(Db.DbType.dbDouble) & ","
            ' VERBUCHT is a flag.
            s = s & " VERBUCHT " & sVarChar & "(1)" & ","
            ' BELEGDT and BUCHDT are text dates.
            s = s & " BELEGDT " & sVarChar & "(10)" & ", BUCHDT " & sVarChar & "(10)" & ","
            ' TAXID is VarChar(20) and BUCHTXT VarChar(255).
            s = s & " TAXID " & sVarChar & "(20)" & ", BUCHTXT " & sVarChar & "(255)" & ","
            ' BELEG, DATSORT and JAHR have their usual widths.
            s = s & " BELEG " & sVarChar & "(20)" & ", DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ","
            ' REFID is VarChar(40).
            s = s & " REFID " & sVarChar & "(40)" & ","

            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'InventarBuchHistory         
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InventarBuchHistory".ToUpper Then
            ' InventarBuchHistory has nine own columns plus the shared four, 13 in all. KENNUNG is
            ' VarChar(20) here.
            s = s & " (ID " & sVarChar & "(40)" & ", KENNUNG " & sVarChar & "(20)" & ","
            ' ANLAGE and ZNR have the same widths as in InventarBuch.
            s = s & " ANLAGE " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(3)" & ","
            ' TYP is VarChar(2).
            s = s & " JAHR " & sVarChar & "(4)" & ", TYP " & sVarChar & "(2)" & ", KONTO " & sVarChar & "(20)" & ", HKTO " & sVarChar & "(20)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'InventarHist         
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InventarHist".ToUpper Then
            ' InventarHist has 13 own columns plus the shared four, 17 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", ANLAGE " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(3)" & ","
            ' TYP is VarChar(20) here.
            s = s & " TYP " & sVarChar & "(20)" & ", RECHNR " & sVarChar & "(20)" & ", BELEG " & sVarChar & "(20)" & ","
            ' KONTO is VarChar(20).
            s = s & " KONTO " & sVarChar & "(20)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' KREDITOR is VarChar(40).
            s = s & " DATUM " & sVarChar & "(10)" & ", NOTIZ " & sVarChar & "(255)" & ", KREDITOR " & sVarChar & "(40)" & ","
            ' JAHR and DATSORT are the last own columns.
            s = s & " JAHR " & sVarChar & "(4)" & ", DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'InventarWert         
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InventarWert".ToUpper Then
            ' InventarWert has nine own columns plus the shared four, 13 in all.
            s = s & " (ID " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(3)" & ", JAHR " & sVarChar & "(4)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHZU is a double.
            s = s & " BUCHZU " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHAB is a double.
            s = s & " BUCHAB " & CDtype(Db.DbType.dbDouble) & ","
            ' BUCHWERT is a double.
            s = s & " BUCHWERT " & CDtype(Db.DbType.dbDouble) & ","
            ' The trailing ", " adds only whitespace.
            s = s & " DATUM " & sVarChar & "(10)" & ", "
            ' DATSORT is the last own column.
            s = s & " DATSORT " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Anlagenverwaltung
            'InventarDok
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "InventarDok".ToUpper Then
            ' InventarDok has 17 own columns plus the shared four, 21 in all. ANLAGE and ZNR lead
            ' the list.
            s = s & " (ANLAGE " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(3)" & ","
            ' TYP, ID and BEZ have the same widths as in AdresseDok.
            s = s & " TYP " & sVarChar & "(20)" & ", ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(160)" & ","
            ' NOTIZ and EINGANG are text.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", EINGANG " & sVarChar & "(10)" & ","
            ' DATIERUNG and BEWILLIGT are text dates.
            s = s & " DATIERUNG " & sVarChar & "(10)" & ", BEWILLIGT " & sVarChar & "(10)" & ","
            ' DOCPATH is VarChar(215).
            s = s & " URL " & sVarChar & "(255)" & ", DOCPATH " & sVarChar & "(215)" & ", DOCFNAME " & sVarChar & "(255)" & ","
            ' INFO1 and INFO2 are VarChar(50).
            s = s & " INFO1 " & sVarChar & "(50)" & ", INFO2 " & sVarChar & "(50)" & ","
            ' These are the usual three content columns.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is a dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","

            '----------------------------------------------------------------------------------------------------
            'Finanzbuchhaltung
            'FibuBuchung
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "FibuBuchung".ToUpper Then
            ' FibuBuchung has 27 own columns plus the shared four, 31 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", TYP " & sVarChar & "(2)" & ","
            ' HKTO is VarChar(20).
            s = s & " KONTO " & sVarChar & "(20)" & ", HKTO " & sVarChar & "(20)" & ","
            ' RECHNR is VarChar(20) and ADRESSID VarChar(40).
            s = s & " RECHNR " & sVarChar & "(20)" & ", ADRESSID " & sVarChar & "(40)" & ","
            ' KTR and KOST are VarChar(20).
            s = s & " KTR " & sVarChar & "(20)" & ", KOST " & sVarChar & "(20)" & ","
            ' BETRAG is a double.
            s = s & " BETRAG " & CDtype(Db.DbType.dbDouble) & ","
            ' MWST is a double.
            s = s & " MWST " & CDtype(Db.DbType.dbDouble) & ","
            ' MENGE is dbSingle here, while MENGE in Buchung, Faktura, Stunden and Inventar is
            ' dbDouble.
            s = s & " MENGE " & CDtype(Db.DbType.dbSingle) & ","
            ' VERBUCHT is a flag.
            s = s & " VERBUCHT " & sVarChar & "(1)" & ","
            ' BELEGDT and BUCHDT are text dates.
            s = s & " BELEGDT " & sVarChar & "(10)" & ", BUCHDT " & sVarChar & "(10)" & ","
            ' TAXID and BUCHTXT have the same widths as in Buchung.
            s = s & " TAXID " & sVarChar & "(20)" & ", BUCHTXT " & sVarChar & "(255)" & ","
            ' BELEG, DATSORT and JAHR have their usual widths.
            s = s & " BELEG " & sVarChar & "(20)" & ", DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ","
            ' DOSSIER_ID is VarChar(40), as in sh_FibuImport.
            s = s & " MONAT " & sVarChar & "(2)" & ", REFID " & sVarChar & "(40)" & ", DOSSIER_ID " & sVarChar & "(40)" & ","
            ' GEBEREICH, GENR and GEZNR have the same widths as in Stunden.
            s = s & " GEBEREICH " & sVarChar & "(20)" & ", GENR " & sVarChar & "(40)" & ", GEZNR " & sVarChar & "(2)" & ","
            ' GEBID and BUDGET_ID are VarChar(40).
            s = s & " GEBID " & sVarChar & "(40)" & ", BUDGET_ID " & sVarChar & "(40)" & ","

            '----------------------------------------------------------------------------------------------------
            'Cockpit/Kennzahlen    
            'cfCockpitZeile   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "cfCockpitZeile".ToUpper Then
            ' cfCockpitZeile has nine own columns plus the shared four, 13 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ","
            ' CKARTE is VarChar(20) and Z1S1 VarChar(10).
            s = s & " CKARTE " & sVarChar & "(20)" & ", Z1S1 " & sVarChar & "(10)" & ","
            ' REFCODE is VarChar(255).
            s = s & " ME " & sVarChar & "(10)" & ", REFCODE " & sVarChar & "(255)" & ","
            ' ART and NOPRINT are flags.
            s = s & " ART " & sVarChar & "(1)" & ", NOPRINT " & sVarChar & "(1)" & ","
            ' BERECHNUNG is a memo.
            s = s & " BERECHNUNG " & CDtype(Db.DbType.dbMemo) & ","
            '----------------------------------------------------------------------------------------------------
            'Cockpit/Kennzahlen    
            'cfCockpitData   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "cfCockpitData".ToUpper Then
            ' cfCockpitData has 20 own columns plus the shared four, 24 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", JAHR " & sVarChar & "(4)" & ","
            ' CINDIKATOR is VarChar(40).
            s = s & " CKARTE " & sVarChar & "(20)" & ", CINDIKATOR " & sVarChar & "(40)" & ","
            ' ME is VarChar(10).
            s = s & " ME " & sVarChar & "(10)" & ","
            ' SOLL is a double.
            s = s & " SOLL " & CDtype(Db.DbType.dbDouble) & ","
            ' IST is a double.
            s = s & " IST " & CDtype(Db.DbType.dbDouble) & ","
            ' Zero-padded like the MONAT columns in SollStd, giving MONAT01 ... MONAT12.
            For Monat = 1 To 12
                ' Monat = 3 gives " MONAT03 ".
                s = s & " MONAT" & Monat.ToString.PadLeft(2, "0"c) & " " & CDtype(Db.DbType.dbDouble) & ","
            Next
            ' GEMEINDE is VarChar(20).
            s = s & " GEMEINDE " & sVarChar & "(20)" & ","

            '----------------------------------------------------------------------------------------------------
            'Cockpit/Kennzahlen    
            'cfBenchmarkStd   
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "cfBenchmarkStd".ToUpper Then
            ' ID is Int32 here, unlike the VarChar IDs of cfCockpitZeile and cfCockpitData.
            s = s & " (ID " & CDtype(Db.DbType.dbInt32) & ","
            ' cfBenchmarkStd has six own columns plus the shared four, ten in all.
            s = s & " ACCOUNT " & sVarChar & "(20)" & ", JAHR " & sVarChar & "(4)" & ","
            ' KORE is VarChar(20) here.
            s = s & " KORE " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' STUNDEN is a double.
            s = s & " STUNDEN " & CDtype(Db.DbType.dbDouble) & ","

            '----------------------------------------------------------------------------------------------------
            'Organisation
            'Org_Organe             
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Org_Organe".ToUpper Then
            ' Org_Organe has six own columns plus the shared four, ten in all.
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(100)" & ","
            ' SORT is VarChar(2).
            s = s & " GRUPPE " & sVarChar & "(20)" & ", SORT " & sVarChar & "(2)" & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
            'Organisation
            'Org_Rollen             
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Org_Rollen".ToUpper Then
            ' Org_Rollen has five own columns plus the shared four, nine in all.
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' SORT is VarChar(2).
            s = s & " SORT " & sVarChar & "(2)" & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' ANSATZ2 is a double.
            s = s & " ANSATZ2 " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'Organisation
            'Org_RolleAnsatz             
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Org_RolleAnsatz".ToUpper Then
            ' Org_RolleAnsatz has six own columns plus the shared four, ten in all. ROLLE is
            ' VarChar(20).
            s = s & " (ID " & sVarChar & "(40)" & ", ROLLE " & sVarChar & "(20)" & ","
            ' This is the usual text date pair.
            s = s & " DATUM " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' ANSATZ is a double.
            s = s & " ANSATZ " & CDtype(Db.DbType.dbDouble) & ","
            ' ANSATZ2 is a double.
            s = s & " ANSATZ2 " & CDtype(Db.DbType.dbDouble) & ","
            '----------------------------------------------------------------------------------------------------
            'Organisation
            'Org_Mitglieder             
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Org_Mitglieder".ToUpper Then
            ' ORGAN and ROLLE are VarChar(20), the widths of Org_Organe.ID and Org_Rollen.ID.
            ' PERSON is VarChar(40).
            s = s & " (ORGAN " & sVarChar & "(20)" & ", ROLLE " & sVarChar & "(20)" & ","
            ' FUNKTION is VarChar(50). Org_Mitglieder has nine own columns plus the shared four,
            ' 13 in all.
            s = s & " PERSON " & sVarChar & "(40)" & ", FUNKTION " & sVarChar & "(50)" & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' ANSATZ1 is a double.
            s = s & " ANSATZ1 " & CDtype(Db.DbType.dbDouble) & ","
            ' ANSATZ2 is a double.
            s = s & " ANSATZ2 " & CDtype(Db.DbType.dbDouble) & ","
            ' INTERN is Int16.
            s = s & " INTERN " & CDtype(Db.DbType.dbInt16) & ","

            '----------------------------------------------------------------------------------------------------
            'Organisation
            'Sitzungen             
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Sitzungen".ToUpper Then
            ' Sitzungen has 13 own columns plus the shared four, 17 in all. ORGAN is VarChar(20).
            s = s & " (ID " & sVarChar & "(40)" & ", ORGAN " & sVarChar & "(20)" & ","
            ' KATEGORIE is VarChar(20).
            s = s & " DATUM " & sVarChar & "(10)" & ", KATEGORIE " & sVarChar & "(20)" & ","
            ' VON and BIS are VarChar(5).
            s = s & " VON " & sVarChar & "(5)" & ", BIS " & sVarChar & "(5)" & ", ORT " & sVarChar & "(30)" & ","
            ' NOTIZ, DATSORT and JAHR have their usual widths.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", DATSORT " & sVarChar & "(10)" & ", JAHR " & sVarChar & "(4)" & ","
            ' MENGE1 is a double.
            s = s & " MENGE1 " & CDtype(Db.DbType.dbDouble) & ","
            ' MENGE2 is a double.
            s = s & " MENGE2 " & CDtype(Db.DbType.dbDouble) & ","
            ' VERBUCHT is a flag.
            s = s & " VERBUCHT " & sVarChar & "(1)" & ","

            '----------------------------------------------------------------------------------------------------
            'Organisation
            'SitzTeilnehmer             
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "SitzTeilnehmer".ToUpper Then
            ' SitzTeilnehmer has 11 own columns plus the shared four, 15 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", PERSON " & sVarChar & "(40)" & ","
            ' VON and BIS are VarChar(5).
            s = s & " VON " & sVarChar & "(5)" & ", BIS " & sVarChar & "(5)" & ","
            ' ANSATZ1 is a double.
            s = s & " ANSATZ1 " & CDtype(Db.DbType.dbDouble) & ","
            ' ANSATZ2 is a double.
            s = s & " ANSATZ2 " & CDtype(Db.DbType.dbDouble) & ","
            ' MENGE1 is a double.
            s = s & " MENGE1 " & CDtype(Db.DbType.dbDouble) & ","
            ' MENGE2 is a double.
            s = s & " MENGE2 " & CDtype(Db.DbType.dbDouble) & ","
            ' ANWESEND is Int16, while VERBUCHT is a single character.
            s = s & " ANWESEND " & CDtype(Db.DbType.dbInt16) & ","
            ' NOTIZ and VERBUCHT are the last own columns.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", VERBUCHT " & sVarChar & "(1)" & ","
            '----------------------------------------------------------------------------------------------------
            'Organisation
            'SitzZugriff 
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "SitzZugriff".ToUpper Then
            ' SitzZugriff has two own columns plus the shared four, six in all. USERID is
            ' VarChar(40).
            s = s & " (ORGAN " & sVarChar & "(20)" & ", USERID " & sVarChar & "(40)" & ","

            '----------------------------------------------------------------------------------------------------
            'Key / Schlüsselverwaltung  
            'KeyPlan 
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "KeyPlan".ToUpper Then
            ' ID is VarChar(40) here and in KeyPlanGebRel, KeyNr and KeyInhaber. PLANID and KEYID
            ' use the same width.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ","
            ' PLANNR is VarChar(100). KeyPlan has six own columns plus the shared four, ten in
            ' all.
            s = s & " PLANNR " & sVarChar & "(100)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' VERANTW is VarChar(20) and URL VarChar(150).
            s = s & " VERANTW " & sVarChar & "(20)" & ", URL " & sVarChar & "(150)" & ","
            '----------------------------------------------------------------------------------------------------
            'Key / Schlüsselverwaltung  
            'KeyPlanGebRel 
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "KeyPlanGebRel".ToUpper Then
            ' KeyPlanGebRel has three own columns plus the shared four, seven in all.
            s = s & " (ID " & sVarChar & "(40)" & ", PLANID " & sVarChar & "(40)" & ","
            ' GEBID is VarChar(40).
            s = s & " GEBID " & sVarChar & "(40)" & ","
            '----------------------------------------------------------------------------------------------------
            'Key / Schlüsselverwaltung  
            'KeyNr 
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "KeyNr".ToUpper Then
            ' KeyNr has ten own columns plus the shared four, 14 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", BEZ " & sVarChar & "(50)" & ","
            ' KEYNR is VarChar(20) and PLANID VarChar(40).
            s = s & " KEYNR " & sVarChar & "(20)" & ", PLANID " & sVarChar & "(40)" & ","
            ' MENGE is a double.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' STATUS is VarChar(20).
            s = s & " NOTIZ " & sVarChar & "(255)" & ", STATUS " & sVarChar & "(20)" & ","
            ' This is the usual validity pair.
            s = s & " GULTIGVON " & sVarChar & "(10)" & ", GULTIGBIS " & sVarChar & "(10)" & ","
            ' FACHNR is VarChar(20).
            s = s & " FACHNR " & sVarChar & "(20)" & ","
            '----------------------------------------------------------------------------------------------------
            'Key / Schlüsselverwaltung  
            'KeyInhaber 
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "KeyInhaber".ToUpper Then
            ' KeyInhaber has 12 own columns plus the shared four, 16 in all.
            s = s & " (ID " & sVarChar & "(40)" & ", PERSON " & sVarChar & "(40)" & ", KEYID " & sVarChar & "(40)" & ","
            ' AUSGABE and RETOUR are text dates.
            s = s & " AUSGABE " & sVarChar & "(10)" & ", RETOUR " & sVarChar & "(10)" & ","
            ' FRIST and FRISTSORT are VarChar(10).
            s = s & " FRIST " & sVarChar & "(10)" & ", FRISTSORT " & sVarChar & "(10)" & ","
            ' MENGE is a double.
            s = s & " MENGE " & CDtype(Db.DbType.dbDouble) & ","
            ' DEPOT is a double.
            s = s & " DEPOT " & CDtype(Db.DbType.dbDouble) & ","
            ' NOTIZ and BEZ are text.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", BEZ " & sVarChar & "(50)" & ","
            ' PERSONTYP is a flag.
            s = s & " PERSONTYP " & sVarChar & "(1)" & ","
            '----------------------------------------------------------------------------------------------------
            'Jumbo
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Jumbo".ToUpper Then
            ' Jumbo has 14 own columns plus the shared four, 18 in all, and none goes through
            ' CDtype.
            s = s & " (ID " & sVarChar & "(40)" & ", USER_ID " & sVarChar & "(40)" & ","
            ' DATUM is a text date.
            s = s & " DATUM " & sVarChar & "(10)" & ","
            ' GRUPPE_ID is VarChar(20) and BLOCK a flag.
            s = s & " GRUPPE_ID " & sVarChar & "(20)" & ", BLOCK " & sVarChar & "(1)" & ","
            ' VON and BIS are VarChar(5).
            s = s & " VON " & sVarChar & "(5)" & ", BIS " & sVarChar & "(5)" & ","
            ' NOTIZ and DATSORT are text.
            s = s & " NOTIZ " & sVarChar & "(255)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' JAHR and MONAT are text.
            s = s & " JAHR " & sVarChar & "(4)" & ", MONAT " & sVarChar & "(2)" & ","
            ' SERIEID is VarChar(40).
            s = s & " OLENTRYID " & sVarChar & "(255)" & ", SERIEID " & sVarChar & "(40)" & ","
            ' USER_BEZ is VarChar(50).
            s = s & " USER_BEZ " & sVarChar & "(50)" & ","
            '----------------------------------------------------------------------------------------------------
            'Jumbo
            'JumboZugriff
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "JumboZugriff".ToUpper Then
            ' JumboZugriff has two own columns plus the shared four, six in all, the same layout
            ' as QmsPenZugriff.
            s = s & " (ID " & sVarChar & "(150)" & ", RESSOURCE " & sVarChar & "(150)" & ","
            '----------------------------------------------------------------------------------------------------
            'Jumbo
            'JumboBereich
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "JumboBereich".ToUpper Then
            ' JumboBereich has two own columns plus the shared four, six in all.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", RESSOURCE " & sVarChar & "(150)" & ","

            '----------------------------------------------------------------------------------------------------
            'Pendenzen/Qms
            'QmsPendenz
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "QmsPendenz".ToUpper Then
            ' RESSOURCE is VarChar(150) here and in JumboZugriff, JumboBereich and QmsPenZugriff,
            ' whereas Stunden, ZeitKarte, PzStempel and the other RESSOURCE columns use
            ' VarChar(20).
            s = s & " (ID " & sVarChar & "(40)" & ", RESSOURCE " & sVarChar & "(150)" & ","
            ' QmsPendenz ends up with 29 own columns plus the shared 4, 33 in all.
            s = s & " BEZ " & sVarChar & "(100)" & ", MODUL " & sVarChar & "(20)" & ","
            ' BETREFF is VarChar(100) here.
            s = s & " BETREFF " & sVarChar & "(100)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' EMPFANG is VarChar(100).
            s = s & " EMPFANG " & sVarChar & "(100)" & ", ART " & sVarChar & "(50)" & ","
            ' AUSGANG is a text date.
            s = s & " AUSGANG " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' FRTAGE is Int16.
            s = s & " FRTAGE " & CDtype(Db.DbType.dbInt16) & ","
            ' FRIST and FRISTSORT are VarChar(10).
            s = s & " FRIST " & sVarChar & "(10)" & ", FRISTSORT " & sVarChar & "(10)" & ","
            ' MAHNUNG and EINGANG are text dates.
            s = s & " MAHNUNG " & sVarChar & "(10)" & ", EINGANG " & sVarChar & "(10)" & ","
            ' FERTIG is a text date and STATUS VarChar(2).
            s = s & " FERTIG " & sVarChar & "(10)" & ", STATUS " & sVarChar & "(2)" & ","
            'Auftragsbezug
            s = s & " GENR " & sVarChar & "(40)" & ", GEZNR " & sVarChar & "(2)" & ", GEBEREICH " & sVarChar & "(20)" & ","
            ' KPUNKT and INFOAN are VarChar(20).
            s = s & " KPUNKT " & sVarChar & "(20)" & ", INFOAN " & sVarChar & "(20)" & ","
            ' CreatedBy is VarChar(40).
            s = s & " OLENTRYID " & sVarChar & "(255)" & ", CreatedBy " & sVarChar & "(40)" & ","
            ' WICHTIGKEIT is VarChar(20).
            s = s & " WICHTIGKEIT " & sVarChar & "(20)" & ","
            ' TASKNO is Int32.
            s = s & " TASKNO " & CDtype(Db.DbType.dbInt32) & ","
            ' RELATED_ID is VarChar(40).
            s = s & " RELATED_ID " & sVarChar & "(40)" & ","
            'Qms Meldung
            s = s & " MOREINFO " & CDtype(Db.DbType.dbMemo) & ","
            ' KONTAKTPERSON is the last own column.
            s = s & " KONTAKTPERSON " & sVarChar & "(100)" & ","
            '----------------------------------------------------------------------------------------------------
            'Pendenzen/Qms
            'QmsPenZugriff
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "QmsPenZugriff".ToUpper Then
            ' QmsPenZugriff has two own columns plus the shared four, six in all.
            s = s & " (ID " & sVarChar & "(150)" & ", RESSOURCE " & sVarChar & "(150)" & ","
            '-----------------------------------------------------------------------------------------------------
            ' Portal  
            'Portal_Handbuch  / Policen / Inventar
            '------------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Portal_Handbuch".ToUpper Then
            ' ADRESSE_ID, BETRAG, LAUFZEIT and KUENDIGUNGFRIST come after the content columns, so
            ' they are the last ones before the shared tail.
            s = s & " (ID " & sVarChar & "(40)" & ", TITEL " & sVarChar & "(150)" & ","
            ' Portal_Handbuch ends up with 29 own columns plus the shared 4, 33 in all.
            s = s & " GRUPPE " & sVarChar & "(20)" & ", KATEGORIE " & sVarChar & "(20)" & ","
            ' AUSGABE and ABLAUF are VarChar(10).
            s = s & " AUSGABE " & sVarChar & "(10)" & ", ABLAUF " & sVarChar & "(10)" & ","
            ' REGORT and REGNR are VarChar(20) here.
            s = s & " REGORT " & sVarChar & "(20)" & ", REGNR " & sVarChar & "(20)" & ", REFID " & sVarChar & "(40)" & ","
            ' STUFE is VarChar(20) here.
            s = s & " STUFE " & sVarChar & "(20)" & ","
            ' PUBLISH is a flag.
            s = s & " PUBLISH " & sVarChar & "(1)" & ", URL " & sVarChar & "(150)" & ","
            ' PUBLICVIEW is a flag.
            s = s & " PUBLICVIEW " & sVarChar & "(1)" & ", NOTIZ " & sVarChar & "(255)" & ","
            ' ANLAGE and ZNR have the widths of Inventar.ID and Inventar.ZNR.
            s = s & " ANLAGE " & sVarChar & "(20)" & ", ZNR " & sVarChar & "(3)" & ","
            ' GEBID, GEBNR and WHGNR are text.
            s = s & " GEBID " & sVarChar & "(40)" & ", GEBNR " & sVarChar & "(20)" & ", WHGNR " & sVarChar & "(3)" & ","
            ' STATUS is VarChar(20).
            s = s & " STATUS " & sVarChar & "(20)" & ","
            ' FRIST and FRISTSORT are VarChar(10).
            s = s & " FRIST " & sVarChar & "(10)" & ", FRISTSORT " & sVarChar & "(10)" & ","
            ' These are the usual three content columns.
            s = s & " CONTENTTYPE " & sVarChar & "(255)" & ","
            ' CONTENTSIZE is Int32.
            s = s & " CONTENTSIZE " & CDtype(Db.DbType.dbInt32) & ","
            ' CONTENT is a dbBlob.
            s = s & " CONTENT " & CDtype(Db.DbType.dbBlob) & ","
            ' ADRESSE_ID is VarChar(40).
            s = s & " ADRESSE_ID " & sVarChar & "(40)" & ","
            ' BETRAG is dbSingle here, while BETRAG in the booking, case and inventory tables is
            ' dbDouble.
            s = s & " BETRAG " & CDtype(Db.DbType.dbSingle) & ","
            ' LAUFZEIT is Int16.
            s = s & " LAUFZEIT " & CDtype(Db.DbType.dbInt16) & ","
            ' KUENDIGUNGFRIST is Int16.
            s = s & " KUENDIGUNGFRIST " & CDtype(Db.DbType.dbInt16) & ","
            '-----------------------------------------------------------------------------------------------------
            ' Portal  
            'Portal_Actions / Policen 
            '------------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Portal_Actions".ToUpper Then
            ' Portal_Actions has ten own columns plus the shared four, 14 in all.
            s = s & " (ID " & sVarChar & "(40)" & ","
            ' MODUL_ID is Int16, while MODUL in the other tables is VarChar(20).
            s = s & " MODUL_ID " & CDtype(Db.DbType.dbInt16) & ","
            ' TITEL is VarChar(150) and MASSNAHME VarChar(255).
            s = s & " TITEL " & sVarChar & "(150)" & ", MASSNAHME " & sVarChar & "(255)" & ","
            ' VERANTW is VarChar(50) and TERMIN a text date.
            s = s & " VERANTW " & sVarChar & "(50)" & ", TERMIN " & sVarChar & "(10)" & ","
            ' STATUS is VarChar(2).
            s = s & " NOTIZ " & sVarChar & "(255)" & ", STATUS " & sVarChar & "(2)" & ","
            ' CreatedDate is VarChar(10) text, while Portal_Users.CreationDate uses the dbDate
            ' mapping.
            s = s & " CreatedByUser " & sVarChar & "(150)" & ", CreatedDate " & sVarChar & "(10)" & ","
            '-----------------------------------------------------------------------------------------------------
            ' Portal 
            'Portal_Akten
            '------------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Portal_Akten".ToUpper Then
            ' Portal_Akten has 15 own columns plus the shared four, 19 in all. Most widths match
            ' Pendenz.
            s = s & " (BEREICH " & sVarChar & "(20)" & ", BEREICHBEZ " & sVarChar & "(50)" & ","
            ' FALLID and ZNR are VarChar(40) and VarChar(2).
            s = s & " FALLID " & sVarChar & "(40)" & ", ZNR " & sVarChar & "(2)" & ","
            ' GRUPPE and BEZ have the same widths as in Pendenz.
            s = s & " GRUPPE " & sVarChar & "(50)" & ", BEZ " & sVarChar & "(255)" & ","
            ' EINGANG and DATSORT are text.
            s = s & " EINGANG " & sVarChar & "(10)" & ", DATSORT " & sVarChar & "(10)" & ","
            ' GEMEINDE, REGNR and REGORT have the same widths as in Pendenz.
            s = s & " GEMEINDE " & sVarChar & "(20)" & ", REGNR " & sVarChar & "(50)" & ", REGORT " & sVarChar & "(50)" & ","
            ' The trailing ", " leaves an extra space before AUFGABE, and SQL ignores it.
            s = s & " FRIST " & sVarChar & "(10)" & ", FRISTSORT " & sVarChar & "(10)" & ", "
            ' The trailing ", " adds only whitespace.
            s = s & " AUFGABE " & sVarChar & "(255)" & ", "
            ' INFO2 is a memo, as in Pendenz.
            s = s & " INFO2 " & CDtype(Db.DbType.dbMemo) & ","
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "BENUTZER" Then
            ' BENUTZER, FUNKTION and MESSAGE are compared with upper-case literals directly, which
            ' is the same test as the X.ToUpper form used elsewhere. The shared tail also adds a
            ' column named BENUTZER, so this table has a column with its own name.
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' KENNW is VarChar(10). BENUTZER has three own columns plus the shared four, seven in
            ' all.
            s = s & " KENNW " & sVarChar & "(10)" & ","
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "Mandant".ToUpper & "_OLD" Then
            ' Reached only for the name Mandant_OLD, which GetSqlNewTable then renames to Mandant,
            ' so this layout is created under the current name. Here FELD2 and FELD5 are doubles
            ' and FELD13 is Int16, whereas every FELD column of Mandant is VarChar.
            s = s & " (ID " & sVarChar & "(20)" & ", MODUL " & sVarChar & "(20)" & ","
            ' The old layout has 16 own columns plus the shared four, 20 in all.
            s = s & " FELD0 " & sVarChar & "(20)" & ", FELD1 " & sVarChar & "(30)" & ","
            ' FELD2 is a double here.
            s = s & " FELD2 " & CDtype(Db.DbType.dbDouble) & ","
            ' FELD3 is VarChar(20).
            s = s & " FELD3 " & sVarChar & "(20)" & ","
            ' FELD4 is VarChar(20).
            s = s & " FELD4 " & sVarChar & "(20)" & ","
            ' FELD5 is a double.
            s = s & " FELD5 " & CDtype(Db.DbType.dbDouble) & ","
            ' FELD6 and FELD7 are VarChar(50).
            s = s & " FELD6 " & sVarChar & "(50)" & ", FELD7 " & sVarChar & "(50)" & ","
            ' FELD8 and FELD9 are VarChar(50).
            s = s & " FELD8 " & sVarChar & "(50)" & ", FELD9 " & sVarChar & "(50)" & ","
            ' FELD10 and FELD11 are VarChar(50).
            s = s & " FELD10 " & sVarChar & "(50)" & ", FELD11 " & sVarChar & "(50)" & ","
            ' FELD12 is VarChar(50).
            s = s & " FELD12 " & sVarChar & "(50)" & ","
            ' FELD13 is Int16 and the last own column.
            s = s & " FELD13 " & CDtype(Db.DbType.dbInt16) & ","
            '----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "FUNKTION" Then
            ' FUNKTION has four own columns plus the shared four, eight in all.
            s = s & " (ID " & sVarChar & "(20)" & ", BEZ " & sVarChar & "(50)" & ","
            ' GRUPPE and MODUL are VarChar(20).
            s = s & " GRUPPE " & sVarChar & "(20)" & ", MODUL " & sVarChar & "(20)" & ","
            '-----------------------------------------------------------------------------------------------------
        ElseIf strTableName.ToUpper = "MESSAGE" Then
            ' MESSAGE has five own columns plus the shared four, nine in all.
            s = s & " (ID " & sVarChar & "(40)" & ", ABSENDER " & sVarChar & "(50)" & ","
            ' ANWENDER is VarChar(50) here and BETREFF VarChar(40).
            s = s & " ANWENDER " & sVarChar & "(50)" & ", BETREFF " & sVarChar & "(40)" & ","
            ' NOTIZ is the last own column.
            s = s & " NOTIZ " & sVarChar & "(255)" & ","
        Else
            'Server Datenstrukturen sind nicht wie erwartet
            Return String.Empty
        End If
        '_______________________________________________________________________________________________________
        'alle MandantenTabelen
        s = s & " AREAID " & sVarChar & "(20)" & ", BENUTZER " & sVarChar & "(150)" & ","
        ' Every table gets these four trailing columns, and the parenthesis here is the only one
        ' that closes the column list. Names that match no definition returned early in the Else
        ' branch, so they never reach this tail. For example, Portal_UserRoles ends up with its 2
        ' own columns plus these 4, 6 in all.
        s = s & " MDATUM " & sVarChar & "(10)" & ", LC " & sVarChar & "(1)" & ")"


        ' A non-empty result always starts with " (" and ends with ")".
        Return s

    End Function

#End Region

End Class
End Namespace
