Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Loads the program's settings and empties the database, the export folder and the servers' folders.
''' </summary>
Module TestData

    ''' <summary>
    ''' The tests look for the program's export files in this temporary folder.
    ''' </summary>
    Public ReadOnly ExportDir As String = Path.Combine(Path.GetTempPath, "SplioData")

    ''' <summary>
    ''' The tests share one database and set of folders, which is why the assembly attribute turns
    ''' off parallel runs.
    ''' </summary>
    Public Sub Reset()
        ' Number formats like "3.50" are compared as text, so a comma-decimal culture would break
        ' the comparisons.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Program.LoadConfig()
        Using ctx As New dcSplioDataContext(gCxString)
            For Each t In {"CarteFidel", "FournMag", "Caisse", "Vendeur", "Ticket", "TicketLigne", "Article"}
                ctx.ExecuteCommand("DELETE FROM " & t)
            Next
        End Using
        ' CreateDirectory does nothing when the folder exists. Only files at the top of each
        ' folder are deleted.
        For Each d In {ExportDir, gConfig.SplioFTPUploadDirectory, gConfig.SplioFTPOptOutDir, gConfig.PrestaShopFTPDownloadDirectory}
            Directory.CreateDirectory(d)
            For Each f In Directory.GetFiles(d)
                File.Delete(f)
            Next
        Next
    End Sub

    Public Sub Add(ParamArray rows() As Object)
        Using ctx As New dcSplioDataContext(gCxString)
            For Each r In rows
                ' Each row goes to the table its class is mapped to. That covers classes such as
                ' Vendeur that have no context property, and one SubmitChanges inserts them all.
                ctx.GetTable(r.GetType()).InsertOnSubmit(r)
            Next
            ctx.SubmitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Only the id, mail, name, dates, birth value and mail opt-out are set.
    ''' </summary>
    Public Function Card(id As Integer, modified As Date, Optional moisNaiss As Integer? = Nothing, Optional mailOptOut As Boolean = False) As CarteFidel
        Return New CarteFidel With {.id = id, .email = id & "@test.fr", .nom = "Nom" & id, .dateCreation = Date.Today,
                                    .dateModif = modified, .moisNaiss = moisNaiss, .isMailOptOut = mailOptOut}
    End Function

    ''' <summary>Lines of the export file of that scope, Nothing when none was written.</summary>
    Public Function Exported(scope As String) As String()
        Dim files = Directory.GetFiles(ExportDir, "privirio_" & scope & "_*")
        ' Single throws when more than one file of that scope is present.
        Return If(files.Length = 0, Nothing, File.ReadAllLines(files.Single()))
    End Function

    Public Sub WriteOptOutReport(ParamArray lines() As String)
        ' The name carries today's date, which is the report the opt-out step downloads. The
        ' "id;numInterne" header comes first.
        File.WriteAllLines(Path.Combine(gConfig.SplioFTPOptOutDir, String.Format("report_privirio_{0:yyyy-MM-dd}.csv", Date.Now)),
                           {"id;numInterne"}.Concat(lines))
    End Sub

    Public Function MailOptOut(id As Integer) As Boolean
        Using ctx As New dcSplioDataContext(gCxString)
            Return ctx.CarteFidels.Single(Function(c) c.id = id).isMailOptOut
        End Using
    End Function

End Module
