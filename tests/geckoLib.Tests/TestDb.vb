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
End Module
