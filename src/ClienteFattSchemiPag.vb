' Manages customer billing payment schemes: code, description, payment type, bank account, two
' default flags and a note, plus descriptive bank and payment-type fields that only the view
' supplies. ID lookups search by description, optionally creating the scheme when none matches, or
' by the default or e-commerce default flag. GetItem fills the struct from the view. AddItem,
' UpdItem and DelItem call stored procedures and carry the row timestamp forward for the next
' write. CheckItem only tests that a description is present.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Imports Sydadex.Base.Enumerati

Public Class ClienteFattSchemiPag : Inherits AnagBaseItemWithIntIDAndStrCode

#Region "ClienteFattSchemaPag struct"

  Public Structure ClienteFattSchemaPag

    Public ID As Integer
    Public Codice As String
    Public Descrizione As String
    Public CodTipoPagamento As PagamentiBase_Tipo
    Public IDContoCorrente As Integer
    Public FLDefault As Boolean
    Public FLDefaultEComm As Boolean
    Public Nota As String

    Public TimeStamp As Object

    ' campi aggiunti
    Public DescrTipoPagamento As String
    ''' <summary>
    ''' These fields are filled by GetItem from the view's ContoCorrente columns and are never sent
    ''' by AddItem or UpdItem.
    ''' </summary>
    Public DescrBanca As String
    Public BancaABI As String
    Public BancaCAB As String
    Public BancaConto As String

    ''' <summary>
    ''' Strings start empty rather than Nothing, the payment type starts as Contanti and the account
    ''' as -1.
    ''' </summary>
    Public Sub SetDefault()
      Me.ID = -1
      Me.Codice = String.Empty
      Me.Descrizione = String.Empty
      Me.CodTipoPagamento = PagamentiBase_Tipo.Contanti
      Me.IDContoCorrente = -1
      Me.FLDefault = False
      Me.FLDefaultEComm = False
      Me.Nota = String.Empty
      Me.TimeStamp = Nothing
      Me.DescrTipoPagamento = String.Empty
      Me.DescrBanca = String.Empty
      Me.BancaABI = String.Empty
      Me.BancaCAB = String.Empty
      Me.BancaConto = String.Empty
    End Sub

  End Structure

