' Reads and writes per-user rows of the Settings table, where ANWENDER, REGISTER, an optional
' SUBREGISTER and EINTRAG identify an entry and WERT holds its text. Queries and deletes are built
' as SQL text and run through DataLayer. Each single quote in a value is doubled so an apostrophe
' stays inside its literal. Inserts and updates instead pass column and value arrays to DataLayer.
' GetValue and WriteValue turn an empty register into "Current", and empty values are written as
' "-", so a cleared entry reads back as "-". Functions return DataLayer's ErrorMessage text, while
' the Sub methods drop it.
Option Strict Off
Option Explicit On

Imports gecko.runtime


Namespace Settings
''' <summary>
''' Zugriff auf die Tabelle Settings
''' </summary>
Public Class Data
    ''' <summary>
    ''' Table name handed to AddRow, UpdateRow, RowIsAdded and DeleteRow; the SQL strings below name
    ''' Settings directly, so renaming the table means changing both places.
    ''' </summary>
    Const cTableName As String = "Settings"

    ''' <summary>
    ''' Every call in this class goes to the gecko database on SQL Server.
    ''' </summary>
    Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SqlServer


    ''' <summary>
    ''' return true, if exists
    ''' </summary>
    Public Shared ReadOnly Property isExisting(ByVal loginName As String, ByVal registerName As String, ByVal keyName As String, connectString As String) As Boolean
        Get
            Dim sql As String
            Dim value As String

            sql = "Select LC From Settings"
            sql += " Where ANWENDER='" & Replace(loginName, "'", "''") & "'"
            sql += " And REGISTER='" & Replace(registerName, "'", "''") & "'"
            sql += " And EINTRAG='" & Replace(keyName, "'", "''") & "'"

            value = DataLayer.GetSingleStringValue(sql, Nothing, connectString, pt, "", Nothing)
            ' True only when the LC column comes back as non-empty text, so a matching row whose
            ' LC is empty is reported as not existing.
            If value.Length <> 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public Shared Function DeleteItems(ByVal userLogin As String, ByVal category As String, ByVal keyName As String, connectString As String) As String
        Dim strSql As String
        Dim result As DataLayer.DbOperationResult

        ' An empty register is refused before any SQL runs, and this message is returned in place
        ' of a database error text.
        If category.Length = 0 Then
            Return "Das zu löschende Register ist nicht definiert."
        End If

        strSql = "DELETE FROM Settings"
        strSql += " WHERE ANWENDER='" & Replace(userLogin, "'", "''") & "'"
        strSql += " And REGISTER='" & Replace(category, "'", "''") & "'"

        ' With an empty key name every entry of that register for this user is deleted; otherwise
        ' only the one entry is.
        If keyName.Length <> 0 Then
            strSql += " And EINTRAG='" & Replace(keyName, "'", "''") & "'"
        End If

        result = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
        Return result.ErrorMessage
    End Function

    Public Shared Function SaveItem(ByVal loginName As String, ByVal registerName As String, ByVal subRegisterName As String, ByVal keyName As String, ByVal value As String, connectString As String) As String
        Dim columns(), values() As String
        Dim result As DataLayer.DbOperationResult

        ' The checks run in this order and return the first failing message, and nothing is
        ' written in that case.
        If loginName.Length = 0 Then
            Return "LoginName Anwender nicht definiert."
        End If
        If registerName.Length = 0 Then
            Return "Register nicht definiert."
        End If
        If keyName.Length = 0 Then
            Return "KeyName Eintrag nicht definiert."
        End If
        ' An empty sub-register is stored as "-", the same placeholder the sub-register overload
        ' of WriteValue writes.
        If subRegisterName.Length = 0 Then
            subRegisterName = "-"
        End If

        columns = New String() {"ANWENDER", "REGISTER", "SUBREGISTER", "EINTRAG", "WERT"}
        values = New String() {loginName, registerName, subRegisterName, keyName, value}

        ' Adds without first looking for an existing row, unlike WriteFavorit, which asks
        ' RowIsAdded before adding.
        result = DataLayer.AddRow(cTableName, columns, values, loginName, connectString, pt, False)
        Return result.ErrorMessage
    End Function

    Public Shared Function GetItems(ByVal loginName As String, ByVal registerName As String, ByVal keyName As String, connectString As String) As DataTable
        Dim sql As String
        Dim result As DataTable

        sql = "SELECT EINTRAG, WERT From Settings"
        sql += " Where ANWENDER='" & Replace(loginName, "'", "''") & "'"
        sql += " And REGISTER='" & Replace(registerName, "'", "''") & "'"
        ' An empty key name returns all EINTRAG/WERT pairs of the register; a key name narrows the
        ' result to that entry.
        If keyName.Length <> 0 Then
            sql += " And EINTRAG='" & Replace(keyName, "'", "''") & "'"
        End If

        result = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        Return result
    End Function

    Public Shared Function GetFavoriten(benutzerID As String, keyValue As String, connectString As String) As List(Of String)
        Dim dt As DataTable
        Dim result As New List(Of String)

        Dim sql As String = "SELECT WERT From Settings"
        sql += " Where ANWENDER='" & Replace(benutzerID, "'", "''") & "'"
        ' The register is fixed to Favoriten; each stored value is its own row, so one key can
        ' yield several list entries.
        sql += " And REGISTER='" & "Favoriten" & "'"
        sql += " And EINTRAG='" & Replace(keyValue, "'", "''") & "'"

        dt = DataLayer.GetData(sql, Nothing, connectString, pt, "", Nothing)
        ' A Nothing table yields an empty list rather than Nothing.
        If Not dt Is Nothing Then
            For Each dr As DataRow In dt.Rows
                result.Add(Format.ToString(dr("WERT")))
            Next
        End If
        Return result
    End Function

    Public Shared Function GetValue(ByVal vBenutzerID As String, ByVal vCategory As String, ByVal vItem As String, ByVal vDefault As String, connectString As String) As String
        Dim value As String

        Dim strSql As String = "Select WERT From Settings"
        strSql += " Where ANWENDER='" & Replace(vBenutzerID, "'", "''") & "'"
        If vCategory.Length = 0 Then
            strSql += " And REGISTER='Current'"
        Else
            strSql += " And REGISTER='" & Replace(vCategory, "'", "''") & "'"
        End If
        strSql += " And EINTRAG='" & Replace(vItem, "'", "''") & "'"

        value = DataLayer.GetSingleStringValue(strSql, Nothing, connectString, pt, "", Nothing)
        ' Only the default is trimmed: with no stored value and a default of " 5 " the result is
        ' "5", while a stored " 5 " comes back unchanged. An entry cleared by WriteValue holds "-"
        ' and is returned as "-", not as the default.
        If value.Length = 0 Then value = vDefault.Trim
        Return value
    End Function

    ''' <summary>
    ''' Replaces one entry by first deleting the matching row and then calling UpdateRow with
    ''' ANWENDER, REGISTER and EINTRAG as match columns and WERT as the value. If the delete reports
    ''' an error, the method returns without writing. The caller gets no indication either way.
    ''' </summary>
    Public Shared Sub WriteValue(ByVal userLogin As String, ByVal category As String, ByVal vItem As String, ByVal vWert As String, connectString As String)
        Dim columnsWhere(), columnsValue() As String
        Dim valuesWhere(), valuesValue() As String
        Dim result As DataLayer.DbOperationResult
        Dim vRegister As String = category

        If vRegister.Length = 0 Then vRegister = "Current"

        Dim strSql As String = "DELETE FROM Settings"
        strSql += " Where ANWENDER='" & Replace(userLogin, "'", "''") & "'"
        strSql += " And REGISTER='" & Replace(vRegister, "'", "''") & "'"
        strSql += " And EINTRAG='" & Replace(vItem, "'", "''") & "'"
        result = DataLayer.ExecuteSqlCommand(strSql, connectString, pt)
        If result.ErrorMessage.Length <> 0 Then
            Return
        End If

        ' For example, WriteValue(u, "", "X", "", cs) writes WERT "-" for entry X under REGISTER
        ' Current.
        If vWert.Length = 0 Then vWert = "-"
        columnsWhere = New String() {"ANWENDER", "REGISTER", "EINTRAG"}
        valuesWhere = New String() {userLogin, vRegister, vItem}
        columnsValue = New String() {"WERT"}
        valuesValue = New String() {vWert}


        result = DataLayer.UpdateRow(cTableName, columnsWhere, valuesWhere, columnsValue, valuesValue, userLogin, connectString, pt, False, False)
        If result.ErrorMessage.Length <> 0 Then
            Return
        End If
    End Sub

    ''' <summary>
    ''' Writes WERT without a delete step. With an empty sub-register, the row is matched on user,
    ''' register and key alone, and SUBREGISTER is set to "-" together with WERT. When a
    ''' sub-register is given, it is part of the match and only WERT changes. The result is not
    ''' inspected.
    ''' </summary>
    Public Shared Sub WriteValue(ByVal benutzerID As String, ByVal pRegister As String, ByVal pSubRegister As String, ByVal pItem As String, ByVal pWert As String, connectString As String)
        Dim vRegister As String = pRegister
        If vRegister.Length = 0 Then vRegister = "Current"
        If pWert.Length = 0 Then pWert = "-"
        Dim result As DataLayer.DbOperationResult


        If pSubRegister.Length = 0 Then
            pSubRegister = "-"
            Dim columnsWhere() As String = New String() {"ANWENDER", "REGISTER", "EINTRAG"}
            Dim valuesWhere() As String = New String() {benutzerID, vRegister, pItem}

            Dim columnsValue() As String = New String() {"SUBREGISTER", "WERT"}
            Dim valuesValue() As String = New String() {pSubRegister, pWert}

            result = DataLayer.UpdateRow(cTableName, columnsWhere, valuesWhere, columnsValue, valuesValue, benutzerID, connectString, pt, False, False)
        Else
            Dim columnsWhere() As String = New String() {"ANWENDER", "REGISTER", "SUBREGISTER", "EINTRAG"}
            Dim valuesWhere() As String = New String() {benutzerID, vRegister, pSubRegister, pItem}

            Dim columnsValue() As String = New String() {"WERT"}
            Dim valuesValue() As String = New String() {pWert}

            result = DataLayer.UpdateRow(cTableName, columnsWhere, valuesWhere, columnsValue, valuesValue, benutzerID, connectString, pt, False, False)
        End If
    End Sub

    Public Shared Sub WriteFavorit(ByVal benutzerID As String, ByVal strItem As String, ByVal strWert As String, connectString As String)
        Dim columns(), values() As String
        Dim vRegister As String

        vRegister = "Favoriten"

        ' The placeholder is applied before the existence check, so an empty value and "-" count
        ' as the same favourite.
        If strWert.Length = 0 Then strWert = "-"
        columns = New String() {"ANWENDER", "REGISTER", "EINTRAG", "WERT"}
        values = New String() {benutzerID, vRegister, strItem, strWert}

        ' If RowIsAdded returns True for these four column values the method stops without adding;
        ' otherwise a new row is added.
        If DataLayer.RowIsAdded(cTableName, columns, values, connectString, pt, False) Then
            Return
        End If
        Dim result As DataLayer.DbOperationResult = DataLayer.AddRow(cTableName, columns, values, benutzerID, connectString, pt, False)
        If result.ErrorMessage.Length <> 0 Then
            Return
        End If
    End Sub

    Public Shared Sub RemoveFavorit(ByVal benutzerID As String, ByVal strItem As String, ByVal strWert As String, connectString As String)
        Dim columns(), values() As String
        Dim vRegister As String = "Favoriten"

        ' All four columns must match and no "-" substitution is made here, so a favourite written
        ' with an empty value is removed only by passing "-" as strWert.
        columns = New String() {"ANWENDER", "REGISTER", "EINTRAG", "WERT"}
        values = New String() {benutzerID, vRegister, strItem, strWert}

        Dim result As DataLayer.DbOperationResult = DataLayer.DeleteRow(cTableName, columns, values, connectString, pt)
    End Sub
End Class
End Namespace
