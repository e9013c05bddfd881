' Runs SQL against one OLE DB connection string given at construction, opening a new connection
' for each call. Each method reports failure in its own way. Execute returns the exception,
' InsertBlobObject returns the message text, and RowIsAdded returns True. GetDataArray and
' GetDataTable log through Db.WriteErrLogNew and return Nothing. GetDataReader logs provider
' errors and rethrows others. GetDataTable and GetDataReader can bind parameters built from
' DataColumn definitions.
Imports System.Data.OleDb

Imports gecko.lib.Runtime

Namespace Data

	Friend Class dbOLEDB

		Private m_ConnectString As String = String.Empty

#Region " Begin "

		Friend Sub New(ByVal connectString As String)
			m_ConnectString = connectString
		End Sub

#End Region

#Region " Execute "

		''' <summary>
		''' Returns Nothing on success; otherwise the caught exception, so callers must test the
		''' result rather than rely on a throw.
		''' </summary>
		Friend Function Execute(ByVal sqlCmd As String) As Exception

			Dim outError As Exception = Nothing

			Using xConnection As OleDbConnection = New OleDbConnection(m_ConnectString)

				Using xCommand As OleDbCommand = New OleDbCommand(sqlCmd, xConnection)

					Try
						xConnection.Open()
						xCommand.ExecuteNonQuery()
					Catch ex As Exception
						outError = ex
						If xConnection.State = ConnectionState.Open Then xConnection.Close()
					End Try

				End Using

			End Using

			Return outError

		End Function

#End Region


#Region " RowIsAdded "

		''' <summary>
		''' Returns False only when the query yields no row at all; a row whose first column is
		''' DBNull still counts as found. Any exception leaves the result True.
		''' </summary>
		Friend Function RowIsAdded(ByVal sqlSelectCommand As String) As Boolean

			Dim outResult As Boolean = True

			Using cn As OleDbConnection = New OleDbConnection(m_ConnectString)

				Using com As OleDbCommand = New OleDbCommand(sqlSelectCommand, cn)

					Try
						cn.Open()
						Dim result As Object = com.ExecuteScalar()
						If result Is Nothing Then outResult = False
						cn.Close()
					Catch fel As Exception
						If cn.State = ConnectionState.Open Then cn.Close()
					End Try

				End Using

			End Using

			Return outResult

		End Function
#End Region


#Region " GetDataArray "

		''' <summary>
		''' Collects only the first column of each row. A failure before reading returns Nothing,
		''' while a failure during reading returns the values collected so far.
		''' </summary>
		Friend Function GetDataArray(ByVal strSqlCommand As String) As ArrayList

			Dim outArray As ArrayList = Nothing

			Using cn As OleDbConnection = New OleDbConnection(m_ConnectString)

				Using cmd As OleDbCommand = New OleDbCommand(strSqlCommand, cn)

					Try

						cn.Open()
						Dim dr As OleDbDataReader = cmd.ExecuteReader(CommandBehavior.Default)

						If Not dr Is Nothing Then
							outArray = New ArrayList
							While dr.Read()
								outArray.Add(Check.IsVar(dr.Item(0)))
							End While
							dr.Close()
						End If

					Catch ex As Exception
						Db.WriteErrLogNew( _
						 ex.Source.ToString, _
						 ex.Message.ToString, _
						 strSqlCommand, _
						 "", _
						 "", _
						 "")
						If cn.State = ConnectionState.Open Then cn.Close()
					End Try

				End Using

			End Using

			Return outArray

		End Function

#End Region

