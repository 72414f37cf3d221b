''' <summary>
''' The rules the jobs rest on: row versions, answers for what does not exist, and the checks.
''' </summary>
Public Class ErrorPathTests

    ''' <summary>
    ''' A copy kept from before an update carries a stale row version: each class's UpdItem and
    ''' DelItem with it are refused and the stored row keeps the update.
    ''' </summary>
    <Fact>
    Public Sub StaleRowVersion_IsRefusedByUpdAndDel()
        ' Each of the six blocks keeps the same order: the update must come before the stale
        ' calls, because until then the kept copy still holds the current row version.
        Dim Pagamenti As New FornPagamenti(DBParams())
        Dim Pagamento As New FornPagamenti.FornPagamento
        Pagamento.SetDefault()
        Pagamenti.AddItem(Pagamento)
        Dim OldPagamento = Pagamento
        ' UpdItem refreshes Pagamento's TimeStamp from the database, so later calls made with
        ' Pagamento are the ones that still match.
        Pagamento.Nota = "current" : Pagamenti.UpdItem(Pagamento)
        ' The refusal surfaces as a SqlException raised by the database command, not as a return
        ' value.
        Assert.Throws(Of SqlException)(Sub() Pagamenti.UpdItem(OldPagamento))
        Assert.Throws(Of SqlException)(Sub() Pagamenti.DelItem(OldPagamento))
        ' Nota still reads current, so neither refused call changed the row.
        Assert.Equal("current", Pagamenti.GetItem(Pagamento.ID).Nota)

        Dim Links As New FornPagamentoScadenze(DBParams())
        ' Payment ID 1 is a bare value; only the due-date is created, with an amount of 5.
        Dim Link As New FornPagamentoScadenze.FornPagamentoScadenza With {.IDPagamentoForn = 1, .IDScadenzaPagForn = NewScadenzaForn(5D), .Importo = 1D}
        Links.AddItem(Link)
        Dim OldLink = Link
        Link.Importo = 2D : Links.UpdItem(Link)
        Assert.Throws(Of SqlException)(Sub() Links.UpdItem(OldLink))
        Assert.Throws(Of SqlException)(Sub() Links.DelItem(OldLink))
        Assert.Equal(2D, Links.GetItem(Link.ID).Importo)

        Dim Schemi As New FornSchemiPag(DBParams())
        Dim Schema As New FornSchemiPag.FornSchemaPag
        Schema.SetDefault()
        Schemi.AddItem(Schema)
        Dim OldSchema = Schema
        Schema.Nota = "current" : Schemi.UpdItem(Schema)
        Assert.Throws(Of SqlException)(Sub() Schemi.UpdItem(OldSchema))
        Assert.Throws(Of SqlException)(Sub() Schemi.DelItem(OldSchema))
        Assert.Equal("current", Schemi.GetItem(Schema.ID).Nota)

        Dim Rate As New FornSchemaPagRate(DBParams())
        ' The instalment hangs off the scheme just added; Giorni is left unset, so the update to
        ' 30 is the only change.
        Dim Rata As New FornSchemaPagRate.FornSchemaPagRata With {.IDSchemaPagForn = Schema.ID}
        Rate.AddItem(Rata)
        Dim OldRata = Rata
        Rata.Giorni = 30 : Rate.UpdItem(Rata)
        Assert.Throws(Of SqlException)(Sub() Rate.UpdItem(OldRata))
        Assert.Throws(Of SqlException)(Sub() Rate.DelItem(OldRata))
        Assert.Equal(30, Rate.GetItem(Rata.ID).Giorni)

        ' The customer classes must enforce the same row-version rule as the supplier classes.
        Dim SchemiCliente As New ClienteFattSchemiPag(DBParams())
        Dim SchemaCliente As New ClienteFattSchemiPag.ClienteFattSchemaPag
        SchemaCliente.SetDefault()
        SchemiCliente.AddItem(SchemaCliente)
        Dim OldSchemaCliente = SchemaCliente
        SchemaCliente.Nota = "current" : SchemiCliente.UpdItem(SchemaCliente)
        Assert.Throws(Of SqlException)(Sub() SchemiCliente.UpdItem(OldSchemaCliente))
        Assert.Throws(Of SqlException)(Sub() SchemiCliente.DelItem(OldSchemaCliente))
        Assert.Equal("current", SchemiCliente.GetItem(SchemaCliente.ID).Nota)

        Dim RateCliente As New ClienteFattSchemaPagRate(DBParams())
        Dim RataCliente As New ClienteFattSchemaPagRate.ClienteFattSchemaPagRata With {.IDSchemaPagClienteFatt = SchemaCliente.ID}
        RateCliente.AddItem(RataCliente)
        Dim OldRataCliente = RataCliente
        RataCliente.Giorni = 30 : RateCliente.UpdItem(RataCliente)
        Assert.Throws(Of SqlException)(Sub() RateCliente.UpdItem(OldRataCliente))
        Assert.Throws(Of SqlException)(Sub() RateCliente.DelItem(OldRataCliente))
        Assert.Equal(30, RateCliente.GetItem(RataCliente.ID).Giorni)
    End Sub

    <Fact>
    Public Sub MissingRows_GiveMinusOneAndZero()
        ' An absent ID still returns an item: ID is -1 and IDsScadenzePagamento is Nothing, unlike
        ' the empty list that a stored payment without links gets.
        Dim Pagamento = New FornPagamenti(DBParams()).GetItem(987654)
        Assert.Equal(-1, Pagamento.ID)
        Assert.Null(Pagamento.IDsScadenzePagamento)
        Dim Links As New FornPagamentoScadenze(DBParams())
        ' With no link for the pair, GetItemID answers -1 and GetImporto answers 0 instead of
        ' throwing.
        Assert.Equal(-1, Links.GetItemID(987654, 987654))
        Assert.Equal(0D, Links.GetImporto(987654, 987654))
    End Sub

    <Fact>
    Public Sub CheckItem_RequiresADescription()
        Dim Schemi As New FornSchemiPag(DBParams())
        Dim Schema As New FornSchemiPag.FornSchemaPag
        Schema.SetDefault()
        ' After SetDefault, the description does not pass the check, so a scheme needs one set
        ' explicitly.
        Assert.Equal(FornSchemaPag_CheckItemResult.DescInvalid, Schemi.CheckItem(Schema))
        Schema.Descrizione = "Contanti"
        Assert.Equal(FornSchemaPag_CheckItemResult.OK, Schemi.CheckItem(Schema))

        Dim SchemiCliente As New ClienteFattSchemiPag(DBParams())
        Dim SchemaCliente As New ClienteFattSchemiPag.ClienteFattSchemaPag
        SchemaCliente.SetDefault()
        ' The customer class reports the same rule under different enum names, DescrizioneRequired
        ' and Valid, so callers cannot share one comparison between the two classes.
        Assert.Equal(ClienteFattSchemaPag_CheckItemResult.DescrizioneRequired, SchemiCliente.CheckItem(SchemaCliente))
        SchemaCliente.Descrizione = "Contanti"
        Assert.Equal(ClienteFattSchemaPag_CheckItemResult.Valid, SchemiCliente.CheckItem(SchemaCliente))
    End Sub

End Class
