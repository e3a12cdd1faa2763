' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests

    <Fact>
    Public Sub CheckURL_CollapsesSlashesMarksFoldersAndSwitchesTheProtocol()
        Dim client As New Global.LibrasFTPDLL.LibrasFTPDLL
        Assert.Equal("sftp://host/in/", client.checkURL(" sftp://host//in "))
        Assert.Equal(ProtokollType.sftp, client.FTP_ProtokollTyp)
        Assert.Equal("ftp://host/in/a.txt", client.checkURL("ftp://host/in/a.txt"))
        Assert.Equal(ProtokollType.ftp, client.FTP_ProtokollTyp)
        Assert.Equal("ftp://host.de/", client.checkURL("host.de"))
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Upload_RefusesAMissingOrEmptyFile(protocol As String)
        Dim site As New Site(protocol)
        Dim local = LocalFolder()
        File.WriteAllText(local & "empty.txt", "")
        Assert.Equal(UploadResult.FileDoesNotExist, site.Client.ftpUpload(local & "missing.txt"))
        Assert.Equal(UploadResult.FileDoesNotExist, site.Client.ftpUpload(local & "empty.txt"))
        Assert.Empty(site.Files())
    End Sub

    <Fact>
    Public Sub Download_CreatesTheFolderButRefusesAnExistingFileAndNamesOutsideIt()
        Dim site As New Site("ftp")
        site.Seed("a.txt", "b.txt")
        Dim local = LocalFolder() & "new/"
        Assert.Equal(BaseResult.OK, site.Client.ftpDownload(local, "a.txt"))
        File.WriteAllText(local & "b.txt", "local copy")
        Assert.Equal(BaseResult.FAIL, site.Client.ftpDownload(local, "b.txt"))
        Assert.Equal("local copy", File.ReadAllText(local & "b.txt"))
        ' The server would serve this name from the folder above.
        Dim outside = "../" & Guid.NewGuid().ToString("N") & ".txt"
        File.WriteAllText(Path.Combine(site.Folder, outside), "outside")
        Assert.Equal(BaseResult.FAIL, site.Client.ftpDownload(local, outside))
        Assert.False(File.Exists(local & outside))
    End Sub

    <Fact>
    Public Sub SftpDownload_ReplacesALongerLocalFileWithExactlyTheServersBytes()
        Dim site As New Site("sftp")
        File.WriteAllText(Path.Combine(site.Folder, "bestand.csv"), "heute;9" & vbLf)
        Dim local = LocalFolder()
        File.WriteAllText(local & "bestand.csv", "gestern;1" & vbLf & "gestern;2" & vbLf & "gestern;3" & vbLf)
        Assert.Equal(BaseResult.OK, site.Client.ftpDownload(local, "bestand.csv"))
        Assert.Equal("heute;9" & vbLf, File.ReadAllText(local & "bestand.csv"))
    End Sub

    <Fact>
    Public Sub DownloadSpecified_FtpDropsTheStarWhileSftpMatchesItLiterally()
        Dim ftp As New Site("ftp")
        ftp.Seed("a#1.csv", "b.txt")
        Dim local = LocalFolder()
        Assert.Equal(BaseResult.OK, ftp.Client.ftpDownloadSpecified(local, "*.csv"))
        Assert.Equal({local & "a1.csv"}, Directory.GetFiles(local))

        Dim sftp As New Site("sftp")
        sftp.Seed("a.csv")
        local = LocalFolder()
        Assert.Equal(BaseResult.OK, sftp.Client.SFTP_DownloadSpecified(local, "*.csv"))
        Assert.Empty(Directory.GetFiles(local))
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Size_IsZeroForAMissingFile(protocol As String)
        Dim site As New Site(protocol)
        Assert.Equal(0L, site.Client.getFTPSize(site.Url & "missing.txt", User, Pass))
    End Sub

    <Fact>
    Public Sub SftpRename_ReplacesAnExistingTarget()
        Dim site As New Site("sftp")
        site.Seed("a.txt", "b.txt")
        Assert.Equal(BaseResult.OK, site.Client.SFTP_Rename("a.txt", "b.txt"))
        Assert.Equal({"b.txt"}, site.Files())
        Assert.Equal("content of a.txt", File.ReadAllText(Path.Combine(site.Folder, "b.txt")))
    End Sub

    <Fact>
    Public Sub Log_WithoutADatabaseWritesOnlyTheLogFile()
        Dim unused As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        unused.Start()
        Dim port = CType(unused.LocalEndpoint, Net.IPEndPoint).Port
        unused.Stop()
        Dim databaseLog = CatchDatabaseLog(port.ToString())
        Try
            Dim client As New Global.LibrasFTPDLL.LibrasFTPDLL
            Dim logFile = LocalFolder() & "ftp.log"
            client.setLogDirectory(logFile)
            client.writeLog("Fehler beim Upload", "IOException", "ftpUpload", "Platte voll")
            Assert.Equal("Problem: Fehler beim Upload", File.ReadAllLines(logFile)(1))
            Assert.Empty(databaseLog.ToString())
        Finally
            EndDatabaseLog()
        End Try
    End Sub

    <Fact>
    Public Sub WrongPassword_FailsAndTellsTheUserOfTheRefusedFtpLogin()
        Dim site As New Site("ftp")
        Dim local = LocalFolder() & "order.txt"
        File.WriteAllText(local, "order")
        Assert.Equal(UploadResult.WebException, Connect(site.Url, "wrong").ftpUpload(local))
        Dim shown = Function() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Any(Function(f) f.Controls.Cast(Of Windows.Forms.Control)().Any(Function(c) c.Text.StartsWith("Anmeldung am FTP Server fehlgeschlagen")))
        Dim deadline = Now.AddSeconds(5)
        While Not shown() AndAlso Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.True(shown())

        Assert.False(Connect(New Site("sftp").Url, "wrong").simpleConnectionTest())
    End Sub

    <Fact>
    Public Sub Statusbar_KeepsAConfirmedCancelThroughLaterRefreshes()
        Using bar As New Statusbar("Datei: big.7z")
            bar.Show()
            bar.MaxValue = 10 * 1024 * 1024
            ' What the cancel button sets once the user confirms.
            GetType(Statusbar).GetField("m_CancelUpload", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(bar, True)
            Threading.Thread.Sleep(150)
            bar.CurrentValue = 5 * 1024 * 1024
            Assert.True(bar.CancelUpload)
        End Using
    End Sub
End Class
