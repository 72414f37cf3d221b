' Two classes that only bind the base class to names: one to the customer billing payment-due
' table and its view, the other to the header view, which serves as both table and view. Each is
' keyed by a 64-bit ID.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Public Class ClientiFattScadenzePag : Inherits AnagBaseItemWithInt64ID

  Public Sub New(DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "ClienteFatturazione_ScadenzarioPagamenti", "viewClienteFatturazione_ScadenzarioPagamenti",
                "IDScadenzaPagClienteFatt",
                New String() {"IDScadenzaPagClienteFatt"})
  End Sub

End Class

Public Class ClientiFattScadenzePagTestate : Inherits AnagBaseItemWithInt64ID

  Public Sub New(DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "viewClienteFatturazione_ScadenzarioPagamenti_Testata", "viewClienteFatturazione_ScadenzarioPagamenti_Testata",
                "IDClienteFattScadenzaPagTestata",
                New String() {"IDClienteFattScadenzaPagTestata"})
  End Sub

End Class
