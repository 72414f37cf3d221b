' Part of the SQL Server stand-in (see TdsServer.vb): the T-SQL that src/Schema.sql and the
' library send, run on an in-memory SQLite database. Nothing here is canned: every answer comes
' from that database.
Imports Microsoft.Data.Sqlite

''' <summary>
''' One result set: column names, declared column types and rows.
''' </summary>
Public Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of String)
    Public Rows As New List(Of Object())
End Class

''' <summary>
''' What a batch or a procedure call gave: its result sets and the errors it raised.
''' </summary>
Public Class Outcome
    Public Results As New List(Of ResultSet)
    Public Errors As New List(Of String)
End Class

Public Class Database
    Private Const Flags As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Private Class Procedure
        Public Params As New List(Of String)
        Public Outputs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Body() As String
    End Class

    Private ReadOnly Conn As New SqliteConnection("Data Source=:memory:")
    Private ReadOnly Procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Private LastRowVersion As Long = 2000

    Public Sub New()
        Conn.Open()
        ' ROWVERSION: a new 8-byte value, database-wide and increasing, on every insert and update.
        Conn.CreateFunction("rowversion", Function() BitConverter.GetBytes(Threading.Interlocked.Increment(LastRowVersion)).Reverse().ToArray())
        ' SQL Server's default collation: case-insensitive, trailing blanks ignored.
        Conn.CreateCollation("SQLSERVER", Function(A, B) String.Compare(A.TrimEnd(" "c), B.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        Using Schema As New IO.StreamReader(GetType(Database).Assembly.GetManifestResourceStream("Schema.sql"))
            For Each Batch In Regex.Split(Schema.ReadToEnd(), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If Batch.Trim() <> "" Then RunBatch(Batch, New Outcome)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' One batch: CREATE PROCEDURE is kept to be called by name, CREATE TABLE gets its IDENTITY,
    ''' ROWVERSION and collation in SQLite's terms, anything else runs as it is translated.
    ''' </summary>
    Public Sub RunBatch(Batch As String, Outcome As Outcome)
        Dim Proc = Regex.Match(Batch, "^\s*CREATE\s+PROC(?:EDURE)?\s+(\w+)(.*?)\bAS\s+BEGIN\b(.*)\bEND\s*$", Flags)
        If Proc.Success Then
            Dim Item As New Procedure With {.Body = Proc.Groups(3).Value.Split(";"c)}
            For Each Param As Match In Regex.Matches(Proc.Groups(2).Value, "(@\w+)\s+\w+(?:\s*\([^)]*\))?(\s+OUT(?:PUT)?\b)?", Flags)
                Item.Params.Add(Param.Groups(1).Value)
                If Param.Groups(2).Success Then Item.Outputs.Add(Param.Groups(1).Value)
            Next
            Procedures(Proc.Groups(1).Value) = Item
            Return
        End If
        Dim Table = Regex.Match(Batch, "^\s*CREATE\s+TABLE\s+(\w+)", Flags).Groups(1).Value
        If Table = "" Then
            Execute(Translate(Batch), New Dictionary(Of String, Object), Outcome)
            Return
        End If
        Dim Sql = Regex.Replace(Batch, "(\w+)\s+\w+\s+IDENTITY\s*(\([^)]*\))?[^,]*", "$1 INTEGER PRIMARY KEY AUTOINCREMENT", Flags)
        Execute(Regex.Replace(Sql, "\bN?(VAR)?CHAR\s*\(\s*\d+\s*\)", "$0 COLLATE SQLSERVER", Flags), New Dictionary(Of String, Object), Outcome)
        Dim RowVersion = Regex.Match(Batch, "(\w+)\s+ROWVERSION\b", Flags)
        If Not RowVersion.Success Then Return
        For Each Action In {"INSERT", "UPDATE"}
            Execute($"CREATE TRIGGER {Table}_{Action} AFTER {Action} ON {Table} BEGIN " &
                    $"UPDATE {Table} SET {RowVersion.Groups(1).Value} = rowversion() WHERE rowid = NEW.rowid; END", New Dictionary(Of String, Object), Outcome)
        Next
    End Sub

    ''' <summary>
    ''' Runs a stored procedure with its arguments bound by name, statement by statement. Returns
    ''' the variables at the end: OUTPUT parameters as the body left them, the others as given.
    ''' </summary>
    Public Function CallProcedure(Name As String, Args As Dictionary(Of String, Object), Outcome As Outcome) As Dictionary(Of String, Object)
        Dim Proc As Procedure = Nothing
        If Not Procedures.TryGetValue(Name, Proc) Then Throw New InvalidOperationException($"Could not find stored procedure '{Name}'.")
        For Each Arg In Args.Keys.Where(Function(A) Not Proc.Params.Contains(A, StringComparer.OrdinalIgnoreCase))
            Throw New InvalidOperationException($"{Arg} is not a parameter for procedure {Name}.")
        Next
        Dim Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each Param In Proc.Params
            If Not Args.ContainsKey(Param) Then Throw New InvalidOperationException($"Procedure or function '{Name}' expects parameter '{Param}', which was not supplied.")
            Vars(Param) = Args(Param)
        Next
        Dim RowCount As Long = 0
        For Each Statement In Proc.Body.Select(Function(S) S.Trim()).Where(Function(S) S <> "")
            If Regex.IsMatch(Statement, "^SET\s+NOCOUNT\b", Flags) Then Continue For
            Dim Raise = Regex.Match(Statement, "^IF\s+@@ROWCOUNT\s*=\s*0\s+RAISERROR\s*\(\s*'((?:[^']|'')*)'", Flags)
            If Raise.Success Then
                If RowCount = 0 Then Outcome.Errors.Add(Raise.Groups(1).Value.Replace("''", "'"))
                Continue For
            End If
            ' SET @v = x and SELECT @v = x, @w = y FROM ... assign the values of the last row.
            Dim Sql = Translate(Regex.Replace(Statement, "^SET\s+@", "SELECT @", Flags))
            Dim Targets As New List(Of String)
            If Regex.IsMatch(Sql, "^SELECT\s+@", Flags) Then
                Sql = Regex.Replace(Sql, "(?<=^SELECT\s+|,\s*)(@\w+)\s*=(?!=)", Function(M)
                                                                                  Targets.Add(M.Groups(1).Value)
                                                                                  Return ""
                                                                              End Function, Flags)
            End If
            Dim Assigned As New Outcome
            RowCount = Execute(Sql, Vars, If(Targets.Count > 0, Assigned, Outcome))
            If RowCount > 0 AndAlso Targets.Count > 0 Then
                For i = 0 To Targets.Count - 1
                    Vars(Targets(i)) = Assigned.Results(0).Rows.Last()(i)
                Next
            End If
        Next
        For Each Param In Proc.Params.Where(Function(P) Not Proc.Outputs.Contains(P))
            Vars(Param) = Args(Param)
        Next
        Return Vars
    End Function

    ''' <summary>
    ''' Runs SQLite SQL with each @variable it names bound from Vars, adds its result sets to the
    ''' outcome and returns the rows read or, with no result set, the rows changed.
    ''' </summary>
    Public Function Execute(Sql As String, Vars As IDictionary(Of String, Object), Outcome As Outcome) As Long
        Using Command = Conn.CreateCommand()
            Command.CommandText = Sql
            For Each Name In Regex.Matches(Sql, "(?<!@)@\w+").Select(Function(M) M.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                If Not Vars.ContainsKey(Name) Then Throw New InvalidOperationException($"Must declare the scalar variable ""{Name}"".")
                Command.Parameters.AddWithValue(Name, If(Vars(Name), DBNull.Value))
            Next
            Dim Count As Long = -1
            Using Reader = Command.ExecuteReader()
                Do
                    If Reader.FieldCount = 0 Then Continue Do
                    Dim Result As New ResultSet
                    ' A column with no declared type takes its type from the current row, so the
                    ' first row is read before the types.
                    Dim HasRow = Reader.Read()
                    For i = 0 To Reader.FieldCount - 1
                        Result.Names.Add(Reader.GetName(i))
                        Result.Types.Add(Reader.GetDataTypeName(i))
                    Next
                    While HasRow
                        Dim Row(Reader.FieldCount - 1) As Object
                        Reader.GetValues(Row)
                        Result.Rows.Add(Row)
                        HasRow = Reader.Read()
                    End While
                    Count = Math.Max(Count, 0) + Result.Rows.Count
                    Outcome.Results.Add(Result)
                Loop While Reader.NextResult()
                Return If(Count >= 0, Count, Math.Max(Reader.RecordsAffected, 0))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' T-SQL to SQLite within a statement: SCOPE_IDENTITY() and SELECT TOP n.
    ''' </summary>
    Public Shared Function Translate(Sql As String) As String
        Sql = Regex.Replace(Sql, "\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", Flags)
        Dim Top = Regex.Match(Sql, "\bTOP\s*\(?\s*(\d+)\s*\)?", Flags)
        If Top.Success Then Sql = Sql.Remove(Top.Index, Top.Length).Trim().TrimEnd(";"c) & " LIMIT " & Top.Groups(1).Value
        Return Sql
    End Function
End Class
