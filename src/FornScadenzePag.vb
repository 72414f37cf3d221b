' Binds the inherited base behaviour to tbFornitore_ScadenzarioPagamenti and its view, with
' IDScadenzaPagForn in both the ID slot and the column array, and adds no members of its own.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports System.Math
Imports System.Xml.Serialization


Public Class FornScadenzePag
    Inherits AnagBaseItemWithInt64ID

    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams,
                   tbFornitore_ScadenzarioPagamenti.TableName,
                   viewFornitore_ScadenzarioPagamenti.ViewName,
                   viewFornitore_ScadenzarioPagamenti.IDScadenzaPagForn,
                   {tbFornitore_ScadenzarioPagamenti.IDScadenzaPagForn})

    End Sub
End Class
