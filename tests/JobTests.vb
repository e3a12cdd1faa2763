' One test for each task of the library, through LibrasFTPDLL as a calling program uses it.

Public Class JobTests

    <Fact>
    Public Sub Settings_NormaliseTheHostAndTakeTheProtocolFromIt()
        Dim client As New Global.LibrasFTPDLL.LibrasFTPDLL
        Assert.True(client.Hostname("ftp://127.0.0.1:2121//orders///in"))
        Assert.Equal("ftp://127.0.0.1:2121/orders/in/", client.getURL())
        Assert.Equal(ProtokollType.ftp, client.FTP_ProtokollTyp)
        Assert.True(client.Hostname("sftp://127.0.0.1/orders"))
        Assert.Equal("sftp://127.0.0.1/orders/", client.GetHostname())
        Assert.Equal(ProtokollType.sftp, client.FTP_ProtokollTyp)
        Assert.Equal("127.0.0.1", client.getHostRoot("sftp://127.0.0.1/orders"))
        Assert.True(client.Username(User))
        Assert.True(client.Password(Pass))
        Assert.False(client.setAnabelDopplungsURL(""))
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub ConnectionTest_AnswersTrue(protocol As String)
        Assert.True(New Site(protocol).Client.simpleConnectionTest())
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Listing_NamesTheRemoteFiles(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("Bücher.txt", "b.csv")
        site.Client.setEncoding(enum_Encoding.UTF8)
        Assert.Equal({"b.csv", "Bücher.txt"}, site.Client.Verzeichnisliste().OrderBy(Function(n) n).ToArray())
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Upload_StoresTheFileAndReplacesAnOldOne(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("order.txt")
        Dim local = LocalFolder() & "order.txt"
        File.WriteAllText(local, "new order")
        Assert.Equal(UploadResult.OK, site.Client.ftpUpload(local))
        Assert.Equal("new order", File.ReadAllText(Path.Combine(site.Folder, "order.txt")))
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Download_FetchesOneFileAndDeletesItOnTheServer(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("a.txt", "b.txt")
        Dim local = LocalFolder()
        Assert.Equal(BaseResult.OK, site.Client.ftpDownload(local, "a.txt", False, True))
        Assert.Equal("content of a.txt", File.ReadAllText(local & "a.txt"))
        Assert.Equal({"b.txt"}, site.Files())
    End Sub

    <Fact>
    Public Sub ReceiveDirectory_FetchesEveryFileAndDeletesEach()
        Dim site As New Site("ftp")
        site.Seed("a.txt", "b.txt")
        Dim local = LocalFolder()
        Assert.Equal(BaseResult.OK, site.Client.ReceiveDirectory(local, True))
        Assert.Equal({"a.txt", "b.txt"}, FileNames(local))
        Assert.Empty(site.Files())
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub DownloadSpecified_FetchesOnlyTheMatchingFiles(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("stock.csv", "order.txt")
        Dim local = LocalFolder()
        Assert.Equal(BaseResult.OK, site.Client.ftpDownloadSpecified(local, ".csv"))
        Assert.Equal({local & "stock.csv"}, Directory.GetFiles(local))
    End Sub

    <Fact>
    Public Sub ListDirectory_FetchesEveryFile()
        Dim site As New Site("ftp")
        site.Seed("a.txt", "b.txt")
        Dim local = LocalFolder()
        Assert.Equal(BaseResult.OK, site.Client.listDirectory(local))
        Assert.Equal(2, Directory.GetFiles(local).Length)
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Delete_RemovesOneRemoteFile(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("Bestellung 1.txt", "b.txt")
        Assert.True(site.Client.ftpLoeschen(site.Url & "Bestellung 1.txt"))
        Assert.Equal({"b.txt"}, site.Files())
    End Sub

    <Fact>
    Public Sub KillAllFiles_EmptiesTheRemoteFolder()
        Dim site As New Site("ftp")
        site.Seed("a.txt", "b.txt")
        Assert.Equal(BaseResult.OK, site.Client.KillAllFiles())
        Assert.Empty(site.Files())
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Size_GivesTheBytesOfARemoteFile(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("Bücher 1.txt")
        site.Client.setEncoding(enum_Encoding.UTF8)
        Assert.Equal(24L, site.Client.getFTPSize(site.Url & "Bücher 1.txt", User, Pass))
    End Sub

    <Theory, InlineData("ftp"), InlineData("sftp")>
    Public Sub Rename_RenamesARemoteFile(protocol As String)
        Dim site As New Site(protocol)
        site.Seed("a.txt")
        Assert.True(site.Client.Rename("a.txt", "a.dat"))
        Assert.Equal({"a.dat"}, site.Files())
    End Sub

    <Fact>
    Public Sub ZipThenUnzip_GivesBackTheSameBytes()
        Dim folder = LocalFolder()
        Dim source = folder & "CUST.mdb"
        File.WriteAllBytes(source, Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 7)).ToArray())
        Dim oldDir = Environment.CurrentDirectory
        Dim oldCulture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Environment.CurrentDirectory = folder
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Dim client As New Global.LibrasFTPDLL.LibrasFTPDLL
            Dim packed = "LiBraSCUST" & Date.Today.ToString("yyyyMMdd") & ".7z"
            Assert.Equal(-1S, client.zipDatei(source, "CUST"))
            Assert.Equal(-1S, client.unzipDatei(folder & packed))
            Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(folder & Left(packed, packed.Length - 4) & ".bak"))
        Finally
            Environment.CurrentDirectory = oldDir
            Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        End Try
    End Sub

    <Fact>
    Public Sub Log_WritesEachStepToTheLogFileAndTheDatabaseLog()
        Dim folder = LocalFolder()
        Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VB and VBA Program Settings\dordeRel-Buch\System\")
        key.SetValue("DatenMDB", folder & "daten.mdb")
        Dim client As New Global.LibrasFTPDLL.LibrasFTPDLL
        key.DeleteValue("DatenMDB")
        Dim databaseLog = CatchDatabaseLog(Environment.GetEnvironmentVariable("SQL_PORT"))
        Try
            client.writeLog("Fehler beim Upload", "IOException", "ftpUpload", "Platte voll")
            Dim lines = File.ReadAllLines(folder & "LOG_FTPDLL_" & Environment.MachineName & ".log")
            Assert.EndsWith(": In der Funktion ftpUpload() wurde eine IOException abgefangen (SessionID " & lines(0).Split(" "c).Last(), lines(0))
            Assert.Equal({"Problem: Fehler beim Upload", "Ursache: Platte voll", ""}, lines.Skip(1))
            Assert.Matches("^Alert LibrasFTPDLL_Zugriff: " & Environment.MachineName & " - .* : In der Funktion ftpUpload\(\) wurde eine IOException abgefangen \(SessionID .*\) - Problem: Fehler beim Upload - Ursache: Platte voll\r?\n$", databaseLog.ToString())

            client.setLogDirectory(folder & "other.log")
            client.ftpUpload(folder & "missing.txt")
            lines = File.ReadAllLines(folder & "other.log")
            Assert.Contains(": Die Funktion ftpUpload() wurde gestartet (SessionID ", lines(0))
            Assert.Equal("Status: Upload abgebrochen", lines(1))

            client.writeLog("Upload vollständig", "Fehlerfrei", "ftpUpload", "Zieldatei: order.txt", False)
            Assert.Matches("\nInfo LibrasFTPDLL_Zugriff: " & Environment.MachineName & " - .* : Die Funktion ftpUpload\(\) wurde ohne Fehler beendet\. .* - Status: Upload vollständig - Beschreibung: Zieldatei: order.txt\r?\n$", databaseLog.ToString())
        Finally
            EndDatabaseLog()
        End Try
    End Sub

    <Fact>
    Public Sub Statusbar_ShowsTheProgress()
        Using bar As New Statusbar("Datei: big.7z")
            bar.Show()
            bar.MaxValue = 10 * 1024 * 1024
            Threading.Thread.Sleep(150)
            bar.CurrentValue = 5 * 1024 * 1024
            Assert.Equal("Datei: big.7z", bar.Controls("lbl_Datei").Text)
            Assert.Equal(5.0.ToString("0.00"), bar.Controls("lblValue").Text)
            Assert.Equal("10 MByte übertragen", bar.Controls("lblValueGesamt").Text)
            Assert.EndsWith("B/S)", bar.Controls("lblSpeed").Text)
            Dim progress = CType(bar.Controls("ProgressBar1"), Windows.Forms.ProgressBar)
            Assert.Equal({10240, 5120}, {progress.Maximum, progress.Value})
            Assert.True(bar.Controls("cmd_CancelUpload").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Version_IsTheAssemblyVersion()
        Assert.Equal(GetType(Statusbar).Assembly.GetName().Version.ToString(), New Global.LibrasFTPDLL.LibrasFTPDLL().getVersion())
    End Sub

    <Fact>
    Public Sub Starter_RunsTheSftpSmokeRun()
        Dim site As New Site("sftp")
        Dim folder = LocalFolder()
        File.WriteAllText(folder & "BonOpenKasse.rsd", "bon")
        File.WriteAllText(folder & "BestsellerLiBraS.csv", "bestseller")
        Environment.SetEnvironmentVariable("LIBRAS_SFTP_SOURCE", folder)
        Environment.SetEnvironmentVariable("LIBRAS_SFTP_TEMP", folder & "SFTPTEST/")
        Environment.SetEnvironmentVariable("LIBRAS_SFTP_HOST", site.Url)
        Environment.SetEnvironmentVariable("LIBRAS_SFTP_USER", User)
        Environment.SetEnvironmentVariable("LIBRAS_SFTP_PASSWORD", Pass)
        Starter.Main()
        Assert.Equal({"BonOpenKasse.rsd2"}, site.Files())
        Assert.Equal("bestseller", File.ReadAllText(folder & "SFTPTEST/BestsellerLiBraS.csv"))
    End Sub
End Class
