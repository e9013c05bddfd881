Namespace Data
    ''' <summary>
    ''' Schema members of Db that hand on to gecko.runtime.DataLayer (and DbAll for new tables). The
    ''' gecko database is SQL Server, so every call names ProviderType.SqlServer.
    ''' </summary>
    Partial Public Class Db
        ''' <summary>
        ''' Every DataLayer call in this part of Db reads this one constant, so changing it moves
        ''' all of them to another provider at once; DbTableCreate goes through DbAll and does not
        ''' use it.
        ''' </summary>
        Private Const ptGecko As gecko.runtime.DataLayer.ProviderType = gecko.runtime.DataLayer.ProviderType.SqlServer

        Public Shared Function DbFieldExists(tableName As String, fieldName As String, connectString As String) As Boolean
            ' The result is DataLayer's Boolean, passed back unchanged.
            Return gecko.runtime.DataLayer.DbFieldExists(tableName, fieldName, connectString, ptGecko)
        End Function

        ''' <summary>Adds a column; typeName is one of the DataTyp words ("Text", "SmallInt", "Integer", "BigInt", "Single", "Double", "Memo", "Blob", "Date"). True when added or already there.</summary>
        Public Shared Function DbFieldAdd(tableName As String, fieldName As String, typeName As String, size As Integer, connectString As String) As Boolean
            ' The name is upper-cased before matching, so "bigint" and "BigInt" both give Int64. A
            ' null typeName throws a NullReferenceException at ToUpper.
            Dim ft As gecko.runtime.DataLayer.FieldType
            Select Case typeName.ToUpper
                Case "SMALLINT" : ft = gecko.runtime.DataLayer.FieldType.Int16
                Case "INTEGER" : ft = gecko.runtime.DataLayer.FieldType.Int32
                Case "BIGINT" : ft = gecko.runtime.DataLayer.FieldType.Int64
                Case "SINGLE" : ft = gecko.runtime.DataLayer.FieldType.Single
                Case "DOUBLE" : ft = gecko.runtime.DataLayer.FieldType.Double
                Case "MEMO" : ft = gecko.runtime.DataLayer.FieldType.Memo1
                Case "BLOB" : ft = gecko.runtime.DataLayer.FieldType.BLOB
                Case "DATE" : ft = gecko.runtime.DataLayer.FieldType.Date
                ' "Text" and any word not listed above, including a misspelling or "", give a text
                ' column of the given size rather than an error.
                Case Else : ft = gecko.runtime.DataLayer.FieldType.Text
            End Select
            ' DataLayer reports its outcome as a message string, and "" means success, so Length =
            ' 0 becomes True. Only fieldName is trimmed; tableName goes on as given.
            Return gecko.runtime.DataLayer.DbFieldAdd(tableName, fieldName.Trim, ft, size, connectString, ptGecko).Length = 0
        End Function

        Public Shared Function DbFieldDelete(tableName As String, fieldName As String, connectString As String) As Boolean
            ' This is the Boolean form of DbFieldDeleteX and drops the message. Callers that need
            ' the reason call DbFieldDeleteX.
            Return DbFieldDeleteX(tableName, fieldName, connectString).Length = 0
        End Function

        Public Shared Function DbFieldDeleteX(tableName As String, fieldName As String, connectString As String) As String
            ' The return is DataLayer's message, "" on success, as DbFieldDelete relies on.
            Return gecko.runtime.DataLayer.DbFieldDelete(tableName, fieldName, connectString, ptGecko)
        End Function

        Public Shared Function DbFieldResize(tableName As String, fieldName As String, newSize As Integer, connectString As String) As Boolean
            ' This goes to DataLayer's text-column resize. The result is True only when DataLayer
            ' returns an empty message.
            Return gecko.runtime.DataLayer.DbTextFieldResize(tableName, fieldName, newSize, connectString, ptGecko).Length = 0
        End Function

        Public Shared Function DbFieldChange(tableName As String, fieldName As String, newType As DbType, connectString As String) As String
            ' The cast goes by number only: newType's integer value must equal the wanted
            ' FieldType member's value, with no name mapping as in DbFieldAdd. The message string
            ' is returned as is, not turned into a Boolean.
            Return gecko.runtime.DataLayer.DbTextFieldTo(tableName, fieldName, CType(CInt(newType), gecko.runtime.DataLayer.FieldType), connectString, ptGecko)
        End Function

        Public Shared Function DbTableExists(tableName As String, connectString As String) As Boolean
            Return gecko.runtime.DataLayer.DbTableExists(tableName, connectString, ptGecko)
        End Function

        Public Shared Function DbTableDelete(tableName As String, connectString As String) As Boolean
            ' DataLayer's Boolean is returned directly, with no message.
            Return gecko.runtime.DataLayer.DbTableDelete(tableName, connectString, ptGecko)
        End Function

        ''' <summary>Creates a table of the DbAll catalogue; "" when created.</summary>
        Public Shared Function DbTableCreate(tableName As String, connectString As String, Optional tableSchema As DataTable = Nothing) As String
            ' DbAll receives no provider type, and tableSchema may be Nothing.
            Return DbAll.CreateTable(tableName, connectString, tableSchema)
        End Function

        ''' <summary>Writes an error to the error log (GeckoErrLog.xml); never throws.</summary>
        Public Shared Sub WriteErrLogNew(source As String, message As String, sqlCommand As String, connectString As String, info1 As String, info2 As String)
            ' The empty Catch also covers a failure inside RemovePartString, so a bad
            ' connectString cannot escape from here either. info1 and info2 are not written.
            Try
                Dim nl = Environment.NewLine
                ' The entry is laid out as the message, a blank line, the connection string after
                ' RemovePartString, then the source under "Ereignis" and the command.
                gecko.runtime.DataLayer.WriteErrorLog(message & nl & nl & "ConnectString: " & gecko.runtime.DataLayerSqlClient.RemovePartString(connectString) &
                                                      nl & "Ereignis: " & source & nl & "Command: " & sqlCommand)
            Catch
            End Try
        End Sub

        ''' <summary>True for the real DateTime columns of the catalogue; all other dates are text 'dd.MM.yyyy'.</summary>
        Public Shared Function IsDateTimeDbField(tableName As String, fieldName As String) As Boolean
            ' Both table and field names are upper-cased, so the match ignores case:
            ' ("gwrProject", "pdatok") gives True.
            Dim feld = fieldName.ToUpper
            Select Case tableName.ToUpper
                Case "PORTAL_USERS"
                    Return feld = "CREATIONDATE" Or feld = "LASTLOGINDATE" Or feld = "LASTACTIVITYDATE"
                Case "PORTAL_GUESTS"
                    Return feld = "CREATIONDATE" Or feld = "LASTLOGINDATE" Or feld = "LASTACTIVITYDATE" Or feld = "LASTPASSWORDCHANGEDDATE"
                Case "GWRPROJECT"
                    Return feld = "PDATIN" Or feld = "PDATOK" Or feld = "PDATBB" Or feld = "PDATBE" Or feld = "PMUTDAT" Or feld = "PEXPDAT"
                Case "BAUJOURNAL"
                    Return feld = "VORGANGDATE"
            End Select
            ' This is reached by any table not listed and by a listed table whose field did not
            ' match.
            Return False
        End Function
    End Class
End Namespace