#Region " GetDataTable "

		Friend Function GetDataTable(ByVal SqlSelectCommand As String, Optional ByVal keyColumn() As DataColumn = Nothing) As DataTable

			Using Cnx As OleDbConnection = New OleDbConnection(m_ConnectString)

				Using Cmd As OleDbCommand = New OleDbCommand(SqlSelectCommand, Cnx)

					' One parameter per key column, named "@" plus the column name. OLE DB binds
					' by position, so the array order must match the placeholder order in the SQL.
					' Each value comes from the column's DefaultValue; an empty string, "..." or
					' "--" is sent as "-".
					If keyColumn IsNot Nothing Then
						For Ix As Integer = 0 To keyColumn.Length - 1
							Dim col As DataColumn = keyColumn(Ix)
							Dim oType As OleDbType = Db.MapDataTypeOleDb(col.DataType.FullName)
							If col.DataType.FullName = "System.String" Then
								Dim val As String = col.DefaultValue.ToString
								If val.Length = 0 Or val = "..." Or val = "--" Then
									val = "-"
								Else
									val = gFormat.StripHochkomma(val)
								End If
								Cmd.Parameters.Add("@" & col.ColumnName, _
								oType, col.MaxLength).Value = val
							Else
								Cmd.Parameters.Add("@" & col.ColumnName, _
								oType).Value = col.DefaultValue
							End If
						Next
					End If

					Using Adapter As New OleDbDataAdapter(Cmd)
						' Adds columns from the result set to the empty table, so the table's
						' shape follows the query.
						Adapter.MissingSchemaAction = MissingSchemaAction.Add

						Try
							Dim tb As New DataTable("GeckoDataSet")
							' BeginLoadData suspends notifications and constraint checks during
							' Fill; EndLoadData restores them.
							tb.BeginLoadData()
							Adapter.Fill(tb)
							tb.EndLoadData()
							Cnx.Close()
							If tb IsNot Nothing Then Return tb
						Catch ex As Exception
							Db.WriteErrLogNew( _
							 ex.Source.ToString, _
							 ex.Message.ToString, _
							 SqlSelectCommand, _
							 String.Empty, _
							 "", _
							 "")
							If Cnx.State = ConnectionState.Open Then Cnx.Close()
						End Try

					End Using

				End Using

			End Using

			Return Nothing

		End Function

#End Region

#Region " GetDataReader "

		Friend Function GetDataReader(ByVal strSqlCommand As String, _
		Optional ByVal keyColumn() As DataColumn = Nothing) As IDataReader

			Dim outResult As IDataReader = Nothing

			' Not in a Using block because the returned reader needs the connection open. With
			' CommandBehavior.CloseConnection, closing the reader also closes the connection.
			Dim cn As OleDbConnection = New OleDbConnection(m_ConnectString)

			Using cmd As OleDbCommand = New OleDbCommand(strSqlCommand, cn)

				' Parameters are built exactly as in GetDataTable, including the "-" substitution
				' for empty, "..." and "--" strings.
				If keyColumn IsNot Nothing Then
					For Ix As Integer = 0 To keyColumn.Length - 1
						Dim col As DataColumn = keyColumn(Ix)
						Dim oType As OleDbType = Db.MapDataTypeOleDb(col.DataType.FullName)
						If col.DataType.FullName = "System.String" Then
							Dim val As String = col.DefaultValue.ToString
							If val.Length = 0 Or val = "..." Or val = "--" Then
								val = "-"
							Else
								val = gFormat.StripHochkomma(val)
							End If
							cmd.Parameters.Add("@" & col.ColumnName, _
							oType, col.MaxLength).Value = val
						Else
							cmd.Parameters.Add("@" & col.ColumnName, _
							oType).Value = col.DefaultValue
						End If
					Next
				End If

				Try
					cn.Open()
					outResult = cmd.ExecuteReader(CommandBehavior.CloseConnection)
				Catch ex As OleDbException
					Db.WriteErrLogNew( _
					 ex.Source.ToString, _
					 ex.Message.ToString, _
					 strSqlCommand, _
					 String.Empty, _
					 "", _
					 "")
					If cn.State = ConnectionState.Open Then cn.Close()
					If outResult IsNot Nothing Then outResult.Dispose()
				Catch
					If outResult IsNot Nothing Then outResult.Dispose()
					cn.Dispose()
					Throw
				End Try

			End Using

			Return outResult

		End Function

#End Region

#Region " InsertBlobObject "


		''' <summary>
		''' The SQL must hold exactly one parameter placeholder, bound to the byte array. Returns an
		''' empty string on success and the exception message on failure.
		''' </summary>
		Friend Function InsertBlobObject(ByVal strSqlCommand As String, content As Byte()) As String

			Dim outError As String = String.Empty

			Using cn As OleDbConnection = New OleDbConnection(m_ConnectString)

				Using cmd As OleDbCommand = New OleDbCommand(strSqlCommand, cn)

					cmd.Parameters.Add(New OleDbParameter("@CONTENT", content))

					Try
						cn.Open()
						cmd.ExecuteNonQuery()
						cn.Close()
					Catch ex As Exception
						outError = ex.Message.ToString
						If cn.State = ConnectionState.Open Then cn.Close()
					End Try

				End Using

			End Using

			Return outError

		End Function

#End Region

	End Class

End Namespace
