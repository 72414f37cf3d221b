' Maps rows of viewFornitore_SchemaPagamento onto FornSchemaPag, each with an Integer ID and a
' string Codice. Two lookups return the ID of a flagged row: the FLDefault one, and the one with
' both FLBuildin and FLNoteCredito set. GetItem reads a full row. AddItem, UpdItem and DelItem run
' stored procedures and write the new ID and TimeStamp into the caller's item through ByRef.
' CheckItem validates an item on its own and is not called by the save methods.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports System.Xml.Serialization

Public Class FornSchemiPag
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Returns -1 when no row matches or the value is NULL. With no TOP or ORDER BY, the scalar
    ''' comes from whichever matching row is returned first.
    ''' </summary>
    Public Function GetNoteCreditoItemID() As Integer
        Dim result = Me._MSSqlServer.ExecuteScalar($"SELECT {viewFornitore_SchemaPagamento.IDSchemaPagForn} " &
                                            $"FROM {viewFornitore_SchemaPagamento.ViewName} " &
                                            $"WHERE {viewFornitore_SchemaPagamento.FLBuildin} = 1 AND {viewFornitore_SchemaPagamento.FLNoteCredito} = 1", Me._DBConn)

        If (Not result Is Nothing AndAlso Not IsDBNull(result)) Then
            Return CInt(result)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' ID -1 marks an unsaved or not-found item. FLBuildin and FLNotaCredito are filled only by
    ''' GetItem; neither AddItem nor UpdItem sends them.
    ''' </summary>
    Public Structure FornSchemaPag
        Dim ID As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim CodTipoPagamento As Enumerati.PagamentiBase_Tipo
        Dim FLDefault As Boolean
        Dim FLBuildin As Boolean
        Dim FLNotaCredito As Boolean
        Dim Nota As String
        Dim TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            CodTipoPagamento = Enumerati.PagamentiBase_Tipo.Manuale
            Descrizione = String.Empty
            FLDefault = False
            FLBuildin = False
            FLNotaCredito = False
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Function GetItem(IDSchemaPagForn As Integer) As FornSchemaPag
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", viewFornitore_SchemaPagamento.ViewName,
                                                                                viewFornitore_SchemaPagamento.IDSchemaPagForn,
                                                                                IDSchemaPagForn)

        Dim SQLReader = Me._MSSqlServer.ExecuteReader(SQLQuery, Me._DBConn, CommandBehavior.SingleResult)
        Dim Item As FornSchemaPag : Item.SetDefault()

        If SQLReader.Read() Then

            Item.ID = SQLReader(viewFornitore_SchemaPagamento.IDSchemaPagForn)
            ' Text columns go through ToString, so a DBNull there becomes an empty string instead
            ' of failing. The other columns convert implicitly and need a value.
            Item.Codice = SQLReader(viewFornitore_SchemaPagamento.Codice).ToString()
            Item.Descrizione = SQLReader(viewFornitore_SchemaPagamento.Descrizione).ToString
            Item.CodTipoPagamento = SQLReader(viewFornitore_SchemaPagamento.CodTipoPagamento)
            Item.FLDefault = SQLReader(viewFornitore_SchemaPagamento.FLDefault)
            Item.FLBuildin = SQLReader(viewFornitore_SchemaPagamento.FLBuildin)
            ' The structure's FLNotaCredito comes from the FLNoteCredito column.
            Item.FLNotaCredito = SQLReader(viewFornitore_SchemaPagamento.FLNoteCredito)
            Item.Nota = SQLReader(viewFornitore_SchemaPagamento.Nota).ToString

            Item.TimeStamp = SQLReader(viewFornitore_SchemaPagamento.TimeStamp)

        End If

        SQLReader.Close()

        Return Item
    End Function
    Public Sub AddItem(ByRef Item As FornSchemaPag)

        Dim StoredProcedure As New SqlDBStoredProc("uspInsSchemaPagForn",
                                                   viewFornitore_SchemaPagamento.TimeStamp,
                                                   viewFornitore_SchemaPagamento.IDSchemaPagForn)
        With StoredProcedure
            .ParamNames = {viewFornitore_SchemaPagamento.Codice,
                           viewFornitore_SchemaPagamento.Descrizione,
                           viewFornitore_SchemaPagamento.CodTipoPagamento,
                           viewFornitore_SchemaPagamento.FLDefault,
                           viewFornitore_SchemaPagamento.Nota,
                           viewFornitore_SchemaPagamento.TimeStamp,
                           viewFornitore_SchemaPagamento.IDSchemaPagForn}

            ' ToString("D") sends the enum's underlying number as text, so an underlying value of
            ' 2 goes as "2". FLDefault becomes 1 or 0 here, while UpdItem passes the Boolean
            ' itself.
            .ParamValues = {Item.Codice,
                            Item.Descrizione,
                            Item.CodTipoPagamento.ToString("D"),
                            IIf(Item.FLDefault, 1, 0),
                            Item.Nota,
                            Nothing,
                            -1}
        End With

        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn, MSSqlServer.ReturnValueType.None)

        ' The new ID and TimeStamp go back to the caller through ByRef.
        Item.ID = CInt(StoredProcedure.IDFieldValue)
        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornSchemiPag AddItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)

    End Sub
    Public Sub UpdItem(ByRef Item As FornSchemaPag)

        ' The current TimeStamp goes as @OriginalTimeStampCol and the TimeStamp slot as Nothing.
        ' The value read back afterwards replaces the item's TimeStamp.
        Dim StoredProcedure As New SqlDBStoredProc("uspUpdSchemaPagForn",
                                                   viewFornitore_SchemaPagamento.TimeStamp)
        With StoredProcedure
            .ParamNames = {viewFornitore_SchemaPagamento.IDSchemaPagForn,
                           viewFornitore_SchemaPagamento.Codice,
                           viewFornitore_SchemaPagamento.Descrizione,
                           viewFornitore_SchemaPagamento.CodTipoPagamento,
                           viewFornitore_SchemaPagamento.FLDefault,
                           viewFornitore_SchemaPagamento.Nota,
                           "@OriginalTimeStampCol",
                           viewFornitore_SchemaPagamento.TimeStamp}

            .ParamValues = {Item.ID,
                            Item.Codice,
                            Item.Descrizione,
                            Item.CodTipoPagamento.ToString("D"),
                            Item.FLDefault,
                            Item.Nota,
                            Item.TimeStamp,
                            Nothing}
        End With

        ' No return-value type is passed here, unlike AddItem and DelItem.
        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn)

        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornSchemiPag UpdItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)

    End Sub
    ''' <summary>
    ''' Deletes by ID and TimeStamp; the item is not changed.
    ''' </summary>
    Public Sub DelItem(ByRef Item As FornSchemaPag)

        Dim StoredProcedure As New SqlDBStoredProc("uspDelSchemaPagForn")
        With StoredProcedure
            .ParamNames = {viewFornitore_SchemaPagamento.IDSchemaPagForn,
                           viewFornitore_SchemaPagamento.TimeStamp}

            .ParamValues = {Item.ID,
                            Item.TimeStamp}
        End With

        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn, MSSqlServer.ReturnValueType.None)

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornSchemiPag DelItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)

    End Sub

    ''' <summary>
    ''' Returns the ID of the row with FLDefault = 1, or -1 when none exists or the value is NULL.
    ''' If several rows are flagged, the first one returned wins.
    ''' </summary>
    Public Function GetItemID() As Integer
        Dim result = Me._MSSqlServer.ExecuteScalar($"SELECT {viewFornitore_SchemaPagamento.IDSchemaPagForn} " &
                                            $"FROM {viewFornitore_SchemaPagamento.ViewName} " &
                                            $"WHERE {viewFornitore_SchemaPagamento.FLDefault} = 1", Me._DBConn)

        If (Not result Is Nothing AndAlso Not IsDBNull(result)) Then
            Return CInt(result)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Only Descrizione is checked. Nothing or an empty string gives DescInvalid, while whitespace
    ''' such as " " passes as OK. Codice and the other fields are not checked, and the item is not
    ''' modified despite ByRef.
    ''' </summary>
    Public Function CheckItem(ByRef Item As FornSchemaPag) As Enumerati.FornSchemaPag_CheckItemResult

        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return Enumerati.FornSchemaPag_CheckItemResult.DescInvalid
        End If

        Return Enumerati.FornSchemaPag_CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Unlike the classes with only an Integer ID, this constructor also passes the Codice column
    ''' to the base class.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams,
                   tbFornitore_SchemaPagamento.TableName,
                   viewFornitore_SchemaPagamento.ViewName,
                   viewFornitore_SchemaPagamento.IDSchemaPagForn,
                   viewFornitore_SchemaPagamento.Codice,
                   {tbFornitore_SchemaPagamento.IDSchemaPagForn})

    End Sub
End Class
