Imports System.Data.SqlClient

Namespace Global.Sydadex.DB.SqlServer

    ''' <summary>
    ''' Runs SQL text and stored procedures on SQL Server through SqlClient. Each call opens the
    ''' connection when it is closed and leaves it open.
    ''' </summary>
    Public Class MSSqlServer

        ''' <summary>
        ''' What it takes to reach the database: a SQL Server connection string.
        ''' </summary>
        Public Class DBParams
            Public ConnectionString As String

            Public Sub New(ConnectionString As String)
                Me.ConnectionString = ConnectionString
            End Sub
        End Class

        Public Enum ReturnValueType
            None
            ReturnValue
        End Enum

        ''' <summary>
        ''' A stored procedure call. ParamValues pairs with ParamNames by index. The parameters named
        ''' as the TimeStamp and ID fields (with or without "@") go input-output, and their values
        ''' come back in TimeStampFieldValue and IDFieldValue.
        ''' </summary>
        Public Class SqlDBStoredProc
            Public Name As String
            Public TimeStampFieldName As String
            Public IDFieldName As String
            Public ParamNames() As String
            Public ParamValues() As Object
            Public TimeStampFieldValue As Object
            Public IDFieldValue As Object

            Public Sub New(Name As String, Optional TimeStampFieldName As String = "", Optional IDFieldName As String = "")
                Me.Name = Name
                Me.TimeStampFieldName = TimeStampFieldName
                Me.IDFieldName = IDFieldName
            End Sub
        End Class

        Public Function ExecuteReader(SQL As String, DBConn As SqlConnection, Behavior As CommandBehavior, Optional TimeOut As Integer = 30) As SqlDataReader
            Return NewCommand(SQL, DBConn, TimeOut).ExecuteReader(Behavior)
        End Function

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row.
        ''' </summary>
        Public Function ExecuteScalar(SQL As String, DBConn As SqlConnection) As Object
            Return NewCommand(SQL, DBConn, 30).ExecuteScalar()
        End Function

        ''' <summary>
        ''' With ReturnValueType.ReturnValue it returns the procedure's return code, else 0. A
        ''' Nothing in ParamValues goes as DBNull.
        ''' </summary>
        Public Function ExecStoredProcedure(StoredProc As SqlDBStoredProc, DBConn As SqlConnection,
                                            Optional ReturnValue As ReturnValueType = ReturnValueType.None,
                                            Optional TimeOut As Integer = 30) As Integer
            Dim Command = NewCommand(StoredProc.Name, DBConn, TimeOut)
            Command.CommandType = CommandType.StoredProcedure
            Dim TimeStampParam As SqlParameter = Nothing, IDParam As SqlParameter = Nothing
            For i As Integer = 0 To StoredProc.ParamNames.Length - 1
                Dim Param = Command.Parameters.AddWithValue(StoredProc.ParamNames(i), If(StoredProc.ParamValues(i), DBNull.Value))
                If IsField(Param, StoredProc.TimeStampFieldName) Then
                    Param.SqlDbType = SqlDbType.Timestamp
                    Param.Direction = ParameterDirection.InputOutput
                    TimeStampParam = Param
                ElseIf IsField(Param, StoredProc.IDFieldName) Then
                    Param.Direction = ParameterDirection.InputOutput
                    IDParam = Param
                End If
            Next
            Dim Status As New SqlParameter With {.Direction = ParameterDirection.ReturnValue, .SqlDbType = SqlDbType.Int}
            If ReturnValue = ReturnValueType.ReturnValue Then Command.Parameters.Add(Status)

            Command.ExecuteNonQuery()

            If TimeStampParam IsNot Nothing Then StoredProc.TimeStampFieldValue = TimeStampParam.Value
            If IDParam IsNot Nothing Then StoredProc.IDFieldValue = IDParam.Value
            Return If(ReturnValue = ReturnValueType.ReturnValue, CInt(Status.Value), 0)
        End Function

        Private Shared Function IsField(Param As SqlParameter, FieldName As String) As Boolean
            Return Not String.IsNullOrEmpty(FieldName) AndAlso
                   String.Equals(Param.ParameterName.TrimStart("@"c), FieldName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function NewCommand(SQL As String, DBConn As SqlConnection, TimeOut As Integer) As SqlCommand
            If DBConn.State = ConnectionState.Closed Then DBConn.Open()
            Return New SqlCommand(SQL, DBConn) With {.CommandTimeout = TimeOut}
        End Function

    End Class

End Namespace
