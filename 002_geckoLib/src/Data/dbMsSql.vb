' Wraps SqlClient access for one connection string. Each method opens its own connection, runs one
' command and closes the connection again, except GetDataReader, which leaves the connection open
' until the returned reader is closed. Errors are handled in different ways: Execute returns the
' exception, InsertBlobObject returns its message, GetDataArray, GetDataTable and GetDataReader
' log the error through Db.WriteErrLogNew and return Nothing, and RowIsAdded returns True.
' GetDataTable and GetDataReader can bind SQL parameters taken from the DefaultValue of the key
' columns passed in.
Option Strict On
Option Explicit On 
Option Infer On

Imports System.Data.SqlClient

Imports gecko.[lib].Runtime


Namespace Data

   Friend Class dbMsSql

      Private m_ConnectString As String = String.Empty

      '----------------------------------------------------------------------------
      '--- Konstruktor
      '----------------------------------------------------------------------------
      Friend Sub New(ByVal connectString As String)
         ' A provider part is removed from the connection string, because SqlConnection rejects a
         ' Provider keyword.
         m_ConnectString = Db.RemoveProviderFromConnectString(connectString)
      End Sub


      '----------------------------------------------------------------------------
      '--- Ausführen SQL-Kommando
      '----------------------------------------------------------------------------
      Friend Function Execute(ByVal sqlCmd As String) As Exception

         ' Nothing means the command succeeded; otherwise the caught exception is returned instead
         ' of thrown.
         Dim retException As Exception = Nothing

         Using conn As New SqlClient.SqlConnection(m_ConnectString)

            conn.StatisticsEnabled = False

            Using cmd As New SqlCommand(sqlCmd, conn)
               Try
                  conn.Open()
                  cmd.ExecuteNonQuery()
                  conn.Close()

               Catch ex As Exception
                  retException = ex
                  If conn.State = ConnectionState.Open Then conn.Close()
               End Try
            End Using
         End Using

         Return retException

      End Function


      '----------------------------------------------------------------------------
      '--- Liefert TRUE, wenn Datensatz mit sqlSelectCommand existiert;
      '--- dient z.B. der Feststellung, ob ein Datensatz geupdatet oder geadded wird
      '----------------------------------------------------------------------------
      Friend Function RowIsAdded(ByVal sqlSelectCommand As String) As Boolean

         ' The result starts as True and becomes False only when ExecuteScalar returns Nothing,
         ' which happens when the query returns no row. A row whose first column is NULL gives
         ' DBNull, not Nothing, and still counts as True. When the query throws, the result also
         ' stays True.
         RowIsAdded = True

         Using conn As New SqlClient.SqlConnection(m_ConnectString)

            conn.StatisticsEnabled = False

            Using cmd As New SqlCommand(sqlSelectCommand, conn)
               Try
                  conn.Open()
                  Dim id As Object = cmd.ExecuteScalar()
                  If id Is Nothing Then
                     RowIsAdded = False
                  End If
                  conn.Close()

               Catch ex As Exception
                  If conn.State = ConnectionState.Open Then conn.Close()
               End Try
            End Using
         End Using

      End Function


      '----------------------------------------------------------------------------
      '--- Liefert einen ArraList von Werten
      '----------------------------------------------------------------------------
      Friend Function GetDataArray(ByVal strSqlCommand As String) As ArrayList

         ' Only the first column of each row is collected, converted by Check.IsVar. If the query
         ' fails, the result is Nothing. If reading fails after some rows, the partly filled list
         ' is returned.
         GetDataArray = Nothing

         Using conn As New SqlClient.SqlConnection(m_ConnectString)

            conn.StatisticsEnabled = False

            Using cmd As New SqlCommand(strSqlCommand, conn)
               Try
                  conn.Open()
                  Dim reader As SqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)

                  If reader IsNot Nothing Then
                     GetDataArray = New ArrayList

                     Do While reader.Read
                        GetDataArray.Add(Check.IsVar(reader.Item(0)))
                     Loop
                     reader.Close()
                  End If

                  conn.Close()
               Catch ex As Exception
                  Call Db.WriteErrLogNew(ex.Source.ToString, ex.Message.ToString, strSqlCommand, m_ConnectString, "", "")
                  If conn.State = ConnectionState.Open Then conn.Close()
               End Try
            End Using
         End Using

      End Function


      '----------------------------------------------------------------------------
      '--- Liefert ein Datatable
      '----------------------------------------------------------------------------
      Friend Function GetDataTable(ByVal SqlSelectCommand As String,
                                   Optional ByVal keyColumn() As DataColumn = Nothing) As DataTable

         Using conn As New SqlConnection(m_ConnectString)

            conn.StatisticsEnabled = False

            Using cmd As New SqlCommand(SqlSelectCommand, conn)

               ' Each key column becomes the parameter "@" plus its column name, with the column's
               ' DefaultValue as value. For strings, an empty value, "..." or "--" is sent as "-";
               ' any other value is passed through gFormat.StripHochkomma and sized by MaxLength.
               ' Example: a column KANTON with DefaultValue "" binds @KANTON = "-".
               If Not keyColumn Is Nothing Then
                  Dim sqlType As SqlDbType
                  Dim col As DataColumn
                  For idx As Integer = 0 To keyColumn.Length - 1
                     col = keyColumn(idx)
                     sqlType = Db.MapDataTypeSqlDb(col.DataType.FullName)

                     If col.DataType.FullName = "System.String" Then
                        Dim Value As String = col.DefaultValue.ToString()
                        If Value.Length = 0 Or Value = "..." Or Value = "--" Then
                           Value = "-"
                        Else
                           Value = gFormat.StripHochkomma(Value)
                        End If
                        cmd.Parameters.Add("@" & col.ColumnName, sqlType, col.MaxLength).Value = Value
                     Else
                        cmd.Parameters.Add("@" & col.ColumnName, sqlType).Value = col.DefaultValue
                     End If
                  Next
               End If

               Using da As New SqlClient.SqlDataAdapter(cmd)
                  ' The table has no columns beforehand, so MissingSchemaAction.Add lets Fill
                  ' create them from the result set.
                  da.MissingSchemaAction = MissingSchemaAction.Add

                  Try
                     Dim dt As New DataTable("GeckoDataSet")
                     dt.BeginLoadData()
                     da.Fill(dt)
                     dt.EndLoadData()
                     conn.Close()

                     ' On success the filled table is returned, even when it has no rows. Any
                     ' error is logged, and the method falls through to Return Nothing.
                     If dt IsNot Nothing Then Return dt

                  Catch ex As Exception
                     Call Db.WriteErrLogNew(ex.Source.ToString, ex.Message.ToString, SqlSelectCommand, m_ConnectString, "", "")
                     If conn.State = ConnectionState.Open Then conn.Close()
                  End Try
               End Using
            End Using
         End Using

         Return Nothing

      End Function


      '----------------------------------------------------------------------------
      '--- Liefert einen Reader
      '--- Den Reader im aufrufenden Programm unbedingt Schliessen--> .close
      '----------------------------------------------------------------------------
      Friend Function GetDataReader(ByVal strSqlCommand As String,
                                    Optional ByVal keyColumn() As DataColumn = Nothing) As IDataReader

         GetDataReader = Nothing

         ' The connection is not in a Using block because it must stay open while the caller
         ' reads. CommandBehavior.CloseConnection closes it when the reader is closed, which is
         ' why the caller has to close the reader.
         Dim conn As New SqlConnection(m_ConnectString)
         conn.StatisticsEnabled = False
         Using cmd As New SqlCommand(strSqlCommand, conn)

            If Not keyColumn Is Nothing Then
               Dim sqlType As SqlDbType
               Dim col As DataColumn
               For idx As Integer = 0 To keyColumn.Length - 1
                  col = keyColumn(idx)
                  sqlType = Db.MapDataTypeSqlDb(col.DataType.FullName)

                  If col.DataType.FullName = "System.String" Then
                     Dim Value As String = col.DefaultValue.ToString()
                     If Value.Length = 0 Or Value = "..." Or Value = "--" Then
                        Value = "-"
                     Else
                        Value = gFormat.StripHochkomma(Value)
                     End If
                     cmd.Parameters.Add("@" & col.ColumnName, sqlType, col.MaxLength).Value = Value
                  Else
                     cmd.Parameters.Add("@" & col.ColumnName, sqlType).Value = col.DefaultValue
                  End If
               Next
            End If

            Try
               conn.Open()
               GetDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            Catch ex As Exception
               Call Db.WriteErrLogNew(ex.Source.ToString, ex.Message.ToString, strSqlCommand, m_ConnectString, "", "")

               If conn.State = ConnectionState.Open Then conn.Close()
               If GetDataReader IsNot Nothing Then GetDataReader.Dispose()
            End Try

         End Using

      End Function


      '----------------------------------------------------------------------------
      '--- Einfügen vom Object-Datencontent
      '----------------------------------------------------------------------------
      Friend Function InsertBlobObject(ByVal strSqlCommand As String, ByVal content() As Byte) As String

         InsertBlobObject = String.Empty

         Using conn As New SqlConnection(m_ConnectString)

            Using cmd As New SqlCommand(strSqlCommand, conn)
               ' The SQL text must contain an @CONTENT placeholder. The byte array is bound to it
               ' as SqlDbType.Image, and the return value is empty on success or holds the error
               ' message.
               cmd.Parameters.Add(New SqlParameter("@CONTENT", SqlDbType.Image))
               cmd.Parameters("@CONTENT").Value = content

               Try
                  conn.Open()
                  cmd.ExecuteNonQuery()
                  conn.Close()

               Catch ex As Exception
                  InsertBlobObject = ex.Message.ToString()
                  If conn.State = ConnectionState.Open Then conn.Close()
               End Try
            End Using
         End Using

      End Function

   End Class
End Namespace
