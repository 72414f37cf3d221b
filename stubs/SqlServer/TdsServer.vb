' A plain stand-in for SQL Server, for running and testing the library where SQL Server does not
' run. It speaks enough TDS for SqlClient (PRELOGIN with no encryption, LOGIN7 with any
' credentials, SQL batches and RPC calls) and answers from Database, an in-memory SQLite database
' built from src/Schema.sql. It is not SQL Server.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A TDS type as it goes on the wire: the type token, its length, precision and scale, and the
''' collation of a text type.
''' </summary>
Public Structure TdsType
    Public Token As Byte
    Public Length As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation() As Byte
End Structure

Public Class TdsServer
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Db As New Database
    Public ReadOnly Port As Integer

    ''' <summary>
    ''' Listens on 127.0.0.1 at Port; 0 takes a free port, then read back from Port.
    ''' </summary>
    Public Sub New(Port As Integer)
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Me.Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Call New Thread(Sub()
                            Do
                                Dim Client = Listener.AcceptTcpClient()
                                Call New Thread(Sub() Serve(Client)) With {.IsBackground = True}.Start()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve(Client As TcpClient)
        Using Client
            Dim Stream = Client.GetStream()
            Try
                Do
                    Dim Type As Byte, Message = ReadMessage(Stream, Type)
                    Dim Reply As New MemoryStream, W As New BinaryWriter(Reply)
                    ' Every request of every connection runs under this one lock, so clients are
                    ' answered strictly one request at a time. SQL Server, by contrast, runs
                    ' sessions side by side.
                    SyncLock Db
                        Select Case Type
                            Case &H12 : W.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                            Case &H10 : Login(W)
                            Case 1 : Batch(Message, W)
                            Case 3 : Rpc(Message, W)
                            Case Else : Done(W, &HFD, &H20, 0)
                        End Select
                    End SyncLock
                    Send(Stream, Reply.ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the packets of one message, up to the one with the end-of-message bit.
    ''' </summary>
    Private Shared Function ReadMessage(Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream, Header(7) As Byte
        Do
            Stream.ReadExactly(Header)
            Type = Header(0)
            Dim Payload(Header(2) * 256 + Header(3) - 9) As Byte
            Stream.ReadExactly(Payload)
            Message.Write(Payload)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Shared Sub Send(Stream As Stream, Data As Byte())
        Dim Offset = 0
        Do
            Dim Size = Math.Min(4088, Data.Length - Offset)
            Dim Last = Offset + Size = Data.Length
            Stream.Write(New Byte() {4, If(Last, 1, 0), (Size + 8) >> 8, (Size + 8) And 255, 0, 0, 1, 0})
            Stream.Write(Data, Offset, Size)
            Offset += Size
        Loop Until Offset = Data.Length
    End Sub

    ''' <summary>
    ''' The login message is never read, so user, password, requested database and packet size are
    ''' all ignored. The session always reports database Sydadex and packet size 4096, and Send cuts
    ''' every reply at that size. SQL Server, by contrast, checks the credentials and opens the
    ''' requested database.
    ''' </summary>
    Private Shared Sub Login(W As BinaryWriter)
        EnvChange(W, 1, "Sydadex", "master")
        W.Write(New Byte() {&HE3, 8, 0, 7, 5}) : W.Write(Collation) : W.Write(CByte(0))
        Dim Name = "SQL Server stand-in"
        W.Write(CByte(&HAD)) : W.Write(CShort(10 + Name.Length * 2))
        W.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(W, Name) : W.Write(New Byte() {16, 0, 0, 0})
        EnvChange(W, 4, "4096", "4096")
        Done(W, &HFD, 0, 0)
    End Sub

    Private Sub Batch(Message As Byte(), W As BinaryWriter)
        Dim Headers = BitConverter.ToInt32(Message, 0)
        Dim Outcome As New Outcome
        Try
            Db.RunBatch(Encoding.Unicode.GetString(Message, Headers, Message.Length - Headers), Outcome)
        Catch ex As Exception
            Outcome.Errors.Add(ex.Message)
        End Try
        WriteOutcome(W, Outcome, &HFD)
        Done(W, &HFD, If(Outcome.Errors.Count > 0, 2, 0), 0)
    End Sub

    ''' <summary>
    ''' A stored procedure call, or sp_executesql (procedure ID 10) for SQL text with parameters.
    ''' Output parameters come back as RETURNVALUE tokens under the names they were sent with.
    ''' </summary>
    Private Sub Rpc(Message As Byte(), W As BinaryWriter)
        Dim R As New BinaryReader(New MemoryStream(Message))
        R.ReadBytes(R.ReadInt32() - 4)
        Dim NameLength = R.ReadUInt16()
        Dim Name = If(NameLength = &HFFFF, "sp_" & R.ReadUInt16(), Encoding.Unicode.GetString(R.ReadBytes(NameLength * 2)))
        R.ReadUInt16()
        Dim Names As New List(Of String), Statuses As New List(Of Byte), Types As New List(Of TdsType), Values As New List(Of Object)
        Dim Outcome As New Outcome, Vars As Dictionary(Of String, Object) = Nothing
        Try
            While R.BaseStream.Position < R.BaseStream.Length
                Names.Add(Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte() * 2)))
                Statuses.Add(R.ReadByte())
                Dim Type As New TdsType
                Values.Add(ReadValue(R, Type))
                Types.Add(Type)
            End While
            ' sp_executesql's first two parameters are the statement and its parameter declarations.
            Dim ExecuteSql = Name = "sp_10" OrElse Name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)
            Dim First = If(ExecuteSql, 2, 0)
            Dim Args = Enumerable.Range(First, Names.Count - First).ToDictionary(Function(i) Names(i), Function(i) Values(i), StringComparer.OrdinalIgnoreCase)
            If ExecuteSql Then
                Vars = Args
                Db.Execute(Database.Translate(CStr(Values(0))), Vars, Outcome)
            Else
                Vars = Db.CallProcedure(Name, Args, Outcome)
            End If
        Catch ex As Exception
            Outcome.Errors.Add(ex.Message)
        End Try
        WriteOutcome(W, Outcome, &HFF)
        W.Write(CByte(&H79)) : W.Write(0)
        For i = 0 To Names.Count - 1
            If Vars Is Nothing OrElse (Statuses(i) And 1) = 0 Then Continue For
            W.Write(CByte(&HAC)) : W.Write(CShort(i)) : BVarChar(W, Names(i)) : W.Write(CByte(1)) : W.Write(0) : W.Write(CShort(0))
            WriteTypeInfo(W, Types(i)) : WriteValue(W, Types(i), Vars(Names(i)))
        Next
        Done(W, &HFE, If(Outcome.Errors.Count > 0, 2, 0), 0)
    End Sub

    ''' <summary>
    ''' Each result set as COLMETADATA, ROW tokens and a DONE (or DONEINPROC) with its row count,
    ''' then each error as an ERROR token of class 16.
    ''' </summary>
    Private Shared Sub WriteOutcome(W As BinaryWriter, Outcome As Outcome, DoneToken As Byte)
        For Each Result In Outcome.Results
            Dim Types = Enumerable.Range(0, Result.Names.Count).Select(Function(i) ColumnType(Result.Types(i), Result.Rows.Select(Function(Row) Row(i)))).ToList()
            W.Write(CByte(&H81)) : W.Write(CShort(Result.Names.Count))
            For i = 0 To Result.Names.Count - 1
                W.Write(0) : W.Write(CShort(1)) : WriteTypeInfo(W, Types(i)) : BVarChar(W, Result.Names(i))
            Next
            For Each Row In Result.Rows
                W.Write(CByte(&HD1))
                For i = 0 To Row.Length - 1
                    WriteValue(W, Types(i), Row(i))
                Next
            Next
            Done(W, DoneToken, &H11, Result.Rows.Count)
        Next
        For Each Message In Outcome.Errors
            W.Write(CByte(&HAA)) : W.Write(CShort(14 + Message.Length * 2))
            ' Every error goes out as number 50000, state 1, class 16, whatever its cause. SQL
            ' Server gives each kind of error its own number, so code that tests
            ' SqlException.Number sees only 50000 here.
            W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
            W.Write(CShort(Message.Length)) : W.Write(Encoding.Unicode.GetBytes(Message)) : W.Write(CShort(0)) : W.Write(1)
        Next
    End Sub

    ''' <summary>
    ''' The TDS type of a result column, from its declared type in SQLite. A decimal column takes
    ''' the largest scale among its values.
    ''' </summary>
    Private Shared Function ColumnType(Declared As String, Values As IEnumerable(Of Object)) As TdsType
        Select Case Declared.ToUpperInvariant()
            ' RunBatch rewrites an IDENTITY column as INTEGER PRIMARY KEY, so it goes out here as
            ' an 8-byte bigint whatever type the schema declared. SQL Server sends the declared
            ' type, for example a 4-byte int.
            Case "BIGINT", "INTEGER" : Return New TdsType With {.Token = &H26, .Length = 8}
            Case "INT" : Return New TdsType With {.Token = &H26, .Length = 4}
            Case "SMALLINT" : Return New TdsType With {.Token = &H26, .Length = 2}
            Case "BIT" : Return New TdsType With {.Token = &H68, .Length = 1}
            Case "REAL", "FLOAT" : Return New TdsType With {.Token = &H6D, .Length = 8}
            Case "DATETIME", "DATE" : Return New TdsType With {.Token = &H6F, .Length = 8}
            Case "ROWVERSION", "BINARY", "VARBINARY", "BLOB" : Return New TdsType With {.Token = &HA5, .Length = 8000}
            Case "DECIMAL", "NUMERIC"
                Dim Scale = Values.Where(Function(V) Not IsDBNull(V)).Select(Function(V) Decimal.GetBits(Convert.ToDecimal(V))(3) >> 16 And 255).DefaultIfEmpty(0).Max()
                ' Precision is always 38. The scale follows the values: 50 and 12.5 give scale 1,
                ' and a column holding only 50 gets scale 0. SQL Server sends the column's
                ' declared precision and scale instead.
                Return New TdsType With {.Token = &H6C, .Length = 17, .Precision = 38, .Scale = CByte(Scale)}
            Case Else : Return New TdsType With {.Token = &HE7, .Length = 8000, .Collation = Collation}
        End Select
    End Function

    Private Shared Sub WriteTypeInfo(W As BinaryWriter, Type As TdsType)
        W.Write(Type.Token)
        Select Case Type.Token
            Case &H6A, &H6C : W.Write(New Byte() {17, Type.Precision, Type.Scale})
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                W.Write(CUShort(Type.Length))
                If Type.Collation IsNot Nothing Then W.Write(Type.Collation)
            Case Else : W.Write(CByte(Type.Length))
        End Select
    End Sub

    Private Shared Sub WriteValue(W As BinaryWriter, Type As TdsType, Value As Object)
        Dim LongLength = Type.Token >= &HA5
        If Value Is Nothing OrElse IsDBNull(Value) Then
            If LongLength Then W.Write(UShort.MaxValue) Else W.Write(CByte(0))
            Return
        End If
        Select Case Type.Token
            Case &H26
                W.Write(CByte(Type.Length))
                W.Write(BitConverter.GetBytes(CLng(Value)), 0, Type.Length)
            Case &H68 : W.Write(New Byte() {1, If(CBool(Value), 1, 0)})
            Case &H6D : W.Write(CByte(8)) : W.Write(CDbl(Value))
            Case &H6F
                Dim Day = If(TypeOf Value Is Date, CDate(Value), Date.Parse(CStr(Value), Globalization.CultureInfo.InvariantCulture))
                W.Write(CByte(8)) : W.Write(CInt((Day.Date - #1/1/1900#).TotalDays)) : W.Write(CInt(Day.TimeOfDay.TotalMilliseconds * 0.3))
            Case &H6A, &H6C
                Dim Number = Decimal.Round(Convert.ToDecimal(Value, Globalization.CultureInfo.InvariantCulture), Type.Scale)
                Dim Bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(Number) * CDec(10 ^ Type.Scale)))
                W.Write(New Byte() {17, If(Number < 0, 0, 1)}) : W.Write(Bits(0)) : W.Write(Bits(1)) : W.Write(Bits(2)) : W.Write(0)
            Case &HA5, &HAD
                W.Write(CUShort(CType(Value, Byte()).Length)) : W.Write(CType(Value, Byte()))
            Case Else
                Dim Text = Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
                W.Write(CUShort(Text.Length * 2)) : W.Write(Encoding.Unicode.GetBytes(Text))
        End Select
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter's TYPE_INFO and value. A null value gives DBNull.
    ''' </summary>
    Private Shared Function ReadValue(R As BinaryReader, ByRef Type As TdsType) As Object
        Type.Token = R.ReadByte()
        Select Case Type.Token
            Case &H6A, &H6C
                Type.Length = R.ReadByte() : Type.Precision = R.ReadByte() : Type.Scale = R.ReadByte()
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                Type.Length = R.ReadUInt16()
                If Type.Token > &HA5 AndAlso Type.Token <> &HAD Then Type.Collation = R.ReadBytes(5)
                Dim Size = R.ReadUInt16()
                If Size = &HFFFF Then Return DBNull.Value
                Dim Data = R.ReadBytes(Size)
                If Type.Token = &HA5 OrElse Type.Token = &HAD Then Return Data
                Return If(Type.Token >= &HE7, Encoding.Unicode.GetString(Data), Encoding.Latin1.GetString(Data))
            Case Else
                Type.Length = R.ReadByte()
        End Select
        Dim Length = R.ReadByte()
        If Length = 0 Then Return DBNull.Value
        Select Case Type.Token
            Case &H26
                Dim Data = R.ReadBytes(Length)
                ReDim Preserve Data(7)
                If Data(Length - 1) >= &H80 Then Array.Fill(Data, CByte(&HFF), Length, 8 - Length)
                Return BitConverter.ToInt64(Data)
            Case &H68 : Return R.ReadByte() <> 0
            Case &H6D : Return If(Length = 4, R.ReadSingle(), R.ReadDouble())
            Case &H6F : Return #1/1/1900#.AddDays(R.ReadInt32()).AddMilliseconds(R.ReadUInt32() / 0.3)
            Case &H6A, &H6C
                Dim Positive = R.ReadByte() = 1, Data = R.ReadBytes(Length - 1)
                ReDim Preserve Data(15)
                Return New Decimal(BitConverter.ToInt32(Data, 0), BitConverter.ToInt32(Data, 4), BitConverter.ToInt32(Data, 8), Not Positive, Type.Scale)
            Case Else : Throw New NotSupportedException($"TDS type 0x{Type.Token:X2} is not supported by the stand-in.")
        End Select
    End Function

    Private Shared Sub EnvChange(W As BinaryWriter, Type As Byte, NewValue As String, OldValue As String)
        W.Write(CByte(&HE3)) : W.Write(CShort(3 + (NewValue.Length + OldValue.Length) * 2)) : W.Write(Type)
        BVarChar(W, NewValue) : BVarChar(W, OldValue)
    End Sub

    Private Shared Sub BVarChar(W As BinaryWriter, Text As String)
        W.Write(CByte(Text.Length)) : W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Shared Sub Done(W As BinaryWriter, Token As Byte, Status As Short, RowCount As Long)
        W.Write(Token) : W.Write(Status) : W.Write(CShort(0)) : W.Write(RowCount)
    End Sub
End Class
