''' <summary>
''' Runs hand-driven smoke tests of the LibrasFTPDLL transfer class against remote servers, and Main
''' starts only the SFTP test. Each test builds a fresh LibrasFTPDLL and sets hostname, username and
''' password through its setter methods. It then calls connection tests, uploads, downloads, renames
''' or deletions in a fixed order. The SFTP test reads its folders, credentials and server from
''' environment variables and empties its local download folder between download steps.
''' </summary>
Public Class Starter

    Public Shared Sub Main()
        TestSFTP()
    End Sub

    Private Shared Sub TestLibri()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://kftp1.librinet.de/orders/89999/in")
        ftp.Username("X10001")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()
        ftp.ftpUpload("C:\TEMP\STATION01.DAT", False, False, True)
        ' Points the same object at a second directory for the wildcard download without setting
        ' username or password again.
        ftp.Hostname("ftp://ftp.librinet.de/ELS/V10001/BWA/")
        ftp.ftpDownloadSpecified("C:\CDs\", "*.*", False, False, enum_Encoding.UTF7)
    End Sub
    Private Shared Sub TestKill()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.koenemann.de/orders/testuser/out/")
        ftp.Username("testuser")
        ftp.Password("<password>")
        ftp.KillAllFiles(False)
    End Sub
    Private Shared Sub testCon()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.koenemann-bs.de/orders/10002/out/")
        ftp.Username("10002")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()

    End Sub
    Private Shared Sub test4bit()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.vendor.example/www/test/")
        ftp.Username("vendoruser")
        ftp.Password("<password>")


        ftp.ftpUpload("C:\TEMP\test.7z", True, False, False)
        ' The upload, rename and download all work on one file, so the download asks for test.Dat,
        ' the name the rename gives it.
        ftp.Rename("test.7z", "test.Dat")
        ftp.ftpDownload("C:\temp\", "test.Dat", True, False, False, True)
        ftp.KillAllFiles(False)

    End Sub

    Private Shared Sub UploadDP4BIT()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.vendor.example/Datenbanken/")
        ftp.Username("ftpuser01")
        ftp.Password("<password>")

        ftp.ftpUpload("D:\LiBraS\ADS\LiBraSCUSTOMER20171122.7z.001", True, False, False)

    End Sub

    Private Shared Sub TestAutoDS()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.vendor.example/Datenbanken/")
        ftp.Username("ftpuser01")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()
        ftp.setEncoding(enum_Encoding.UTF8)

        ftp.ftpDownloadSpecified("C:\TEMP\", "*.*", False, False, enum_Encoding.UTF7)
    End Sub

    Private Shared Sub TestIBU()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.ibunet.de/IBU/in")
        ftp.Username("v10003")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()
        ftp.setEncoding(enum_Encoding.UTF8)
        ftp.ftpUpload("C:\Temp\Best_20140724120306.txt", False, False, False)
    End Sub
    Private Shared Sub TestKOE()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.koenemann-bs.de/orders/10004/in")
        ftp.Username("10004")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()
        ftp.setEncoding(enum_Encoding.UTF8)
        ftp.ftpUpload("C:\test.txt", False, False, False)
    End Sub
    Private Shared Sub TestVLBPreisreferenz()
        Dim ftp As New LibrasFTPDLL
        ' getFTPSize takes a full URL and credentials as arguments rather than the values set
        ' through Hostname, Username and Password, so it can run before those are set here.
        Dim g As Long = ftp.getFTPSize("ftp://ftp.vlb.de/public/preisreferenz_neu/tagesexport_all/VLBPreisRef_Neu_20160508.zip", "ftp1000005", "<password>", False)
        ftp.Hostname("ftp.vlb.de/public/preisreferenz_neu/tagesexport_all/")
        ftp.Username("ftp1000005")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()
        ftp.ftpDownload("C:\temp\Preisreferenz\", "VLBPreisRef_Neu_20160911.zip", True, False, False, False)
    End Sub
    Private Shared Sub TestKNV()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.knv.de/~0010006/in/")
        ftp.Username("0010006")
        ftp.Password("<password>")
        ftp.simpleConnectionTest()
        ftp.setEncoding(enum_Encoding.UTF8)
        ftp.ftpUpload("C:\TEMP\Bestandsdaten10006full.csv", True, False, False)
    End Sub
    Private Shared Sub TestKOE2()
        Dim ftp As New LibrasFTPDLL
        ftp.Hostname("ftp://ftp.koenemann-bs.de/orders/10007/els/")
        ftp.Username("10007")
        ftp.Password("<password>")
        ftp.ReceiveDirectory("C:\temp\", False, False, False)
    End Sub
    Private Shared Sub TestAnabelDummyFTPELSDownload()
        Dim ftp As New LibrasFTPDLL
        ' Username is set before Hostname because the hostname is built from getUsername(), so the
        ' path segment becomes /ELS/V10008/BWA/ with the username shown.
        ftp.Username("V10008")
        ftp.Password("<password>")
        ftp.Hostname("ftp://203.0.113.10/ELS/" & ftp.getUsername() & "/BWA/")
        ftp.ReceiveDirectory("C:\temp\", False, False, True)
    End Sub
    Private Shared Sub TestSFTP()
        Dim ftp As New LibrasFTPDLL
        ' The LIBRAS_SFTP_ variables point the smoke run at other folders and another server, such as
        ' the test servers.
        Dim source = If(Environment.GetEnvironmentVariable("LIBRAS_SFTP_SOURCE"), "C:\Temp\")
        ' If returns the environment value whenever the variable is set and falls back to the
        ' default only when the variable is not set at all (Nothing).
        Dim temp = If(Environment.GetEnvironmentVariable("LIBRAS_SFTP_TEMP"), "C:\temp\SFTPTEST\")
        Dim username = If(Environment.GetEnvironmentVariable("LIBRAS_SFTP_USER"), "admin")
        Dim password = If(Environment.GetEnvironmentVariable("LIBRAS_SFTP_PASSWORD"), "")
        ' The hostname is later joined to a file name for getFTPSize, so an override must end in a
        ' slash, as the default does.
        Dim hostname = If(Environment.GetEnvironmentVariable("LIBRAS_SFTP_HOST"), "sftp://ftp.customer.example/upload/TestSFTP/")
        ' CreateDirectory makes the whole path if it is missing and does nothing if it exists, so
        ' the downloads below always have a target folder.
        IO.Directory.CreateDirectory(temp)

        ftp.Username(username)
        ftp.Password(password)
        ftp.Hostname(hostname)
        ' source is joined to file names by plain concatenation, so it must end in a backslash;
        ' with the default the first path is C:\Temp\BonOpenKasse.rsd.
        ftp.ftpUpload(source & "BonOpenKasse.rsd", True, False, False)
        ftp.ftpUpload(source & "BestsellerLiBraS.csv", True, False, False)
        ftp.ftpDownload(temp, "BonOpenKasse.rsd", True, False, False, False)
        ftp.ftpDownload(temp, "BestsellerLiBraS.csv", True, False, False, False)
        ftp.ftpDownload(temp, "ABC.txt", True, False, False, False)

        ' Deleting the folder with all its contents and creating it again leaves it empty, so any
        ' file in it after the next download came only from that call.
        IO.Directory.Delete(temp, True)
        IO.Directory.CreateDirectory(temp)
        ftp.ftpDownloadSpecified(temp, ".csv", False, True, enum_Encoding.UTF7)
        ftp.getFTPSize(hostname & "BestsellerLiBraS.csv", username, password, False)
        IO.Directory.Delete(temp, True)
        IO.Directory.CreateDirectory(temp)
        ' Repeats the download into a newly emptied folder with only the first flag changed to
        ' True, so the results of the two runs can be told apart.
        ftp.ftpDownloadSpecified(temp, ".csv", True, True, enum_Encoding.UTF7)

        ' The rename runs after all downloads, so they still find the file under its original
        ' name.
        ftp.Rename("BonOpenKasse.rsd", "BonOpenKasse.rsd2")
        ftp.simpleConnectionTest()
    End Sub


End Class
