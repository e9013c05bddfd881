' Reads and maintains portal user records in Portal_Users through the gecko runtime data layer,
' using shared methods that build SQL strings and pass them to GetData, GetDataRow,
' ExecuteSqlCommand, DeleteRow or InsertBlobObject. Renaming a user or changing their email goes
' through ChangeValue, which first rewrites each dependent table that stores the old email or name
' and only then updates Portal_Users. Deleting goes through Delete, which clears or marks
' dependent tables before removing the user row. Both paths return a two-element string array:
' entry 0 is empty on success or holds a message, and entry 1 holds the database error. Publish
' exports the user, role and account tables to an XML file, optionally merging them into a file
' already there.
Imports gecko.runtime.DataLayer

Namespace Sicherheit

    Public Class Anwender

        ''' <summary>
        ''' Table name used by GetValue, Delete and Publish; the other queries spell Portal_Users
        ''' inline, so a table rename has to change both.
        ''' </summary>
        Private Const cTableName As String = "Portal_Users"
        ''' <summary>
        ''' Provider type passed to every data-layer call in the class; it is shared, so every
        ''' caller queries as SQL Server.
        ''' </summary>
        Private Shared pt As ProviderType = ProviderType.SqlServer

        ''' <summary>
        ''' Resolves a user's ACCOUNT from the login text, first by matching EMAIL and then, if that
        ''' gives an empty string, by matching BEZ. Example: for a login "anna" with no row whose
        ''' EMAIL is "anna", the lookup repeats with "anna" as a display name; if neither matches,
        ''' the empty string comes back.
        ''' </summary>
        Public Shared ReadOnly Property UserAccountID(pUserLogin As String, connectString As String) As String
            Get
                Dim strReturn As String

                strReturn = GetValue("ACCOUNT", "EMAIL", pUserLogin, connectString)
                ' An empty result from GetValue covers both "no matching row" and "row with an
                ' empty ACCOUNT", so either case triggers the BEZ fallback.
                If strReturn.Length = 0 Then
                    strReturn = GetValue("ACCOUNT", "BEZ", pUserLogin, connectString)
                End If
                Return strReturn
            End Get
        End Property

        ''' <summary>
        ''' Doubles each single quote so a value can sit inside a quoted SQL literal, e.g. O'Neil
        ''' becomes O''Neil; Nothing becomes the empty string, so the concatenation never fails.
        ''' </summary>
        Private Shared Function SqlValue(value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Reads one column of Portal_Users by a key column, optionally also restricted by ACCOUNT,
        ''' binding the values as parameters rather than inline literals. Returns the empty string
        ''' when the query yields no table or no row, or, with pMustBeUnique, anything other than
        ''' exactly one row.
        ''' </summary>
        Private Shared Function GetValue(strColumnBEZ As String, strKeyColumnName As String, strKeyValue As String, connectString As String, Optional pMustBeUnique As Boolean = False, Optional pAccountID As String = "") As String
            Dim objTable As DataTable
            Dim objColumns() As DataColumn
            Dim strValue As String = ""
            Dim p As String
            Dim sql As String
            Dim tableName As String
            ' The placeholder style depends on the connection: "@" gives named parameters such as
            ' @EMAIL, and any other marker is used bare as a positional parameter.
            p = gecko.lib.Data.Db.GetParameterPlaceholder(connectString)
            ' An empty key column name falls back to ID.
            If strKeyColumnName.Length = 0 Then strKeyColumnName = "ID"
            tableName = cTableName

            sql = "SELECT " & strColumnBEZ
            sql &= " FROM " & tableName
            ' With named parameters each placeholder carries its column name, e.g. "WHERE
            ' EMAIL=@EMAIL AND ACCOUNT=@ACCOUNT". With positional markers, the order of objColumns
            ' below has to match the order of the conditions in the WHERE clause.
            If p = "@" Then
                sql &= " WHERE " & strKeyColumnName & "=" & p & strKeyColumnName
                If pAccountID.Length <> 0 Then
                    sql &= " AND ACCOUNT=" & p & "ACCOUNT"
                End If
            Else
                sql &= " WHERE " & strKeyColumnName & "=" & p
                If pAccountID.Length <> 0 Then
                    sql &= " AND ACCOUNT=" & p
                End If
            End If

            ' The key column always comes first and ACCOUNT second, the same order as the WHERE
            ' clause above.
            ReDim objColumns(0)
            objColumns(0) = gecko.lib.Data.DataMapping.GetColumn(tableName, strKeyColumnName, strKeyValue)
            If pAccountID.Length <> 0 Then
                ReDim Preserve objColumns(1)
                objColumns(1) = gecko.lib.Data.DataMapping.GetColumn(tableName, "ACCOUNT", pAccountID)
            End If
            objTable = gecko.runtime.DataLayer.GetData(sql, objColumns, connectString, pt, "", Nothing)
            If Not objTable Is Nothing Then
                ' In unique mode, two matching rows give an empty string instead of the first
                ' value. Otherwise the first returned row wins, and because there is no ORDER BY,
                ' the database decides which row that is.
                If pMustBeUnique Then
                    If objTable.Rows.Count = 1 Then strValue = gecko.runtime.Format.ToString(objTable.Rows(0).Item(strColumnBEZ))
                Else
                    If objTable.Rows.Count <> 0 Then strValue = gecko.runtime.Format.ToString(objTable.Rows(0).Item(strColumnBEZ))
                End If
            End If
            Return strValue
        End Function

        ''' <summary>
        ''' Lists the users of one GRUPPE ordered by BEZ, or all users when gruppe is empty. Rows
        ''' with LC 'J' are left out, and onlyWebUser selects web users only or non-web users only,
        ''' never both. Returns Nothing without querying when the connection string is empty.
        ''' </summary>
        Public Shared Function GetUsers(gruppe As String, onlyWebUser As Boolean, connectUserDb As String) As DataTable
            Dim dt As DataTable
            Dim SQL As String

            If connectUserDb.Length = 0 Then Return Nothing

            SQL = "SELECT ID, EMAIL, BEZ, GRUPPE"
            SQL &= " FROM Portal_Users"
            SQL &= " WHERE LC<>'J'"
            If onlyWebUser Then
                SQL &= " AND WEBUSER=1"
            Else
                SQL &= " AND WEBUSER=0"
            End If

            ' The group name is embedded as a quoted literal, which is why it goes through
            ' SqlValue.
            If gruppe.Length <> 0 Then
                SQL &= " AND GRUPPE='" & SqlValue(gruppe) & "'"
            End If

            SQL &= " Order By BEZ"

            dt = gecko.runtime.DataLayer.GetData(SQL, Nothing, connectUserDb, pt, "", Nothing)

            Return dt

        End Function

        ''' <summary>
        ''' Same user list as LoadUsers, but without the email exclusion; an empty account means all
        ''' accounts.
        ''' </summary>
        Public Shared Function GetUsers(account As String, excludeAuthUsers As Boolean, onlyWebUser As Boolean, connectUserDb As String) As DataTable
            Dim dt As DataTable
            Dim SQL As String

            If connectUserDb.Length = 0 Then Return Nothing

            SQL = GetSql(account, excludeAuthUsers, onlyWebUser, "")

            dt = gecko.runtime.DataLayer.GetData(SQL, Nothing, connectUserDb, pt, "", Nothing)

            Return dt

        End Function

        ''' <summary>
        ''' Lists every user of the selected WEBUSER kind, regardless of account, with AUTHUSER rows
        ''' included.
        ''' </summary>
        Public Shared Function GetUsers(onlyWebUser As Boolean, connectUserDb As String) As DataTable
            Dim dt As DataTable
            Dim SQL As String

            If connectUserDb.Length = 0 Then Return Nothing

            SQL = GetSql("", False, onlyWebUser, "")

            dt = gecko.runtime.DataLayer.GetData(SQL, Nothing, connectUserDb, pt, "", Nothing)

            Return dt

        End Function


        ''' <summary>
        ''' Like the account-based GetUsers, but excludeThisUserEmail leaves one user out by EMAIL,
        ''' e.g. the caller when they pick other users.
        ''' </summary>
        Public Shared Function LoadUsers(account As String, excludeAuthUsers As Boolean, onlyWebUser As Boolean, excludeThisUserEmail As String, connectUserDb As String) As DataTable
            Dim dtUsers As DataTable
            Dim SQL As String

            If connectUserDb.Length = 0 Then Return Nothing

            SQL = GetSql(account, excludeAuthUsers, onlyWebUser, excludeThisUserEmail)

            dtUsers = gecko.runtime.DataLayer.GetData(SQL, Nothing, connectUserDb, pt, "", Nothing)

            Return dtUsers
        End Function

        ''' <summary>
        ''' Builds the shared user-list query, appending each filter only when its argument asks for
        ''' it. Example: with account "", excludeAuthUsers False, onlyWebUser True and no email, the
        ''' query keeps only the LC and WEBUSER=1 conditions, ordered by BEZ.
        ''' </summary>
        Private Shared Function GetSql(account As String, excludeAuthUsers As Boolean, onlyWebUser As Boolean, excludeThisUserEmail As String) As String
            Dim SQL As String

            SQL = "SELECT ID"
            SQL &= ", EMAIL"
            SQL &= ", BEZ"
            SQL &= ", GRUPPE"
            SQL &= " FROM Portal_Users"
            SQL &= " WHERE LC<>'J'"

            If excludeAuthUsers Then
                SQL &= " And AUTHUSER<>1"
            End If

            ' The else branch adds WEBUSER=0, so web and non-web users are never listed together.
            If onlyWebUser Then
                SQL &= " And WEBUSER=1"
            Else
                SQL &= " And WEBUSER=0"
            End If

            ' Email and account values are quoted literals, so both pass through SqlValue.
            If excludeThisUserEmail.Length <> 0 Then
                SQL &= " And EMAIL<>'" & SqlValue(excludeThisUserEmail) & "'"
            End If

            If account.Length <> 0 Then
                SQL &= " And ACCOUNT='" & SqlValue(account) & "'"
            End If

            SQL &= " Order By BEZ"

            Return SQL
        End Function


        ''' <summary>
        ''' Returns False when any other active user already has this email or this name. When
        ''' pUserID is given, that user's own row is skipped, so an unchanged record still counts as
        ''' unique. All active rows are loaded and compared in memory.
        ''' </summary>
        Public Shared Function UserIsUnique(pEmail As String, pUserName As String, connectString As String, Optional pUserID As String = "") As Boolean
            Dim dtUsers As DataTable
            Dim sql As String
            Dim bUnique As Boolean = True

            sql = "Select BEZ, EMAIL"
            sql &= " From Portal_Users"
            sql &= " Where LC<>'J'"
            If pUserID.Length <> 0 Then sql &= " And ID<>'" & SqlValue(pUserID) & "'"
            dtUsers = gecko.runtime.DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
            If Not dtUsers Is Nothing Then
                For Each r As DataRow In dtUsers.Rows
                    Dim strID As String = gecko.runtime.Format.ToString(r("EMAIL"))
                    Dim strUser As String = gecko.runtime.Format.ToString(r("BEZ"))
                    ' Both fields are checked on each row, and a match on either one ends the scan
                    ' with False.
                    If strID = pEmail Then
                        bUnique = False
                        Exit For
                    End If
                    If strUser = pUserName Then
                        bUnique = False
                        Exit For
                    End If
                Next
            End If


            Return bUnique
        End Function

        ''' <summary>
        ''' Changes a user's BEZ and the old value wherever dependent tables store it; returns the
        ''' two-element message array from ChangeValue.
        ''' </summary>
        Public Shared Function SetNewName(userID As String, newValue As String, isForWindowsClient As Boolean, connectString As String) As String()
            Dim result() As String

            result = ChangeValue(userID, isForWindowsClient, "BEZ", newValue, connectString)

            Return result

        End Function

        ''' <summary>
        ''' Same as SetNewName, but for EMAIL; for this column DependingTablesChange also updates
        ''' MyInternCode.
        ''' </summary>
        Public Shared Function SetNewEmail(userID As String, newValue As String, isForWindowsClient As Boolean, connectString As String) As String()
            Dim result() As String

            result = ChangeValue(userID, isForWindowsClient, "EMAIL", newValue, connectString)

            Return result

        End Function


        ''' <summary>
        ''' Rewrites the dependent tables first and updates Portal_Users only when none of those
        ''' steps reported an error, so a failure leaves the user row unchanged. colName is inserted
        ''' into the SQL as a column name and comes from the fixed names that SetNewName and
        ''' SetNewEmail pass.
        ''' </summary>
        Private Shared Function ChangeValue(userID As String, isForWindowsClient As Boolean, colName As String, newValue As String, connectString As String) As String()
            Dim sql As String
            Dim result As String()
            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult

            result = DependingTablesChange(userID, isForWindowsClient, colName, newValue, connectString)

            ' A non-empty entry 0 is a message from a dependent table; returning here skips the
            ' Portal_Users update.
            If result(0).Length <> 0 Then Return result

            sql = "UPDATE Portal_Users"
            sql &= " SET " & colName & "='" & SqlValue(newValue) & "'"
            sql &= " WHERE ID='" & SqlValue(userID) & "'"

            dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
            ' On success, the array from DependingTablesChange is returned as it is, i.e. two
            ' empty strings.
            If dbResult.ErrorMessage.Length <> 0 Then
                result(0) = colName & " konnte in der Tabelle Portal_Users nicht geändert werden."
                result(1) = dbResult.ErrorMessage
            End If

            Return result

        End Function

        ''' <summary>
        ''' Finds the value the user is known by in other tables and replaces it with newValue in
        ''' each dependent table that exists. It stops at the first failing statement, returning its
        ''' message in entry 0 and the database error in entry 1. Tables that do not exist are
        ''' skipped.
        ''' </summary>
        Private Shared Function DependingTablesChange(userID As String, isForWindowsClient As Boolean, columnName As String, newValue As String, connectString As String) As String()
            Dim result() As String = {"", ""}
            Dim needsNameInTbl As Boolean = False
            Dim currentUserMail As String
            Dim strError As String
            Dim sql As String

            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult
            ' Only an email change touches MyInternCode.
            If columnName = "EMAIL" Then needsNameInTbl = True

            currentUserMail = ""

            ' The old value to search for is the current email when the change is for the Windows
            ' client or the column is EMAIL, and the current user name otherwise. Example: a
            ' web-client BEZ change searches for the old name.
            If isForWindowsClient Or needsNameInTbl Then
                'Alte mail holen
                currentUserMail = gecko.runtime.UsersModel.Users.UserEmail(userID, connectString, pt)
            Else
                currentUserMail = gecko.runtime.UsersModel.Users.UserName(userID, connectString, pt)
            End If
            ' With no old value nothing refers to the user, and an empty match would rewrite unrelated rows.
            If currentUserMail.Length = 0 Then Return result

            ' MyInternCode is updated before Stamm, so an error there returns before any other
            ' table is touched.
            If needsNameInTbl Then
                strError = ChangeValueInternCode(currentUserMail, newValue, connectString)
                If strError.Length <> 0 Then
                    result(0) = currentUserMail & " konnte in der Tabelle MyInternCode nicht geändert werden."
                    result(1) = strError
                    Return result
                End If
            End If

            If gecko.runtime.DataLayer.DbTableExists("Stamm", connectString, pt, "LC") Then
                ' The Windows client keeps the value in GRUPPE2 and the web client keeps it in
                ' URL, in both cases only on rows with TYP 'M'.
                If isForWindowsClient Then
                    '#1 Main
                    sql = "UPDATE Stamm"
                    sql &= " SET GRUPPE2='" & SqlValue(newValue) & "'"
                    sql &= " WHERE GRUPPE2='" & SqlValue(currentUserMail) & "'"
                    sql &= " And TYP='M'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                Else
                    '#1 Web
                    sql = "UPDATE Stamm"
                    sql &= " SET URL='" & SqlValue(newValue) & "'"
                    sql &= " WHERE URL='" & SqlValue(currentUserMail) & "'"
                    sql &= " And TYP='M'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                End If
                ' dbResult is set in both branches, so this check covers whichever update ran.
                If dbResult.ErrorMessage.Length <> 0 Then
                    result(0) = currentUserMail & " konnte in der Tabelle Stamm nicht geändert werden."
                    result(1) = dbResult.ErrorMessage
                    Return result
                End If
            End If

            '#1
            If gecko.runtime.DataLayer.DbTableExists("Settings", connectString, pt, "LC") Then
                sql = "UPDATE Settings"
                sql &= " SET ANWENDER='" & SqlValue(newValue) & "'"
                sql &= " WHERE ANWENDER='" & SqlValue(currentUserMail) & "'"
                dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                If dbResult.ErrorMessage.Length <> 0 Then
                    result(0) = currentUserMail & " konnte in der Tabelle Settings nicht geändert werden."
                    result(1) = dbResult.ErrorMessage
                    Return result
                End If
            End If

            '#2
            If Not isForWindowsClient Then
                ' QmsPendenz is rewritten only for web-client changes, first in RESSOURCE and then
                ' in BENUTZER, one statement per column.
                If gecko.runtime.DataLayer.DbTableExists("QmsPendenz", connectString, pt, "LC") Then
                    Dim cols() As String = {"RESSOURCE", "BENUTZER"}
                    For i As Integer = 0 To cols.Length - 1
                        sql = "UPDATE QmsPendenz"
                        sql &= " SET " & cols(i) & "='" & SqlValue(newValue) & "'"
                        sql &= " WHERE " & cols(i) & "='" & SqlValue(currentUserMail) & "'"
                        dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                        If dbResult.ErrorMessage.Length <> 0 Then
                            result(0) = currentUserMail & " konnte in der Tabelle QmsPendenz in der Spalte " & cols(i) & " nicht geändert werden."
                            result(1) = dbResult.ErrorMessage
                            Return result
                        End If
                    Next
                End If
            End If

            '#3
            Dim tablesWithId() As String = {"QmsPenZugriff", "JumboZugriff"}
            ' QmsPenZugriff and JumboZugriff are rewritten for both clients, each in RESSOURCE and
            ' then ID, so at most four statements run here.
            For i As Integer = 0 To tablesWithId.Length - 1
                If gecko.runtime.DataLayer.DbTableExists(tablesWithId(i), connectString, pt, "LC") Then
                    Dim tbl As String = tablesWithId(i)
                    Dim cols() As String = {"RESSOURCE", "ID"}
                    For c As Integer = 0 To cols.Length - 1
                        sql = "UPDATE " & tbl
                        sql &= " SET " & cols(c) & "='" & SqlValue(newValue) & "'"
                        sql &= " WHERE " & cols(c) & "='" & SqlValue(currentUserMail) & "'"
                        dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                        If dbResult.ErrorMessage.Length <> 0 Then
                            result(0) = currentUserMail & " konnte in der Tabelle " & tbl & " in der Spalte " & cols(c) & "  nicht geändert werden."
                            result(1) = dbResult.ErrorMessage
                            Return result
                        End If
                    Next
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Deletes a user. All dependent references are cleared or marked first through
        ''' DependingTablesDelete, and the Portal_Users row is removed by ID only when that step
        ''' succeeded. Returns two empty strings on success, otherwise a message and the database
        ''' error.
        ''' </summary>
        Public Shared Function Delete(userId As String, isForWindowsClient As Boolean, connectUserDb As String) As String()
            Dim whereColNames() As String
            Dim whereColValues() As String
            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult
            Dim result() As String = {"", ""}
            Dim connectString As String

            connectString = connectUserDb
            ' An empty connection string is reported in entry 0 without any database call.
            If connectString.Length = 0 Then
                result(0) = "Datenbankverbindung nicht bekannt."
                Return result
            End If

            ' The dependent cleanup looks up the user's email and name from userId, so it runs
            ' before the user row is removed.
            result = DependingTablesDelete(userId, isForWindowsClient, connectString)

            If result(0).Length <> 0 Then Return result

            whereColNames = {"ID"}
            whereColValues = {userId}
            ' DeleteRow matches the single column ID against userId.
            dbResult = gecko.runtime.DataLayer.DeleteRow(cTableName, whereColNames, whereColValues, connectString, pt)

            If dbResult.ErrorMessage.Length <> 0 Then
                result(0) = userId & " konnte in der Datenbank nicht gelöscht werden."
                result(1) = dbResult.ErrorMessage
            End If

            Return result
        End Function

        ''' <summary>
        ''' Removes or marks every reference to a user by email, by name (web client only) and by
        ''' ID, stopping at the first failing statement. References in MyInternCode and Stamm are
        ''' set to "-" rather than deleted. Settings, QmsPendenz, the access tables, Jumbo and the
        ''' portal link tables lose their rows.
        ''' </summary>
        Private Shared Function DependingTablesDelete(userID As String, isForWindowsClient As Boolean, connectString As String) As String()
            Dim result() As String = {"", ""}
            Dim currentUserMail As String
            Dim currentUserName As String
            Dim strError As String
            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult

            'Alte mail holen
            currentUserMail = gecko.runtime.UsersModel.Users.UserEmail(userID, connectString, pt)
            ' The name is used only for web-client deletes; for the Windows client it stays empty,
            ' and every name-based step below is skipped.
            currentUserName = ""
            If Not isForWindowsClient Then
                currentUserName = gecko.runtime.UsersModel.Users.UserName(userID, connectString, pt)
            End If

            'markieren tabelie MyInternCode
            strError = ""
            ' An empty email skips the MyInternCode step and leaves strError empty, so the check
            ' below passes.
            If currentUserMail.Length <> 0 Then strError = ChangeValueInternCode(currentUserMail, "-", connectString)
            If strError.Length <> 0 Then
                result(0) = currentUserMail & " konnte in der Tabelle MyInternCode nicht auf Leer gestellt werden."
                result(1) = strError
                Return result
            End If

            If gecko.runtime.DataLayer.DbTableExists("Stamm", connectString, pt, "LC") Then
                Dim sql As String
                ' Unlike DependingTablesChange, which picks one column per client, this clears
                ' both GRUPPE2 and URL for both clients. Example: a web delete runs up to four
                ' Stamm updates, one by email and one by name for each column.
                Dim colNames As String() = {"GRUPPE2", "URL"}
                For i As Integer = 0 To colNames.Length - 1
                    '#1
                    If currentUserMail.Length <> 0 Then
                        sql = "UPDATE Stamm"
                        sql &= " SET " & colNames(i) & "='-'"
                        sql &= " WHERE " & colNames(i) & "='" & SqlValue(currentUserMail) & "'"
                        sql &= " And TYP='M'"
                        dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                        If dbResult.ErrorMessage.Length <> 0 Then
                            result(0) = currentUserMail & " konnte in der Tabelle Stamm nicht auf Leer gestellt werden."
                            result(1) = dbResult.ErrorMessage
                            Return result
                        End If
                    End If
                    If Not isForWindowsClient And currentUserName.Length <> 0 Then
                        sql = "UPDATE Stamm"
                        sql &= " SET " & colNames(i) & "='-'"
                        sql &= " WHERE " & colNames(i) & "='" & SqlValue(currentUserName) & "'"
                        sql &= " And TYP='M'"
                        dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                        If dbResult.ErrorMessage.Length <> 0 Then
                            result(0) = currentUserName & " konnte in der Tabelle Stamm nicht auf Leer gestellt werden."
                            result(1) = dbResult.ErrorMessage
                            Return result
                        End If
                    End If
                Next
            End If

            '#1
            Dim sql1 As String
            ' Settings rows are deleted outright, first by email and then, for web clients, by
            ' name.
            If gecko.runtime.DataLayer.DbTableExists("Settings", connectString, pt, "LC") Then
                '#1
                If currentUserMail.Length <> 0 Then
                    sql1 = "DELETE FROM Settings"
                    sql1 &= " WHERE ANWENDER='" & SqlValue(currentUserMail) & "'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql1, connectString, pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        result(0) = currentUserMail & " konnte in der Tabelle Settings nicht gelöscht werden."
                        result(1) = dbResult.ErrorMessage
                        Return result
                    End If
                End If
                If Not isForWindowsClient And currentUserName.Length <> 0 Then
                    sql1 = "DELETE FROM Settings"
                    sql1 &= " WHERE ANWENDER='" & SqlValue(currentUserName) & "'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql1, connectString, pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        result(0) = currentUserName & " konnte in der Tabelle Settings nicht gelöscht werden."
                        result(1) = dbResult.ErrorMessage
                        Return result
                    End If
                End If
            End If


            '#2

            If gecko.runtime.DataLayer.DbTableExists("QmsPendenz", connectString, pt, "LC") Then
                ' QmsPendenz rows are deleted only by RESSOURCE here, whereas
                ' DependingTablesChange also rewrites BENUTZER.
                If currentUserMail.Length <> 0 Then
                    sql1 = "DELETE FROM QmsPendenz"
                    sql1 &= " WHERE RESSOURCE='" & SqlValue(currentUserMail) & "'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql1, connectString, pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        result(0) = currentUserMail & " konnte in der Tabelle QmsPendenz nicht gelöscht werden."
                        result(1) = dbResult.ErrorMessage
                        Return result
                    End If
                End If
                If Not isForWindowsClient And currentUserName.Length <> 0 Then
                    sql1 = "DELETE FROM QmsPendenz"
                    sql1 &= " WHERE RESSOURCE='" & SqlValue(currentUserName) & "'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql1, connectString, pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        result(0) = currentUserName & " konnte in der Tabelle QmsPendenz nicht gelöscht werden."
                        result(1) = dbResult.ErrorMessage
                        Return result
                    End If
                End If
            End If

            Dim tableszugriff As String() = {"QmsPenZugriff", "JumboZugriff"}
            ' Each access table is checked in both RESSOURCE and ID, by email and, for web
            ' clients, also by name.
            For i As Integer = 0 To tableszugriff.Length - 1
                If gecko.runtime.DataLayer.DbTableExists(tableszugriff(i), connectString, pt, "LC") Then
                    Dim tabname As String = tableszugriff(i)
                    Dim cols() As String = {"RESSOURCE", "ID"}
                    For c As Integer = 0 To cols.Length - 1
                        If currentUserMail.Length <> 0 Then
                            sql1 = "DELETE FROM " & tabname
                            sql1 &= " WHERE " & cols(c) & "='" & SqlValue(currentUserMail) & "'"

                            dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql1, connectString, pt)
                            If dbResult.ErrorMessage.Length <> 0 Then
                                result(0) = currentUserMail & " konnte in der Tabelle " & tabname & " auf Spalte " & cols(c) & " nicht gelöscht werden."
                                result(1) = dbResult.ErrorMessage
                                Return result
                            End If
                        End If
                        If Not isForWindowsClient And currentUserName.Length <> 0 Then
                            sql1 = "DELETE FROM " & tabname
                            sql1 &= " WHERE " & cols(c) & "='" & SqlValue(currentUserName) & "'"

                            dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql1, connectString, pt)
                            If dbResult.ErrorMessage.Length <> 0 Then
                                result(0) = currentUserName & " konnte in der Tabelle " & tabname & " auf Spalte " & cols(c) & " nicht gelöscht werden."
                                result(1) = dbResult.ErrorMessage
                                Return result
                            End If
                        End If

                    Next
                End If
            Next


            Dim tableName As String = "Jumbo"
            '3
            Dim tables As String() = {tableName}
            ' The loop index picks both the table and the column. With the single table Jumbo, i
            ' is 0, so the WHERE column is USER_ID, matched against the user ID rather than the
            ' email or name.
            For i As Integer = 0 To tables.Length - 1
                If gecko.runtime.DataLayer.DbTableExists(tables(i), connectString, pt, "LC") Then
                    Dim cols As String() = {"USER_ID", "USERID"}
                    Dim sql As String
                    sql = "DELETE FROM " & tables(i)
                    sql &= " WHERE " & cols(i) & "='" & SqlValue(userID) & "'"
                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        result(0) = "Anwenderkonto konnte in der Tabelle " & tables(i) & " nicht gelöscht werden."
                        result(1) = dbResult.ErrorMessage
                        Return result
                    End If
                End If
            Next

            '1
            Dim tableNames As String() = {"Portal_UserRoles", "Portal_UserAccounts", "Zugriff", "ZugriffBereich", "ZugriffDokument"}
            ' These link tables are keyed by the user ID. Portal_UserAccounts matches on
            ' FriendUserID, so rows that list the user as a friend are removed; the other tables
            ' match on UserID.
            For i As Integer = 0 To tableNames.Length - 1
                If gecko.runtime.DataLayer.DbTableExists(tableNames(i), connectString, pt, "LC") Then
                    Dim sql As String
                    sql = "DELETE FROM " & tableNames(i)

                    If tableNames(i) = "Portal_UserAccounts" Then
                        sql &= " WHERE FriendUserID='" & SqlValue(userID) & "'"
                    Else
                        sql &= " WHERE UserID='" & SqlValue(userID) & "'"
                    End If

                    dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                    If dbResult.ErrorMessage.Length <> 0 Then
                        result(0) = userID & " konnte in der Tabelle " & tableNames(i) & " nicht gelöscht werden."
                        result(1) = dbResult.ErrorMessage
                        Return result
                    End If
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Replaces currentUserMail with newValue in OPTION3 and then OPTION5 of the MyInternCode
        ''' rows in group VERTEILER. Returns the first database error, or the empty string when both
        ''' updates succeed or the table does not exist. Delete passes "-" as newValue.
        ''' </summary>
        Private Shared Function ChangeValueInternCode(currentUserMail As String, newValue As String, connectString As String) As String

            If gecko.runtime.DataLayer.DbTableExists("MyInternCode", connectString, pt, "LC") Then
                Dim sql As String
                Dim dbResult As gecko.runtime.DataLayer.DbOperationResult
                sql = "UPDATE MyInternCode"
                sql &= " SET OPTION3='" & SqlValue(newValue) & "'"
                sql &= " WHERE OPTION3='" & SqlValue(currentUserMail) & "'"
                sql &= " And GRUPPE='VERTEILER'"
                dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                If dbResult.ErrorMessage.Length <> 0 Then
                    Return dbResult.ErrorMessage
                End If

                sql = "UPDATE MyInternCode"
                sql &= " SET OPTION5='" & SqlValue(newValue) & "'"
                sql &= " WHERE OPTION5='" & SqlValue(currentUserMail) & "'"
                sql &= " And GRUPPE='VERTEILER'"
                dbResult = gecko.runtime.DataLayer.ExecuteSqlCommand(sql, connectString, pt)
                If dbResult.ErrorMessage.Length <> 0 Then
                    Return dbResult.ErrorMessage
                End If
            End If
            Return ""
        End Function

        Public Shared Function UpdateProfilBild(pUserID As String, pContent As Byte(), pSize As Long, connectString As String) As String
            Dim sql As String
            Dim dbResult As gecko.runtime.DataLayer.DbOperationResult

            sql = "UPDATE Portal_Users"
            sql &= " SET CONTENT=@CONTENT"
            sql &= ", CONTENTSIZE=" & pSize
            sql &= " WHERE ID='" & SqlValue(pUserID) & "'"

            dbResult = gecko.runtime.DataLayer.InsertBlobObject(sql, pContent, connectString, pt)
            Return dbResult.ErrorMessage
        End Function

        ''' <summary>
        ''' Column names of Portal_Users and related tables, kept as constants for callers; the
        ''' dummy field is there because a Visual Basic structure needs at least one instance
        ''' member.
        ''' </summary>
        Public Structure DefTbl
            Dim dummy As String
            Public Const ID As String = "ID"
            Public Const EMAIL As String = "EMAIL"
            Public Const BEZ As String = "BEZ"
            Public Const GRUPPE As String = "GRUPPE"
            Public Const KENNWORT As String = "KENNWORT"
            Public Const ACCOUNT As String = "ACCOUNT"
            Public Const AUTHUSER As String = "AUTHUSER"
            Public Const WEBUSER As String = "WEBUSER"
            Public Const RoleID As String = "RoleID"
            Public Const AREAID As String = "AREAID"
            Public Const MDATUM As String = "MDATUM"
            Public Const BENUTZER As String = "BENUTZER"
            Public Const LastIpAdresse As String = "LastIpAdresse"
            Public Const LastLoginDate As String = "LastLoginDate"
            Public Const LastActivityDate As String = "LastActivityDate"
            Public Const ApplicationName As String = "ApplicationName"
            Public Const LastRequest As String = "LastRequest"
        End Structure

        ''' <summary>
        ''' Unlike most members this is an instance method, so it needs an Anwender object. Returns
        ''' the row for one user ID, or Nothing when the connection string is empty.
        ''' </summary>
        Public Function GetSingleUserData(userID As String, connectUserDb As String) As DataRow
            Dim SQL As String

            If connectUserDb.Length = 0 Then Return Nothing

            SQL = "Select ID, BEZ, EMAIL, KENNWORT, ACCOUNT, GRUPPE, AUTHUSER, WEBUSER"
            SQL &= " From Portal_Users"
            SQL &= " Where ID='" & SqlValue(userID) & "'"

            Return gecko.runtime.DataLayer.GetDataRow(SQL, Nothing, connectUserDb, pt, True, "", Nothing)

        End Function

        ''' <summary>
        ''' Returns the BEZ and RoleID of each role linked to a user through Portal_UserRoles. The
        ''' user is chosen by ID when userID is set, otherwise by an EMAIL equal to loginName.
        ''' </summary>
        Public Function GetRolesByUser(userID As String, loginName As String, connectUserDb As String) As DataTable
            Dim dt As DataTable
            Dim SQL As String

            If connectUserDb.Length = 0 Then Return Nothing

            SQL = "Select Portal_Roles.BEZ, Portal_Roles.RoleID"
            SQL &= " From Portal_UserRoles, Portal_Users, Portal_Roles"
            SQL &= " Where Portal_UserRoles.UserID = Portal_Users.ID"
            SQL &= " And Portal_UserRoles.RoleID = Portal_Roles.RoleID"

            If userID.Length <> 0 Then
                SQL &= " And Portal_Users.ID='" & SqlValue(userID) & "'"
            Else
                SQL &= " And Portal_Users.EMAIL='" & SqlValue(loginName) & "'"
            End If

            dt = gecko.runtime.DataLayer.GetData(SQL, Nothing, connectUserDb, pt, "", Nothing)

            Return dt

        End Function

        ''' <summary>
        ''' Turns the user's Zugriff rows into a two-column table of granted functions. Only rows
        ''' with CODE 'J' are kept; ID holds the function and BEZ its label in the requested
        ''' language. Returns Nothing when the connection string is empty or the query yields no
        ''' table.
        ''' </summary>
        Public Function GetZugriffeByUser(userId As String, sprachCode As String, connectMainDb As String) As DataTable
            Dim dt As DataTable
            Dim dtResult As DataTable
            Dim SQL As String

            If connectMainDb.Length = 0 Then Return Nothing

            dtResult = Nothing

            SQL = "Select FUNKTION, CODE From Zugriff"
            SQL &= " Where UserID='" & SqlValue(userId) & "'"
            SQL &= " Order By FUNKTION"

            dt = gecko.runtime.DataLayer.GetData(SQL, Nothing, connectMainDb, pt, "", Nothing)

            If Not dt Is Nothing Then
                Dim row As DataRow
                Dim zugriffsFunktion As String
                Dim r As DataRow

                dtResult = New DataTable
                With dtResult
                    .Columns.Add("BEZ", Type.GetType("System.String"))
                    .Columns.Add("ID", Type.GetType("System.String"))
                End With

                ' Rows are read in FUNKTION order, so the result keeps that order.
                For Each row In dt.Rows
                    If gecko.runtime.Format.ToString(row("CODE")) = "J" Then
                        zugriffsFunktion = gecko.runtime.Format.ToString(row("FUNKTION"))
                        r = dtResult.NewRow
                        r.Item("ID") = zugriffsFunktion
                        r.Item("BEZ") = Zugriff.GetZugriffsBezeichnung(zugriffsFunktion, sprachCode)
                        dtResult.Rows.Add(r)
                    End If
                Next
            End If

            Return dtResult

        End Function

        ''' <summary>
        ''' True only for the user ID "hauptadmin", in any letter case, together with exactly the
        ''' fixed password string.
        ''' </summary>
        Public Function IsMainAdmin(userID As String, password As String) As Boolean

            If userID.ToLower = "hauptadmin" And password = "<MAIN_ADMIN_PASSWORD_HASH>" Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Writes web users, roles, user-role links, user accounts and, when they load, accounts to
        ''' an XML file with its schema, optionally merging them into the tables of an existing
        ''' file. Returns the empty string on success, otherwise a message. The first four tables
        ''' must load; Portal_Accounts is skipped silently when it does not.
        ''' </summary>
        Public Shared Function Publish(strFileNameToSave As String, mergeTables As Boolean, connectUsersDb As String) As String

            Dim dsTbls As DataSet = Nothing
            ' The old file is read before any query. An unreadable file sets dsTbls to Nothing,
            ' which turns the merge off further down. An empty file name fails File.Exists, so the
            ' default path chosen later is never merged.
            If mergeTables Then
                If IO.File.Exists(strFileNameToSave) Then
                    Try
                        dsTbls = New DataSet
                        dsTbls.ReadXml(strFileNameToSave)
                    Catch
                        dsTbls = Nothing
                    End Try
                End If
            End If

            Dim dsUserLight As New DataSet
            Dim strResult As String = ""

            Dim dt As DataTable
            Dim dtTemp As DataTable
            Dim sql As String

            ' Only WEBUSER=1 users are exported, and rows with LC 'J' are included.
            sql = "Select * From Portal_Users"
            sql &= " Where WEBUSER=1"
            sql &= " Order By EMAIL"
            dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectUsersDb, pt, "", Nothing)
            If Not dt Is Nothing Then
                ' Each result is copied and renamed to its table name, which the XML output and
                ' the merge below use to find the tables.
                dtTemp = dt.Copy
                dtTemp.TableName = cTableName
                dsUserLight.Tables.Add(dtTemp)
            Else
                strResult = "DataTable Portal_Users konnte nicht geladen werden"
                GoTo Exit_Function
            End If

            Dim strRollenTbl As String
            strRollenTbl = "Portal_Roles"
            sql = "Select * From " & strRollenTbl
            dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectUsersDb, pt, "", Nothing)
            If Not dt Is Nothing Then
                dtTemp = dt.Copy
                dtTemp.TableName = strRollenTbl
                dsUserLight.Tables.Add(dtTemp)
                ' An empty role table is seeded in the export only, not in the database: RoleID 1
                ' Admins, 2 SuperUser and 3 SiteMaster, all with PortalID 0.
                If dt.Rows.Count = 0 Then
                    Dim r As DataRow
                    r = dsUserLight.Tables(strRollenTbl).NewRow
                    r.Item("RoleID") = 1S
                    r.Item("PortalID") = 0
                    r.Item("BEZ") = "Admins"
                    dsUserLight.Tables(strRollenTbl).Rows.Add(r)

                    r = dsUserLight.Tables(strRollenTbl).NewRow
                    r.Item("RoleID") = 2S
                    r.Item("PortalID") = 0
                    r.Item("BEZ") = "SuperUser"
                    dsUserLight.Tables(strRollenTbl).Rows.Add(r)

                    r = dsUserLight.Tables(strRollenTbl).NewRow
                    r.Item("RoleID") = 3S
                    r.Item("PortalID") = 0
                    r.Item("BEZ") = "SiteMaster"
                    dsUserLight.Tables(strRollenTbl).Rows.Add(r)
                End If
            Else
                strResult = "DataTable " & strRollenTbl & " konnte nicht geladen werden"
                GoTo Exit_Function
            End If

            Dim strUsersRollenTbl As String
            strUsersRollenTbl = "Portal_UserRoles"
            sql = "Select * From " & strUsersRollenTbl
            dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectUsersDb, pt, "", Nothing)
            If Not dt Is Nothing Then
                dtTemp = dt.Copy
                dtTemp.TableName = strUsersRollenTbl
                dsUserLight.Tables.Add(dtTemp)
            Else
                strResult = "DataTable " & strUsersRollenTbl & " konnte nicht geladen werden"
                GoTo Exit_Function
            End If

            Dim strAccountTbl As String
            strAccountTbl = "Portal_UserAccounts"
            sql = "Select * From " & strAccountTbl
            dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectUsersDb, pt, "", Nothing)
            If Not dt Is Nothing Then
                dtTemp = dt.Copy
                dtTemp.TableName = strAccountTbl
                dsUserLight.Tables.Add(dtTemp)
            Else
                strResult = "DataTable " & strAccountTbl & " konnte nicht geladen werden"
                GoTo Exit_Function
            End If

            Dim strAccountsTbl As String
            strAccountsTbl = "Portal_Accounts"
            sql = "Select * From " & strAccountsTbl
            dt = gecko.runtime.DataLayer.GetData(sql, Nothing, connectUsersDb, pt, "", Nothing)
            If Not dt Is Nothing Then
                dtTemp = dt.Copy
                dtTemp.TableName = strAccountsTbl
                dsUserLight.Tables.Add(dtTemp)
            End If

            ' Without a file name, the export goes to PortalUsers.xml in the user's personal
            ' documents folder.
            If strFileNameToSave.Length = 0 Then
                Dim dirMyDokuments As String
                dirMyDokuments = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                dirMyDokuments = gecko.runtime.Format.AddDirSep(dirMyDokuments)
                strFileNameToSave = dirMyDokuments & "PortalUsers.xml"
            End If

            Try
                ' For each freshly loaded row, the matching row in the old file is found by key
                ' (RoleID; RoleID and UserID; ACCOUNT, UserID and FriendUserID; or ID) and deleted
                ' when exactly one row matches. AcceptChanges then drops those rows, and Merge
                ' adds the remaining old rows. The result: database rows replace their old copies,
                ' and rows that exist only in the file are kept.
                If mergeTables And Not dsTbls Is Nothing Then
                    Dim tbl() As String = {cTableName, "Portal_Roles", "Portal_UserRoles", "Portal_UserAccounts", "Portal_Accounts"}
                    For i As Integer = 0 To tbl.Length - 1
                        ' Tables missing on either side, e.g. Portal_Accounts when it failed to
                        ' load, are skipped.
                        If dsUserLight.Tables(tbl(i)) Is Nothing OrElse dsTbls.Tables(tbl(i)) Is Nothing Then Continue For
                        Dim r As DataRow
                        For Each r In dsUserLight.Tables(tbl(i)).Rows
                            Dim strFilter As String
                            If tbl(i) = "Portal_Roles" Then
                                strFilter = "RoleID='" & CStr(r("RoleID")) & "'"
                            ElseIf tbl(i) = "Portal_UserRoles" Then
                                strFilter = "RoleID='" & CStr(r("RoleID")) & "'"
                                strFilter &= " And UserID='" & CStr(r("UserID")) & "'"
                            ElseIf tbl(i) = "Portal_UserAccounts" Then
                                strFilter = "ACCOUNT='" & CStr(r("ACCOUNT")) & "'"
                                strFilter &= " And UserID='" & CStr(r("UserID")) & "'"
                                strFilter &= " And FriendUserID='" & CStr(r("FriendUserID")) & "'"
                            Else
                                strFilter = "ID='" & CStr(r("ID")) & "'"
                            End If
                            Dim r2() As DataRow
                            r2 = dsTbls.Tables(tbl(i)).Select(strFilter)
                            If Not r2 Is Nothing Then
                                ' When zero or several rows match, the old rows stay in place and
                                ' are merged in alongside the fresh one.
                                If r2.Length = 1 Then
                                    r2(0).Delete()
                                End If
                            End If
                        Next
                    Next
                    dsTbls.AcceptChanges()
                    dsUserLight.Merge(dsTbls)

                End If
                dsUserLight.WriteXml(strFileNameToSave, System.Data.XmlWriteMode.WriteSchema)
            Catch ex As Exception
                ' Errors from merging or writing are returned in lower case.
                strResult = ex.Message.ToLower
                GoTo Exit_Function
            End Try

            strResult = String.Empty

' Every exit, on success or failure, passes through here, so the DataSet is always disposed.
Exit_Function:
            If Not dsUserLight Is Nothing Then dsUserLight.Dispose()
            Return strResult
        End Function


    End Class

End Namespace
