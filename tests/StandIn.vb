<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in, started in-process on a free port of 127.0.0.1 once for the run.
''' </summary>
Public Module StandIn
    Private ReadOnly Server As New Lazy(Of SqlServerStandIn.TdsServer)(Function() New SqlServerStandIn.TdsServer(0))

    Public Function ConnectionString() As String
        Return $"Server=127.0.0.1,{Server.Value.Port};Encrypt=False;User ID=sa;Password=x"
    End Function

    Public Function DBParams() As MSSqlServer.DBParams
        Return New MSSqlServer.DBParams(ConnectionString())
    End Function

    ''' <summary>
    ''' Inserts a row that no class of the library writes, with values as @p0, @p1, ..., and
    ''' returns its new ID.
    ''' </summary>
    Public Function Insert(Sql As String, ParamArray Values() As Object) As Long
        Using Conn As New SqlConnection(ConnectionString()), Command As New SqlCommand(Sql & "; SELECT SCOPE_IDENTITY()", Conn)
            For i = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Conn.Open()
            Return CLng(Command.ExecuteScalar())
        End Using
    End Function

    Public Function NewScadenzaForn(Importo As Decimal) As Long
        Return Insert("INSERT INTO Fornitore_ScadenzarioPagamenti (IDFornitore, Data, Importo) VALUES (@p0, @p1, @p2)", 7, #2026-12-31#, Importo)
    End Function

    ''' <summary>
    ''' The rows of a view, as a caller fills a DataTable.
    ''' </summary>
    Public Function ViewRows(Sql As String) As DataTable
        Dim Table As New DataTable
        Using Adapter As New SqlDataAdapter(Sql, ConnectionString())
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function
End Module
