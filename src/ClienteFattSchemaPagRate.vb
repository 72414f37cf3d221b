' Reads and writes the instalment rows of a customer billing payment scheme. Each row holds a
' number of days, a percentage, an end-of-month flag and an extra cost given both as a value and
' as a percentage. GetItem fills the struct from the view by row ID. AddItem, UpdItem and DelItem
' pass the struct to stored procedures, which send back the new ID and the row timestamp.
' Item2DataRow and DataRow2Item copy the same fields between the struct and a DataRow, using the
' view's column names. The timestamp returned by one write is the value the next update or delete
' must send back.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Public Class ClienteFattSchemaPagRate : Inherits AnagBaseItemWithIntID

#Region "ClienteFattSchemaPagRata struct"

  Public Structure ClienteFattSchemaPagRata

    Public ID As Integer
    Public IDSchemaPagClienteFatt As Integer
    Public Giorni As Short
    Public Percentuale As Decimal
    Public FineMese As Boolean ' se True il pagamento deve avvenire a fine mese 
    Public CostoAggVal As Decimal
    Public CostoAggPerc As Decimal

    ''' <summary>
    ''' Holds TimeStampCol as last read or written. UpdItem sends it as the original timestamp and
    ''' DelItem sends it with the ID, so it must come from the latest read or write of this row.
    ''' </summary>
    Public TimeStamp As Object

    ''' <summary>
    ''' -1 marks both IDs as not yet assigned. Assigning Nothing to a value-type field sets it to
    ''' zero or False, so a default row is 0 days, 0 percent, not end of month and no extra cost.
    ''' </summary>
    Public Sub SetDefault()
      Me.ID = -1
      Me.IDSchemaPagClienteFatt = -1
      Me.Giorni = Nothing
      Me.Percentuale = Nothing
      Me.FineMese = Nothing
      Me.CostoAggVal = Nothing
      Me.CostoAggPerc = Nothing
      Me.TimeStamp = Nothing
    End Sub

  End Structure

