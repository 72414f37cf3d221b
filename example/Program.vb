' Uses the library as a caller would: adds a supplier payment scheme with two instalments, reads
' them back, and finds or creates a customer scheme by description.
' dotnet run --project example -- "<connection string>" (by default the stand-in on port 14330)
Module Program
    Sub Main(Args As String())
        Dim DBParams As New MSSqlServer.DBParams(If(Args.Length > 0, Args(0), "Server=127.0.0.1,14330;Encrypt=False;User ID=sa;Password=x"))

        Dim Schemi As New FornSchemiPag(DBParams), Rate As New FornSchemaPagRate(DBParams)
        Dim Schema As New FornSchemiPag.FornSchemaPag
        Schema.SetDefault()
        Schema.Codice = "RB3060" : Schema.Descrizione = "Ri.Ba. 30/60 gg fine mese"
        Schemi.AddItem(Schema)
        Dim IDsRate As New List(Of Integer)
        For Each Giorni As Short In {30, 60}
            Dim Rata As New FornSchemaPagRate.FornSchemaPagRata With {.IDSchemaPagForn = Schema.ID, .Giorni = Giorni, .Percentuale = 50D, .FineMese = True}
            Rate.AddItem(Rata)
            IDsRate.Add(Rata.ID)
        Next

        Dim Letto = Schemi.GetItem(Schema.ID)
        Console.WriteLine($"Supplier scheme {Letto.ID}: {Letto.Codice} '{Letto.Descrizione}'")
        For Each ID In IDsRate
            Dim Rata = Rate.GetItem(ID)
            Console.WriteLine($"  instalment {Rata.ID}: {Rata.Giorni} days, {Rata.Percentuale}%, end of month {Rata.FineMese}")
        Next

        Dim Clienti As New ClienteFattSchemiPag(DBParams)
        Console.WriteLine($"Customer scheme 'Rimessa diretta': ID {Clienti.GetItemID("Rimessa diretta", True)}")
    End Sub
End Module
