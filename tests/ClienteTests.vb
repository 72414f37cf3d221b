''' <summary>
''' The customer invoicing jobs and the due-date data objects.
''' </summary>
Public Class ClienteTests

    <Fact>
    Public Sub SchemiPag_AddGetUpdDel_WithViewColumnsAndDefaults()
        ' The bank account row is written directly with Insert, and its new ID, narrowed from Long
        ' by CInt, links the scheme to it so the view can return the bank columns.
        Dim Schemi As New ClienteFattSchemiPag(DBParams())
        Dim Conto = CInt(Insert("INSERT INTO ContoCorrente (Descrizione, ABI, CAB, Conto) VALUES (@p0, @p1, @p2, @p3)", "Banca Uno", "01005", "03200", "000012345678"))
        Dim Item As New ClienteFattSchemiPag.ClienteFattSchemaPag
        Item.SetDefault()
        Item.Codice = "BB" : Item.Descrizione = "Bonifico" : Item.CodTipoPagamento = PagamentiBase_Tipo.Manuale
        Item.IDContoCorrente = Conto : Item.FLDefault = True : Item.FLDefaultEComm = True
        Schemi.AddItem(Item)
        Dim Read = Schemi.GetItem(Item.ID)
        ' DescrTipoPagamento and the four bank fields are never set on Item; GetItem fills them
        ' from the view, which resolves the payment type and the linked bank account.
        Assert.Equal({"Bonifico", "Manuale", "Banca Uno", "01005", "03200", "000012345678"},
                     {Read.Descrizione, Read.DescrTipoPagamento, Read.DescrBanca, Read.BancaABI, Read.BancaCAB, Read.BancaConto})
        ' With FLDefault and FLDefaultEComm both set, the argument-free GetItemID and
        ' GetDefaultECommItemID each answer with this scheme's ID.
        Assert.Equal({Item.ID, Item.ID}, {Schemi.GetItemID(), Schemi.GetDefaultECommItemID()})

        ' Unlinking the bank with -1 and clearing both flags must leave DescrBanca empty and make
        ' both default lookups answer -1.
        Read.FLDefault = False : Read.FLDefaultEComm = False : Read.IDContoCorrente = -1
        Schemi.UpdItem(Read)
        Assert.Equal("", Schemi.GetItem(Item.ID).DescrBanca)
        Assert.Equal({-1, -1}, {Schemi.GetItemID(), Schemi.GetDefaultECommItemID()})
        Schemi.DelItem(Read)
        ' A deleted ID still yields an item, marked by ID -1, rather than Nothing.
        Assert.Equal(-1, Schemi.GetItem(Item.ID).ID)
    End Sub

    <Fact>
    Public Sub SchemiPag_GetItemID_FindsOrCreatesByDescription()
        Dim Schemi As New ClienteFattSchemiPag(DBParams())
        ' Worked case: a missing description with create False gives -1. With True, the trailing
        ' spaces are trimmed before storing, and the second call finds the row rather than adding
        ' another. An upper-case search with create False matches it too.
        Assert.Equal(-1, Schemi.GetItemID("Rimessa diretta", False))
        Dim Created = Schemi.GetItemID("Rimessa diretta  ", True)
        Assert.True(Created > 0)
        Assert.Equal(Created, Schemi.GetItemID("Rimessa diretta  ", True))
        Assert.Equal(Created, Schemi.GetItemID("RIMESSA DIRETTA", False))
        Assert.Equal("Rimessa diretta", Schemi.GetItem(Created).Descrizione)
    End Sub

    <Fact>
    Public Sub SchemaPagRate_AddGetUpdDel_AndDataRows()
        Dim Rate As New ClienteFattSchemaPagRate(DBParams())
        ' Parent scheme 3 is given as a bare ID; no scheme row is created for it.
        Dim Item As New ClienteFattSchemaPagRate.ClienteFattSchemaPagRata With {.IDSchemaPagClienteFatt = 3, .Giorni = 30, .Percentuale = 100D,
                                                                                .CostoAggVal = 1.2D, .CostoAggPerc = 0.5D}
        Rate.AddItem(Item)
        Dim Read = Rate.GetItem(Item.ID)
        ' Strict equivalence needs AddItem to have written ID and TimeStamp back into Item,
        ' matching the stored row.
        Assert.Equivalent(Item, Read, True)

        Read.FineMese = True
        Rate.UpdItem(Read)
        Assert.True(Rate.GetItem(Item.ID).FineMese)

        Dim Row = ViewRows($"SELECT * FROM viewClienteFatturazione_SchemaPagamento_Rata WHERE IDSchemaPagClienteFattRata = {Item.ID}").Rows(0)
        Assert.Equivalent(Read, ClienteFattSchemaPagRate.DataRow2Item(Row), True)
        ' The second argument replaces the parent ID taken from the row, so the result carries 12.
        Assert.Equal(12, ClienteFattSchemaPagRate.DataRow2Item(Row, 12).IDSchemaPagClienteFatt)
        Read.Giorni = 45
        ' Item2DataRow writes Read back into the fetched row, so the changed Giorni of 45 must
        ' survive the round trip through DataRow2Item.
        ClienteFattSchemaPagRate.Item2DataRow(Read, Row)
        Assert.Equivalent(Read, ClienteFattSchemaPagRate.DataRow2Item(Row), True)

        Rate.DelItem(Read)
        Assert.Equal(-1, Rate.GetItem(Item.ID).ID)
    End Sub

    <Fact>
    Public Sub DueDateObjects_AreBoundToTablesAndViewsThatExist()
        ' Each of the four due-date classes must name a table and a view the database can query; a
        ' wrong name makes the fill throw.
        For Each Item As Anag.AnagBaseItem In {New FornScadenzePag(DBParams()), New FornScadenzePagTestate(DBParams()),
                                               New ClientiFattScadenzePag(DBParams()), New ClientiFattScadenzePagTestate(DBParams())}
            For Each Name In {Item.TABLENAME, Item.VIEWTABLENAME}
                Assert.NotNull(ViewRows($"SELECT * FROM {Name}"))
            Next
        Next
        ' NewScadenzaForn always files under supplier 7, so two due-dates must fold into a single
        ' header row for that supplier.
        NewScadenzaForn(10D) : NewScadenzaForn(20D)
        Assert.Single(ViewRows("SELECT * FROM viewFornitore_ScadenzarioPagamenti_Testata WHERE IDFornitore = 7").Rows)
    End Sub

End Class