#End Region

  ''' <summary>
  ''' Selects from the view by row ID and reads at most the first row. When nothing matches, the
  ''' returned struct keeps its SetDefault values, so an ID of -1 tells the caller that the row was
  ''' not found.
  ''' </summary>
  Public Function GetItem(ByVal IDSchemaPagClienteFattRata As Integer) As ClienteFattSchemaPagRata

    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", VIEWTABLENAME, "IDSchemaPagClienteFattRata", IDSchemaPagClienteFattRata)
    Dim rec As SqlClient.SqlDataReader
    rec = Me._MSSqlServer.ExecuteReader(SQL, Me._DBConn, CommandBehavior.SingleResult, 360)
    Dim fld As New ClienteFattSchemaPagRata
    fld.SetDefault()
    If rec.Read Then
      fld.ID = rec("IDSchemaPagClienteFattRata")
      fld.IDSchemaPagClienteFatt = rec("IDSchemaPagClienteFatt")
      fld.Giorni = rec("Giorni")
      fld.Percentuale = rec("Percentuale")
      fld.FineMese = rec("FLFineMese")
      fld.CostoAggVal = rec("CostoAggVal")
      fld.CostoAggPerc = rec("CostoAggPerc")
      fld.TimeStamp = rec("TimeStampCol")
    End If
    ' An open SqlDataReader keeps its connection busy, so it is closed before the struct is
    ' returned.
    rec.Close()
    Return fld

  End Function

  ''' <summary>
  ''' The timestamp and ID parameters get Nothing and -1 as placeholders because the procedure sends
  ''' them back. Since Item is ByRef, the caller's struct receives the new ID and timestamp and can
  ''' be updated or deleted without reloading.
  ''' </summary>
  Public Sub AddItem(ByRef Item As ClienteFattSchemaPagRata)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspInsSchemaPagRataClienteFatt", "@TimeStampCol",
                                                     "@IDSchemaPagClienteFattRata")
    ' Names and values are matched by position, so a new parameter must go at the same index in
    ' both arrays.
    SPParams.ParamNames = New String() {"@IDSchemaPagClienteFatt", "@Giorni", "@Percentuale", "@FLFineMese", "@CostoAggVal",
                                         "@CostoAggPerc", "@TimeStampCol", "@IDSchemaPagClienteFattRata"}
    SPParams.ParamValues = New Object() {Item.IDSchemaPagClienteFatt, Item.Giorni, Item.Percentuale, Item.FineMese,
                                         Item.CostoAggVal, Item.CostoAggPerc, Nothing, -1}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Item.ID = CType(SPParams.IDFieldValue, Integer)
    Item.TimeStamp = SPParams.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "ClienteFattSchemaPagRate AddItem", SPParams.ParamNames, SPParams.ParamValues)

  End Sub

  Public Sub UpdItem(ByRef Item As ClienteFattSchemaPagRata)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspUpdSchemaPagRataClienteFatt", "@TimeStampCol")
    SPParams.ParamNames = New String() {"@IDSchemaPagClienteFattRata", "@IDSchemaPagClienteFatt", "@Giorni", "@Percentuale", "@FLFineMese", "@CostoAggVal",
                                         "@CostoAggPerc", "@OriginalTimeStampCol", "@TimeStampCol"}
    SPParams.ParamValues = New Object() {Item.ID, Item.IDSchemaPagClienteFatt, Item.Giorni, Item.Percentuale,
                                         Item.FineMese, Item.CostoAggVal, Item.CostoAggPerc, Item.TimeStamp, Nothing}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Item.TimeStamp = SPParams.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "ClienteFattSchemaPagRate UpdItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  ''' <summary>
  ''' Needs both the ID and the current timestamp. The struct is left unchanged after the call.
  ''' </summary>
  Public Sub DelItem(ByRef Item As ClienteFattSchemaPagRata)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspDelSchemaPagRataClienteFatt")
    SPParams.ParamNames = New String() {"@IDSchemaPagClienteFattRata", "@TimeStampCol"}
    SPParams.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "ClienteFattSchemaPagRate DelItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  ''' <summary>
  ''' Writes into an existing row whose table must have these column names. An unsaved item is
  ''' written with ID -1.
  ''' </summary>
  Public Shared Sub Item2DataRow(ByVal Item As ClienteFattSchemaPagRata, ByRef ItemRow As DataRow)
    ItemRow("IDSchemaPagClienteFattRata") = Item.ID
    ItemRow("IDSchemaPagClienteFatt") = Item.IDSchemaPagClienteFatt
    ItemRow("Giorni") = Item.Giorni
    ItemRow("Percentuale") = Item.Percentuale
    ItemRow("FLFineMese") = Item.FineMese
    ItemRow("CostoAggVal") = Item.CostoAggVal
    ItemRow("CostoAggPerc") = Item.CostoAggPerc
    ItemRow("TimeStampCol") = Item.TimeStamp
  End Sub

  Public Shared Function DataRow2Item(ByVal ItemRow As DataRow,
                                      Optional ByVal IDSchemaPagClienteFatt As Integer = -1) As ClienteFattSchemaPagRata
    Dim Item As New ClienteFattSchemaPagRata
    Item.SetDefault()
    ' When the optional argument is -1 the parent ID comes from the row; any other value overrides
    ' the column. For example, passing 12 yields IDSchemaPagClienteFatt = 12 whatever the row
    ' holds.
    Item.IDSchemaPagClienteFatt = If(IDSchemaPagClienteFatt = -1, ItemRow("IDSchemaPagClienteFatt"), IDSchemaPagClienteFatt)
    Item.ID = ItemRow("IDSchemaPagClienteFattRata")
    Item.Giorni = ItemRow("Giorni")
    Item.Percentuale = ItemRow("Percentuale")
    Item.FineMese = ItemRow("FLFineMese")
    Item.CostoAggVal = ItemRow("CostoAggVal")
    Item.CostoAggPerc = ItemRow("CostoAggPerc")
    Item.TimeStamp = ItemRow("TimeStampCol")
    Return Item
  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "ClienteFatturazione_SchemaPagamento_Rata", "viewClienteFatturazione_SchemaPagamento_Rata",
               "IDSchemaPagClienteFattRata",
               New String() {"IDSchemaPagClienteFattRata"})
  End Sub

End Class
