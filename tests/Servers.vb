' The loopback test servers of servers.sh, as tests/servers.env names them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Servers
    Public ReadOnly User As String = Environment.GetEnvironmentVariable("TEST_USER")
    Public ReadOnly Pass As String = Environment.GetEnvironmentVariable("TEST_PASSWORD")

    ''' <summary>A new local folder, ending in "/" as the callers of the library pass it.</summary>
    Public Function LocalFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "libras-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>The names of the files in a folder, sorted.</summary>
    Public Function FileNames(folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>Points the database log at the SQL Server on this port and catches what reaches Logging.</summary>
    Public Function CatchDatabaseLog(port As String) As StringWriter
        Belletra.Basis.Datenbank.SQLConnect.ConnectionString = "Data Source=127.0.0.1," & port & ";User ID=" & User & ";Password=" & Pass
        Dim caught As New StringWriter
        Trace.Listeners.Add(New TextWriterTraceListener(caught, "database log"))
        Return caught
    End Function

    Public Sub EndDatabaseLog()
        Trace.Listeners.Remove("database log")
        Belletra.Basis.Datenbank.SQLConnect.ConnectionString = Nothing
    End Sub

    ''' <summary>A client set up as the calling program does it.</summary>
    Public Function Connect(url As String, Optional password As String = Nothing) As Global.LibrasFTPDLL.LibrasFTPDLL
        Dim client As New Global.LibrasFTPDLL.LibrasFTPDLL
        client.Hostname(url)
        client.Username(User)
        client.Password(If(password, Pass))
        Return client
    End Function
End Module

''' <summary>A new empty folder on one of the servers, seen through its URL and its path on this machine.</summary>
Public Class Site
    Public ReadOnly Url As String
    Public ReadOnly Folder As String
    Public ReadOnly Client As Global.LibrasFTPDLL.LibrasFTPDLL

    Public Sub New(protocol As String)
        Dim name = "tests/" & Guid.NewGuid().ToString("N")
        If protocol = "ftp" Then
            Folder = Path.Combine(Environment.GetEnvironmentVariable("FTP_ROOT"), name)
            Directory.CreateDirectory(Folder)
            Url = "ftp://127.0.0.1:" & Environment.GetEnvironmentVariable("FTP_PORT") & "/" & name & "/"
        Else
            Folder = Path.Combine(Environment.GetEnvironmentVariable("SFTP_DIR"), name)
            Process.Start("install", "-d -o " & User & " " & Folder).WaitForExit()
            Url = "sftp://127.0.0.1:" & Environment.GetEnvironmentVariable("SSH_PORT") & Folder & "/"
        End If
        Client = Connect(Url)
    End Sub

    ''' <summary>Puts a file straight into the server's folder.</summary>
    Public Sub Seed(ParamArray names As String())
        For Each name In names
            File.WriteAllText(Path.Combine(Folder, name), "content of " & name)
        Next
    End Sub

    Public Function Files() As String()
        Return FileNames(Folder)
    End Function
End Class
