' Does the calling program's part: Example.exe URL USER PASSWORD FILE DOWNLOADFOLDER
Module Program
    Sub Main(args As String())
        Dim ftp As New Global.LibrasFTPDLL.LibrasFTPDLL
        ftp.Hostname(args(0))
        ftp.Username(args(1))
        ftp.Password(args(2))
        Console.WriteLine("simpleConnectionTest: " & ftp.simpleConnectionTest())
        Console.WriteLine("ftpUpload: " & ftp.ftpUpload(args(3)).ToString())
        Console.WriteLine("Verzeichnisliste: " & String.Join(", ", ftp.Verzeichnisliste()))
        Console.WriteLine("ftpDownload: " & ftp.ftpDownload(args(4), IO.Path.GetFileName(args(3))).ToString())
    End Sub
End Module
