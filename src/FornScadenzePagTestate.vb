' Configures the inherited base behaviour for a single view and adds no members of its own.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports System.Math
Imports System.Xml.Serialization

Public Class FornScadenzePagTestate
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Unlike the other classes here, the view name fills both the table and view slots, and the
    ''' column array holds IDFornitore and Data rather than the ID column.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams,
                   viewFornitore_ScadenzarioPagamenti_Testata.ViewName,
                   viewFornitore_ScadenzarioPagamenti_Testata.ViewName,
                   viewFornitore_ScadenzarioPagamenti_Testata.IDFornScadenzaPagTestata,
                   {viewFornitore_ScadenzarioPagamenti_Testata.IDFornitore, viewFornitore_ScadenzarioPagamenti_Testata.Data})

    End Sub
End Class
