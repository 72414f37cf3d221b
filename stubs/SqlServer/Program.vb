' Starts the SQL Server stand-in (TdsServer.vb): dotnet run --project stubs/SqlServer -- PORT
Module Program
    Sub Main(Args As String())
        Dim Server As New TdsServer(If(Args.Length > 0, CInt(Args(0)), 14330))
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{Server.Port}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
