' Maps rows of viewFornitore_SchemaPagamento_Rata, each tied to an IDSchemaPagForn, onto the
' FornSchemaPagRata structure. GetItem reads one row with ad-hoc SQL. AddItem, UpdItem and DelItem
' call stored procedures and write the returned ID and TimeStamp into the caller's item through
' ByRef. Item2DataRow and DataRow2Item are Shared and copy the same eight fields between the
' structure and a DataRow without touching the database.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports System.Xml.Serialization

Public Class FornSchemaPagRate
    Inherits AnagBaseItemWithIntID

    ''' <summary>
    ''' ID -1 marks an unsaved or not-found item. IDs here are Integer, so AddItem's placeholder is
    ''' -1 rather than -1L, and the result is read with CInt.
    ''' </summary>
    Public Structure FornSchemaPagRata
        Dim ID As Integer
        Dim IDSchemaPagForn As Integer
        Dim Giorni As Short
        Dim Percentuale As Decimal
        Dim FineMese As Boolean
        Dim CostoAggVal As Decimal
        Dim CostoAggPerc As Decimal

        Dim TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            IDSchemaPagForn = -1
            Giorni = 0
            Percentuale = 0
            FineMese = False
            CostoAggVal = 0
            CostoAggPerc = 0
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the SetDefault values when no row has the given ID, so callers test ID = -1. Giorni
    ''' is a Short, so a column value outside Short's range fails the implicit conversion.
    ''' </summary>
    Public Function GetItem(IDSchemaPagFornRata As Integer) As FornSchemaPagRata
        Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", viewFornitore_SchemaPagamento_Rata.ViewName,
                                                                                    viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata,
                                                                                    IDSchemaPagFornRata)

        Dim SQLReader = Me._MSSqlServer.ExecuteReader(SQLQuery, Me._DBConn, CommandBehavior.SingleResult)
        Dim Item As FornSchemaPagRata : Item.SetDefault()

        If SQLReader.Read() Then

            Item.ID = SQLReader(viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata)
            Item.IDSchemaPagForn = SQLReader(viewFornitore_SchemaPagamento_Rata.IDSchemaPagForn)
            Item.Giorni = SQLReader(viewFornitore_SchemaPagamento_Rata.Giorni)
            Item.Percentuale = SQLReader(viewFornitore_SchemaPagamento_Rata.Percentuale)
            ' The structure's FineMese field comes from the FLFineMese column.
            Item.FineMese = SQLReader(viewFornitore_SchemaPagamento_Rata.FLFineMese)
            Item.CostoAggVal = SQLReader(viewFornitore_SchemaPagamento_Rata.CostoAggVal)
            Item.CostoAggPerc = SQLReader(viewFornitore_SchemaPagamento_Rata.CostoAggPerc)

            Item.TimeStamp = SQLReader(viewFornitore_SchemaPagamento_Rata.TimeStamp)


        End If

        SQLReader.Close()

        Return Item
    End Function
    Public Sub AddItem(ByRef Item As FornSchemaPagRata)

        ' The TimeStamp and ID column names given here are the ones read back below as
        ' TimeStampFieldValue and IDFieldValue.
        Dim StoredProcedure As New SqlDBStoredProc("uspInsSchemaPagRataForn",
                                                   viewFornitore_SchemaPagamento_Rata.TimeStamp,
                                                   viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata)
        With StoredProcedure
            .ParamNames = {viewFornitore_SchemaPagamento_Rata.IDSchemaPagForn,
                           viewFornitore_SchemaPagamento_Rata.Giorni,
                           viewFornitore_SchemaPagamento_Rata.Percentuale,
                           viewFornitore_SchemaPagamento_Rata.FLFineMese,
                           viewFornitore_SchemaPagamento_Rata.CostoAggVal,
                           viewFornitore_SchemaPagamento_Rata.CostoAggPerc,
                           viewFornitore_SchemaPagamento_Rata.TimeStamp,
                           viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata}

            ' Nothing and -1 fill the TimeStamp and ID slots at the same index as their names.
            ' FineMese is passed as a Boolean, whereas FornSchemiPag.AddItem turns FLDefault into
            ' 1 or 0.
            .ParamValues = {Item.IDSchemaPagForn,
                            Item.Giorni,
                            Item.Percentuale,
                            Item.FineMese,
                            Item.CostoAggVal,
                            Item.CostoAggPerc,
                            Nothing,
                            -1}
        End With

        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn, MSSqlServer.ReturnValueType.None)

        ' CInt matches the Integer ID, and both values reach the caller through ByRef.
        Item.ID = CInt(StoredProcedure.IDFieldValue)
        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornSchemaPagRate AddItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)

    End Sub
    Public Sub UpdItem(ByRef Item As FornSchemaPagRata)

        Dim StoredProcedure As New SqlDBStoredProc("uspUpdSchemaPagRataForn",
                                                   viewFornitore_SchemaPagamento_Rata.TimeStamp)
        With StoredProcedure
            .ParamNames = {viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata,
                           viewFornitore_SchemaPagamento_Rata.IDSchemaPagForn,
                           viewFornitore_SchemaPagamento_Rata.Giorni,
                           viewFornitore_SchemaPagamento_Rata.Percentuale,
                           viewFornitore_SchemaPagamento_Rata.FLFineMese,
                           viewFornitore_SchemaPagamento_Rata.CostoAggVal,
                           viewFornitore_SchemaPagamento_Rata.CostoAggPerc,
                           "@OriginalTimeStampCol",
                           viewFornitore_SchemaPagamento_Rata.TimeStamp}

            .ParamValues = {Item.ID,
                            Item.IDSchemaPagForn,
                            Item.Giorni,
                            Item.Percentuale,
                            Item.FineMese,
                            Item.CostoAggVal,
                            Item.CostoAggPerc,
                            Item.TimeStamp,
                            Nothing}
        End With

        ' No return-value type is passed here, unlike AddItem and DelItem.
        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn)

        Item.TimeStamp = StoredProcedure.TimeStampFieldValue

        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornSchemaPagRate UpdItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)

    End Sub
    ''' <summary>
    ''' Deletes by ID and TimeStamp only; the item itself is left unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As FornSchemaPagRata)

        Dim StoredProcedure As New SqlDBStoredProc("uspDelSchemaPagRataForn")
        With StoredProcedure
            .ParamNames = {viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata,
                           viewFornitore_SchemaPagamento_Rata.TimeStamp}

            .ParamValues = {Item.ID,
                            Item.TimeStamp}
        End With

        Me._MSSqlServer.ExecStoredProcedure(StoredProcedure, Me._DBConn, MSSqlServer.ReturnValueType.None)

        ' Reached only if the procedure call returns without throwing.
        Log.WriteSPLog(LevelType.Debug, LoggerType.Application, "FornSchemaPagRate DelItem", StoredProcedure.ParamNames, StoredProcedure.ParamValues)

    End Sub

    ''' <summary>
    ''' Copies all eight fields into an existing row, which must already have every named column.
    ''' DataRow is a reference type, so the writes land in the caller's row even without ByRef.
    ''' </summary>
    Public Shared Sub Item2DataRow(Item As FornSchemaPagRata, ByRef ItemRow As DataRow)
        ItemRow(viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata) = Item.ID
        ItemRow(viewFornitore_SchemaPagamento_Rata.IDSchemaPagForn) = Item.IDSchemaPagForn
        ItemRow(viewFornitore_SchemaPagamento_Rata.Giorni) = Item.Giorni
        ItemRow(viewFornitore_SchemaPagamento_Rata.Percentuale) = Item.Percentuale
        ItemRow(viewFornitore_SchemaPagamento_Rata.FLFineMese) = Item.FineMese
        ItemRow(viewFornitore_SchemaPagamento_Rata.CostoAggVal) = Item.CostoAggVal
        ItemRow(viewFornitore_SchemaPagamento_Rata.CostoAggPerc) = Item.CostoAggPerc
        ItemRow(viewFornitore_SchemaPagamento_Rata.TimeStamp) = Item.TimeStamp
    End Sub

    ''' <summary>
    ''' A non-default IDSchemaPagForn overrides the row. DataRow2Item(row, 7) yields IDSchemaPagForn
    ''' 7 whatever the row holds, while DataRow2Item(row) or an explicit -1 reads the column with
    ''' CInt.
    ''' </summary>
    Public Shared Function DataRow2Item(ItemRow As DataRow,
                                        Optional IDSchemaPagForn As Integer = -1) As FornSchemaPagRata

        Dim Item As FornSchemaPagRata : Item.SetDefault()

        Item.IDSchemaPagForn = If(IDSchemaPagForn = -1, CInt(ItemRow(viewFornitore_SchemaPagamento_Rata.IDSchemaPagForn)), IDSchemaPagForn)
        ' These fields convert implicitly, so each column except TimeStamp must hold a compatible
        ' non-null value.
        Item.ID = ItemRow(viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata)
        Item.Giorni = ItemRow(viewFornitore_SchemaPagamento_Rata.Giorni)
        Item.Percentuale = ItemRow(viewFornitore_SchemaPagamento_Rata.Percentuale)
        Item.FineMese = ItemRow(viewFornitore_SchemaPagamento_Rata.FLFineMese)
        Item.CostoAggVal = ItemRow(viewFornitore_SchemaPagamento_Rata.CostoAggVal)
        Item.CostoAggPerc = ItemRow(viewFornitore_SchemaPagamento_Rata.CostoAggPerc)
        Item.TimeStamp = ItemRow(viewFornitore_SchemaPagamento_Rata.TimeStamp)

        Return Item
    End Function

    ''' <summary>
    ''' The base class gets the table, the view, the view's ID column and an array with the table's
    ''' ID column.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams,
                   tbFornitore_SchemaPagamento_Rata.TableName,
                   viewFornitore_SchemaPagamento_Rata.ViewName,
                   viewFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata,
                   {tbFornitore_SchemaPagamento_Rata.IDSchemaPagFornRata})

    End Sub
End Class
