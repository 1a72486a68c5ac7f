''' <summary>
''' The library's short example: keeps the agents of the server named on the command line.
''' Usage: dotnet run --project example -- host,port [database] [user] [password]
''' </summary>
Module Program

    ''' <summary>
    ''' Missing arguments fall back in order: database "Anag", user "sa", empty password;
    ''' "localhost,1433 Test" gives database Test, user sa and an empty password.
    ''' </summary>
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("usage: Example host,port [database] [user] [password]")
            Environment.Exit(2)
        End If
        Dim DBParams As New MSSqlServer.DBParams(args(0), If(args.Length > 1, args(1), "Anag"),
                                                 If(args.Length > 2, args(2), "sa"), If(args.Length > 3, args(3), String.Empty))
        ' Using disposes Agenti when the block ends, also when a call inside it throws.
        Using Agenti As New Agenti(DBParams)
            Dim Rossi As New Agenti.Agente, Bianchi As New Agenti.Agente
            Rossi.SetDefault() : Rossi.Codice = "ROSSI" : Rossi.Descrizione = "Mario Rossi"
            Bianchi.SetDefault() : Bianchi.Codice = "BIANCHI" : Bianchi.Descrizione = "Anna Bianchi"
            Agenti.AddItem(Rossi)
            Agenti.AddItem(Bianchi)
            Console.WriteLine("added: {0} (ID {1}), {2} (ID {3})", Rossi.Codice, Rossi.ID, Bianchi.Codice, Bianchi.ID)

            Dim Read As Agenti.Agente = Agenti.GetItem(Rossi.ID)
            Console.WriteLine("read back: {0} {1} {2}", Read.ID, Read.Codice, Read.Descrizione)

            Read.Descrizione = "Mario Rossi (Nord)"
            Agenti.UpdItem(Read)
            Console.WriteLine("updated: {0}", Agenti.GetItem(Read.ID).Descrizione)

            ' Duplicate repeats Bianchi's code and is never added; only the CheckItem result for
            ' it is printed.
            Dim Duplicate As New Agenti.Agente
            Duplicate.SetDefault() : Duplicate.Codice = "BIANCHI" : Duplicate.Descrizione = "Another Bianchi"
            Console.WriteLine("check of a duplicate code: {0}", Agenti.CheckItem(Duplicate))

            ' Rows are read by column name, so the table from ItemList must hold IDAgente, Codice
            ' and Descrizione.
            For Each Row As DataRow In Agenti.ItemList(Sort:="Codice").Rows
                Console.WriteLine("list: {0} {1} {2}", Row("IDAgente"), Row("Codice"), Row("Descrizione"))
            Next

            Agenti.DelItem(Bianchi)
            ' Bianchi.ID is looked up after the delete, so the printed ID is whatever GetItem
            ' gives for a row that is gone.
            Console.WriteLine("deleted {0}: GetItem now gives ID {1}", Bianchi.Codice, Agenti.GetItem(Bianchi.ID).ID)
        End Using
    End Sub

End Module