#End Region

  ''' <summary>
  ''' Returns the ID of a scheme whose description equals the trimmed argument, or -1 when none
  ''' matches and MakeItem is False. With MakeItem True a scheme is inserted instead. For example, "
  ''' Bonifico " either finds "Bonifico" or creates it with an empty code, type Contanti and no
  ''' account.
  ''' </summary>
  Public Function GetItemID(ByVal Descrizione As String, ByVal MakeItem As Boolean) As Integer

    Dim ID As Integer = -1

    Dim SQL As String
    ' Doubling single quotes keeps a description that contains an apostrophe inside the SQL
    ' string literal. The lookup trims, and so does a scheme created below.
    SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", "IDSchemaPagClienteFatt", Me.TABLENAME, "Descrizione", Descrizione.Replace("'", "''").Trim())

    Dim obj As Object = Me._MSSqlServer.ExecuteScalar(SQL, Me._DBConn)

    ' A Nothing result is treated as no match and leaves the -1 sentinel in place.
    If obj IsNot Nothing Then
      ID = CInt(obj)
    End If

    If ID = -1 Then
      If MakeItem Then
        Dim Item As New ClienteFattSchemaPag
        With Item
          .SetDefault()
          .Descrizione = Descrizione.Trim()
        End With
        ' AddItem fills Item.ID through its ByRef parameter, and that new ID is what is returned.
        Me.AddItem(Item)
        Return Item.ID
      End If
    End If

    Return ID

  End Function

  ''' <summary>
  ''' Returns the first ID the query yields among rows with FLDefault = 1, or -1 when no scheme is
  ''' flagged.
  ''' </summary>
  Public Function GetItemID() As Integer

    ' Ritorna l'ItemID che ha il Default=TRUE

    Dim obj As Object = Me._MSSqlServer.ExecuteScalar(
                        String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "IDSchemaPagClienteFatt", Me.TABLENAME, "FLDefault"), Me._DBConn)

    If obj IsNot Nothing Then
      Return CInt(obj)
    Else
      Return -1
    End If

  End Function

  ''' <summary>
  ''' Same lookup as the parameterless GetItemID, but filtered on FLDefaultEComm.
  ''' </summary>
  Public Function GetDefaultECommItemID() As Integer

    ' Ritorna l'ID del pagamento associato al Sito eCommerce che ha il Default=TRUE

    Dim obj As Object = Me._MSSqlServer.ExecuteScalar(
                                String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "IDSchemaPagClienteFatt", Me.TABLENAME, "FLDefaultEComm"), Me._DBConn)

    If obj IsNot Nothing Then
      Return CInt(obj)
    Else
      Return -1
    End If

  End Function


  ''' <summary>
  ''' Text columns go through ToString, so a DBNull becomes an empty string, while ID, account and
  ''' flag columns are assigned directly. When no row matches, the SetDefault values come back with
  ''' ID -1.
  ''' </summary>
  Public Function GetItem(ByVal IDSchemaPagClienteFatt As Integer) As ClienteFattSchemaPag

    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", VIEWTABLENAME, "IDSchemaPagClienteFatt",
                                      IDSchemaPagClienteFatt)
    Dim rec As SqlClient.SqlDataReader
    rec = Me._MSSqlServer.ExecuteReader(SQL, Me._DBConn, CommandBehavior.SingleResult, 360)
    Dim fld As New ClienteFattSchemaPag
    fld.SetDefault()
    If rec.Read Then
      fld.ID = rec("IDSchemaPagClienteFatt")
      fld.Codice = rec("Codice").ToString
      fld.Descrizione = rec("Descrizione").ToString
      fld.CodTipoPagamento = CType(rec("CodTipoPagamento"), PagamentiBase_Tipo)
      fld.IDContoCorrente = rec("IDContoCorrente")
      fld.FLDefault = rec("FLDefault")
      fld.FLDefaultEComm = rec("FLDefaultEComm")
      fld.Nota = rec("Nota").ToString
      fld.TimeStamp = rec("TimeStampCol")
      ' campi aggiuntivi
      fld.DescrTipoPagamento = rec("DescrTipoPagamento").ToString
      fld.DescrBanca = rec("DescrContoCorrente").ToString
      fld.BancaABI = rec("ContoCorrenteABI").ToString
      fld.BancaCAB = rec("ContoCorrenteCAB").ToString
      fld.BancaConto = rec("ContoCorrenteConto").ToString
    End If
    rec.Close()
    Return fld

  End Function

  Public Sub AddItem(ByRef Item As ClienteFattSchemaPag)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspInsSchemaPagClienteFatt", "@TimeStampCol",
                                                    "@IDSchemaPagClienteFatt")
    SPParams.ParamNames = New String() {"@Codice", "@Descrizione", "@CodTipoPagamento", "@IDContoCorrente", "@FLDefault", "@FLDefaultEComm", "@Nota",
                                        "@TimeStampCol", "@IDSchemaPagClienteFatt"}
    ' The enum is sent as its numeric string through ToString("D"); for example, a member with
    ' value 3 is sent as "3".
    SPParams.ParamValues = New Object() {Item.Codice, Item.Descrizione, Item.CodTipoPagamento.ToString("D"),
                                         Item.IDContoCorrente, Item.FLDefault, Item.FLDefaultEComm, Item.Nota,
                                         Nothing, -1}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Item.ID = CType(SPParams.IDFieldValue, Integer)
    Item.TimeStamp = SPParams.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB,  "ClienteFattSchemiPag AddItem", SPParams.ParamNames, SPParams.ParamValues)

  End Sub

  Public Sub UpdItem(ByRef Item As ClienteFattSchemaPag)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspUpdSchemaPagClienteFatt", "@TimeStampCol")
    SPParams.ParamNames = New String() {"@IDSchemaPagClienteFatt", "@Codice", "@Descrizione", "@CodTipoPagamento", "@IDContoCorrente", "@FLDefault", "@FLDefaultEComm", "@Nota",
                                        "@OriginalTimeStampCol", "@TimeStampCol"}
    SPParams.ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.CodTipoPagamento.ToString("D"),
                                         Item.IDContoCorrente, Item.FLDefault, Item.FLDefaultEComm, Item.Nota,
                                         Item.TimeStamp, Nothing}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Item.TimeStamp = SPParams.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "ClienteFattSchemiPag UpdItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  ''' <summary>
  ''' Needs both the ID and the current timestamp.
  ''' </summary>
  Public Sub DelItem(ByRef Item As ClienteFattSchemaPag)
    Dim SPParams As New MSSqlServer.SqlDBStoredProc("uspDelSchemaPagClienteFatt")
    SPParams.ParamNames = New String() {"@IDSchemaPagClienteFatt", "@TimeStampCol"}
    SPParams.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    Me._MSSqlServer.ExecStoredProcedure(SPParams,  Me._DBConn, MSSqlServer.ReturnValueType.ReturnValue,  360)
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.DB, "ClienteFattSchemiPag DelItem", SPParams.ParamNames, SPParams.ParamValues)
  End Sub

  ''' <summary>
  ''' Checks only the description. Nothing or an empty string gives DescrizioneRequired, and
  ''' anything else, including a description of spaces only, is Valid.
  ''' </summary>
  Public Function CheckItem(ByRef Item As ClienteFattSchemaPag) As ClienteFattSchemaPag_CheckItemResult
    If String.IsNullOrEmpty(Item.Descrizione) Then
      Return ClienteFattSchemaPag_CheckItemResult.DescrizioneRequired
    Else
      Return ClienteFattSchemaPag_CheckItemResult.Valid
    End If
  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)
    ' Besides the table, view and key, this passes "Codice" as the code column to the base class.
    MyBase.New(DBParams, "ClienteFatturazione_SchemaPagamento", "viewClienteFatturazione_SchemaPagamento",
              "IDSchemaPagClienteFatt", "Codice",
              New String() {"IDSchemaPagClienteFatt"})
  End Sub

End Class
