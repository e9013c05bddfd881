' Test helper: each test database is a fresh Initial Catalog on the SQL Server stand-in
' (stubs/SqlServer), whose port comes from GECKO_SQL_PORT (default 14333).
Public Module TestDb
    Public ReadOnly Property Port As String
        Get
            Dim p = Environment.GetEnvironmentVariable("GECKO_SQL_PORT")
            Return If(String.IsNullOrEmpty(p), "14333", p)
        End Get
    End Property

    ''' <summary>A connection string to a new, empty database.</summary>
    Public Function NewConnectString() As String
        Return "Provider=SQLOLEDB;Data Source=127.0.0.1," & Port & ";Initial Catalog=t" & Guid.NewGuid().ToString("N") & ";User ID=sa;Password=x"
    End Function

    ''' <summary>A new database holding the named tables of the library's own catalogue (Data.DbAll).</summary>
    Public Function NewDb(ParamArray tables() As String) As String
        Dim cs = NewConnectString()
        For Each t In tables
            Dim e = gecko.Lib.Data.Db.DbTableCreate(t, cs)
            If e <> "" Then Throw New Exception(t & ": " & e)
        Next
        Return cs
    End Function

    ''' <summary>Runs SQL on a test database (for test data only).</summary>
    Public Sub Exec(cs As String, sql As String)
        Using c As New System.Data.SqlClient.SqlConnection(gecko.Lib.Data.Db.RemoveProviderFromConnectString(cs))
            c.Open()
            Using cmd As New System.Data.SqlClient.SqlCommand(sql, c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>INSERT one test row (LC 'N'); vals is the SQL value list.</summary>
    Public Sub Ins(cs As String, table As String, cols As String, vals As String)
        Exec(cs, "INSERT INTO " & table & " (" & cols & ", LC) VALUES (" & vals & ", 'N')")
    End Sub

    Public Function Rows(cs As String, sql As String) As DataTable
        Return gecko.runtime.DataLayer.GetData(sql, Nothing, cs, gecko.runtime.DataLayer.ProviderType.SqlServer, "", Nothing)
    End Function

    ''' <summary>The first value of the first row as text, or Nothing without a row.</summary>
    Public Function One(cs As String, sql As String) As String
        Dim dt = Rows(cs, sql)
        If dt.Rows.Count = 0 Then Return Nothing
        Return Convert.ToString(dt.Rows(0)(0)).Trim()
    End Function

    Public Function Value(cs As String, sql As String) As String
        Return gecko.runtime.DataLayer.GetSingleStringValue(sql, Nothing, cs, gecko.runtime.DataLayer.ProviderType.SqlServer)
    End Function
End Module
