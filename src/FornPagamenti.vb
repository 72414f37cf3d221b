' Reads and writes supplier payments: type, date, bank account, check number, transfer reference,
' value date and notes. GetItem also loads the payment-due IDs that the view lists for a payment,
' as a pipe-separated string split into a collection. AddItem and UpdItem never send that list.
' Inserts, updates and deletes go through stored procedures, and the timestamp each write returns
' is the value the next update or delete must send back.
Imports System.Collections.ObjectModel

Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Imports Sydadex.Base.Enumerati

Imports Sydadex.Shared.Extentions

Public Class FornPagamenti : Inherits AnagBaseItemWithInt64ID

#Region "FornPagamento struct"

  Public Structure FornPagamento

    Public ID As Long
    Public IDFornitore As Integer
    Public CodTipo As PagamentiBase_Tipo
    Public Data As Date
    Public IDContoCorrente As Integer
    Public NumeroAssegno As String
    Public CROBonifico As String
    Public DataValuta As Date
    Public InfoAggiuntive As String
    Public Nota As String

    Public TimeStamp As Object

    ''' <summary>
    ''' Nothing after SetDefault. GetItem replaces it with a collection whenever a row is found, and
    ''' that collection is empty when the view column is blank.
    ''' </summary>
    Public IDsScadenzePagamento As Collection(Of Long)

    ''' <summary>
    ''' CodTipo gets -1 cast to the enum. Data and DataValuta start as today's date with no time
    ''' part.
    ''' </summary>
    Public Sub SetDefault()
      Me.ID = -1
      Me.IDFornitore = -1
      Me.CodTipo = CType(-1, PagamentiBase_Tipo)
      Me.Data = Now.Date
      Me.IDContoCorrente = -1
      Me.NumeroAssegno = String.Empty
      Me.CROBonifico = String.Empty
      Me.DataValuta = Now.Date
      Me.InfoAggiuntive = String.Empty
      Me.Nota = String.Empty
      Me.TimeStamp = Nothing
      Me.IDsScadenzePagamento = Nothing
    End Sub

  End Structure

#End Region

  Public Function GetItem(ByVal IDPagamentoForn As Long) As FornPagamento

    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", VIEWTABLENAME, "IDPagamentoForn", IDPagamentoForn)
    Dim rec As SqlClient.SqlDataReader
    rec = Me._MSSqlServer.ExecuteReader(SQL, Me._DBConn, CommandBehavior.SingleResult, 360)
    Dim fld As New FornPagamento
    fld.SetDefault()
    If rec.Read Then
      fld.ID = rec("IDPagamentoForn")
      fld.IDFornitore = rec("IDFornitore")
      fld.CodTipo = CType(rec("CodTipo"), PagamentiBase_Tipo)
      fld.Data = rec("Data")
      fld.IDContoCorrente = rec("IDContoCorrente")
      fld.NumeroAssegno = rec("NumeroAssegno").ToString
      fld.CROBonifico = rec("CROBonifico").ToString
      fld.DataValuta = rec("DataValuta")
      fld.InfoAggiuntive = rec("InfoAggiuntive").ToString
      fld.Nota = rec("Nota").ToString
      fld.TimeStamp = rec("TimeStampCol")

      ' The column is trimmed and split on "|", so "15|27|40" gives the parts "15", "27" and "40".
      ' An empty or whitespace-only value gives an empty collection rather than Nothing.
      Dim IDsScadenzePagamento As String = rec("IDsScadenzePagamento").ToString.Trim
      fld.IDsScadenzePagamento = If(String.IsNullOrEmpty(IDsScadenzePagamento), New Collection(Of Long),
                                    ArrayStringToCollectionLong(IDsScadenzePagamento.Split("|"c)))
    End If
    rec.Close()
    Return fld

  End Function

  ''' <summary>
  ''' -1L matches the Long key that is read back into Item.ID after the call. The returned timestamp
  ''' is stored for later updates or deletes.
  ''' </summary>
  Public Sub AddItem(ByRef Item As FornPagamento)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspInsPagamentoForn", "@TimeStampCol",
                                                    "@IDPagamentoForn")
    SPParams.ParamNames = New String() {"@IDFornitore", "@CodTipo", "@Data", "@IDContoCorrente", "@NumeroAssegno",
                                        "@CROBonifico", "@DataValuta", "@InfoAggiuntive", "@Nota", "@TimeStampCol", "@IDPagamentoForn"}
    ' CodTipo is sent as its numeric string. The payment-due ID list is not among the parameters.
    SPParams.ParamValues = New Object() {Item.IDFornitore, Item.CodTipo.ToString("D"), Item.Data, Item.IDContoCorrente, Item.NumeroAssegno,
                                         Item.CROBonifico, Item.DataValuta,
                                         Item.InfoAggiuntive, Item.Nota, Nothing, -1L}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Item.ID = CType(SPParams.IDFieldValue, Long)
    Item.TimeStamp = SPParams.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "PagamentiForn AddItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  Public Sub UpdItem(ByRef Item As FornPagamento)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspUpdPagamentoForn", "@TimeStampCol")

    SPParams.ParamNames = New String() {"@IDPagamentoForn", "@IDFornitore", "@CodTipo", "@Data", "@IDContoCorrente", "@NumeroAssegno",
                                        "@CROBonifico", "@DataValuta", "@InfoAggiuntive", "@Nota",
                                        "@OriginalTimeStampCol", "@TimeStampCol"}
    SPParams.ParamValues = New Object() {Item.ID, Item.IDFornitore, Item.CodTipo.ToString("D"), Item.Data, Item.IDContoCorrente, Item.NumeroAssegno,
                                         Item.CROBonifico, Item.DataValuta,
                                         Item.InfoAggiuntive, Item.Nota, Item.TimeStamp, Nothing}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Item.TimeStamp = SPParams.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "PagamentiForn UpdItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  ''' <summary>
  ''' Needs both the ID and the current timestamp. The struct is left unchanged after the call.
  ''' </summary>
  Public Sub DelItem(ByRef Item As FornPagamento)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspDelPagamentoForn")
    SPParams.ParamNames = New String() {"@IDPagamentoForn", "@TimeStampCol"}
    SPParams.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "PagamentiForn DelItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  Public Sub New(DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "Fornitore_Pagamenti", "viewFornitore_Pagamenti",
                "IDPagamentoForn",
                New String() {"IDPagamentoForn"})
  End Sub

End Class
