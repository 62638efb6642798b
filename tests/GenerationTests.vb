Imports System.IO
Imports Xunit

Public Class GenerationTests

    Public Sub New()
        Reset()
    End Sub

    ''' <summary>
    ''' First throws if Settings.xml has no header for the type.
    ''' </summary>
    Private Shared Function Header(type As OutputFileType) As String
        Return gConfig.headers.First(Function(h) h.OutputType = type).FileHeader
    End Function

    ''' <summary>
    ''' Skips the header line, takes field i of each row and sorts it, so comparisons do not depend
    ''' on row order.
    ''' </summary>
    Private Shared Function Column(lines As IEnumerable(Of String), i As Integer) As String()
        Return lines.Skip(1).Select(Function(l) l.Split(";"c)(i)).OrderBy(Function(v) v).ToArray()
    End Function

    ''' <summary>
    ''' Expected results: stores 10 and 99 come out, and 99 is marked True as the web store, while
    ''' the type 1 supplier is left out. Web till 2 from yesterday gets closed, today's web till 3
    ''' stays open, and till 1 was already closed.
    ''' </summary>
    <Fact>
    Public Sub FullExportWritesContactsStoresOrdersUploadsThemAndClosesPastWebTills()
        Add(Card(1, Date.Now), Card(2, Date.Now),
            New FournMag With {.id = 10, .raison_sociale = "Magasin", .type = 2},
            New FournMag With {.id = gConfig.idMagWeb, .raison_sociale = "Web", .type = 2},
            New FournMag With {.id = 11, .raison_sociale = "Fournisseur", .type = 1},
            New Caisse With {.id = 1, .idMag = 10, .closed = True, .date = Date.Today},
            New Caisse With {.id = 2, .idMag = gConfig.idMagWeb, .date = Date.Today.AddDays(-1)},
            New Caisse With {.id = 3, .idMag = gConfig.idMagWeb, .date = Date.Now},
            New Vendeur With {.id = 1, .nom = "Martin", .prenom = "Paul"},
            New Ticket With {.id = 100, .idCaisse = 1, .idFidel = 1, .idVendeur = 1, .heure = Date.Now, .montant = 10},
            New Ticket With {.id = 101, .idCaisse = 2, .idFidel = 2, .idVendeur = 1, .heure = Date.Now, .montant = 20})
        ' A header-only report for today lets the opt-out step find its file, so the run can
        ' succeed.
        WriteOptOutReport()
        Dim log As String = ""

        Assert.True(SplioGenerate.StartGeneration(log), log)

        Dim contacts = Exported("contacts")
        Assert.Equal(Header(OutputFileType.Contacts), contacts(0))
        Assert.Equal({"1", "2"}, Column(contacts, 1))
        ' "99" here assumes idMagWeb is 99 in Settings.xml.
        Assert.Equal({Header(OutputFileType.Stores), "10;""Magasin"";False", "99;""Web"";True"}, Exported("stores"))
        Dim orders = Exported("orders")
        Assert.Equal(Header(OutputFileType.Orders), orders(0))
        ' Ticket 101 is on till 2, which was open at the start. Its presence shows the past web
        ' till is closed before orders are selected.
        Assert.Equal({"100", "101"}, Column(orders, 0))
        Assert.EndsWith(";""Martin Paul""", orders(1))
        Using ctx As New dcSplioDataContext(gCxString)
            Assert.Equal({True, True, False}, ctx.Caisse.OrderBy(Function(c) c.id).Select(Function(c) c.closed).ToArray())
        End Using
        ' Five files: contacts, stores, products, orders and order items.
        Assert.Equal(5, Directory.GetFiles(gConfig.SplioFTPUploadDirectory, "privirio_*").Length)
    End Sub

    <Fact>
    Public Sub StartExportsContactsOnlyWithArgumentAndSetsExitCode()
        Add(Card(1, Date.Now))
        Try
            ' Main sets the process-wide exit code, which the Finally block puts back to 0 so the
            ' test runner is not left with 1.
            Program.Main({"contacts"})
            Assert.Equal(0, Environment.ExitCode)
            Assert.Null(Exported("stores"))

            ' No opt-out report today, so the full export fails its last step.
            Program.Main({})
            Assert.Equal(1, Environment.ExitCode)
            Assert.NotNull(Exported("stores"))
        Finally
            Environment.ExitCode = 0
        End Try
    End Sub

    <Fact>
    Public Sub ProductsStepWritesEveryArticle()
        Add(New Article With {.id = 5, .libelle = "Savon", .pVente = 3.5D})
        Dim log As String = ""

        ' The result is ignored. With no opt-out report the run returns False, yet the products
        ' file is still written.
        SplioGenerate.StartGeneration(log)

        ' Two decimals with a "." separator, which Reset ensures by setting the invariant culture.
        Assert.Equal({Header(OutputFileType.Products), "5;""Savon"";3.50"}, Exported("products"))
    End Sub

    <Fact>
    Public Sub OrdersAndOrderItemsKeepCardTicketsOfClosedTillsAndTotalTheirLines()
        ' Only ticket 100 is written. The others carry optionTicket 3, no card (idFidel 0), or the
        ' open till 2.
        Add(New Caisse With {.id = 1, .idMag = 10, .closed = True, .date = Date.Today},
            New Caisse With {.id = 2, .idMag = 10, .date = Date.Today},
            New Vendeur With {.id = 1, .nom = "Martin", .prenom = "Paul"},
            New Ticket With {.id = 100, .idCaisse = 1, .idFidel = 1, .idVendeur = 1, .heure = Date.Now, .montant = 180},
            New Ticket With {.id = 101, .idCaisse = 1, .idFidel = 1, .idVendeur = 1, .heure = Date.Now, .optionTicket = 3},
            New Ticket With {.id = 102, .idCaisse = 1, .idFidel = 0, .idVendeur = 1, .heure = Date.Now},
            New Ticket With {.id = 103, .idCaisse = 2, .idFidel = 1, .idVendeur = 1, .heure = Date.Now},
            New TicketLigne With {.id = 1, .idTicket = 100, .idArticle = 900, .remise = 5, .TVA = 20, .pVente = 120},
            New TicketLigne With {.id = 2, .idTicket = 100, .idArticle = 5, .TVA = 20, .pVente = 60},
            New TicketLigne With {.id = 3, .idTicket = 101, .idArticle = 5, .TVA = 20, .pVente = 60},
            New TicketLigne With {.id = 4, .idTicket = 102, .idArticle = 5, .TVA = 20, .pVente = 60},
            New TicketLigne With {.id = 5, .idTicket = 103, .idArticle = 5, .TVA = 20, .pVente = 60})
        Dim log As String = ""

        SplioGenerate.StartGeneration(log)

        Dim orders = Exported("orders")
        Assert.Equal(2, orders.Length)
        ' Only article 900 is special; the tax share is 120 × 0.2 / 1.2 + 60 × 0.2 / 1.2.
        Assert.Equal({"100", "1", "10", "120.00", "5.00", "30.00", "180.00"}, orders(1).Split(";"c).Where(Function(v, i) i < 3 OrElse (i > 4 AndAlso i < 9)))
        ' The key is False only for the line starting "order_id", so the header sorts first and
        ' the rest sort by text. Lines of the dropped tickets must not appear.
        Assert.Equal({Header(OutputFileType.OrderItems), "100;5;60.00;;20.00", "100;900;120.00;5.00;20.00"},
                     Exported("ordersitems").OrderBy(Function(l) l.StartsWith("order_id") = False).ThenBy(Function(l) l))
    End Sub

    <Fact>
    Public Sub ContactsExportWritesOnlyCardsChangedSinceYesterday()
        ' Card 1 was modified at yesterday's midnight and is kept. Card 2, three days old, is not.
        Add(Card(1, Date.Today.AddDays(-1)), Card(2, Date.Today.AddDays(-3)))
        Dim log As String = ""

        Assert.True(SplioGenerate.StartContactGeneration(log), log)

        Assert.Equal({"1"}, Column(Exported("contacts"), 1))
        Assert.Null(Exported("stores"))
        ' The contacts run uploads its file alone.
        Assert.Single(Directory.GetFiles(gConfig.SplioFTPUploadDirectory))
    End Sub

    <Fact>
    Public Sub ContactsStepFailsWithoutFileWhenHeaderAndFieldsDiffer()
        ' The header now has one more column than the field list. The step has to refuse and write
        ' no file.
        gConfig.headers.First(Function(h) h.OutputType = OutputFileType.Contacts).FileHeader &= ";extra"
        Add(Card(1, Date.Now))
        Dim log As String = ""

        Assert.False(SplioGenerate.StartContactGeneration(log))

        Assert.Contains("Erreur dans le nombre de colonnes", log)
        Assert.Null(Exported("contacts"))
    End Sub

    <Fact>
    Public Sub ContactRowSplitsBirthMonthAndMarksMailOptOut()
        ' Card 1 has 1285 as birth value and a mail opt-out. Card 2 has neither.
        Add(Card(1, Date.Now, 1285, True), Card(2, Date.Now))
        Dim log As String = ""

        SplioGenerate.StartContactGeneration(log)

        ' Sorting on field 1, the card id, puts card 1 first.
        Dim rows = Exported("contacts").Skip(1).Select(Function(l) l.Split(";"c)).OrderBy(Function(f) f(1)).ToList()
        ' An opt-out card gives "-0" in field 7 and a split 12 and 85. A card without either gives
        ' "+0", 0 and 0.
        Assert.Equal({"-0", "12", "85"}, {rows(0)(7), rows(0)(17), rows(0)(18)})
        Assert.Equal({"+0", "0", "0"}, {rows(1)(7), rows(1)(17), rows(1)(18)})
    End Sub

End Class
