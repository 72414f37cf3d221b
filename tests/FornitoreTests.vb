''' <summary>
''' The supplier jobs, each run through the library's classes as a caller runs them.
''' </summary>
Public Class FornitoreTests

    <Fact>
    Public Sub Pagamenti_AddGetUpdDel_WithLinkedDueDates()
        Dim Pagamenti As New FornPagamenti(DBParams())
        Dim Item As New FornPagamenti.FornPagamento
        Item.SetDefault()
        ' Only these four fields are set on top of the defaults; CodTipo, Data and NumeroAssegno
        ' are then checked after the round trip.
        Item.IDFornitore = 7 : Item.CodTipo = PagamentiBase_Tipo.Manuale : Item.Data = #2026-12-01# : Item.NumeroAssegno = "A-1"
        Pagamenti.AddItem(Item)
        ' AddItem writes the new identity back into Item, so it is positive afterwards.
        Assert.True(Item.ID > 0)
        Dim Read = Pagamenti.GetItem(Item.ID)
        Assert.Equal({PagamentiBase_Tipo.Manuale, #2026-12-01#, "A-1"}, New Object() {Read.CodTipo, Read.Data, Read.NumeroAssegno})
        ' AddItem also fills Item.TimeStamp with the stored row version.
        Assert.Equal(Item.TimeStamp, Read.TimeStamp)
        ' A payment with no links reads back an empty list, not Nothing; Nothing marks a missing
        ' payment.
        Assert.Empty(Read.IDsScadenzePagamento)

        Dim Links As New FornPagamentoScadenze(DBParams())
        Dim Due1 = NewScadenzaForn(100D), Due2 = NewScadenzaForn(50D)
        ' Links are added through their own class, each taking 10 from a due-date, less than
        ' either amount.
        For Each Due In {Due1, Due2}
            Dim Link As New FornPagamentoScadenze.FornPagamentoScadenza With {.IDPagamentoForn = Item.ID, .IDScadenzaPagForn = Due, .Importo = 10D}
            Links.AddItem(Link)
        Next
        ' GetItem collects the linked due-date IDs, and the comparison is ordered, so they must
        ' come back as Due1 then Due2.
        Assert.Equal({Due1, Due2}, Pagamenti.GetItem(Item.ID).IDsScadenzePagamento)

        Read.Nota = "saldo"
        Pagamenti.UpdItem(Read)
        ' UpdItem refreshes Read.TimeStamp, so it now differs from the version AddItem gave Item,
        ' and Read, not the stale Item, is used for the delete.
        Assert.NotEqual(Item.TimeStamp, Read.TimeStamp)
        Assert.Equal("saldo", Pagamenti.GetItem(Item.ID).Nota)
        Pagamenti.DelItem(Read)
        Assert.Equal(-1, Pagamenti.GetItem(Item.ID).ID)
    End Sub

    <Fact>
    Public Sub PagamentoScadenze_AddGetFindUpdDel()
        Dim Links As New FornPagamentoScadenze(DBParams())
        Dim Due = NewScadenzaForn(120.5D)
        ' Payment ID 900 is a bare value with no payment row behind it.
        Dim Item As New FornPagamentoScadenze.FornPagamentoScadenza With {.IDPagamentoForn = 900, .IDScadenzaPagForn = Due, .Importo = 20.25D}
        Links.AddItem(Item)
        Dim Read = Links.GetItem(Item.ID)
        ' ImportoScadenza, 120.5, is never set on the link; GetItem takes it from the linked
        ' due-date. The IDs widen to Decimal so that one array compares all four values.
        Assert.Equal({900D, Due, 20.25D, 120.5D}, New Decimal() {Read.IDPagamentoForn, Read.IDScadenzaPagForn, Read.Importo, Read.ImportoScadenza})
        Assert.Equal(Item.ID, Links.GetItemID(900, Due))
        ' GetImporto looks up by the payment and due-date pair, as GetItemID does.
        Assert.Equal(20.25D, Links.GetImporto(900, Due))

        Read.Importo = 30D
        Links.UpdItem(Read)
        Assert.Equal(30D, Links.GetImporto(900, Due))
        Links.DelItem(Read)
        Assert.Equal(-1, Links.GetItem(Item.ID).ID)
    End Sub

    <Fact>
    Public Sub SchemiPag_AddGetUpdDel_DefaultAndCreditNote()
        Dim Schemi As New FornSchemiPag(DBParams())
        ' The credit-note scheme already exists as a built-in row and is not the default, so
        ' GetItemID() answers -1 at the start.
        Dim NotaCredito = Schemi.GetItem(Schemi.GetNoteCreditoItemID())
        Assert.True(NotaCredito.FLBuildin AndAlso NotaCredito.FLNotaCredito)
        Assert.Equal(-1, Schemi.GetItemID())

        Dim Item As New FornSchemiPag.FornSchemaPag
        Item.SetDefault()
        Item.Codice = "RB30" : Item.Descrizione = "Ri.Ba. 30 gg" : Item.FLDefault = True
        Schemi.AddItem(Item)
        Dim Read = Schemi.GetItem(Item.ID)
        Assert.Equal({"RB30", "Ri.Ba. 30 gg"}, {Read.Codice, Read.Descrizione})
        ' CodTipoPagamento is never set, so Manuale comes from the defaults.
        Assert.Equal(PagamentiBase_Tipo.Manuale, Read.CodTipoPagamento)
        Assert.Equal(Item.ID, Schemi.GetItemID())

        Read.FLDefault = False : Read.Nota = "rivisto"
        Schemi.UpdItem(Read)
        Assert.Equal("rivisto", Schemi.GetItem(Item.ID).Nota)
        ' Clearing FLDefault leaves no default scheme, so the lookup falls back to -1.
        Assert.Equal(-1, Schemi.GetItemID())
        Schemi.DelItem(Read)
        Assert.Equal(-1, Schemi.GetItem(Item.ID).ID)
    End Sub

    <Fact>
    Public Sub SchemaPagRate_AddGetUpdDel_AndDataRows()
        Dim Rate As New FornSchemaPagRate(DBParams())
        ' 33.33 must come back exactly, since strict equivalence compares the Decimal values.
        Dim Item As New FornSchemaPagRate.FornSchemaPagRata With {.IDSchemaPagForn = 5, .Giorni = 60, .Percentuale = 33.33D,
                                                                  .FineMese = True, .CostoAggVal = 2.5D, .CostoAggPerc = 1.5D}
        Rate.AddItem(Item)
        Dim Read = Rate.GetItem(Item.ID)
        Assert.Equivalent(Item, Read, True)

        Read.Giorni = 90
        Rate.UpdItem(Read)
        Assert.Equal(90, Rate.GetItem(Item.ID).Giorni)

        Dim Row = ViewRows($"SELECT * FROM viewFornitore_SchemaPagamento_Rata WHERE IDSchemaPagFornRata = {Item.ID}").Rows(0)
        Assert.Equivalent(Read, FornSchemaPagRate.DataRow2Item(Row), True)
        ' The second argument replaces the parent ID from the row with 12.
        Assert.Equal(12, FornSchemaPagRate.DataRow2Item(Row, 12).IDSchemaPagForn)
        Read.Percentuale = 50D
        ' Item2DataRow copies the new Percentuale of 50 into the row, which DataRow2Item must then
        ' read back unchanged.
        FornSchemaPagRate.Item2DataRow(Read, Row)
        Assert.Equivalent(Read, FornSchemaPagRate.DataRow2Item(Row), True)

        Rate.DelItem(Read)
        Assert.Equal(-1, Rate.GetItem(Item.ID).ID)
    End Sub

End Class
