' Reads database structure through OLE DB schema tables and hands each result back in a Result
' object, so callers check ErrorMessage instead of catching exceptions. Each public function opens
' its own connection, asks GetOleDbSchemaTable for one schema with restriction arrays, and closes
' the connection before returning. GetIndexe then post-processes the index or primary-key table:
' it drops unwanted columns, removes system-table rows and, when asked, appends fixed rows flagged
' in a NEU column for indexes and primary keys the database lacks. The two private Add functions
' are only reached from GetIndexe after that NEU column exists.
Imports System.Data

Imports gecko.lib.Runtime


Namespace Data

	Public Class DbSchema

#Region " Schemas "

		''' <summary>
		''' Selects which schema GetSchemaFor reads; a value outside these three leaves Tabelle as
		''' Nothing with an empty ErrorMessage.
		''' </summary>
		Public Enum SchemaIndex
			Prozeduren = 0
			Sichten = 1
			Indexe1 = 2
		End Enum

		Public Enum GetIndexSchemaRequest
			Alle
			PrimaryKeys
			Indexes
		End Enum

		''' <summary>
		''' Alle keeps every schema column. OnlyImportant drops the metadata columns listed in
		''' GetIndexe. Reduziert additionally drops CARDINALITY, PAGES and INTEGRATED, but only for
		''' index requests; for primary keys both non-Alle values drop the same three columns.
		''' </summary>
		Public Enum GetIndexColumnsRequest
			Alle
			OnlyImportant
			Reduziert
		End Enum

		''' <summary>
		''' On failure ErrorMessage holds the exception text and Tabelle may be Nothing or partly
		''' processed; on success ErrorMessage stays empty.
		''' </summary>
		Public Class Result

			Public ErrorMessage As String = ""

			Public Tabelle As System.Data.DataTable = Nothing

		End Class


		Public Shared Function GetTableColumnSchema(ByVal tableName As String, ByVal connectString As String) As Result
			Dim outResult As New Result

			Try
				Using MyOleDbConnection As New OleDb.OleDbConnection(connectString)
					MyOleDbConnection.Open()

					' Get User Tables 
					outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable( _
					OleDb.OleDbSchemaGuid.Columns, _
					New Object() {Nothing, Nothing, tableName, Nothing})

				End Using

			Catch ex As Exception
				outResult.ErrorMessage = ex.Message
			End Try

			Return outResult

		End Function


		Public Shared Function GetTables(ByVal connectString As String, Optional ByVal onlyTables As Boolean = True) As Result
			Dim outResult As New Result

			Try

				Using MyOleDbConnection As New OleDb.OleDbConnection(connectString)
					MyOleDbConnection.Open()


					If onlyTables Then
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Tables,
						New Object() {Nothing, Nothing, Nothing, "TABLE"})
					Else
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Tables,
						New Object() {Nothing, Nothing, Nothing, Nothing})

					End If

				End Using

			Catch ex As Exception
				outResult.ErrorMessage = ex.Message
			End Try

			Return outResult

		End Function


		Public Shared Function GetIndexe(ByVal schemaID As GetIndexSchemaRequest,
		ByVal showColumns As GetIndexColumnsRequest,
		ByVal connectString As String,
		Optional ByVal addMissingDefinitions As Boolean = False) As Result

			Dim outResult As New Result

			Try
				Using MyOleDbConnection As New OleDb.OleDbConnection(connectString)
					MyOleDbConnection.Open()

					If schemaID = GetIndexSchemaRequest.PrimaryKeys Then
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Primary_Keys,
						New Object() {Nothing, Nothing, Nothing})
					Else
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Indexes,
						New Object() {Nothing, Nothing, Nothing, Nothing})
					End If

				End Using

			Catch ex As Exception
				outResult.ErrorMessage = ex.Message
			End Try

			' Extract UnSelected Columns
			If outResult.Tabelle IsNot Nothing Then
				Dim iX As Integer

				Try
					Dim unselectedColumns As New ArrayList
					Dim a1() As String
					Dim a2() As String
					Dim a3() As String
					If schemaID = GetIndexSchemaRequest.PrimaryKeys Then
						If showColumns <> GetIndexColumnsRequest.Alle Then
							a1 = New String() {
							"COLUMN_GUID",
							"COLUMN_PROPID",
							"ORDINAL"
							}
							unselectedColumns.AddRange(a1)
						End If
					Else
						If showColumns <> GetIndexColumnsRequest.Alle Then
							a2 = New String() {
							"TABLE_CATALOG",
							"TABLE_SCHEMA",
							"INDEX_CATALOG",
							"INDEX_SCHEMA",
							"TYPE",
							"FILL_FACTOR",
							"INITIAL_SIZE",
							"NULLS",
							"SORT_BOOKMARKS",
							"NULL_COLLATION",
							"COLUMN_GUID",
							"COLUMN_PROPID",
							"COLLATION",
							"FILTER_CONDITION"
							}
							unselectedColumns.AddRange(a2)
							If showColumns = GetIndexColumnsRequest.Reduziert Then
								a3 = New String() {
								"CARDINALITY",
								"PAGES",
								"INTEGRATED"
								}
								unselectedColumns.AddRange(a3)
							End If
						End If
					End If
					If showColumns <> GetIndexColumnsRequest.Alle And
					unselectedColumns.Count <> 0 Then
						For iX = 0 To unselectedColumns.Count - 1
							' Removing a column the provider did not return throws, which is
							' caught below and returns the table with only the earlier columns
							' removed.
							outResult.Tabelle.Columns.Remove(
							unselectedColumns(iX).ToString)
						Next
					End If
				Catch ex As Exception
					outResult.ErrorMessage = ex.Message
					Return outResult
				End Try


				' Filter Rows (no system tables)
				Dim hasPrimaryKey As Boolean = False

				' The PRIMARY_KEY column exists only in the Indexes schema, so primary-key rows
				' are filtered out of index results only.
				If schemaID <> GetIndexSchemaRequest.PrimaryKeys Then
					If outResult.Tabelle.Columns.Contains("PRIMARY_KEY") Then hasPrimaryKey = True
				End If

				For Each row As DataRow In outResult.Tabelle.Rows
					Dim tableName As String = Check.IsVar(row("TABLE_NAME"))
					' Names are lowercased for these prefixes, so "FileStream_x" is dropped. The
					' "sys" test below is case-sensitive, so "sysobjects" is dropped but "SysLog"
					' is kept.
					If tableName.ToLower.StartsWith("filestream_") Or _
					tableName.ToLower.StartsWith("filetable_") Or _
					tableName.ToLower.StartsWith("queue_messages_") Or _
					tableName.ToLower.StartsWith("sqlagent_") Then row.Delete() : Continue For
					If tableName.StartsWith("sys") Or _
					tableName = "dtproperties" Then row.Delete() : Continue For
					If hasPrimaryKey Then
						Dim isPrimaryKeyRecord As Boolean = False
						If row("PRIMARY_KEY") IsNot DBNull.Value Then
							If CType(row("PRIMARY_KEY"), Boolean) = True Then
								row.Delete()
							End If
						End If
					End If
				Next

				' AcceptChanges first commits the deletions above, so the added definitions are
				' only compared against rows that survived filtering.
				If showColumns <> GetIndexColumnsRequest.Alle And addMissingDefinitions Then
					outResult.Tabelle.AcceptChanges()

					'Spalte hinzufügen (immer am Schluss)
					Dim col As New DataColumn("NEU", _
					System.Type.GetType("System.Boolean"))
					' Existing rows get False in NEU; only rows appended by the Add functions are
					' set to True.
					col.DefaultValue = False
					outResult.Tabelle.Columns.Add(col)

					' Primärschlüssel hinzufügen (bei selbst erwählten PK's)
					If schemaID = GetIndexSchemaRequest.PrimaryKeys Then
						Dim strTABLE_CATALOG As String = ""
						Dim strTABLE_SCHEMA As String = ""
						' Auslesen
						If outResult.Tabelle.Rows.Count <> 0 Then
							Dim dr As DataRow = outResult.Tabelle.Rows(0)
							strTABLE_CATALOG = Check.IsVar(dr("TABLE_CATALOG"))
							strTABLE_SCHEMA = Check.IsVar(dr("TABLE_SCHEMA"))
						End If
						If strTABLE_CATALOG.Length <> 0 And _
						strTABLE_SCHEMA.Length <> 0 Then
							outResult.Tabelle = AddNewPrimaryKeyDefinitions(outResult.Tabelle, _
							strTABLE_CATALOG, strTABLE_SCHEMA, connectString)
						End If
					Else
						outResult.Tabelle = AddNewIndexDefinitions(outResult.Tabelle, connectString)
					End If

				End If

				' Commits the deletions and any appended rows, so the caller receives a table with
				' no pending row states.
				outResult.Tabelle.AcceptChanges()
			End If

			Return outResult

		End Function

		Public Shared Function GetSchemaFor(ByVal index As SchemaIndex, ByVal connectString As String) As Result

			Dim outResult As New Result

			Try
				Using MyOleDbConnection As New OleDb.OleDbConnection(connectString)
					MyOleDbConnection.Open()

					If index = SchemaIndex.Prozeduren Then
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Procedures,
						New Object() {Nothing, Nothing, Nothing, Nothing})
						Exit Try
					End If

					If index = SchemaIndex.Indexe1 Then
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Indexes,
						New Object() {Nothing, Nothing, Nothing, Nothing})
						Exit Try
					End If

					If index = SchemaIndex.Sichten Then
						outResult.Tabelle = MyOleDbConnection.GetOleDbSchemaTable(
						OleDb.OleDbSchemaGuid.Views,
						New Object() {Nothing, Nothing, Nothing, Nothing})

					End If

				End Using

			Catch ex As Exception
				outResult.ErrorMessage = ex.Message
			End Try

			Return outResult

		End Function

		''' <summary>
		''' For each fixed table it builds the name "PK_" plus the table name, e.g. "Adresse" gives
		''' "PK_Adresse". It adds a row only when no row has that PK_NAME and Db.TableExists reports
		''' the table. columnNames is matched to additionalTables by index, so both arrays must stay
		''' the same length and order.
		''' </summary>
		Private Shared Function AddNewPrimaryKeyDefinitions(ByVal srcTable As DataTable,
		ByVal tCatalog As String,
		ByVal tSchema As String,
		ByVal connectString As String) As DataTable

			Dim additionalTables() As String = New String() {
			"Adresse",
			"Stunden",
			"ZeitKarte",
			"QmsPendenz",
			"Gebaeude",
			"GebEingang",
			"Wohnung",
			"Strasse"
			}
			Dim columnNames() As String = New String() {
			"ID",
			"ID",
			"ID",
			"ID",
			"ID",
			"ID",
			"ID",
			"ID"
			}

			Dim sFILTER As String
			Dim rows() As DataRow
			Dim iX As Integer, PrimaryKeyName As String
			Dim NewRow As DataRow
			For iX = 0 To additionalTables.Length - 1
				PrimaryKeyName = "PK_" & additionalTables(iX).ToString
				sFILTER = "PK_NAME='" & PrimaryKeyName & "'"
				rows = srcTable.Select(sFILTER)
				If rows.Length = 0 AndAlso Db.TableExists(additionalTables(iX).ToString, connectString, Nothing) Then
					NewRow = srcTable.NewRow()
					NewRow("TABLE_CATALOG") = tCatalog
					NewRow("TABLE_SCHEMA") = tSchema
					NewRow("TABLE_NAME") = additionalTables(iX).ToString
					NewRow("COLUMN_NAME") = columnNames(iX).ToString
					NewRow("PK_NAME") = PrimaryKeyName
					NewRow("NEU") = True
					srcTable.Rows.Add(NewRow)
				End If
			Next

			Return srcTable

		End Function


		''' <summary>
		''' Index names are built from the table and first-column arrays, e.g. "Settings" and
		''' "ANWENDER" give "IDX_Settings_ANWENDER". The new row's COLUMN_NAME takes the
		''' comma-joined list from columnsNames ("ANWENDER, REGISTER"), so one row stands for a
		''' multi-column index. All three arrays are matched by index.
		''' </summary>
		Private Shared Function AddNewIndexDefinitions(ByVal srcTable As DataTable,
		ByVal connectString As String) As DataTable

			Dim additionalTables() As String = New String() {
			"Stamm",
			"MyInternCode",
			"Settings",
			"PenKopf"
			}
			Dim columnNames() As String = New String() {
			"ID",
			"ID",
			"ANWENDER",
			"BEZ"
			}
			Dim columnsNames() As String = New String() {
			"ID, TYP, BEREICH",
			"ID, GRUPPE",
			"ANWENDER, REGISTER",
			"BEZ"
			}

			Dim sFILTER As String
			Dim rows() As DataRow
			Dim iX As Integer, IndexName As String
			Dim NewRow As DataRow
			For iX = 0 To additionalTables.Length - 1
				IndexName = "IDX_" & additionalTables(iX).ToString & "_" & columnNames(iX).ToString
				sFILTER = "INDEX_NAME='" & IndexName & "'"
				rows = srcTable.Select(sFILTER)
				If rows.Length = 0 AndAlso Db.TableExists(additionalTables(iX).ToString, connectString, Nothing) Then
					NewRow = srcTable.NewRow()
					NewRow("TABLE_NAME") = additionalTables(iX).ToString
					NewRow("INDEX_NAME") = IndexName
					' These columns survive every column-removal list in GetIndexe, so they are
					' always present when this runs.
					NewRow("PRIMARY_KEY") = False
					NewRow("UNIQUE") = False
					NewRow("CLUSTERED") = False
					NewRow("AUTO_UPDATE") = False
					NewRow("COLUMN_NAME") = columnsNames(iX).ToString
					NewRow("ORDINAL_POSITION") = 0
					NewRow("NEU") = True
					srcTable.Rows.Add(NewRow)
				End If
			Next

			Return srcTable

		End Function

#End Region

	End Class

End Namespace
