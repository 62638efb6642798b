Imports System.IO
Imports Xunit

Public Class FtpTests

    ''' <summary>
    ''' Each test begins from Reset. That reloads the settings the previous test may have changed
    ''' and empties the database and folders.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    Private Shared Function LocalFile(name As String, text As String) As String
        Dim f = Path.Combine(ExportDir, name)
        File.WriteAllText(f, text)
        Return f
    End Function

    ''' <summary>
    ''' This test reads the server's upload folder straight from disk. It assumes the configured
    ''' server stores its files under that same local path.
    ''' </summary>
    <Fact>
    Public Sub SplioUploadPutsFilesInUploadDirectoryReplacingSameName()
        Dim up = gConfig.SplioFTPUploadDirectory
        File.WriteAllText(Path.Combine(up, "a.csv"), "old")
        Dim log As String = ""

        Assert.True(SplioFTP.Upload(New List(Of String) From {LocalFile("a.csv", "new"), LocalFile("b.csv", "b")}, log), log)
        ' Upload accepts either a list or a single path. The earlier "old" a.csv must come out
        ' overwritten, not kept or duplicated.
        Assert.True(SplioFTP.Upload(LocalFile("c.csv", "c"), log), log)

        Assert.Equal("new", File.ReadAllText(Path.Combine(up, "a.csv")))
        Assert.Equal({"a.csv", "b.csv", "c.csv"}, Directory.GetFiles(up).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub SplioDownloadFetchesFile()
        File.WriteAllText(Path.Combine(gConfig.SplioFTPOptOutDir, "r.csv"), "content")
        Dim local = Path.Combine(ExportDir, "r.csv")
        Dim log As String = ""

        Assert.True(SplioFTP.Download(gConfig.SplioFTPOptOutDir & "/r.csv", local, log), log)

        Assert.Equal("content", File.ReadAllText(local))
    End Sub

    <Fact>
    Public Sub SplioTransfersRefuseServerWhoseKeyIsNotKnown()
        ' An empty known_hosts file makes the key check reject every server. Both transfers should
        ' then fail without leaving a remote or a local file.
        gConfig.SplioFTPKnownHostsFile = LocalFile("known_hosts", "")
        File.WriteAllText(Path.Combine(gConfig.SplioFTPOptOutDir, "r.csv"), "content")
        Dim log As String = ""

        Assert.False(SplioFTP.Upload(LocalFile("a.csv", "a"), log))
        Assert.False(SplioFTP.Download(gConfig.SplioFTPOptOutDir & "/r.csv", Path.Combine(ExportDir, "r.csv"), log))

        Assert.Empty(Directory.GetFiles(gConfig.SplioFTPUploadDirectory))
        Assert.False(File.Exists(Path.Combine(ExportDir, "r.csv")))
    End Sub

    <Fact>
    Public Sub OptOutBadLineIsLoggedAndFailsWhileOtherLinesApply()
        Add(Card(1, Date.Now), Card(2, Date.Now), Card(3, Date.Now))
        ' A quoted "1" still marks card 1, "bad" cannot be read as an id, and "3" still applies.
        ' One bad line fails the step without undoing the others.
        WriteOptOutReport("""1"";A", "bad;B", "3;C")
        Dim log As String = ""

        Assert.False(SplioGenerate.StartGeneration(log))

        Assert.Contains("Erreur lecture OptOut", log)
        Assert.Equal({True, False, True}, {MailOptOut(1), MailOptOut(2), MailOptOut(3)})
    End Sub

    ''' <summary>
    ''' Reset left no opt-out report for today, so the download of the report fails.
    ''' </summary>
    <Fact>
    Public Sub OptOutMissingReportFailsTheStep()
        Dim log As String = ""

        Assert.False(SplioGenerate.StartGeneration(log))

        Assert.Contains("Erreur de téléchargement", log)
    End Sub

    <Fact>
    Public Sub PrestaShopConnectChecksLogin()
        Dim log As String = ""
        Assert.True(PrestaShopFTP.Connect(log), log)

        ' Only the in-memory setting changes. The second Connect therefore has to read gConfig
        ' again.
        gConfig.PrestaShopFTPPassword = "wrong"

        Assert.False(PrestaShopFTP.Connect(log))
        Assert.Contains("Erreur de connexion", log)
    End Sub

    <Fact>
    Public Sub PrestaShopDownloadFetchesFromDownloadDirectory()
        ' The path is concatenated with no separator, so the configured download directory must
        ' end with one. Download takes a name relative to that directory.
        File.WriteAllText(gConfig.PrestaShopFTPDownloadDirectory & "ext.csv", "id;x")
        Dim local = Path.Combine(ExportDir, "ext.csv")
        Dim log As String = ""

        Assert.True(PrestaShopFTP.Download("ext.csv", local, log), log)

        Assert.Equal("id;x", File.ReadAllText(local))
    End Sub

End Class
