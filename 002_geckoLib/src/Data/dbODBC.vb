' ODBC counterpart of the SQL Server helper, using the connection string unchanged and offering no
' parameter binding. Execute returns the exception instead of throwing. GetDataArray, GetDataTable
' and GetDataReader log errors through Db.WriteErrLogNew and return Nothing. GetDataReader keeps
' its connection open until the caller closes the returned reader.
Option Strict On
Option Explicit On 
Option Infer On

Imports Microsoft.VisualBasic
Imports gecko.[lib].Runtime
Imports System.Data.Odbc


Namespace Data

   Friend Class dbODBC

      Private m_connection As String = String.Empty


      '----------------------------------------------------------------------------
      '--- Konstruktor
      '----------------------------------------------------------------------------
      Friend Sub New(ByVal connectString As String)
         ' Unlike dbMsSql, no provider part is removed; the string goes to OdbcConnection as
         ' given.
         m_connection = connectString
      End Sub


      '----------------------------------------------------------------------------
      '--- Ausführen von SQL, ohne Liefergebnis
      '----------------------------------------------------------------------------
      Friend Function Execute(ByVal sqlCmd As String) As Exception

         Dim retException As Exception = Nothing

         Try
            ' Errors from opening the connection or running the command are caught and returned.
            ' The Using block closes the connection in both cases.
            Using conn As New OdbcConnection(m_connection)

               Dim cmd As New OdbcCommand(sqlCmd, conn)
               cmd.Connection.Open()
               cmd.ExecuteNonQuery()

            End Using

         Catch ex As Exception
            retException = ex
         End Try

         Return retException

      End Function


      '----------------------------------------------------------------------------
      '--- Array mit Daten
      '----------------------------------------------------------------------------
      Friend Function GetDataArray(ByVal strSqlCommand As String) As ArrayList

         ' Only the first column of each row is collected, converted by Check.IsVar. On an error
         ' the list is Nothing, or partly filled if some rows were already read.
         GetDataArray = Nothing

         Using conn As New OdbcConnection(m_connection)

            Using cmd As New OdbcCommand(strSqlCommand, conn)
               Try
                  conn.Open()
                  Dim reader As OdbcDataReader = cmd.ExecuteReader(CommandBehavior.Default)

                  If reader IsNot Nothing Then
                     GetDataArray = New ArrayList

                     Do While reader.Read
                        GetDataArray.Add(Check.IsVar(reader.Item(0)))
                     Loop
                     reader.Close()
                  End If

               Catch ex As Exception
                  Call Db.WriteErrLogNew(ex.Source.ToString, ex.Message.ToString, strSqlCommand, "", "", "")
               End Try

            End Using
         End Using

      End Function


      '----------------------------------------------------------------------------
      '--- Liefert ein Datatable
      '----------------------------------------------------------------------------
      Friend Function GetDataTable(ByVal SqlSelectCommand As String) As DataTable

         Using conn As New OdbcConnection(m_connection)

            Using cmd As New OdbcCommand(SqlSelectCommand, conn)
               Using da As New OdbcDataAdapter(cmd)
                  da.MissingSchemaAction = MissingSchemaAction.Add

                  Try
                     Dim dt As New DataTable("GeckoDataSet")
                     dt.BeginLoadData()
                     da.Fill(dt)
                     dt.EndLoadData()
                     conn.Close()

                     ' On success the filled table is returned, even when it has no rows. An error
                     ' is logged, and the method then returns Nothing.
                     If dt IsNot Nothing Then Return dt

                  Catch ex As Exception
                     Call Db.WriteErrLogNew(ex.Source.ToString, ex.Message.ToString, SqlSelectCommand, m_connection, "", "")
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
      Friend Function GetDataReader(ByVal strSqlCommand As String) As IDataReader

         GetDataReader = Nothing

         ' The connection stays open after the method returns; CommandBehavior.CloseConnection
         ' closes it when the caller closes the reader. On failure the result is Nothing.
         Dim conn As New OdbcConnection(m_connection)
         Using cmd As New OdbcCommand(strSqlCommand, conn)
            Try
               conn.Open()
               GetDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            Catch ex As Exception
               Call Db.WriteErrLogNew(ex.Source.ToString, ex.Message.ToString, strSqlCommand, m_connection, "", "")

               If conn.State = ConnectionState.Open Then conn.Close()
               If GetDataReader IsNot Nothing Then GetDataReader.Dispose()

            End Try
         End Using

      End Function


   End Class

End Namespace
