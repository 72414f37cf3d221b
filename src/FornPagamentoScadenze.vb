' Reads and writes rows that link an IDPagamentoForn to an IDScadenzaPagForn with an Importo, held
' in the FornPagamentoScadenza structure. Lookups run ad-hoc SQL against the view, or against the
' table in GetImporto. Inserts, updates and deletes go through stored procedures. An item is
' loaded with GetItem and then passed ByRef to AddItem, UpdItem or DelItem. Because the structure
' is a value type, the new ID and TimeStamp reach the caller only through that ByRef parameter,
' and the TimeStamp held in the item is what the next update or delete sends.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports System.Xml.Serialization


Public Class FornPagamentoScadenze
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' One link row. ID -1 marks an item not yet stored or not found by GetItem. ImportoScadenza is
    ''' filled only by GetItem and is never sent by AddItem or UpdItem.
    ''' </summary>
    Public Structure FornPagamentoScadenza
        Dim ID As Int64
        Dim IDPagamentoForn As Int64
        Dim IDScadenzaPagForn As Int64
        Dim Importo As Decimal
        ''' <summary>
        ''' Holds whatever the reader or procedure returns; it is only stored and sent back, never
        ''' inspected here.
        ''' </summary>
        Dim TimeStamp As Object
        Dim ImportoScadenza As Decimal

        Public Sub SetDefault()
            ID = -1
            IDPagamentoForn = -1
            IDScadenzaPagForn = -1
            Importo = 0
            TimeStamp = Nothing
            ImportoScadenza = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the link ID for a pair of IDs, or -1 when no row matches or the column is NULL. For
    ''' example, (5, 12) compares IDPagamentoForn to 5 and IDScadenzaPagForn to 12. Without an ORDER
    ''' BY, TOP 1 does not fix which row wins if the pair occurs more than once.
    ''' </summary>
    Public Function GetItemID(IDPagamentoFornitore As Int64, IDScadenzaPagFornitore As Int64) As Int64
        Dim SQLQuery As String = $"SELECT TOP 1 {viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn} " &
                                  $"FROM {viewFornitore_PagamentiScadenze.ViewName} " &
                                  $"WHERE " & viewFornitore_PagamentiScadenze.IDPagamentoForn & " = " & IDPagamentoFornitore & " " &
                                  "AND " & viewFornitore_PagamentiScadenze.IDScadenzaPagForn & " = " & IDScadenzaPagFornitore & " "

        Dim result = Me._MSSqlServer.ExecuteScalar(SQLQuery, Me._DBConn)

        If (Not result Is Nothing AndAlso Not IsDBNull(result)) Then
            Return CLng(result)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' With no matching row the SetDefault values come back, so callers test ID = -1 rather than
    ''' catching an error.
    ''' </summary>
    Public Function GetItem(IDPagamentoScadenzaFornitore As Int64) As FornPagamentoScadenza
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", viewFornitore_PagamentiScadenze.ViewName,
                                                                                viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn,
                                                                                IDPagamentoScadenzaFornitore)

        Dim SQLReader = Me._MSSqlServer.ExecuteReader(SQLQuery, Me._DBConn, CommandBehavior.SingleResult)
        Dim Item As FornPagamentoScadenza : Item.SetDefault()

        If SQLReader.Read() Then

            ' Each column except TimeStamp must hold a value, because these fields are value types
            ' and no DBNull check is made.
            Item.ID = SQLReader(viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn)
            Item.IDPagamentoForn = SQLReader(viewFornitore_PagamentiScadenze.IDPagamentoForn)
            Item.IDScadenzaPagForn = SQLReader(viewFornitore_PagamentiScadenze.IDScadenzaPagForn)
            Item.Importo = SQLReader(viewFornitore_PagamentiScadenze.Importo)

            Item.TimeStamp = SQLReader(viewFornitore_PagamentiScadenze.TimeStamp)
            Item.ImportoScadenza = SQLReader(viewFornitore_PagamentiScadenze.ImportoScadenza)

        End If

        SQLReader.Close()

        Return Item
    End Function
    Public Sub AddItem(ByRef Item As FornPagamentoScadenza)
        Dim StoredProcedure As New SqlDBStoredProc("uspInsPagamentoScadenzaFornitore",
                                                   viewFornitore_PagamentiScadenze.TimeStamp,
                                                   viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn)
        With StoredProcedure
            ' Names and values are matched by index, so both arrays must change together and stay
            ' the same length.
            .ParamNames = {viewFornitore_PagamentiScadenze.IDPagamentoForn,
                           viewFornitore_PagamentiScadenze.IDScadenzaPagForn,
                           viewFornitore_PagamentiScadenze.Importo,
                           viewFornitore_PagamentiScadenze.TimeStamp,
                           viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn}

            ' Nothing and -1L only fill the TimeStamp and Long ID slots. Their real values are read
            ' back after execution.
            .ParamValues = {Item.IDPagamentoForn,
                            Item.IDScadenzaPagForn,
                            Item.Importo,
                            Nothing,
                            -1L}
        End With

        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn, MSSqlServer.ReturnValueType.None)

        ' Written back through ByRef, so after AddItem the caller's item carries the new ID and
        ' TimeStamp, ready for UpdItem or DelItem.
        Item.ID = CLng(StoredProcedure.IDFieldValue)
        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

        ' Logging comes after the call, so a procedure call that throws leaves no debug entry.
        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornPagamentoScadenze AddItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)
    End Sub
    Public Sub UpdItem(ByRef Item As FornPagamentoScadenza)
        Dim StoredProcedure As New SqlDBStoredProc("uspUpdPagamentoScadenzaFornitore",
                                                   viewFornitore_PagamentiScadenze.TimeStamp)
        With StoredProcedure
            .ParamNames = {viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn,
                           viewFornitore_PagamentiScadenze.IDPagamentoForn,
                           viewFornitore_PagamentiScadenze.IDScadenzaPagForn,
                           viewFornitore_PagamentiScadenze.Importo,
                           "@OriginalTimeStampCol",
                           viewFornitore_PagamentiScadenze.TimeStamp}

            .ParamValues = {Item.ID,
                            Item.IDPagamentoForn,
                            Item.IDScadenzaPagForn,
                            Item.Importo,
                            Item.TimeStamp,
                            Nothing}
        End With

        ' Unlike AddItem and DelItem, this call passes no return-value type.
        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn)

        ' Storing the new TimeStamp lets a further UpdItem or DelItem on the same item send the
        ' value just produced.
        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornPagamentoScadenze UpdItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)
    End Sub
    ''' <summary>
    ''' Deletes by ID and TimeStamp. The item is only read, so it keeps its ID and TimeStamp
    ''' afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As FornPagamentoScadenza)
        Dim StoredProcedure As New SqlDBStoredProc("uspDelPagamentoScadenzaFornitore")
        With StoredProcedure
            .ParamNames = {viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn,
                           viewFornitore_PagamentiScadenze.TimeStamp}

            .ParamValues = {Item.ID,
                            Item.TimeStamp}
        End With

        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn, MSSqlServer.ReturnValueType.None)

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornPagamentoScadenze DelItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)
    End Sub

    ''' <summary>
    ''' Reads the table directly and returns 0 when no row matches or the value is NULL, so a
    ''' missing link and a zero amount look the same. Without TOP, the scalar comes from the first
    ''' row returned.
    ''' </summary>
    Public Function GetImporto(IDPagamentoForn As Int64, IDScadenzaPagForn As Int64) As Decimal
        Dim SQLQuery As String = $"SELECT {Anag.tbFornitore_PagamentiScadenze.Importo} " &
                                  $"FROM {Anag.tbFornitore_PagamentiScadenze.TableName} " &
                                  $"WHERE " & tbFornitore_PagamentiScadenze.IDPagamentoForn & " = " & IDPagamentoForn & " " &
                                  "AND " & tbFornitore_PagamentiScadenze.IDScadenzaPagForn & " = " & IDScadenzaPagForn & " "

        Dim result = Me._MSSqlServer.ExecuteScalar(SQLQuery, Me._DBConn)

        If (Not result Is Nothing AndAlso Not IsDBNull(result)) Then
            Return CDec(result)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' The base class gets the table name, the view name, the view's ID column and an array holding
    ''' the table's ID column.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams,
                   tbFornitore_PagamentiScadenze.TableName,
                   viewFornitore_PagamentiScadenze.ViewName,
                   viewFornitore_PagamentiScadenze.IDPagamentoScadenzaForn,
                   New String() {tbFornitore_PagamentiScadenze.IDPagamentoScadenzaForn})

    End Sub
End Class
