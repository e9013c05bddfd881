' Manages roles in the user database. Role rows in Portal_Roles are listed, added, renamed and
' deleted, and user-to-role links in Portal_UserRoles are set, read and removed. Each method takes
' the connection string as an argument and returns early when it is empty. All work goes through
' DataLayer with the shared provider type in pt, and PortalID is fixed to 0. The write methods
' return the DbOperationResult error message as a string, except AddUserRole, which throws it.
Option Explicit On
Imports gecko.runtime
Imports gecko.runtime.DataLayer
Namespace Sicherheit
    ''' <summary>
    ''' Funktionalität zur Verwaltung von Rollen als Gruppierung von Benutzern / -gruppen
    ''' </summary>
    ''' <remarks>
    ''' gespeicherte Daten:  connectUserDb(Portal_Roles (RoleID, PortalID, BEZ), Portal_UserRoles (RoleID,UserID))
    ''' </remarks>
    Public Class Roles
        ''' <summary>
        ''' This provider type is shared by every call here, including the Shared AddUserRole.
        ''' </summary>
        Private Shared pt As DataLayer.ProviderType = DataLayer.ProviderType.SQLSERVER

        ''' <summary>
        ''' alle Rollen lesen
        ''' </summary>
        Public Function GetPortalRoles(connectUserDb As String) As DataTable
            Dim tab As DataTable
            Dim sql As String
            Dim connect As String
            Dim portalID As Integer

            connect = connectUserDb

            ' Only the empty case is handled, since Length is read directly on the argument; the
            ' caller must not pass Nothing.
            If connect.Length = 0 Then
                Return Nothing
            End If

            portalID = 0

            ' The query returns only roles with PortalID 0, the value AddRole and SaveRole write.
            sql = "SELECT RoleID, BEZ"
            sql &= " From Portal_Roles"
            sql &= " Where PortalID=" & portalID.ToString()
            ' führt sql aus, erwartet data return
            tab = DataLayer.GetData(sql, Nothing, connect, pt, "", Nothing)
            Return tab
        End Function

        ''' <summary>
        ''' neue Rolle anlegen
        ''' </summary>
        ''' <returns>RoleID</returns>
        Public Function AddRole(roleName As String, connectUserDb As String) As String
            Dim connect As String
            Dim portalID As Integer
            Dim r As DataLayer.DbOperationResult

            connect = connectUserDb
            If connect.Length = 0 Then
                Return String.Empty
            End If

            portalID = 0
            ' The key is made here rather than by the database, so it can be handed back to the
            ' caller after the insert.
            Dim roleID As String = FormatValue.NewGUID()

            Dim spalten() As String = New String(2) {"RoleID", "PortalID", "BEZ"}
            Dim werte() As String = New String(2) {roleID, Convert.ToString(portalID), roleName}
            ' The row is inserted with SYSTEM as the acting user. An empty error message means
            ' success; otherwise an empty string tells the caller that no role was created.
            r = DataLayer.AddRow("Portal_Roles", spalten, werte, "SYSTEM", connect, pt, False)
            If r.ErrorMessage.Length() = 0 Then
                Return roleID
            End If
            Return ""
        End Function


        ''' <summary>
        ''' eine Rolle löschen
        ''' </summary>
        ''' <returns>error msg</returns>
        Public Function DeleteRole(roleId As String, connectUserDb As String) As String
            Dim connect As String
            Dim r As DataLayer.DbOperationResult

            connect = connectUserDb
            If connect.Length = 0 Then
                Return String.Empty
            End If

            Dim whereFields() As String = New String(0) {"RoleID"}
            Dim whereValues() As String = New String(0) {roleId}
            ' This deletes only the Portal_Roles row with this RoleID; links in Portal_UserRoles
            ' are not touched by this call.
            r = DataLayer.DeleteRow("Portal_Roles", whereFields, whereValues, connect, pt)
            Return r.ErrorMessage
        End Function

        ''' <summary>
        '''  rolle speichern
        ''' </summary>
        ''' <returns>error msg</returns>
        Public Function SaveRole(roleId As String, roleName As String, connectUserDb As String) As String
            Dim r As DataLayer.DbOperationResult
            Dim connect As String
            Dim ufs(0), ufw(0), uws(1), uww(1) As String

            connect = connectUserDb
            If connect.Length = 0 Then
                Return "Datenbankverbindung nicht bekannt."
            End If

            If roleId.Length = 0 Then
                roleId = FormatValue.NewGUID()
            End If

            ufs(0) = "RoleID"
            ufw(0) = roleId

            uws(0) = "BEZ"
            uws(1) = "PortalID"
            uww(0) = roleName
            uww(1) = "0"

            ' It updates BEZ and PortalID on the row whose RoleID matches ufw. uws and uww pair
            ' column names with their new values by index.
            r = DataLayer.UpdateRow("Portal_Roles", ufs, ufw, uws, uww, "SYSTEM", connect, pt, False, False)

            Return r.ErrorMessage
        End Function

        ''' <summary>
        ''' alle Mitglieder einer Role lesen
        ''' </summary>
        Public Function GetRoleMembers(roleId As String, connectUserDb As String) As DataTable
            Dim tab, tab2 As DataTable
            Dim sql, sqlIn As String
            Dim connect As String

            connect = connectUserDb
            If connect.Length = 0 Then
                Return Nothing
            End If
            sqlIn = ""
            sql = "SELECT UserID"
            sql &= " From Portal_UserRoles"
            ' Single quotes in roleId are doubled so the value stays inside the SQL string
            ' literal, and Nothing becomes an empty string.
            sql &= " Where RoleID='" & If(roleId, "").Replace("'", "''") & "'"
            ' führt sql aus, erwartet data return
            tab = DataLayer.GetData(sql, Nothing, connect, pt, "", Nothing)
            If Not tab Is Nothing Then
                Dim werte As String = ""
                For Each row As DataRow In tab.Rows
                    ' This builds a quoted, comma-separated list. Example: users A and B give
                    ' 'A','B', and the trailing comma is cut below to form ('A','B').
                    werte &= "'" & If(Format.ToString(row("UserID")), "").Replace("'", "''") & "',"
                Next
                If werte.Length <> 0 Then
                    werte = werte.Substring(0, werte.Length - 1)
                    sqlIn = "(" & werte & ")"
                End If
            End If
            ' With no member IDs the second query never runs, so an empty role returns Nothing
            ' rather than an empty table.
            tab2 = Nothing
            If sqlIn.Length <> 0 Then
                sql = "Select ID, BEZ, EMAIL"
                sql &= " From Portal_Users"
                sql &= " Where ID In " & sqlIn
                ' führt sql aus, erwartet data return
                tab2 = DataLayer.GetData(sql, Nothing, connect, pt, "", Nothing)
            End If
            Return tab2
        End Function

        ''' <summary>
        ''' fügt Benutzer zu einer Rolle hinzu
        ''' </summary>
        Public Shared Sub AddUserRole(roleId As String, userId As String, connectUserDb As String)
            Dim r As DataLayer.DbOperationResult
            Dim connect As String
            Dim uFs(0), uFw(0), fields(1), values(1) As String

            connect = connectUserDb
            If connect.Length = 0 Then
                Return
            End If

            ' errst löschen
            uFs(0) = "UserID"
            uFw(0) = userId
            ' This removes every role link of this user, not only the one for roleId, so on
            ' success the user ends up linked to roleId alone.
            r = DataLayer.DeleteRow("Portal_UserRoles", uFs, uFw, connect, pt)

            ' dann anfügen
            If r.ErrorMessage.Length() = 0 Then
                fields(0) = "RoleID"
                fields(1) = "UserID"
                values(0) = roleId
                values(1) = userId
                r = DataLayer.AddRow("Portal_UserRoles", fields, values, "SYSTEM", connect, pt, False)
            End If
            ' Whichever step failed leaves its message in r, and that message is raised as an
            ' exception that callers must catch.
            If r.ErrorMessage.Length() <> 0 Then
                Throw New System.Exception(r.ErrorMessage)
            End If
        End Sub

        ''' <summary>
        ''' Benutzer löschen
        ''' </summary>
        Public Function DeleteUserRole(roleId As String, userId As String, connectUserDb As String) As String
            Dim r As DataLayer.DbOperationResult
            Dim connect As String
            Dim Fs(1), Fw(1) As String

            connect = connectUserDb
            If connect.Length = 0 Then
                Return "Datenbankverbindung nicht bekannt."
            End If

            ' Fw holds the column names and Fs the values, passed in that order, so only the link
            ' matching both RoleID and UserID is removed.
            Fw(0) = "RoleID" : Fw(1) = "UserID"
            Fs(0) = roleId : Fs(1) = userId
            r = DataLayer.DeleteRow("Portal_UserRoles", Fw, Fs, connect, pt)

            Return r.ErrorMessage
        End Function

    End Class
End Namespace
