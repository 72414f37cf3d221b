Namespace Global.Sydadex.Anag

    ' Names of the supplier tables and views, and of the columns the data classes read and send.
    ' TimeStamp is the row version column; the procedures take a parameter of the same name.

    Public Class tbFornitore_ScadenzarioPagamenti
        ''' <summary>
        ''' These are Const, so Visual Basic copies each value into the code that uses it. After
        ''' changing one, rebuild every project that refers to it.
        ''' </summary>
        Public Const TableName As String = "Fornitore_ScadenzarioPagamenti"
        Public Const IDScadenzaPagForn As String = "IDScadenzaPagForn"
    End Class

    Public Class viewFornitore_ScadenzarioPagamenti
        Public Const ViewName As String = "viewFornitore_ScadenzarioPagamenti"
        Public Const IDScadenzaPagForn As String = "IDScadenzaPagForn"
    End Class

    Public Class viewFornitore_ScadenzarioPagamenti_Testata
        Public Const ViewName As String = "viewFornitore_ScadenzarioPagamenti_Testata"
        Public Const IDFornScadenzaPagTestata As String = "IDFornScadenzaPagTestata"
        Public Const IDFornitore As String = "IDFornitore"
        Public Const Data As String = "Data"
    End Class

    Public Class tbFornitore_PagamentiScadenze
        Public Const TableName As String = "Fornitore_PagamentiScadenze"
        Public Const IDPagamentoScadenzaForn As String = "IDPagamentoScadenzaForn"
        Public Const IDPagamentoForn As String = "IDPagamentoForn"
        ''' <summary>
        ''' This has the same value as tbFornitore_ScadenzarioPagamenti.IDScadenzaPagForn, the ID
        ''' column of that table, so rows here refer to that table's rows by a column of the same
        ''' name.
        ''' </summary>
        Public Const IDScadenzaPagForn As String = "IDScadenzaPagForn"
        Public Const Importo As String = "Importo"
    End Class

    Public Class viewFornitore_PagamentiScadenze
        Public Const ViewName As String = "viewFornitore_PagamentiScadenze"
        Public Const IDPagamentoScadenzaForn As String = "IDPagamentoScadenzaForn"
        Public Const IDPagamentoForn As String = "IDPagamentoForn"
        Public Const IDScadenzaPagForn As String = "IDScadenzaPagForn"
        Public Const Importo As String = "Importo"
        Public Const TimeStamp As String = "TimeStampCol"
        Public Const ImportoScadenza As String = "ImportoScadenza"
    End Class

    ''' <summary>
    ''' Unlike tbFornitore_PagamentiScadenze, this table class names only the table and its ID. Its
    ''' other columns are named only on viewFornitore_SchemaPagamento.
    ''' </summary>
    Public Class tbFornitore_SchemaPagamento
        Public Const TableName As String = "Fornitore_SchemaPagamento"
        Public Const IDSchemaPagForn As String = "IDSchemaPagForn"
    End Class

    Public Class viewFornitore_SchemaPagamento
        Public Const ViewName As String = "viewFornitore_SchemaPagamento"
        Public Const IDSchemaPagForn As String = "IDSchemaPagForn"
        Public Const Codice As String = "Codice"
        Public Const Descrizione As String = "Descrizione"
        Public Const CodTipoPagamento As String = "CodTipoPagamento"
        Public Const FLDefault As String = "FLDefault"
        Public Const FLBuildin As String = "FLBuildin"
        Public Const FLNoteCredito As String = "FLNoteCredito"
        Public Const Nota As String = "Nota"
        Public Const TimeStamp As String = "TimeStampCol"
    End Class

    Public Class tbFornitore_SchemaPagamento_Rata
        Public Const TableName As String = "Fornitore_SchemaPagamento_Rata"
        Public Const IDSchemaPagFornRata As String = "IDSchemaPagFornRata"
    End Class

    Public Class viewFornitore_SchemaPagamento_Rata
        Public Const ViewName As String = "viewFornitore_SchemaPagamento_Rata"
        Public Const IDSchemaPagFornRata As String = "IDSchemaPagFornRata"
        ''' <summary>
        ''' This has the same value as viewFornitore_SchemaPagamento.IDSchemaPagForn: each
        ''' instalment row carries the ID of its scheme. The example sets Rata.IDSchemaPagForn from
        ''' Schema.ID, then adds two rows of 30 and 60 days at 50 each.
        ''' </summary>
        Public Const IDSchemaPagForn As String = "IDSchemaPagForn"
        Public Const Giorni As String = "Giorni"
        Public Const Percentuale As String = "Percentuale"
        ''' <summary>
        ''' The column is FLFineMese, while the example sets the property FineMese; the two names
        ''' differ.
        ''' </summary>
        Public Const FLFineMese As String = "FLFineMese"
        Public Const CostoAggVal As String = "CostoAggVal"
        Public Const CostoAggPerc As String = "CostoAggPerc"
        Public Const TimeStamp As String = "TimeStampCol"
    End Class

End Namespace
