' Maintenance helpers for a SQL Server database: creating and dropping primary keys and indexes,
' reading index fragmentation per table, and reorganizing or rebuilding an index. Every method
' builds its own dbMsSql from the connection string, sends a single statement and reports failure
' as a message text, empty on success; GetFragmentationIndex instead returns a table that may be
' empty. CreatePrimaryKey and CreateIndex first call DeletePrimaryKey or DeleteIndex unless the
' caller marks the key or index as new. Table, column and index names are put into the SQL text as
' passed. A caller can use the avg_fragmentation_in_percent values from GetFragmentationIndex to
' choose between ReorganizeIndex and RebuildIndex.
Option Strict On
Option Explicit On
Option Infer On

Imports gecko.[lib].Runtime

Namespace Data

   Public Class SqlServerWartung

      '-------------------------------------------------------------------------------
      '--- Primary-Key erstellen
      '-------------------------------------------------------------------------------
      Public Shared Function CreatePrimaryKey_DoNotUse(ByVal connectString As String) As String

         Dim db As New dbMsSql(connectString)
         Dim strError As String

         '--- Tabelle, wo ein PK erstellt werden soll
         Dim tblNames() As String = New String() {"Adresse", "Stunden", "ZeitKarte", "QmsPendenz",
                                                  "Gebaeude", "GebEingang", "Wohnung", "Strasse"}
         '--- Feldname des PK's
         Dim fieldNames() As String = New String() {"ID", "ID", "ID", "ID",
                                                    "ID", "ID", "ID", "ID"}
         '--- Primary-Key-Namen
         Dim pkName As String

         ' tblNames and fieldNames are paired by position and must keep the same length. Each
         ' table gets a key named "PK_" plus the table name, for example PK_Adresse on column ID.
         ' isNewKey is False, so any existing key is dropped first, and the loop stops at the
         ' first table that fails.
         For i As Integer = 0 To tblNames.Length - 1
            pkName = "PK_" & tblNames(i)
            strError = SqlServerWartung.CreatePrimaryKey(tblNames(i), fieldNames(i), pkName, False, connectString)
            If strError.Length <> 0 Then Return strError

         Next

         Return String.Empty

      End Function


      '-------------------------------------------------------------------------------
      '--- Primary-Key erstellen
      '-------------------------------------------------------------------------------
      Public Shared Function CreatePrimaryKey(ByVal tblName As String,
                                              ByVal columnName As String,
                                              ByVal pkName As String,
                                              ByVal isNewKey As Boolean,
                                              ByVal connectString As String) As String

         Dim db As New dbMsSql(connectString)
         ' The key column is always converted to VarChar(40) NOT NULL, whatever its previous type.
         Dim strType As String = "VarChar(40)"

         '--- Lösche Primary-Key
         If Not isNewKey Then
            ' Before anything is changed, the column is checked for values that the later ALTER
            ' COLUMN to VarChar(40) NOT NULL could not hold (NULL or longer than 40 characters).
            ' If one exists, the method returns a message and leaves the table untouched. With
            ' isNewKey True this check is skipped, and such data makes the ALTER fail with the
            ' server's message.
            Dim dtCheck As DataTable = db.GetDataTable("SELECT TOP 1 1 FROM " & tblName & " WHERE " & columnName &
                                                       " IS NULL OR LEN(" & columnName & ") > 40")
            ' GetDataTable returns Nothing when the check query fails; in that case the check
            ' counts as passed.
            If dtCheck IsNot Nothing AndAlso dtCheck.Rows.Count > 0 Then
               Return "Tabelle " & tblName & ": Spalte " & columnName & " enthält NULL oder Werte länger als 40 Zeichen"
            End If
            ' The old key has to be removed before the column is altered, because SQL Server
            ' refuses ALTER COLUMN on a column used by a PRIMARY KEY constraint.
            Dim strError As String = SqlServerWartung.DeletePrimaryKey(tblName, pkName, connectString)
            If strError.Length <> 0 Then Return "Tabelle " & tblName & ": " & strError
         End If

         '--- Feldlänge anpassen
         Dim sql As String = "ALTER TABLE " & tblName
         ' This step runs even when the column already has this type, so it also enforces NOT
         ' NULL.
         sql &= " ALTER COLUMN " & columnName & " " & strType & " NOT NULL"
         Dim ex As Exception = db.Execute(sql)
         If ex IsNot Nothing Then Return "Tabelle " & tblName & ": " & ex.Message

         '--- Primary-Key neu erstellen
         sql = "ALTER TABLE " & tblName & " ADD CONSTRAINT [" & pkName & "]"
         ' The key is clustered and ascending. FILLFACTOR 80 leaves about a fifth of each leaf
         ' page free for later inserts, the same value RebuildIndex uses.
         sql &= " PRIMARY KEY CLUSTERED ([" & columnName & "] Asc)"
         sql &= " WITH (PAD_INDEX=OFF, STATISTICS_NORECOMPUTE=ON, SORT_IN_TEMPDB=OFF, IGNORE_DUP_KEY=OFF,"
         sql &= " ONLINE=OFF, ALLOW_ROW_LOCKS=ON, ALLOW_PAGE_LOCKS=ON, FILLFACTOR=80) ON [PRIMARY]"
         ex = db.Execute(sql)
         If ex IsNot Nothing Then Return "Tabelle " & tblName & ": " & ex.Message

         Return String.Empty

      End Function


      '-------------------------------------------------------------------------------
      '--- Index erstellen: gruppiert|nicht gruppiert
      '-------------------------------------------------------------------------------
      Public Shared Function CreateIndex(ByVal tblName As String,
                                         ByVal columnNames As String,
                                         ByVal idxName As String,
                                         ByVal isGruppiert As Boolean,
                                         ByVal isNewIndex As Boolean,
                                         ByVal connectString As String) As String

         Dim db As New dbMsSql(connectString)
         Dim tokens() As String

         '--- Lösche Index
         If Not isNewIndex Then
            Dim strError As String = SqlServerWartung.DeleteIndex(tblName, idxName, connectString)
            If strError.Length <> 0 Then Return "Tabelle " & tblName & ": " & strError
         End If

         ' columnNames is a comma-separated list. Each part is trimmed and bracketed. Example:
         ' "Name, Ort" gives "( [Name] Asc,  [Ort] Asc, "; the Substring then cuts the trailing ",
         ' " and ")" closes the list. An empty columnNames gives one empty token, so the statement
         ' names the column [] and the server rejects it.
         tokens = columnNames.Split(New Char() {","c})

         '--- Create-Index-Syntax
         Dim sql As String = "CREATE"
         If isGruppiert Then
            sql &= " CLUSTERED"
         Else
            sql &= " NONCLUSTERED"
         End If
         sql &= " INDEX [" & idxName & "] ON [" & tblName & "] ("

         For idx As Integer = 0 To tokens.Length - 1
            sql &= " [" & tokens(idx).Trim & "] Asc, "
         Next
         sql = sql.Substring(0, sql.Length - 2)  '--- letztes Komma weg
         sql &= ")"
         sql &= " WITH (PAD_INDEX=OFF, STATISTICS_NORECOMPUTE=OFF, SORT_IN_TEMPDB=OFF, IGNORE_DUP_KEY=OFF,"
         sql &= " DROP_EXISTING=OFF, ONLINE=OFF, ALLOW_ROW_LOCKS=ON, ALLOW_PAGE_LOCKS=ON) ON [PRIMARY]"

         Dim ex As Exception = db.Execute(sql)
         If ex IsNot Nothing Then Return "Tabelle " & tblName & ": " & ex.Message

         Return String.Empty

      End Function


      '-------------------------------------------------------------------------------
      '--- Primary-Key löschen
      '-------------------------------------------------------------------------------
      Public Shared Function DeletePrimaryKey(ByVal tableName As String, ByVal pkName As String,
                                              ByVal connectString As String) As String

         Dim db As New dbMsSql(connectString)
         Dim sql As String

         '--- Drop-Primary-Key-Syntax
         sql = "IF EXISTS (SELECT * FROM sys.indexes WHERE object_id = OBJECT_ID(N'" & tableName.Replace("'", "''") & "')" &
               " AND name = N'" & pkName.Replace("'", "''") & "')"
         ' The key is dropped only if sys.indexes lists it for the table, so a missing key is not
         ' an error. The names are quote-doubled only inside the N'...' literals; the DROP part
         ' uses them unchanged.
         sql &= " ALTER TABLE " & tableName & " DROP CONSTRAINT " & pkName
         Dim ex As Exception = db.Execute(sql)
         If ex IsNot Nothing Then Return ex.Message

         Return String.Empty

      End Function


      '-------------------------------------------------------------------------------
      '--- Index löschen
      '-------------------------------------------------------------------------------
      Public Shared Function DeleteIndex(ByVal tableName As String, ByVal indexName As String,
                                         ByVal connectString As String) As String

         Dim db As New dbMsSql(connectString)
         Dim sql As String

         sql = "IF EXISTS (SELECT * FROM sys.indexes"
         sql &= " WHERE object_id = OBJECT_ID(N'[" & tableName.Replace("'", "''") & "]') AND name = N'" & indexName.Replace("'", "''") & "')"
         ' As with the key, a missing index makes the statement a no-op instead of an error.
         sql &= " DROP INDEX [" & indexName & "] ON [" & tableName & "] WITH ( ONLINE = OFF )"

         Dim ex As Exception = db.Execute(sql)
         If ex IsNot Nothing Then Return ex.Message

         Return String.Empty

      End Function


      '-------------------------------------------------------------------------------
      '--- Fragmentation-Index ermitteln
      '--- Quelle: https://www.mssqltips.com/sqlservertip/1179/
      '--- check-sql-server-database-table-and-index-fragmentation/
      '-------------------------------------------------------------------------------
      Public Shared Function GetFragmentationIndex(ByVal dbName As String, ByVal connectString As String) As DataTable

         ' The result starts as an empty table, which is also what the caller gets when the table
         ' list cannot be read.
         GetFragmentationIndex = New DataTable
         Dim db As New dbMsSql(connectString)
         Dim result As DbSchema.Result = DbSchema.GetTables(connectString, True)
         If result.ErrorMessage.Length = 0 And result.Tabelle IsNot Nothing Then

            Dim cnt As Integer = 0

            For Each row As DataRow In result.Tabelle.Rows
               Dim tblName As String = Check.IsVar(row("TABLE_NAME"))
               If tblName.Length = 0 Then Continue For

               '--- Fragmentation-Index ermitteln
               Dim sql As String = "SELECT a.index_id, name, avg_fragmentation_in_percent"
               ' Passing NULL for index, partition and mode makes the function report every index
               ' and partition of the table in its default scan mode.
               sql &= " FROM sys.dm_db_index_physical_stats (DB_ID(N'" & dbName.Replace("'", "''") & "')"
               sql &= " , OBJECT_ID(N'" & tblName.Replace("'", "''") & "'), NULL, NULL, NULL) AS a "
               sql &= " JOIN sys.indexes AS b ON a.object_id = b.object_id AND a.index_id = b.index_id"
               Dim dt As DataTable = db.GetDataTable(sql)
               If dt Is Nothing Then Continue For

               '--- Tabellenname anfügen
               Dim colNew As New DataColumn("table_name", Type.GetType("System.String"))
               colNew.DefaultValue = tblName
               dt.Columns.Add(colNew)

               '--- fehlerbehaftete Zeilen (leer) ausfiltern
               Try
                  ' The first table read successfully supplies the result's structure through
                  ' Clone, which copies columns but no rows. The rows of that table and of all
                  ' later tables are added with ImportRow.
                  If cnt = 0 Then GetFragmentationIndex = dt.Clone
                  For Each rowTmp As DataRow In dt.Rows
                     ' Rows with an empty index name are dropped; heaps appear in sys.indexes
                     ' without a name.
                     If Check.IsVar(rowTmp("name")).Length <> 0 Then
                        GetFragmentationIndex.ImportRow(rowTmp)
                     End If
                  Next

                  cnt += 1

               Catch ex As Exception
                  ' An error is swallowed and cnt is not increased. If it happens on the first
                  ' table, the next table clones a fresh structure and replaces the result.
                  Dim errMessage As String = ex.Message
               End Try
            Next
         End If

      End Function


      '-------------------------------------------------------------------------------
      '--- Reorganize Index (bei fragmentation < 30%)
      '-------------------------------------------------------------------------------
      Public Shared Function ReorganizeIndex(ByVal tableName As String, ByVal indexName As String, ByVal connectString As String) As String

         ' Neither method checks the fragmentation level itself; the choice between REORGANIZE and
         ' REBUILD is left to the caller. The index and table names are inserted unbracketed,
         ' exactly as given.
         Dim db As New dbMsSql(connectString)

         '--- Reorganize-Index-Syntax
         Dim sql As String = "ALTER INDEX " & indexName & " ON " & tableName & " REORGANIZE"

         Dim ex As Exception = db.Execute(sql)
         If ex IsNot Nothing Then Return ex.Message

         Return String.Empty

      End Function


      '-------------------------------------------------------------------------------
      '--- Rebuild Index (bei fragmentation > 30%) mit PAGE-Fillfactor 80%
      '-------------------------------------------------------------------------------
      Public Shared Function RebuildIndex(ByVal tableName As String, ByVal indexName As String, ByVal connectString As String) As String

         Dim db As New dbMsSql(connectString)

         '--- Rebuild-Index-Syntax
         Dim sql As String = "ALTER INDEX " & indexName & " ON " & tableName
         ' The rebuild sets FILLFACTOR 80 and STATISTICS_NORECOMPUTE ON, the same options
         ' CreatePrimaryKey uses for a new key.
         sql &= " REBUILD WITH (FILLFACTOR = 80, SORT_IN_TEMPDB = OFF, STATISTICS_NORECOMPUTE = ON)"

         Dim ex As Exception = db.Execute(sql)
         If ex IsNot Nothing Then Return ex.Message

         Return String.Empty

      End Function


   End Class

End Namespace
