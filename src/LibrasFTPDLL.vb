' Gives COM clients file transfers against one configured server, over FTP with FtpWebRequest or
' SFTP with SSH.NET's SftpClient. Setters store host, user and password in fields; checkURL
' normalises each URL and sets FTP_ProtokollTyp, which most public methods test first to hand the
' call to an SFTP_ counterpart. Each FTP call builds a fresh passive, proxy-less request; batch
' methods read an NLST listing of the base folder and call ftpDownload or ftpLoeschen per name.
' Progress and failures go through writeLog, which appends to a log file and, after a successful
' database probe, to the database log.
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.IO
Imports System.IO.Compression

Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports Belletra.Basis


''' <summary>
''' The three constants below supply the COM class, interface and event interface identifiers; COM
''' clients bind to these values, so they have to stay unchanged for existing registrations to keep
''' working.
''' </summary>
<ComClass(LibrasFTPDLL.ClassId, LibrasFTPDLL.InterfaceId, LibrasFTPDLL.EventsId)>
Public Class LibrasFTPDLL

  Public Const ClassId As String = "a0c94fb2-da72-453b-8c8a-038aadb5aebe"
  Public Const InterfaceId As String = "a89a1816-bc73-48c5-9a15-0882deef1220"
  Public Const EventsId As String = "d3f4baa9-c549-421c-bfcb-93b022fb9734"

  ''' <summary>
  ''' Each request field is overwritten with a new FtpWebRequest by the method that uses it. ftpList
  ''' is shared by every NLST-based method, so one instance should run one operation at a time.
  ''' </summary>
  Private ftpList As FtpWebRequest
  Private ftpDown As FtpWebRequest
  Private ftpUp As FtpWebRequest
  Private ftpClr As FtpWebRequest
  Private ftpSearch As FtpWebRequest
  Private ftpDownSpec As FtpWebRequest
  Private ftpSize As FtpWebRequest
  Private ftpSizeViaDirListing As FtpWebRequest
  Private ftpCon As FtpWebRequest
  Private ftpRename As FtpWebRequest

  ''' <summary>
  ''' Every FTP method adds Connect permission for its own target URL to this one object, so its
  ''' list of URIs grows with each call over the instance's lifetime.
  ''' </summary>
  Private webPer As New System.Net.WebPermission
  Private zip As System.IO.Compression.GZipStream

  ''' <summary>
  ''' Die Haupt-URL
  ''' </summary>
  Private ftpURL As String
  ''' <summary>
  ''' Die alternative-FTP-URL für AnabelDopplung
  ''' </summary>
  Private ftpURL_AnabelDoppel As String = "zftp.novabook.de"
  ''' <summary>
  ''' Der verwendete Benutzername
  ''' </summary>
  Private usrName As String
  ''' <summary>
  ''' Das verwendete Passwort
  ''' </summary>
  Private passwd As String
  ''' <summary>
  ''' Der verwendete Kunden-Alias
  ''' </summary>
  Private custName As String
  ''' <summary>
  ''' Ein Konfigurationswert, momentan nicht in der DLL verwendet
  ''' </summary>
  Private saveDir As String
  ''' <summary>
  ''' Der lokale Pfad einer Downloaddatei soll hier angegeben werden.
  ''' </summary>
  Private lokalOrt As String
  ''' <summary>
  ''' Der FailCounter für einen fehlerbehafteten Download und auch einen fehlerbehafteten Lösch-Vorgang
  ''' </summary>
  Private DeleteFailCounter As Integer
  ''' <summary>
  ''' Die verwendeten Protokolle (SFTP|FTP)
  ''' </summary>
  Public Property FTP_ProtokollTyp As ProtokollType = ProtokollType.ftp

  ''' <summary>
  ''' Ein Backup-Ordner für Uploads wird hier angegeben.
  ''' </summary>
  Private backUpFolder As String = ""

  ''' <summary>
  ''' Ein Backup-Ordner für Downloads wird hier angegeben.
  ''' </summary>
  Private backDownLoadFolder As String = ""

  ''' <summary>
  ''' Der Pfad für den Log-Ordner
  ''' </summary>
  Private pfadLog As String = "C:\LiBraS\LOG_FTPDLL.log"

	''' <summary>
	''' Reassigned with a new InteropStart on every createPushInfo call.
	''' </summary>
	Private objLibrasDLL As InteropStart
	''' <summary>
	''' Decodes the NLST and LIST text the server returns, and so decides how non-ASCII file names
	''' come out; it starts as UTF-7 and setEncoding replaces it.
	''' </summary>
	Private objEncoding As System.Text.Encoding = System.Text.Encoding.UTF7
	''' <summary>
	''' Cache for DBZugriffOK: DBLogTested marks that the one database probe has run, and
	''' DBLogEnabled turns False when that probe fails, after which no database logging is
	''' attempted.
	''' </summary>
	Private DBLogTested As Boolean = False
	Private DBLogEnabled As Boolean = True
	''' <summary>
	''' A random seven-digit number drawn once per instance (Next's upper bound is exclusive, so
	''' 1000000 to 9999998) and kept as text; writeLog and writeLogDB put it into every entry so
	''' lines from one instance can be grouped.
	''' </summary>
	Private CurrentSessionID As String = (New System.Random(Now.Millisecond)).Next(1000000, 9999999)

  ''' <summary>
  ''' UriGetSshPort falls back to this port when a URL names no port or one of the FTP ports.
  ''' </summary>
  Private Const SSH_DefaultPort As Integer = 22

	''' <summary>
	''' Initialisiert das Objekt und setzt das Log-Verzeichnis
	''' </summary>
	Public Sub New()
		' Runs before anything can log, so pfadLog already points at the registry-derived file or
		' the default path when the first writeLog call happens.
		initLogDirectory()
	End Sub

	<ComVisible(True)>
  Public Function setAnabelDopplungsURL(URL As String) As Boolean
    ' In VB a String compared with Nothing also equals an empty string, so both tests reject the
    ' same inputs; a rejected value leaves the current alternative URL unchanged.
    If URL = Nothing Or URL = "" Then
      Return False
    Else
      ftpURL_AnabelDoppel = URL
      Return True
    End If
  End Function

  <ComVisible(True)>
  Public Function Verzeichnisliste() As List(Of String)
    ' Returns the bare names from an NLST of the configured folder, skipping empty lines; SFTP is
    ' delegated to SFTP_Verzeichnisliste. Failures inside the request are logged and yield the
    ' names collected so far instead of an exception, so an empty list can mean an empty folder or
    ' an error.
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_Verzeichnisliste
    End If

    Dim ftpRes As FtpWebResponse
    Dim dwnStream As StreamReader = Nothing
    Dim URL As New System.Uri(getURL)
    Dim liste As New List(Of String)
    webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
    Try
      If URL.Scheme = Uri.UriSchemeFtp Then
        ftpList = WebRequest.Create(URL.AbsoluteUri)
        ftpList.Credentials = New NetworkCredential(getUsername, getPass)
        ftpList.KeepAlive = False
        ' KeepAlive is fixed to False here, closing the control connection after the listing; the
        ' methods taking VerbindungHalten set it from that argument instead.
        ftpList.UseBinary = True
        ftpList.Method = "NLST"
        ftpList.UsePassive = True
        ftpList.Proxy = Nothing

        ''Requesting server for List
        ftpRes = ftpList.GetResponse
        dwnStream = New StreamReader(ftpRes.GetResponseStream(), objEncoding)

        ' The first line is read before the loop and each pass reads the next one, so every line
        ' is examined once; the final Nothing ends the loop without being added.
        Dim line As String = dwnStream.ReadLine
        If line IsNot Nothing AndAlso Not line = String.Empty Then
          liste.Add(line)
        End If
        While Not line Is Nothing
          line = dwnStream.ReadLine
          If line IsNot Nothing AndAlso Not line = String.Empty Then
            liste.Add(line)
          End If
        End While
        ''Close Stream
        dwnStream.Close()
        dwnStream = Nothing
        ftpList = Nothing

        Return liste
      End If
    Catch ex As WebException
      ' Without a server response the null-conditional yields Nothing and Undefined is
      ' substituted, so the conversion never sees a null; a status whose text contains "150" is
      ' treated as success and returns the names gathered so far.
      Dim FTPStatusCode As String = Convert.ToString(If(CType(ex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(ex.Response, FtpWebResponse)?.StatusDescription
      If FTPStatusCode.Contains("150") Then
        Return liste
      Else
        writeLog("Fehler beim Verbinden", "WebException", "listDirectory", "Fehlercode: " & FTPStatusCode & " - " & FTPStatusDescription)
        If dwnStream IsNot Nothing Then
          closeRepStream(dwnStream.BaseStream)
        End If
        Return liste
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim Verbinden", "IOException", "listDirectory", msg)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return liste
    Catch ex As Exception
      writeLog("Fehler beim Auflisten", "Exception", "ListDirectory", ex.Message)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return liste
    End Try
    ' Reached only when the URL scheme is not ftp, returning the empty list.
    Return liste
  End Function

  ''' <summary>
  ''' Lädt alle Dateien des Verzeichnisses herunter und löscht sie danach auf dem Datenbank-Server
  ''' </summary>
  ''' <param name="DownloadPfad">Lokaler Zielpfad</param>
  ''' <param name="VerbindungHalten">Einen Pool-Connect auf dem Server offen halten</param>
  <ComVisible(True)>
  Public Function listDirectory(DownloadPfad As String, Optional VerbindungHalten As Boolean = False) As BaseResult
    ' Downloads each name from an NLST of the configured folder through ftpDownload (no status
    ' bar, no delete, no keep-alive, binary forced) and, only when that returns OK, issues a
    ' delete for the name. The delete URL is built from a base address written into this method,
    ' not from getURL. A failed download is skipped rather than stopping the loop, so OK means the
    ' listing was read to the end, not that every file arrived.
    Dim ftpRes As FtpWebResponse
    Dim dwnStream As StreamReader = Nothing
    Dim URL As New System.Uri(getURL)
    webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
    Try
      If URL.Scheme = Uri.UriSchemeFtp Then
        ftpList = WebRequest.Create(URL.AbsoluteUri)
        ftpList.Credentials = New NetworkCredential(getUsername, getPass)
        ' With VerbindungHalten True the listing request asks to keep its control connection open
        ' for the requests that follow.
        ftpList.KeepAlive = VerbindungHalten
        ftpList.UseBinary = True
        ftpList.Method = "NLST"
        ftpList.UsePassive = True
        ftpList.Proxy = Nothing

        ''Requesting server for List
        ftpRes = ftpList.GetResponse
        dwnStream = New StreamReader(ftpRes.GetResponseStream(), objEncoding)

        Dim line As String = dwnStream.ReadLine
        While line IsNot Nothing
          If ftpDownload(DownloadPfad, line, False, False, False, True) = BaseResult.OK Then
            ftpLoeschen("ftp://ftp.vendor.example/Datenbanken/" & line, VerbindungHalten)
          End If
          line = dwnStream.ReadLine
        End While
        ''Close Stream
        dwnStream.Close()
        dwnStream = Nothing
        ftpList = Nothing

        Return BaseResult.OK
      End If
    Catch ex As WebException
      Dim FTPStatusCode As String = Convert.ToString(If(CType(ex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(ex.Response, FtpWebResponse)?.StatusDescription
      ' As in Verzeichnisliste, a status text containing "150" counts as success; here that gives
      ' OK even if the loop never ran.
      If FTPStatusCode.Contains("150") Then
        Return BaseResult.OK
      Else
        writeLog("Fehler beim Verbinden", "WebException", "listDirectory", "Fehlercode: " & FTPStatusCode & " - " & FTPStatusDescription)
        If dwnStream IsNot Nothing Then
          closeRepStream(dwnStream.BaseStream)
        End If
        Return BaseResult.FAIL
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim Verbinden", "IOException", "listDirectory", msg)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    Catch ex As Exception
      writeLog("Fehler beim Download", "Exception", "ListDirectory", ex.Message)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    End Try
  End Function

  ''' <summary>
  ''' Looks up the DatenMDB value under the current user's program-settings key and, when it names a
  ''' file in an existing folder, puts the log beside it, e.g. D:\Daten\buch.mdb gives
  ''' D:\Daten\LOG_FTPDLL_&lt;machine name&gt;.log. A missing key or value makes OpenSubKey or
  ''' GetValue return Nothing, the following call throws, and the catch sets the default path; an
  ''' empty value or missing folder leaves pfadLog at its initial value.
  ''' </summary>
  Private Sub initLogDirectory()
    Try
      Dim libAppKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\dordeRel-Buch\System\")
      Dim val As String = libAppKey.GetValue("DatenMDB").ToString
      If Not val = "" Then
        val = IO.Path.GetDirectoryName(val)
        If (System.IO.Directory.Exists(val)) Then
          setLogDirectory(val & "\LOG_FTPDLL_" & Environment.MachineName & ".log")
        End If
      End If
    Catch ex As Exception
      setLogDirectory("C:\LiBraS\LOG_FTPDLL.log")
    End Try
  End Sub

#Region "Connection-Tests"

  ''' <summary>
  ''' Testverbindung für SFTP-Prüfung
  ''' </summary>
  Public Function SFTP_SimpleConnectionTest() As Boolean
    ' Opens a throwaway SftpClient for the configured host, with the port chosen by UriGetSshPort,
    ' and reports whether SFTP_Connect succeeded; the Using block disposes the client whatever the
    ' outcome.
    Dim uri As New Uri(getURL)
    Dim ret As Boolean = False
    Using sftp As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
      Try
        ret = SFTP_Connect(sftp)
        SFTP_Disconnect(sftp)
      Catch ex As Exception
        writeLog("Connnect Fehler", "Exception", "SFTP_Rename", "Connect fehlgeschlagen." & vbNewLine & ex.Message)
      End Try
    End Using
    Return ret
  End Function

  ''' <summary>
  ''' SFTP Connect
  ''' </summary>
  Public Function SFTP_Connect(ByRef sftp As SftpClient) As Boolean
    ' Connects only when the client is not connected yet, so a shared client can be passed in
    ' repeatedly; True means it is connected afterwards. Connection errors are logged and turned
    ' into False, never rethrown.
    Dim ret As Boolean = False
    Try
      If Not sftp.IsConnected Then
        sftp.Connect()
        If sftp.IsConnected Then
          ret = True
        Else
          writeLog("Connnect Fehler", "NONE", "SFTP_Connect", "Connect fehlgeschlagen.")
        End If
      Else
        ret = True
      End If
    Catch ex As Exception
      writeLog("Connnect Fehler", "Exception", "SFTP_Connect", "Connect fehlgeschlagen." & vbNewLine & ex.Message)
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' SFTP Disconnect
  ''' </summary>
  Public Sub SFTP_Disconnect(ByRef sftp As SftpClient)
    ' Tolerates Nothing and swallows disconnect errors after logging them, so it can run on any
    ' cleanup path.
    Try
      If sftp IsNot Nothing Then
        sftp.Disconnect()
      End If
    Catch ex As Exception
      writeLog("Connnect Fehler", "Exception", "SFTP_Disconnect", "Disconnect fehlgeschlagen." & vbNewLine & ex.Message)
    End Try
  End Sub

  <ComVisible(True)>
  Public Function simpleConnectionTest() As Boolean
    ' Proves login and a working data channel by requesting an NLST and reading at most one line,
    ' so an empty folder still gives True. Every exception maps to False, including a status
    ' containing "150", which the listing methods treat as success.
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_SimpleConnectionTest
    End If

    Dim ftpRes As FtpWebResponse
    Dim URL As New System.Uri(getURL)
    Dim dwnStream As StreamReader = Nothing

    webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
    Try
      If URL.Scheme = Uri.UriSchemeFtp Then
        ftpList = WebRequest.Create(URL.AbsoluteUri)
        ftpList.Credentials = New NetworkCredential(getUsername, getPass)
        ftpList.KeepAlive = False
        ftpList.UseBinary = True
        ftpList.Method = "NLST"
        ftpList.UsePassive = True
        ftpList.Proxy = Nothing

        ''Requesting server for List
        ftpRes = ftpList.GetResponse
        dwnStream = New StreamReader(ftpRes.GetResponseStream, objEncoding)

        ' Only the first line is read; the rest of the listing is dropped when the stream is
        ' closed.
        Dim line As String = dwnStream.ReadLine
        ''Close Stream
        dwnStream.Close()
        dwnStream = Nothing
        ftpList = Nothing

        Return True
      End If
    Catch ex As WebException
      Dim FTPStatusCode As String = Convert.ToString(If(CType(ex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(ex.Response, FtpWebResponse)?.StatusDescription
      If FTPStatusCode.Contains("150") Then
        Return False
      Else
        writeLog("Fehler beim Verbinden", "WebException", "testConnection", "Fehlercode: " & FTPStatusCode & " - " & FTPStatusDescription)
        If dwnStream IsNot Nothing Then
          closeRepStream(dwnStream.BaseStream)
        End If
        Return False
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim Verbinden", "IOException", "testConnection", msg)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return False
    Catch ex As Exception
      writeLog("Fehler beim Download", "Exception", "testConnection", ex.Message)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return False
    End Try
  End Function

#End Region

#Region "FTP-Methoden"

  ''' <summary>
  ''' Versucht die Größe einer Datei auf dem FTP-Server zu ermitteln
  ''' </summary>
  ''' <param name="URL">Die URL der Datei</param>
  ''' <param name="user">Der Username</param>
  ''' <param name="pass">Das Passwort</param>
  ''' <param name="VerbindungHalten">Einen Pool-Connect auf dem Server offen halten</param>
  ''' <returns>Die Dateigröße in Bytes. Bei einem Fehler wird 0 zurückgegeben</returns>
  <ComVisible(True)>
  Public Function getFTPSize(URL As String, user As String, pass As String, Optional VerbindungHalten As Boolean = False) As Long
    ' checkURL also resets FTP_ProtokollTyp from this URL's prefix, so the protocol test below
    ' follows the URL passed in, and the protocol chosen by SetHostname is overwritten for all
    ' later calls.
    Dim uri As New Uri(checkURL(URL))
    Dim size As Long = 0

    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_getFileSize(URL, user, pass)
    End If

    ' The given credentials replace the stored ones for this and every later call, because
    ' Username and Password write the instance fields.
    Username(user)
    Password(pass)

    writeLog("FTP Dateigröße wird ermittelt", "Fehlerfrei", "getFTPSize", "Datei: " & URL, False, True)

    webPer.AddPermission(NetworkAccess.Connect, uri.AbsoluteUri)

    Try
      ftpSize = WebRequest.Create(uri.AbsoluteUri)
      ftpSize.Credentials = New NetworkCredential(getUsername, getPass)
      ftpSize.KeepAlive = VerbindungHalten
      ftpSize.UseBinary = True
      ftpSize.UsePassive = True
      ftpSize.Proxy = Nothing

      ' SIZE returns the byte count in ContentLength. A result of zero or less is turned into an
      ' exception so the generic handler below retries through the directory listing, e.g. a
      ' server answering SIZE with 0 for an existing file still gets its size from LIST.
      ftpSize.Method = "SIZE"
      Dim ftpRes As FtpWebResponse = ftpSize.GetResponse
      size = ftpRes.ContentLength
      ftpRes.Close()

      If Not size > 0 Then Throw New Exception("Zieldatei nicht vorhanden oder leer")

      'Size zurückgeben
      Return size

    Catch wex As WebException
      ' Any WebException falls back to LIST parsing; only when that also fails (-1) is 0 returned
      ' and the server status logged. The fallback call omits VerbindungHalten, so it runs with
      ' KeepAlive False.
      size = getFTPSizeViaDirectorListing(URL, user, pass)
      If size < 0 Then
        size = 0
        If wex.Response IsNot Nothing Then
          Dim FTPStatusCode As String = Convert.ToString(CType(wex.Response, FtpWebResponse).StatusCode)
          Dim FTPStatusDescription As String = CType(wex.Response, FtpWebResponse).StatusDescription
          writeLog("getFTPSize Fehler", "WebException", "getFTPSize", FTPStatusDescription & " - " & FTPStatusCode)
        Else
          writeLog("getFTPSize Fehler", "Exception", "getFTPSize", "Zieldatei " & URL & " existiert nicht oder leer")
        End If
      End If
      Return size
    Catch ex As Exception
      ' Reached for the self-thrown zero-size exception and any other non-web error; same
      ' fallback, explicitly without keep-alive.
      size = getFTPSizeViaDirectorListing(URL, user, pass, False)
      If size < 0 Then
        size = 0
        writeLog("getFTPSize Fehler", "Exception", "getFTPSize", "Zieldatei " & URL & " existiert nicht oder leer")
      End If
      Return size
    End Try
  End Function

  ''' <summary>
  ''' Ermittelt die Dateigröße einer Datei auf dem FTP-Server über den DirectoryListing-Befehl
  ''' </summary>
	''' <param name="URL">Die URL der Datei</param>
	''' <param name="user">Der Username</param>
	''' <param name="pass">Das Passwort</param>
  ''' <param name="VerbindungHalten">Einen Pool-Connect auf dem Server offen halten</param>
  ''' <returns>Die Dateigröße als long (oder -1, sofern nicht ermittelbar)</returns>
  <ComVisible(False)>
  Private Function getFTPSizeViaDirectorListing(URL As String, user As String, pass As String, Optional VerbindungHalten As Boolean = False) As Long
    ' Issues LIST on the file URL, joins all returned lines with line breaks and hands the text to
    ' the Unix-listing parser; the size of the first entry whose FileName equals the URL's last
    ' segment is taken. A missing entry or a size of 0 becomes an exception and ends as -1, which
    ' getFTPSize uses to fall back to 0.
    Dim uri As New Uri(checkURL(URL))
    Dim size As Long = 0
    ' Path.GetFileName takes the text after the last slash, e.g. a URL ending in /in/a.txt gives
    ' a.txt, which is then looked up in the listing.
    Dim fileName As String = Path.GetFileName(URL)

    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_getFileSize(URL, user, pass)
    End If

    Username(user)
    Password(pass)

    writeLog("FTP Dateigröße wird ermittelt", "Fehlerfrei", "getFTPSize", "Datei: " & URL, False, True)

    webPer.AddPermission(NetworkAccess.Connect, uri.AbsoluteUri)

    Try
      ftpSizeViaDirListing = WebRequest.Create(uri.AbsoluteUri)
      ftpSizeViaDirListing.Credentials = New NetworkCredential(getUsername, getPass)
      ftpSizeViaDirListing.KeepAlive = VerbindungHalten
      ftpSizeViaDirListing.UseBinary = True
      ftpSizeViaDirListing.UsePassive = True
      ftpSizeViaDirListing.Proxy = Nothing

      ftpSizeViaDirListing.Method = "LIST"
      Dim ftpRes As FtpWebResponse = ftpSizeViaDirListing.GetResponse
      Dim dwnStream As New StreamReader(ftpRes.GetResponseStream, objEncoding)

      Dim line As String = dwnStream.ReadLine
      Dim result As String = Datentypen.UtilString.NZ(line, "")

      While line IsNot Nothing
        line = dwnStream.ReadLine
        If line IsNot Nothing Then
          result = result & vbNewLine & Datentypen.UtilString.NZ(line, "")
        End If
      End While

      Dim ftpLst As List(Of FtpFileInfo) = FtpFileInfoReader.GetFilesListFromFtpListingUnix(result)

      If ftpLst IsNot Nothing Then
        For Each fil In ftpLst
          If fil.FileName = fileName Then
            size = fil.FileSize
            Exit For
          End If
        Next
      End If

      ftpRes.Close()

      If Not size > 0 Then Throw New Exception("Zieldatei nicht vorhanden oder leer")
      'Size zurückgeben
      Return size

    Catch wex As WebException
      If wex.Response IsNot Nothing Then
        Try
          Dim FTPStatusCode As String = Convert.ToString(CType(wex.Response, FtpWebResponse).StatusCode)
          Dim FTPStatusDescription As String = CType(wex.Response, FtpWebResponse).StatusDescription
          writeLog("getFTPSizeViaDirectorListing Fehler", "WebException", "getFTPSizeViaDirectorListing", FTPStatusDescription & " - " & FTPStatusCode)
        Catch exi As Exception
          writeLog("getFTPSizeViaDirectorListing Fehler", "Exception", "getFTPSizeViaDirectorListing", "Zieldatei " & URL & " existiert nicht oder leer")
        End Try
      Else
        writeLog("getFTPSizeViaDirectorListing Fehler", "Exception", "getFTPSizeViaDirectorListing", "Zieldatei " & URL & " existiert nicht oder leer")
      End If
      ' -1 rather than 0, so getFTPSize can tell a failed lookup apart; an error while reading the
      ' status itself is logged too instead of rethrown.
      Return -1
    Catch ex As Exception
      writeLog("getFTPSizeViaDirectorListing Fehler", "Exception", "getFTPSizeViaDirectorListing", "Zieldatei " & URL & " existiert nicht oder leer")
      Return -1
    End Try
  End Function

	''' <summary>
	''' Ermittelt die Größe einer Datei auf dem SFTP-Server
	''' </summary>
	''' <param name="URL">Die URL der Datei</param>
	''' <param name="user">Der Username</param>
	''' <param name="pass">Das Passwort</param>
	''' <returns>Die Dateigröße als long (oder 0, sofern nicht ermittelbar)</returns>
	Public Function SFTP_getFileSize(URL As String, user As String, pass As String) As Long
    ' Opens its own SftpClient for the host and port of the given URL, uses the URL's LocalPath as
    ' the remote path and reads the size from the file attributes. A missing file gives 0 and is
    ' logged as a success; a failed connect and every exception also give 0, so 0 cannot tell
    ' missing, empty and unreachable apart.
    Dim uri As New Uri(checkURL(URL))
    Dim size As Long = 0

    ' As in getFTPSize, the passed credentials overwrite the stored ones before the client is
    ' built, and checkURL above has reset FTP_ProtokollTyp from this URL.
    Username(user)
    Password(pass)

    writeLog("FTP Dateigröße wird ermittelt", "Fehlerfrei", "SFTP_getFileSize", "Datei: " & uri.ToString, False, True)

    Try
      Using sftp = New SftpClient(uri.Host, UriGetSshPort(uri), getUsername(), getPass())
        If Not SFTP_Connect(sftp) Then Return 0
        Try
          If sftp.Exists(uri.LocalPath) Then
            size = sftp.GetAttributes(uri.LocalPath).Size
          End If
          writeLog("getFileSize vollständig", "Fehlerfrei", "SFTP_getFileSize", "Dateigröße: " & size.ToString & " Bytes", False)
          Return size
        Catch sex As Net.Sockets.SocketException
          writeLog("Server Fehler", "SocketException", "SFTP_getFileSize", "SocketException beim GetFileSize." & vbNewLine & sex.Message)
          Return 0
        Catch ex As Exception
          writeLog("Unbekannter Uploadfehler", "Exception", "SFTP_getFileSize", "Exception beim GetFileSize." & vbNewLine & ex.Message)
          Return 0
        End Try
      End Using
    Catch ex As Exception
      ' Catches what escapes the inner handlers, such as an exception while constructing or
      ' disposing the client, and returns 0 as well.
      Return 0
    End Try
  End Function

	''' <summary>
	''' Versucht eine Datei zum Anbieter hochzuladen
	''' </summary>
	''' <param name="UploadPath">Der lokale Pfad inkl. Dateinamen</param>
	''' <param name="MitStatusbar">Zeigt die Statusbar für UploadVorgänge an</param>
	''' <param name="VerbindungHalten">Hält einen Pool-Connect auf dem Server offen</param>
	''' <param name="AutoBest">Bestellvorgang kann Abgebrochen werden</param>
  <ComVisible(True)>
  Public Function ftpUpload(UploadPath As String, Optional MitStatusbar As Boolean = False, Optional VerbindungHalten As Boolean = False, Optional AutoBest As Boolean = False) As UploadResult

    Dim stbar As Statusbar = Nothing
    Dim fs As New System.IO.FileInfo(UploadPath)
    ' The local file must exist and be non-empty before either protocol is tried; a zero-byte file
    ' also returns FileDoesNotExist. This runs before the SFTP hand-off, so SFTP uploads through
    ' this method get the same check.
    If Not fs.Exists OrElse Not fs.Length > 0 Then
      writeLog("Upload abgebrochen", "Fehlerfrei", "ftpUpload", "Quelldatei: " & UploadPath & " nicht gefunden oder leer", False, True)
      Return UploadResult.FileDoesNotExist
    End If

    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_Upload(UploadPath, MitStatusbar, AutoBest)
    End If

    ' The remote target is the configured base URL plus the local file's name, e.g. base path
    ' /out/ and C:\tmp\order.7z give /out/order.7z; SetHostname leaves a folder URL ending in a
    ' slash, which this join relies on.
    Dim uri As New Uri(getURL)
    Dim repStream As Stream = Nothing
    ' The source stream is opened before the Try, so a file that cannot be opened raises to the
    ' caller instead of producing an UploadResult.
    Dim readFile As New FileStream(UploadPath, FileMode.Open, FileAccess.Read)
    ' DefaultCachePolicy is static, so NoCacheNoStore applies to every FtpWebRequest created in
    ' the process from now on, not only to this upload.
    FtpWebRequest.DefaultCachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

    ' TypeName(Nothing) returns "Nothing", never an empty string, so this condition and its
    ' repeats below depend only on MitStatusbar.
    If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
      stbar = New Statusbar("Datei: " & UploadPath)
			' The cancel button is shown only for archive-like names (.7z, .zip, .rar or .cab
			' anywhere in the path), so only those uploads can be aborted from the status bar.
			stbar.cmd_CancelUpload.Visible = checkUploadFileIsArchive(UploadPath)
      stbar.ShowThreaded()
    End If

    webPer.AddPermission(NetworkAccess.Connect, uri.AbsoluteUri)
    Try
      If uri.Scheme = System.Uri.UriSchemeFtp Then
        ftpUp = WebRequest.Create(uri.AbsoluteUri & fs.Name)
        ftpUp.UsePassive = True
        ftpUp.Credentials = New NetworkCredential(getUsername, getPass)
        ftpUp.KeepAlive = VerbindungHalten
        ftpUp.UseBinary = True
        ftpUp.Method = "STOR"
        ' Timeout (20 s) limits waiting for the request stream and response; ReadWriteTimeout (30
        ' s) limits reads and writes on the data stream.
        ftpUp.ReadWriteTimeout = 30 * 1000
        ftpUp.Timeout = 20 * 1000
        ftpUp.Proxy = Nothing
        ' 8 KiB chunks: each Read fills at most this buffer and returns 0 at the end of the file,
        ' which ends the loop below.
        Dim buff(8191) As Byte
        Dim contentLen As Integer = 0

        If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
          stbar.MaxValue = readFile.Length
        End If

        writeLog("Upload wird gestartet", "Fehlerfrei", "ftpUpload", "Quelldatei: " & UploadPath & "(Size: " & fs.Length & " Bytes)" & " - Zieldatei: " & ftpUp.RequestUri.ToString, False, True)

        repStream = ftpUp.GetRequestStream
        contentLen = readFile.Read(buff, 0, buff.Length)

        If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
					stbar.CurrentValue = stbar.CurrentValue + contentLen
				End If

				' Write the chunk read last, then read the next; with a status bar, a pressed
				' cancel forces contentLen to 0, so the loop ends after the current chunk even
				' though data remains.
				While contentLen <> 0
          repStream.Write(buff, 0, contentLen)
          contentLen = readFile.Read(buff, 0, buff.Length)

          If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
            stbar.CurrentValue = stbar.CurrentValue + contentLen
            If stbar.CancelUpload = True Then
              contentLen = 0
            End If
          End If
        End While

        'Cleanup
        repStream.Flush()
        ' Closing the request stream ends the data transfer; the local file is closed right after.
        repStream.Close()
        repStream.Dispose()
        closeFileStream(readFile)

        ' After a cancel the partly written remote file is deleted through ftpLoeschen and
        ' Canceled is returned, so no truncated file remains on the server when that delete
        ' succeeds.
        If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
          If stbar.CancelUpload = True Then
            writeLog("Upload abgebrochen", "Fehlerfrei", "ftpUpload", "Der Upload-Vorgang wurde abgebrochen", False)
            ftpLoeschen(uri.AbsoluteUri & fs.Name)
            Return UploadResult.Canceled
          End If
        End If

        checkStatusBar(stbar, MitStatusbar)
        writeLog("Upload vollständig", "Fehlerfrei", "ftpUpload", "Quelldatei: " & UploadPath & " - Zieldatei: " & ftpUp.RequestUri.ToString, False)

        Return UploadResult.OK
      Else
        MsgBox("URL-Schema fehlerhaft! " & vbNewLine & uri.ToString, , "URL-Error")
        Return UploadResult.WrongUri
      End If

    Catch ex As TimeoutException
      closeRepStream(repStream)
      closeFileStream(readFile)
      ' With AutoBest, this and the other failure paths also raise a notice through createPushInfo
      ' asking the user to check whether the order reached the supplier.
      If AutoBest Then
        createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein fehlr aufgetreten. Die Internetverbindung wurde unterbrochen. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
      End If
      writeLog("Internetverbindung unterbrochen", "TimeoutException", "ftpUpload", "Timeout beim Upload. Internetverbindung unterbrochen?", True)
      checkStatusBar(stbar, MitStatusbar)
      Return UploadResult.Timeout
    Catch wex As WebException
      ' NotLoggedIn (530) additionally shows a push notification about the credentials; the result
      ' is still decided by the status handling below.
      If CType(wex.Response, FtpWebResponse)?.StatusCode = System.Net.FtpStatusCode.NotLoggedIn Then
        clsPushNotification.showPushInfo("Anmeldung am FTP Server fehlgeschlagen. Bitte Zugangsdaten überprüfen!", 10)
      End If
      ' When no server answered (no Response), the code is 0 and the description Nothing; both are
      ' filled from the exception below.
			Dim FTPStatusCode As String = Convert.ToString(If(CType(wex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
			Dim FTPStatusDescription As String = CType(wex.Response, FtpWebResponse)?.StatusDescription

			closeRepStream(repStream)
			closeFileStream(readFile)
			checkStatusBar(stbar, MitStatusbar)

			' A status text containing "150" is treated as success and one containing "500" as
			' CommandError; anything else is logged, with the exception's message and status
			' filling the gaps, and returns WebException.
			If FTPStatusCode.Contains("150") Then
				Return UploadResult.OK
			ElseIf FTPStatusCode.Contains("500") Then
				writeLog("Fehler beim Upload", "WebException", "ftpUpload", FTPStatusDescription & " - " & FTPStatusCode, True)
				Return UploadResult.CommandError
			Else
				If FTPStatusDescription Is Nothing Then
					FTPStatusDescription = wex.Message
				End If
				If FTPStatusCode = 0 Then
					FTPStatusCode = wex.Status
				End If
				writeLog("Fehler beim Upload", "WebException", "ftpUpload", FTPStatusDescription & " - " & FTPStatusCode, True)
				If AutoBest Then
					createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein unbekannter Fehler aufgetreten. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
				End If
				Return UploadResult.WebException
			End If
		Catch ex As IOException
			Dim msg As String = ex.Message
			closeRepStream(repStream)
			closeFileStream(readFile)
			writeLog("Fehler beim Upload", "IOException", "ftpUpload", msg, True)
			If AutoBest Then
				createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein unbekannter Fehler aufgetreten. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
			End If
			checkStatusBar(stbar, MitStatusbar)
			Return UploadResult.IOException
		Catch ex As Exception
			Dim msg As String = ex.Message
			closeRepStream(repStream)
			closeFileStream(readFile)
			checkStatusBar(stbar, MitStatusbar)
			If AutoBest Then
				createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein unbekannter Fehler aufgetreten. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
			End If
			writeLog("Fehler beim Upload", "Exception", "ftpUpload", msg, True)
			Return UploadResult.Unknown
		End Try
  End Function

  ''' <summary>
  ''' Uploadet zur SFTP
  ''' </summary>
  <ComVisible(False)>
  Public Function SFTP_Upload(UploadPath As String, MitStatusbar As Boolean, AutoBest As Boolean, sftpclient As SftpClient) As UploadResult
    ' Uploads into the configured base folder (the URL's LocalPath) under the local file name with
    ' the caller's client, which is connected here if needed and left connected for the caller to
    ' dispose. An existing remote file is deleted first, ignoring delete errors, before UploadFile
    ' writes the stream. Called directly it skips ftpUpload's existence and size check; its status
    ' bar has no cancel button. Every failure returns IOException.
    Dim stbar As Statusbar = Nothing
    Dim uri As New Uri(getURL)

    Dim fs As New System.IO.FileInfo(UploadPath)
    If sftpclient Is Nothing Then
      Return UploadResult.Unknown
    End If

    If Not SFTP_Connect(sftpclient) Then
      Return UploadResult.IOException
    End If
    Dim ftpURI As New Uri(getURL)

    If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
      stbar = New Statusbar("Datei: " & UploadPath)
      stbar.cmd_CancelUpload.Visible = False
      stbar.ShowThreaded()
    End If

    Try
      Using stream As Stream = File.OpenRead(UploadPath)
        ' The remote path is LocalPath joined straight onto the file name, e.g. base path /out/
        ' and C:\x\a.txt give /out/a.txt, so the base path has to end in a slash.
        If sftpclient.Exists(uri.LocalPath & Path.GetFileName(UploadPath)) Then
          Try
            sftpclient.DeleteFile(uri.LocalPath & Path.GetFileName(UploadPath))
          Catch rexc As Exception

          End Try

        End If
        sftpclient.UploadFile(stream, uri.LocalPath & Path.GetFileName(UploadPath))
      End Using
      checkStatusBar(stbar, MitStatusbar)
      writeLog("Upload vollständig", "Fehlerfrei", "SFTP_Upload", "Quelldatei: " & UploadPath & " (Size: " & fs.Length & " Bytes)" & " - Zieldatei: " & uri.AbsoluteUri & Path.GetFileName(UploadPath), False)
      Return UploadResult.OK
    Catch sex As Net.Sockets.SocketException
      ' With AutoBest each catch block raises two notifications per failure, one before and one
      ' after logging.
      If AutoBest Then
        createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein Fehler aufgetreten. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
      End If
      writeLog("Server Fehler", "SocketException", "SFTP_Upload", "SocketException beim Upload." & vbNewLine & sex.Message)
      checkStatusBar(stbar, MitStatusbar)
      If AutoBest Then
        createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein fehlr aufgetreten. Die Internetverbindung wurde unterbrochen. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
      End If
      Return UploadResult.IOException
    Catch ex As Exception
      If AutoBest Then
        createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein unbekannter Fehler aufgetreten. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
      End If
      writeLog("Unbekannter Uploadfehler", "Exception", "SFTP_Upload", "Exception beim Upload." & vbNewLine & ex.Message)
      checkStatusBar(stbar, MitStatusbar)
      If AutoBest Then
        createPushInfo("Beim automatischen Senden der Bestellung am Server ist ein fehlr aufgetreten. Die Internetverbindung wurde unterbrochen. Bitte prüfen Sie ob die Bestellung beim Lieferanten angekommen ist.", "ACHTUNG - Bestellproblem", True)
      End If
      Return UploadResult.IOException
    End Try
  End Function

  ''' <summary>
  ''' Uploadet zur SFTP
  ''' </summary>
  <ComVisible(True)>
  Public Function SFTP_Upload(UploadPath As String, Optional MitStatusbar As Boolean = False, Optional AutoBest As Boolean = False) As UploadResult
    Dim uri As New Uri(getURL)

    Dim fs As New System.IO.FileInfo(UploadPath)

    ' The client lives only for this one upload: the Using block disposes it when the core
    ' overload returns.
    Using sftpClient As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
      Return SFTP_Upload(UploadPath, MitStatusbar, AutoBest, sftpClient)
    End Using
  End Function

  ''' <summary>
  ''' Schließt den Stream
  ''' </summary>
  ''' <param name="repStream">Der Datenstream der Connection, welcher geschlossen werden soll</param>
  Private Sub closeRepStream(ByRef repStream As Stream)
    ' Null-tolerant close used on error paths; a failing Close is logged rather than thrown, so it
    ' cannot replace the exception being handled.
    Try
      If repStream IsNot Nothing Then
        repStream.Close()
      End If
    Catch ex As Exception
      writeLog("Fehler Schließen der Verbindung", "Exception", "closeRepStream", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Prüft, ob ein aus dem Downloadordner zusammengesetzter Pfad innerhalb dieses Ordners bleibt
  ''' </summary>
  Private Function IsWithinFolder(DownloadPath As String, filePath As String) As Boolean
    ' Keeps local writes inside the download folder. Appending "_" before GetDirectoryName makes a
    ' path with trailing separator resolve to the folder itself: C:\Down\ becomes C:\Down\_ and
    ' yields C:\Down, while C:\Down without separator yields C:\, so callers must pass folders
    ' ending in a separator. The candidate must start with that root (case-insensitive) and be
    ' longer, e.g. C:\Down\..\x.txt resolves to C:\x.txt and is rejected. Any path error gives
    ' False.
    Try
      Dim root As String = Path.GetDirectoryName(Path.GetFullPath(DownloadPath & "_"))
      If Not root.EndsWith(Path.DirectorySeparatorChar.ToString) Then
        root &= Path.DirectorySeparatorChar
      End If
      Dim full As String = Path.GetFullPath(filePath)
      Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso full.Length > root.Length
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Closes without rethrowing so cleanup inside catch blocks cannot raise a second exception;
  ''' Nothing is ignored.
  ''' </summary>
  Private Sub closeFileStream(ByVal fs As FileStream)
    Try
      If fs IsNot Nothing Then
        fs.Close()
      End If
    Catch ex As Exception

    End Try
  End Sub

  Private Sub checkStatusBar(stBar As Statusbar, mitStatusbar As Boolean)
    Try
      ' Disposes the status bar only when one was requested and is still visible. Setting stBar to
      ' Nothing clears only this ByVal copy, the caller keeps its reference; a missing bar with
      ' mitStatusbar True throws here and is swallowed.
      If mitStatusbar AndAlso stBar.Visible Then
        stBar.Dispose()
        stBar = Nothing
      End If
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Wir versuchen vom FTP eine beliebige Datei herunter zu laden
  ''' </summary>
	''' <param name="DownloadPath">Der LOKALE Pfad welcher in einem vb-Ordner abgelegt wird</param>
	''' <param name="Dateiname">Die Datei, welche heruntergeladen wird, inkl. Verzeichnis (relativ, also /FolderName/Dateiname.txt)</param>
	''' <param name="MitStatusbar">Statusbar wird aufgerufen. Bei Nur-Programm-Start nicht aufrufen = False, bei mehr als einer Datei oder im Start-Up-Bereich</param>
	''' <param name="loeschen">Hiermit wird nach dem Download die Datei vergirftedenft auch gleichzeitig von Downloadort gelöscht. Ansonsten einfach Nothing = False.</param>
	''' <param name="VerbindungHalten">Hält den Poolconect offen</param>
  <ComVisible(True)>
  Public Function ftpDownload(DownloadPath As String, Dateiname As String, Optional MitStatusbar As Boolean = False, Optional loeschen As Boolean = False, Optional VerbindungHalten As Boolean = False, Optional ByVal forceBinaryMode As Boolean = True) As BaseResult
    Dim stbar As Statusbar = Nothing

    ' SFTP takes over before any local checks, so VerbindungHalten and forceBinaryMode only matter
    ' for FTP.
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_Download(DownloadPath, Dateiname, MitStatusbar, loeschen)
    End If

    Dim uri As New Uri(getURL)

    writeLog("Download wird gestartet", "Fehlerfrei", "ftpDownload", String.Format("Quelldatei: {0}{1} - Zieldatei: {2}{3}", uri.ToString, Dateiname, DownloadPath, Dateiname), False, True)
    ' Creates the download folder if missing; a failure is swallowed and the existence test below
    ' then returns FAIL.
    Try
      If Not IO.Directory.Exists(DownloadPath) Then
        writeLog("Downloadordner nicht vorhanden.", "Fehler", "ftpDownload", "Downloadordner nicht vorhanden. Wird versucht anzulegen", True)
        IO.Directory.CreateDirectory(DownloadPath)
        writeLog("Downloadordner nicht vorhanden.", "Fehler", "ftpDownload", "Downloadordner nicht vorhanden. Konnte nicht angelegt werden.", True)
      End If
    Catch ex As Exception
    End Try
    If Not IO.Directory.Exists(DownloadPath) Then Return BaseResult.FAIL

    ' Rejects names that would land outside DownloadPath, checked on the same %23-stripped name
    ' the file is saved under.
    If Not IsWithinFolder(DownloadPath, DownloadPath & Dateiname.Replace("%23", "")) Then
      writeLog("Ungültiger Dateiname", "Fehler", "ftpDownload", "Der Dateiname " & Dateiname & " verweist außerhalb des Downloadordners", True)
      Return BaseResult.FAIL
    End If

    'Wenn Datei bereits vorhanden ist
    If File.Exists(DownloadPath & Dateiname) Then
      'Mehrfachdownload der gleichen Datei wird verweigert...
      writeLog("Datei ist auf dem Rechner schon vorhanden.", "Fehler", "ftpDownload", "Die Datei ist auf dem Rechner schon vorhanden", True)
      ' This refusal tests the name with %23 still in it; ReceiveDirectory and
      ' ftpDownloadSpecified delete a local copy under that same name first so they are not
      ' refused here.
      Return BaseResult.FAIL
    End If

    webPer.AddPermission(NetworkAccess.Connect, ftpURL)

    'Statusbar - Wird nur verwendet, wenn mitStatusBar = True ist.
    If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
      stbar = New Statusbar("Datei: " & Dateiname)
      stbar.cmd_CancelUpload.Visible = False
      stbar.ShowThreaded()
    End If

    Try
      If uri.Scheme = System.Uri.UriSchemeFtp Then
        ' The remote name is appended to the base URL unchanged, so a '#' must already arrive as
        ' %23 (as ftpDownloadSpecified sends it) or Uri would read the rest as a fragment; the
        ' local copy drops the "%23", e.g. remote a%23b.txt is saved as ab.txt.
        ftpDown = WebRequest.Create(uri.ToString & Dateiname)
        ftpDown.Credentials = New NetworkCredential(getUsername, getPass)
        ftpDown.KeepAlive = VerbindungHalten
        ftpDown.UsePassive = True
        ftpDown.Proxy = Nothing
        ftpDown.ReadWriteTimeout = 30 * 1000
        ftpDown.Timeout = 20 * 1000

        'forceBinaryMode bedeutet immer binary Vorrang beim Download
        If UCase(uri.ToString).Contains("LIBRI") And Not forceBinaryMode Then
          ftpDown.UseBinary = False
        Else
          ftpDown.UseBinary = True
        End If
        ftpDown.Method = "RETR"

        Dim fileSize As Long
        Try
          fileSize = getFTPSize(uri.ToString & Dateiname, getUsername, getPass, VerbindungHalten)
        Catch ex As Exception
          fileSize = 0
        End Try
        If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
          stbar.MaxValue = fileSize
        End If

        Using ftpRes As FtpWebResponse = ftpDown.GetResponse
          Using repStream As Stream = ftpRes.GetResponseStream
            Using saveStream As New FileStream(DownloadPath & Dateiname.Replace("%23", ""), FileMode.Create)
              ' 2 KiB chunks copied until Read returns 0; the zero-length write on the last pass
              ' changes nothing.
              Dim bLength As Int32 = 2048
              Dim bbytes(bLength - 1) As Byte
              Dim nBytes As Int32 = 0
              Do
                nBytes = repStream.Read(bbytes, 0, bbytes.Length)
                saveStream.Write(bbytes, 0, nBytes)
                If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
                  stbar.CurrentValue = stbar.CurrentValue + nBytes
                End If
              Loop Until nBytes = 0

              saveStream.Flush()
              saveStream.Close()
            End Using
            repStream.Close()
          End Using
          ftpRes.Close()
          If File.Exists(DownloadPath & Dateiname.Replace("%23", "")) Then
            writeLog("Download abgeschlossen", "Fehlerfrei", "ftpDownload", "Quelldatei: " & ftpDown.RequestUri.ToString & " - Zieldatei: " & DownloadPath & Dateiname.Replace("%23", ""), False)
          Else
            writeLog("Download abgeschlossen aber Datei lokal nicht da", "Fehlerfrei", "ftpDownload", "Quelldatei: " & ftpDown.RequestUri.ToString & " - Zieldatei: " & DownloadPath & Dateiname.Replace("%23", ""), False)
          End If

          'Hier müssen wir unbedingt dafür sorgen, dass wir sicherstellen können, dass die Datei downgeloaded ist, bevor wir sie aus dem
          'IFtp mit dem Befehl DELETE löschen lassen.
          If loeschen Then
            If File.Exists(DownloadPath & Dateiname.Replace("%23", "")) Then

              ' When DELE fails, a second size query decides: a remote size above 0 means the file
              ' is still there, so the local copy is removed and FAIL returned, keeping one file
              ' from existing both locally and remotely. A size of 0, which getFTPSize also
              ' reports on errors, is taken as deleted and the download counts as OK.
              If Not ftpLoeschen(getURL() & Dateiname, VerbindungHalten) Then
                Try
                  If getFTPSize(getURL() & Dateiname, getUsername(), getPass(), VerbindungHalten) > 0 Then
                    writeLog("Löschen Fehler", "keine", "ftpDownload", "Heruntergeladene Datei konnte nicht gelöscht werden. Lokale Datei wird gelöscht.", True)
                    File.Delete(DownloadPath & Dateiname.Replace("%23", ""))
                    Return BaseResult.FAIL
                  End If
                Catch ex As Exception
                  writeLog("Löschen Fehler", "keine", "ftpDownload", "Unbekannter Fehler beim Löschen der heruntergeladenen Datei vom Server. Unklar ob Datei auf Server noch existiert. " & ex.Message, True)
                End Try
              End If
            End If
          End If
          checkStatusBar(stbar, MitStatusbar)
          Return BaseResult.OK
        End Using

      Else
        'Error im URI
        writeLog("URL-Schema fehlerhaft", "Ausnahme", "ftpDownload", "Feherhafte URL: " & uri.ToString, True)
        Return BaseResult.FAIL
      End If
    Catch wex As WebException
      If CType(wex.Response, FtpWebResponse)?.StatusCode = System.Net.FtpStatusCode.NotLoggedIn Then
        clsPushNotification.showPushInfo("Anmeldung am FTP Server fehlgeschlagen. Bitte Zugangsdaten überprüfen!", 10)
      End If
      Dim FTPStatusCode As String = Convert.ToString(If(CType(wex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(wex.Response, FtpWebResponse)?.StatusDescription
      checkStatusBar(stbar, MitStatusbar)

      ' One retry in ASCII mode: the recursive call passes forceBinaryMode False, so it cannot
      ' recurse again, and its result is returned as is.
      If FTPStatusCode = "500" And forceBinaryMode Then
        Return ftpDownload(DownloadPath, Dateiname, MitStatusbar, loeschen, VerbindungHalten, False)
      End If
      writeLog("Fehler beim Download von Datei " & Dateiname, "WebException", "ftpDownload", FTPStatusDescription & " - " & FTPStatusCode, True)
      If FTPStatusCode.Contains("150") Then
        Return BaseResult.OK
      Else
        Return BaseResult.FAIL
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      checkStatusBar(stbar, MitStatusbar)
      writeLog("Fehler beim Download von Datei " & Dateiname, "IOException", "ftpDownload", msg)
      Return BaseResult.FAIL
    Catch ex As Exception
      checkStatusBar(stbar, MitStatusbar)
      writeLog("Fehler beim Download von Datei " & Dateiname, "Exception", "ftpDownload", ex.Message)
      Return BaseResult.FAIL
    End Try
  End Function

  ''' <summary>
  ''' Saves under DownloadPath with only the file-name part of Dateiname, e.g. /in/a.txt becomes
  ''' DownloadPath\a.txt, and reads the remote file from the base folder under that same name; an
  ''' existing local file is overwritten. If the remote file does not exist nothing is written and
  ''' OK is still returned. With loeschen the remote file is deleted right after the download. The
  ''' caller's client is connected here if needed and not disconnected.
  ''' </summary>
  Public Function SFTP_Download(DownloadPath As String, Dateiname As String, MitStatusbar As Boolean, loeschen As Boolean, ByRef sftpClient As SftpClient) As BaseResult
    Dim stbar As Statusbar = Nothing

    Dim uri As New Uri(getURL)
    writeLog("Download wird gestartet", "Fehlerfrei", "SFTP_Download", String.Format("Quelldatei: {0}{1} - Zieldatei: {2}{3}", uri.ToString, Dateiname, DownloadPath, Dateiname), False, True)
    Dim filePathname As String = IO.Path.Combine(DownloadPath, IO.Path.GetFileName(Dateiname))

    If sftpClient Is Nothing Then
      Return BaseResult.FAIL
    End If
    'Statusbar - Wird nur verwendet, wenn mitStatusBar = True ist.
    If MitStatusbar And Not TypeName(stbar).Equals(String.Empty) Then
      stbar = New Statusbar("Datei: " & Dateiname)
      stbar.cmd_CancelUpload.Visible = checkUploadFileIsArchive(Dateiname)
      stbar.ShowThreaded()
    End If

    ' A failed connect closes any status bar already shown and returns FAIL.
    If Not SFTP_Connect(sftpClient) Then
      checkStatusBar(stbar, MitStatusbar)
      Return BaseResult.FAIL
    End If

    Dim fstream As FileStream = Nothing
    Try
      If sftpClient.Exists(uri.LocalPath & Path.GetFileName(Dateiname)) Then
        fstream = IO.File.Create(filePathname)

        sftpClient.DownloadFile(uri.LocalPath & Path.GetFileName(Dateiname), fstream)
        If loeschen Then
          sftpClient.Delete(uri.LocalPath & Path.GetFileName(Dateiname))
        End If
      End If
      checkStatusBar(stbar, MitStatusbar)
      writeLog("Download vollständig", "Fehlerfrei", "SFTP_Download", "Quelldatei: " & Dateiname & " - Zieldatei: " & DownloadPath, False)
      Return BaseResult.OK
    Catch sex As Net.Sockets.SocketException
      writeLog("Server Fehler", "SocketException", "SFTP_Download", "SocketException beim Download." & vbNewLine & sex.Message)
      checkStatusBar(stbar, MitStatusbar)
      Return BaseResult.FAIL
    Catch ex As Exception
      writeLog("Unbekannter Uploadfehler", "Exception", "SFTP_Download", "Exception beim Download." & vbNewLine & ex.Message)
      checkStatusBar(stbar, MitStatusbar)
      Return BaseResult.FAIL
    Finally
      ' Closes the local file on every path, including the early OK when nothing was downloaded.
      closeFileStream(fstream)
    End Try
  End Function

  <ComVisible(True)>
  Public Function SFTP_Download(DownloadPath As String, Dateiname As String, Optional MitStatusbar As Boolean = False, Optional loeschen As Boolean = False) As BaseResult
    'Bei SFTP runterladen
    Dim uri As New Uri(getURL)

    ' Own client per call, disposed by the Using block when the core overload returns.
    Using sftpClient As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
      Return SFTP_Download(DownloadPath, Dateiname, MitStatusbar, loeschen, sftpClient)
    End Using
  End Function

  ''' <summary>
  ''' ftpDownload hier für mehrere Dateien hintereinander zum Schluss Liste aller Dateien, diese werden runter geladen dann zurück geladen
  ''' </summary>
  ''' <param name="DownloadPath">Verzeichnisziel lokal</param>
  ''' <param name="Loeschen">löscht alle Dateien auf Anbieter-FTP</param>
  ''' <param name="VerbindungHalten">Pool Connect aktiv</param>
  ''' <param name="ELSDoppeln">Für die ELS-Doppelauslieferungs-Adresse: zftp.novabook.de</param>
  <ComVisible(True)>
  Public Function ReceiveDirectory(DownloadPath As String, Optional Loeschen As Boolean = False, Optional VerbindungHalten As Boolean = False, Optional ELSDoppeln As Boolean = False) As BaseResult
    ' SFTP is delegated with "*", which SFTP_DownloadSpecified treats as match-all.
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_DownloadSpecified(DownloadPath, "*", Loeschen)
    End If

    Dim ftpRes As FtpWebResponse
    Dim dwnStream As StreamReader = Nothing
    Dim URL As New Uri(getURL)

    webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
    Try
      If URL.Scheme = Uri.UriSchemeFtp Then
        ftpList = WebRequest.Create(URL.AbsoluteUri)
        ftpList.Credentials = New NetworkCredential(getUsername, getPass)
        ftpList.KeepAlive = VerbindungHalten
        ftpList.UseBinary = True
        ftpList.Method = "NLST"
        ftpList.UsePassive = True
        ftpList.Proxy = Nothing

        ''Requesting server for List
        ftpRes = ftpList.GetResponse
        dwnStream = New StreamReader(ftpRes.GetResponseStream, objEncoding)

        Dim line As String = dwnStream.ReadLine
        ' Each listed name first has its local copy removed (only inside the folder) because
        ' ftpDownload refuses existing files, then is downloaded without status bar and without
        ' keep-alive. The first FAIL stops the loop and returns FAIL; files already fetched, and
        ' with Loeschen already deleted remotely, stay as they are.
        While line IsNot Nothing
          If IsWithinFolder(DownloadPath, DownloadPath & line) AndAlso File.Exists(DownloadPath & line) Then
            File.Delete(DownloadPath & line)
          End If
          If ftpDownload(DownloadPath, line, , Loeschen, False) = BaseResult.FAIL Then
            dwnStream.Close()
            Return BaseResult.FAIL
          End If
          line = dwnStream.ReadLine
        End While
        ''Close Stream
        dwnStream.Close()
        dwnStream = Nothing
        ftpList = Nothing
        Return BaseResult.OK
      Else
        'Error im URI
        writeLog("Fehler beim Verbinden", "WrongURI", "ReceiveDirectory", "Es handelt sich nicht um eine gültige URL. Download wird abgebrochen", True)

        Return BaseResult.FAIL
      End If
    Catch ex As WebException
      Dim FTPStatusCode As String = Convert.ToString(If(CType(ex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(ex.Response, FtpWebResponse)?.StatusDescription
      ' A status containing "150" counts as OK; other web errors return FAIL, and unlike the other
      ' handlers this path writes no log entry.
      If FTPStatusCode.Contains("150") Then
        Return BaseResult.OK
      Else
        If dwnStream IsNot Nothing Then
          closeRepStream(dwnStream.BaseStream)
        End If
        Return BaseResult.FAIL
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim Verbinden", "IOException", "ReceiveDirectory", msg)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    Catch ex As Exception
      writeLog("Fehler beim Download", "Exception", "ReceiveDirectory", ex.Message)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    End Try
  End Function

  ''' <summary>
  ''' Löscht ALLE Files auf dem Ftp-Server
  ''' </summary>
  ''' <param name="VerbindungHalten">PoolConnect aktiv</param>
  <ComVisible(True)>
  Public Function KillAllFiles(Optional VerbindungHalten As Boolean = False) As BaseResult
    ' Sends DELE for every name in an NLST of the base folder; ftpLoeschen's result is ignored, so
    ' OK only means the listing was read to the end. Names are joined straight to getURL, so the
    ' base URL has to end in a slash.
    Dim ftpRes As FtpWebResponse
    Dim dwnStream As StreamReader = Nothing

    Dim URL As New Uri(getURL)

    webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
    Try
      If URL.Scheme = Uri.UriSchemeFtp Then
        ftpList = WebRequest.Create(URL.AbsoluteUri)
        ftpList.Credentials = New NetworkCredential(getUsername, getPass)
        ftpList.KeepAlive = VerbindungHalten
        ftpList.UseBinary = True
        ftpList.Method = "NLST"
        ftpList.UsePassive = True
        ftpList.Proxy = Nothing

        ''Requesting server for List
        ftpRes = ftpList.GetResponse
        dwnStream = New StreamReader(ftpRes.GetResponseStream, objEncoding)

        Dim line As String = dwnStream.ReadLine
        While line IsNot Nothing
          ftpLoeschen(getURL() & line, VerbindungHalten)
          line = dwnStream.ReadLine
        End While
        ''Close Stream
        dwnStream.Close()
        dwnStream = Nothing
        ftpList = Nothing

        Return BaseResult.OK
      Else
        Return BaseResult.FAIL
      End If
    Catch ex As WebException
      Dim FTPStatusCode As String = Convert.ToString(If(CType(ex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(ex.Response, FtpWebResponse)?.StatusDescription
      If FTPStatusCode.Contains("150") Then
        Return BaseResult.OK
      Else
        writeLog("Fehler beim Verbinden", "WebException", "KillFiles", "Fehlercode: " & FTPStatusCode & " - " & FTPStatusDescription)
        If dwnStream IsNot Nothing Then
          closeRepStream(dwnStream.BaseStream)
        End If
        Return BaseResult.FAIL
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim Verbinden", "IOException", "KillFiles", msg)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    Catch ex As Exception
      writeLog("Fehler beim Download", "Exception", "KillFiles", ex.Message)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    End Try
  End Function

  ''' <summary>
  ''' Lädt alle Dateien, die irgendwie mit einem Suchbegriff im Namen kompatibel sind, herunter
  ''' </summary>
  ''' <param name="DownloadPath">Lokaler Pfad, wo es hin soll.</param>
	''' <param name="suchbegriff">Welcher Suchbegriff mit den Dateien übereinstimmen soll/muss oder enthalten
	'''	soll. Das "*" in Windows Suchen wird hier voraus gesetzt.</param>
	''' <param name="Loeschen">Dateien nach dem Download aus dem Server löschen mit diesem Flag</param>
	''' <param name="VerbindungHalten">Poolconnect auf dem Server offen halten</param>
	''' <param name="eEncoding">Enkodierung für Dateinamen auf dem Server</param>
	''' <returns>Enum Baseresult</returns>
  <ComVisible(True)>
  Public Function ftpDownloadSpecified(DownloadPath As String, suchbegriff As String, Optional Loeschen As Boolean = False, Optional VerbindungHalten As Boolean = False, Optional eEncoding As enum_Encoding = enum_Encoding.UTF7) As BaseResult
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return Me.SFTP_DownloadSpecified(DownloadPath, suchbegriff, Loeschen)
    End If
    Dim ftpRes As FtpWebResponse

    Dim URL As New Uri(getURL)
    ' Removes every "*" from the pattern (Replace starts at 1 without a count limit), leaving a
    ' plain substring test: "*.txt" becomes ".txt", and "*" becomes "", which every name contains.
    Dim search As String = Replace(suchbegriff, "*", "", 1)
    Dim dwnStream As StreamReader = Nothing

		webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
		Try
			If URL.Scheme = Uri.UriSchemeFtp Then
				' Same process-wide NoCacheNoStore default as in ftpUpload.
				FtpWebRequest.DefaultCachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
				ftpList = WebRequest.Create(URL.AbsoluteUri)
				ftpList.Credentials = New NetworkCredential(getUsername, getPass)
				ftpList.KeepAlive = VerbindungHalten
				ftpList.UseBinary = True
				ftpList.Method = "NLST"
				ftpList.UsePassive = True
				ftpList.Proxy = Nothing

				''Requesting server for List
				ftpRes = ftpList.GetResponse
				dwnStream = New StreamReader(ftpRes.GetResponseStream, objEncoding)

				Dim line As String = dwnStream.ReadLine
				While line IsNot Nothing
					' '#' is encoded as %23 before matching and downloading so it survives in the
					' request URL; a pattern containing '#' therefore never matches, since the
					' names now hold %23 instead.
					line = line.Replace("#", "%23")
					If line.Contains(search) Then
						If IsWithinFolder(DownloadPath, DownloadPath & line) AndAlso File.Exists(DownloadPath & line) Then
							File.Delete(DownloadPath & line)
						End If
						' Each match shows its own status bar and passes on Loeschen and
						' VerbindungHalten; the first FAIL aborts the remaining names.
						If ftpDownload(DownloadPath, line, True, Loeschen, VerbindungHalten) = BaseResult.FAIL Then
							dwnStream.Close()
							Return BaseResult.FAIL
						End If
					End If

					line = dwnStream.ReadLine
				End While
				''Close Stream
				dwnStream.Close()
				dwnStream = Nothing
				ftpList = Nothing

				Return BaseResult.OK
			Else
        Return BaseResult.FAIL
      End If
    Catch ex As WebException
      Dim FTPStatusCode As String = Convert.ToString(If(CType(ex.Response, FtpWebResponse)?.StatusCode, System.Net.FtpStatusCode.Undefined))
      Dim FTPStatusDescription As String = CType(ex.Response, FtpWebResponse)?.StatusDescription
      If FTPStatusCode.Contains("150") Then
        Return BaseResult.OK
      Else
        writeLog("Fehler beim Verbinden", "WebException", "ftpDownloadSpecified", "Fehlercode: " & FTPStatusCode & " - " & FTPStatusDescription)
        If dwnStream IsNot Nothing Then
          closeRepStream(dwnStream.BaseStream)
        End If
        Return BaseResult.FAIL
      End If
    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim Verbinden", "IOException", "ftpDownloadSpecified", msg)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    Catch ex As Exception
      writeLog("Fehler beim Download", "Exception", "ftpDownloadSpecified", ex.Message)
      If dwnStream IsNot Nothing Then
        closeRepStream(dwnStream.BaseStream)
      End If
      Return BaseResult.FAIL
    End Try
  End Function

  ''' <summary>
  ''' Ermittelet ein Verzeichnisinhalt als Liste (nur Dateinamen ohne Pfad)
  ''' </summary>
  <ComVisible(True)>
  Public Function SFTP_Verzeichnisliste() As List(Of String)
    ' Lists the base folder over a fresh SFTP connection and returns every entry name except "."
    ' and "..", subfolders included. A failed connect or listing returns what was gathered so far,
    ' often an empty list.
    Dim uri As New Uri(getURL)
    Dim files As New List(Of String)
    Using sftpClient As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
      If Not SFTP_Connect(sftpClient) Then
        Return files
      End If
      Try
        Dim entries As List(Of SftpFile) = sftpClient.ListDirectory(uri.LocalPath).ToList

        Dim gefilterteList As New List(Of SftpFile)
        For Each f As SftpFile In entries
          If Not f.Name = "." And Not f.Name = ".." Then
            files.Add(f.Name)
          End If

        Next
        writeLog("SFTP_Verzeichnisliste vollständig", "Fehlerfrei", "SFTP_Verzeichnisliste", String.Format("Anzahl heruntergeladener Dateien {0}/{1}", gefilterteList.Count.ToString, entries.Count.ToString), False)
      Catch sex As Net.Sockets.SocketException
        writeLog("Server Fehler", "SocketException", "SFTP_Verzeichnisliste", "SocketException beim Download." & vbNewLine & sex.Message)
      Catch ex As Exception
        writeLog("Unbekannter Uploadfehler", "Exception", "SFTP_Verzeichnisliste", "Exception beim Download." & vbNewLine & ex.Message)
      End Try
      Return files
    End Using
  End Function

  ''' <summary>
  ''' Lädt alle Dateien, die irgendwie mit einem Suchbegriff im Namen kompatibel sind, herunter
  ''' </summary>
  ''' <param name="DownloadPath">Lokaler Pfad, wo es hin soll.</param>
	''' <param name="suchbegriff">Welcher Suchbegriff mit den Dateien übereinstimmen soll/muss oder enthalten
	'''	soll. Das "*" in Windows Suchen wird hier voraus gesetzt.</param>
	''' <param name="Loeschen">Dateien nach dem Download aus dem Server löschen mit diesem Flag</param>
  <ComVisible(True)>
  Public Function SFTP_DownloadSpecified(DownloadPath As String, Optional suchbegriff As String = "", Optional Loeschen As Boolean = False) As BaseResult
    'BEI SFTP mehrere runterladen
    Dim uri As New Uri(getURL)

    ' One client and connection serve the listing and every download, passed on to the core
    ' SFTP_Download. Unlike ftpDownloadSpecified, asterisks are not stripped: only an empty
    ' pattern or exactly "*" matches all, and "*.txt" matches only names literally containing
    ' "*.txt". Per-file failures are counted, not fatal, and OK is returned once the loop ends.
    Using sftpClient As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
      If Not SFTP_Connect(sftpClient) Then
        Return BaseResult.FAIL
      End If
      Try
        Dim files As List(Of SftpFile) = sftpClient.ListDirectory(uri.LocalPath).ToList
        Dim gefilterteList As New List(Of SftpFile)
        For Each f As SftpFile In files
          If Not f.Name = "." And Not f.Name = ".." Then
            If f.Name.Contains(suchbegriff) Or suchbegriff = "" Or suchbegriff = "*" Then
              If SFTP_Download(DownloadPath, f.Name, True, Loeschen, sftpClient) = BaseResult.OK Then
                gefilterteList.Add(f)
              End If
            End If
          End If
        Next
        ' Logs downloaded against listed entries; the listed count includes "." and "..".
        writeLog("DownloadSpeified vollständig", "Fehlerfrei", "SFTP_DownloadSpecified", String.Format("Anzahl heruntergeladener Dateien {0}/{1}", gefilterteList.Count.ToString, files.Count.ToString), False)
        Return BaseResult.OK
      Catch sex As Net.Sockets.SocketException
        writeLog("Server Fehler", "SocketException", "SFTP_DownloadSpecified", "SocketException beim Download." & vbNewLine & sex.Message)
        Return BaseResult.FAIL
      Catch ex As Exception
        writeLog("Unbekannter Uploadfehler", "Exception", "SFTP_DownloadSpecified", "Exception beim Download." & vbNewLine & ex.Message)
        Return BaseResult.FAIL
      End Try
    End Using

  End Function

	''' <summary>
	''' Wird für versand benötigt, um unnötige Dateien wieder zu löschen, z.B. Dateien pro Libra-Bestellung einer MDB,
	''' die nicht geleifert worden sind, werden anschließend wieder aus dem Server gelöscht
	''' </summary>
	''' <param name="URL">Die URL der zu löschenden Datei</param>
	''' <param name="VerbindungHalten">Ein Versuch einen Connectionpool offen zu halten, funktioniert nicht mit Anonymous oder großen Downloads</param>
	<ComVisible(True)>
  Public Function ftpLoeschen(URL As String, Optional VerbindungHalten As Boolean = False) As Boolean
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return CBool(SFTP_Loeschen(URL))
    End If

    Dim ftpRes As FtpWebResponse
    Dim uri As New Uri(getURL)
    webPer.AddPermission(NetworkAccess.Connect, URL)
    Err.Clear()
    writeLog("Löschen wird gestartet", "Fehlerfrei", "ftpLoeschen", String.Format("Zu löschende Datei: {0}", URL), False, True)
    Try
      If uri.Scheme = System.Uri.UriSchemeFtp Then
        ftpClr = WebRequest.Create(URL)
        ftpClr.KeepAlive = VerbindungHalten
        ftpClr.Credentials = New NetworkCredential(getUsername, getPass)
        ftpClr.Method = "DELE"
        ftpClr.UsePassive = True
        ftpClr.Proxy = Nothing
        ftpRes = ftpClr.GetResponse

        'I got an System.ObjectDisposedException (here: Response destroyed) - I will try to catch this
        If Err.Number Then
          writeLog("Fehler beim löschen", "Ausnahme", "ftpLoeschen", Err.Description)
          Return False
        End If
        ftpRes.Close()
        ' A successful delete resets the shared retry counter.
        DeleteFailCounter = 0
        writeLog("Löschen erfolgreich", "Fehlerfrei", "ftpLoeschen", String.Format("gelöschte Datei: {0}", URL), False, True)
        Return True
      Else
        'Error im URI
        writeLog("URL-Schema fehlerhaft", "Ausnahme", "ftpDownload", "Feherhafte URL: " & uri.ToString, True)

        Return False
      End If
    Catch ex As WebException
      Dim FTPStatusCode As String = ""
      Dim FTPStatusDescription As String = ""
      If Not ex.Response Is Nothing Then
        FTPStatusCode = Convert.ToString(CType(ex.Response, FtpWebResponse).StatusCode)
        FTPStatusDescription = CType(ex.Response, FtpWebResponse).StatusDescription
      Else
        FTPStatusCode = ex.Message
        FTPStatusDescription = ex.Message
      End If
      writeLog("Fehler beim Löschen der RemoteFile", "WebException", "ftpLoeschen", "Fehlercode: " & FTPStatusCode & " - " & FTPStatusDescription)
      ' A status text containing "500" or "450" triggers a recursive retry while DeleteFailCounter
      ' stays below 5. The counter is an instance field, so a run of failures allows five DELE
      ' attempts in all: counts 1 to 4 retry, 5 gives up and resets to 0. Success at any depth
      ' resets it to 0; other errors return False at once.
      If FTPStatusCode.Contains("500") Or FTPStatusCode.Contains("450") Then   'Fehler um Datei zu löschen wenn zu groß...
        DeleteFailCounter += 1
        If DeleteFailCounter < 5 Then
          If ftpLoeschen(URL, VerbindungHalten) Then
            DeleteFailCounter = 0
            Return True
          Else
            Return False
          End If
        Else
          DeleteFailCounter = 0
          Return False
        End If
      Else
        Return False
      End If
    Catch ex As Exception
      writeLog("Fehler beim löschen", "Exception", "ftpLoeschen", ex.Message)
      Return False
    End Try
  End Function

  Public Function SFTP_Loeschen(URL As String, sftpClient As SftpClient) As BaseResult

    If Not URL.Contains("sftp://") Then URL = "sftp://" & URL
    Dim uri As New Uri(URL)

    If sftpClient Is Nothing Then
      Return BaseResult.FAIL
    End If

    Using sftpLokal As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)

      If Not SFTP_Connect(sftpLokal) Then
        Return BaseResult.FAIL
      End If
      Try
        sftpLokal.DeleteFile(uri.LocalPath)

        writeLog("Loeschen vollständig", "Fehlerfrei", "SFTP_Loeschen", "Quelldatei: " & URL, False)
        Return BaseResult.OK
      Catch sex As Net.Sockets.SocketException
        writeLog("Server Fehler", "SocketException", "SFTP_Loeschen", "SocketException beim Löschen." & vbNewLine & sex.Message)
        Return BaseResult.FAIL
      Catch ex As Exception
        writeLog("Unbekannter Uploadfehler", "Exception", "SFTP_Loeschen", "Exception beim Löschen." & vbNewLine & ex.Message)
        Return BaseResult.FAIL
      End Try
    End Using
  End Function

  <ComVisible(True)>
  Public Function SFTP_Loeschen(URL As String) As BaseResult
    ' Creates a client for the configured host only to satisfy the core overload; the URL argument
    ' still decides which host is contacted.
    Dim uri As New Uri(getURL)

    Using sftpClient As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
      Return SFTP_Loeschen(URL, sftpClient)
    End Using
  End Function


  <ComVisible(True)>
  Public Function zipDatei(Filepath As String, CustomerName As String) As Short
    ' Reads the whole file into one byte array and writes it gzip-compressed to a new file in the
    ' current working directory, so the size is bounded by memory and Int32. The name is a fixed
    ' prefix, CustomerName cut to the source file name's length minus four, the date as yyyyMMdd
    ' and ".7z", e.g. source dump.mdb keeps four characters of CustomerName. Returns -1, VB's
    ' True, on success and 0 after logging any failure.
    Dim Fine As System.IO.FileStream = Nothing
    Try

      Dim fs As New System.IO.FileInfo(Filepath)

      Fine = IO.File.OpenRead(Filepath)

      ' ToShortDateString follows the current culture; splitting on "." and reversing the parts
      ' turns dd.MM.yyyy into yyyyMMdd. A culture with another separator gives fewer than three
      ' parts, Temp(2) throws and the method returns 0.
      Dim datestamp As String = System.DateTime.Today.ToShortDateString
      Dim Temp() As String = datestamp.Split("."c)
      datestamp = Temp(2) & Temp(1) & Temp(0)

      ' A source name shorter than four characters gives Left a negative length, which throws and
      ' also ends in 0.
      Dim Fout As System.IO.FileStream = IO.File.Create("LiBraS" & Left(CustomerName, fs.Name.Length - 4) & datestamp & ".7z") 'hier statt CustomerName datestamp und DumpName

      Dim Buffer(CInt(Fine.Length) - 1) As Byte
      Fine.Read(Buffer, 0, Buffer.Length)

      Using gsStream As New System.IO.Compression.GZipStream(Fout, System.IO.Compression.CompressionMode.Compress)

        gsStream.Write(Buffer, 0, Buffer.Length)

      End Using

      Fine.Close()
      Fout.Close()

      Return -1

    Catch ex As IOException
      writeLog("Fehler beim packen", "IOException", "unzipDatei", ex.Message)
      Return 0
    Catch ex As Exception
      writeLog("Fehler beim packen", "Exception", "unzipDatei", ex.Message)
      Return 0
    Finally
      closeFileStream(Fine)
    End Try
  End Function

  <ComVisible(True)>
  Public Function unzipDatei(FilePath As String) As Short
    ' Decompresses a gzip file in 4097-byte steps (the array bound 4096 gives 4097 elements) into
    ' the current working directory, named after the source with its last four characters replaced
    ' by ".bak", e.g. backup.zip gives backup.bak. Disposing the GZipStream also closes the input,
    ' since leaveOpen is False. Returns -1 on success and 0 after logging a failure.
    Try

      Dim fs As New System.IO.FileInfo(FilePath)

      Dim Fin As System.IO.FileStream = IO.File.OpenRead(FilePath)
      Dim Fout As System.IO.FileStream = IO.File.Create(Left(fs.Name, fs.Name.Length - 4) & ".bak")

      Dim BufferRead(4096) As Byte

      Dim BufferReadLength As Integer

      Using gzStream As New System.IO.Compression.GZipStream(Fin, System.IO.Compression.CompressionMode.Decompress, False)

        BufferReadLength = gzStream.Read(BufferRead, 0, BufferRead.Length)
        While BufferReadLength > 0
          Fout.Write(BufferRead, 0, BufferReadLength)
          BufferReadLength = gzStream.Read(BufferRead, 0, BufferRead.Length)
        End While

      End Using
      Fin.Close()
      Fout.Close()

      Return -1

    Catch ex As IOException
      Dim msg As String = ex.Message
      writeLog("Fehler beim entpacken", "IOException", "unzipDatei", msg)
      Return 0
    Catch ex As Exception
      writeLog("Fehler beim entpacken", "Exception", "unzipDatei", ex.Message)
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Eine Datei kann umbenannt werden
  ''' </summary>
  ''' <param name="OldFileName">Alter Name</param>
  ''' <param name="NewFileName">Neuer Name</param>
  <ComVisible(True)>
  Public Function Rename(OldFileName As String, NewFileName As String) As Boolean
    If Me.FTP_ProtokollTyp = ProtokollType.sftp Then
      Return CBool(SFTP_Rename(OldFileName, NewFileName))
    End If

    ' The old name is appended to the base URL and RenameTo carries the new name. True is returned
    ' whenever no exception occurs, including when the scheme is not ftp and no request is sent.
    Dim URL As New Uri(getURL & OldFileName)
    webPer.AddPermission(NetworkAccess.Connect, URL.AbsoluteUri)
    Try
      If URL.Scheme = Uri.UriSchemeFtp Then
        ftpRename = WebRequest.Create(URL)
        ftpRename.Method = "RENAME"
        ftpRename.Credentials = New NetworkCredential(getUsername, getPass)
        ftpRename.RenameTo = NewFileName
        ftpRename.UsePassive = True
        ftpRename.Proxy = Nothing
        Dim ftpRes As FtpWebResponse = ftpRename.GetResponse
        ftpRes.Close()
      End If
    Catch ex As Exception

      writeLog("Fehler beim umbenennen", "Exception", "Rename", ex.Message)
      Return False

    End Try

    Return True

  End Function

  ''' <summary>
  ''' Maps a URL to an SSH port: Nothing, no explicit port (Uri reports -1 for a scheme it has no
  ''' default for, such as sftp) and the FTP ports 20 and 21 all give 22; any other port is used as
  ''' is, e.g. :2222 gives 2222. A host entered with an FTP port still reaches the SSH service this
  ''' way.
  ''' </summary>
  Public Function UriGetSshPort(u As Uri) As Integer
    If u Is Nothing Then Return SSH_DefaultPort
    If u.Port < 0 Then Return SSH_DefaultPort

    If u.Port = 20 Or u.Port = 21 Then Return SSH_DefaultPort

    Return u.Port
  End Function

  ''' <summary>
  ''' Renames inside the configured base folder, deleting an existing file of the new name first so
  ''' the name is free. If the base folder itself does not exist nothing is renamed and OK is still
  ''' returned.
  ''' </summary>
  Public Function SFTP_Rename(OldFileName As String, NewFileName As String) As BaseResult
    Dim uri As New Uri(getURL)
    Try

      Using sftpClient As New SftpClient(uri.Host, UriGetSshPort(uri), getUsername, getPass)
        If Not SFTP_Connect(sftpClient) Then
          Return BaseResult.FAIL
        End If
        Try

          If sftpClient.Exists(uri.LocalPath) Then
            If sftpClient.Exists(uri.LocalPath & NewFileName) Then
              sftpClient.Delete(uri.LocalPath & NewFileName)
            End If
            sftpClient.RenameFile(uri.LocalPath & OldFileName, uri.LocalPath & NewFileName)
          End If
          writeLog("Rename vollständig", "Fehlerfrei", "SFTP_Rename", "Quelldatei: " & uri.AbsolutePath & OldFileName & " - Zieldatei: " & uri.AbsolutePath & NewFileName, False)
          Return BaseResult.OK
        Catch sex As Net.Sockets.SocketException
          writeLog("Server Fehler", "SocketException", "SFTP_Rename", "SocketException beim Rename." & vbNewLine & sex.Message)
          Return BaseResult.FAIL
        Catch ex As Exception
          writeLog("Unbekannter Rename-Fehler", "Exception", "SFTP_Rename", "Exception beim GetFileRenameSize." & vbNewLine & ex.Message)
          Return BaseResult.FAIL
        End Try
      End Using
    Catch ex As Exception
      Return BaseResult.FAIL
    End Try
  End Function

#End Region

#Region "--Connection --> Propertys/Attributes "

  <ComVisible(True)>
  Public Function Username(usr As String) As Boolean
    ' Username, Password and Hostname are the COM entry points for the setters below and return
    ' their result.
    Return setUserName(usr)
  End Function

  Public Function setUserName(usr As String)
    ' An empty name shows a message box and is rejected, keeping the previous value. setUserName
    ' declares no return type and so returns Object, which Username converts to Boolean.
    If usr = String.Empty Then
      MsgBox("Benutzername nicht versorgt!", , "Fehler")
      Return False
    Else
      usrName = usr
      Return True
    End If
  End Function

  <ComVisible(True)>
  Public Function Password(pass As String) As Boolean
    Return SetPassword(pass)
  End Function

  ''' <summary>
  ''' Same rule as setUserName: an empty password is rejected with a message box and the old one is
  ''' kept.
  ''' </summary>
  Public Function SetPassword(pass As String) As Boolean
    If pass = String.Empty Then
      MsgBox("Passwort nicht versorgt!", , "Fehler")
      Return False
    Else
      passwd = pass
      Return True
    End If
  End Function

  <ComVisible(True)>
  Public Function setSpeicherOrt(SpeicherOrt As String) As Boolean
    If SpeicherOrt = String.Empty Then
      MsgBox("Speicherort nicht versorgt!", , "Fehler")
      Return False
    Else
      saveDir = SpeicherOrt
      Return True
    End If
  End Function

  <ComVisible(True)>
  Public Function setLocalDir(LocalDir As String) As Boolean
    If LocalDir = String.Empty Then
      MsgBox("Lokales Verzeichnis nicht versorgt!", , "Fehler")
      Return False
    Else
      lokalOrt = LocalDir
      Return True
    End If
  End Function

  <ComVisible(True)>
  Public Function Hostname(host As String) As Boolean
    Return SetHostname(host)
  End Function

  ''' <summary>
  ''' The stored URL is the checkURL form, and checkURL also sets FTP_ProtokollTyp, so this call
  ''' decides whether later operations use FTP or SFTP until another checkURL call, e.g. from
  ''' getFTPSize, changes it.
  ''' </summary>
  Public Function SetHostname(host As String) As Boolean
    If host = String.Empty Then
      MsgBox("URL nicht versorgt!", , "Fehler")
      Return False
    Else
      ftpURL = checkURL(host)
      Return True
    End If
  End Function

  ''' <summary>
  ''' Returns only the host part of the normalised URL, or "" when it cannot be parsed; no return
  ''' type is declared, so the result is an Object.
  ''' </summary>
  Public Function getHostRoot(host As String)
    Try
      Dim uri As New Uri(checkURL(host))
      Return uri.Host
    Catch ex As Exception
      Return ""
    End Try
  End Function

  <ComVisible(True)>
  Public Function setCustomerName(CustomerName As String) As Boolean
    If CustomerName = String.Empty Then
      MsgBox("Kundenname nicht versorgt!", , "Fehler")
      Return False
    Else
      custName = CustomerName
      Return True
    End If
  End Function

  <ComVisible(True)>
  Public Function getUsername() As String
    ' Each getter below shows a blocking message box and returns "" when its value was never set;
    ' the transfer methods call getURL, getUsername and getPass for every request, so a missing
    ' setting surfaces as a dialog in the middle of an operation.
    If usrName = String.Empty Then
      MsgBox("Benutzername nicht versorgt!", , "Fehler")
      Return ""
    Else
      Return usrName
    End If
  End Function

  <ComVisible(True)>
  Public Function getPass() As String
    If passwd = String.Empty Then
      MsgBox("Passwort nicht versorgt!", , "Fehler")
      Return ""
    Else
      Return passwd
    End If
  End Function

  <ComVisible(True)>
  Public Function getCustomerName() As String
    If custName = String.Empty Then
      MsgBox("Kundenname nicht versorgt!", , "Fehler")
      Return ""
    Else
      Return custName
    End If
  End Function

  <ComVisible(True)>
  Public Function getSpeicherOrt() As String
    If saveDir = String.Empty Then
      MsgBox("Speicherpfad nicht versorgt!", , "Fehler")
      Return ""
    Else
      Return saveDir
    End If
  End Function

  <ComVisible(True)>
  Public Function getLocalDir() As String
    If lokalOrt = String.Empty Then
      MsgBox("Lokaler Pfad nicht versorgt!", , "Fehler")
      Return ""
    Else
      Return lokalOrt
    End If
  End Function

  <ComVisible(True)>
  Public Function getURL() As String
    ' An unset URL returns "", and New Uri of an empty string throws a UriFormatException in the
    ' callers that parse it.
    If ftpURL = String.Empty Then
      MsgBox("Hostname nicht versrogt!", , "Fehler")
      Return ""
    Else
      Return ftpURL
    End If
  End Function

  Public Function GetHostname()
    Return getURL()
  End Function

#End Region

#Region "Utilitys"

  <ComVisible(True)>
  Public Function checkURL(tmpURL As String) As String
    Dim urlBasis As String = "ftp://"
    ' Every call first resets FTP_ProtokollTyp to ftp and then sets it from the prefix, so the
    ' last URL checked decides the protocol for the whole instance; a URL without scheme counts as
    ' FTP.
    FTP_ProtokollTyp = ProtokollType.ftp

    'erst mal Leereichen weg.
    tmpURL = Trim(tmpURL)

    'Prüfen, ob Anfang korrekt "ftp://" ist, falls nicht, dann imme ftp
    Dim URL As String
    Dim haveFolders As Boolean = False
    If tmpURL.StartsWith("sftp://") Then
      FTP_ProtokollTyp = ProtokollType.sftp
      tmpURL = tmpURL.Replace("sftp://", "")
    End If
    If tmpURL.StartsWith("ftp://") Then
      FTP_ProtokollTyp = ProtokollType.ftp
      URL = Mid(tmpURL, 7, Len(tmpURL) - 6)
      If URL.Contains("ftp://") Then
        URL = URL.Replace("ftp://", "")
      End If
    Else
      URL = tmpURL
    End If

    While URL.Contains("//")
      URL = Replace(URL, "//", "/")
    End While

    'Prüfen, ob es nur Hostname oder mit Verzeichnis ist
    Dim positionSlash As Integer
    Dim LastSlash As Integer = Len(URL)
    ' Scans backwards to the last slash and checks whether the text from there on contains a dot,
    ' that is, looks like a file name. Setting positionSlash to 0 ends the For after that slash,
    ' since Step -1 then takes it below 1. With no slash at all, as for a bare host, haveFolders
    ' stays False.
    For positionSlash = LastSlash To 1 Step -1
      If Mid(URL, positionSlash, 1) = "/" Then
        If Mid(URL, positionSlash, Len(URL)).Contains(".") Then
          haveFolders = True
        End If
        positionSlash = 0
      End If
    Next

    'Wenn es nur Hostname ist, UND Kein "/" am Ende, dann machen wir dran
    If Not haveFolders Then
      If Not Right(URL, 1) = "/" Then
        URL = (URL & "/")
      End If
    End If

    If FTP_ProtokollTyp = ProtokollType.sftp Then
      urlBasis = "sftp://"
    ElseIf FTP_ProtokollTyp = ProtokollType.ftp Then
      urlBasis = "ftp://"
    End If

    ' For one specific domain every slash in the remaining text is doubled before the scheme is
    ' prefixed; all other hosts keep the collapsed form.
    If URL.Contains("vlb.de") Then
      Return urlBasis & Replace(URL, "/", "//")
    Else
      Return urlBasis & URL
    End If
  End Function

#End Region

#Region "Logging"

  ''' <summary>
  ''' Writes a three-line block plus a blank line to pfadLog, choosing the wording by IsStart first
  ''' and isFehler second, so a start entry never uses the error wording; each block carries a
  ''' timestamp to a ten-thousandth of a second and the session ID. When the log folder is missing
  ''' or the append fails, the file part is silently skipped; the same data always goes on to
  ''' writeLogDB.
  ''' </summary>
  Public Sub writeLog(Thema As String, ExceptionArt As String, Funktionsname As String, Message As String, Optional isFehler As Boolean = True, Optional IsStart As Boolean = False)
		'Log in Datei
		If System.IO.Directory.Exists(IO.Path.GetDirectoryName(pfadLog)) Then
      Try
        ' The writer is opened and closed for each entry, so the file is not held open between
        ' calls.
        Dim myfile As System.IO.StreamWriter = System.IO.File.AppendText(pfadLog)
        If IsStart Then
          myfile.WriteLine(DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.ffff") & " : Die Funktion " & Funktionsname & "() wurde gestartet " & "(SessionID " & CurrentSessionID & ")")
          myfile.WriteLine("Status: " & Thema)
          myfile.WriteLine("Beschreibung: " & Message)
          myfile.WriteLine("")
        Else
          If isFehler Then
            myfile.WriteLine(DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.ffff") & " : In der Funktion " & Funktionsname & "() wurde eine " & ExceptionArt & " abgefangen " & "(SessionID " & CurrentSessionID & ")")
            myfile.WriteLine("Problem: " & Thema)
            myfile.WriteLine("Ursache: " & Message)
            myfile.WriteLine("")
          Else
            myfile.WriteLine(DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.ffff") & " : Die Funktion " & Funktionsname & "() wurde ohne Fehler beendet. " & "(SessionID " & CurrentSessionID & ")")
            myfile.WriteLine("Status: " & Thema)
            myfile.WriteLine("Beschreibung: " & Message)
            myfile.WriteLine("")
          End If
        End If
        myfile.Close()
      Catch ex As Exception
      End Try
    End If

    'Log in Datenbank
    writeLogDB(Thema, ExceptionArt, Funktionsname, Message, isFehler, IsStart)
  End Sub

  ''' <summary>
  ''' Builds the same content on one line, prefixed with the machine name, and sends it through the
  ''' Logging module as an alert when isFehler is True and as info otherwise. That choice ignores
  ''' IsStart, so start entries need isFehler False to land as info, which is how the callers here
  ''' pass them. Nothing is sent when DBZugriffOK is False, and all errors are swallowed.
  ''' </summary>
  Public Sub writeLogDB(Thema As String, ExceptionArt As String, Funktionsname As String, Message As String, Optional isFehler As Boolean = True, Optional IsStart As Boolean = False)
    Try
      If DBZugriffOK() Then
        Dim myText As New System.Text.StringBuilder()

        If IsStart Then
          myText.Append(Environment.MachineName)
          myText.Append(" - " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.ffff") & " : Die Funktion " & Funktionsname & "() wurde gestartet " & "(SessionID " & CurrentSessionID & ")")
          myText.Append(" - Status: " & Thema)
          myText.Append(" - Beschreibung: " & Message)
        Else
          If isFehler Then
						myText.Append(Environment.MachineName)
						myText.Append(" - " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.ffff") & " : In der Funktion " & Funktionsname & "() wurde eine " & ExceptionArt & " abgefangen " & "(SessionID " & CurrentSessionID & ")")
						myText.Append(" - Problem: " & Thema)
						myText.Append(" - Ursache: " & Message)
					Else
						myText.Append(Environment.MachineName)
            myText.Append(" - " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss.ffff") & " : Die Funktion " & Funktionsname & "() wurde ohne Fehler beendet. " & "(SessionID " & CurrentSessionID & ")")
            myText.Append(" - Status: " & Thema)
            myText.Append(" - Beschreibung: " & Message)
          End If
				End If
				If isFehler Then
					Logging.Alert(Logging.LibrasModul.LibrasFTPDLL_Zugriff, myText.ToString)
				Else
					Logging.Info(Logging.LibrasModul.LibrasFTPDLL_Zugriff, myText.ToString)
				End If
			End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Decides once per instance whether database logging is possible: the first call opens a
  ''' connection built from Datenbank.SQLConnect's connection string and closes it again. Success is
  ''' remembered through DBLogTested, and later calls return True without another probe; an empty
  ''' string or a failed open clears DBLogEnabled, and later calls return False at the first test.
  ''' </summary>
  Private Function DBZugriffOK() As Boolean
    If Not DBLogEnabled Then Return False

    If Not DBLogTested Then
      DBLogTested = True

      Dim dbCString As Object = Datenbank.SQLConnect.ConnectionString
      If dbCString IsNot Nothing AndAlso dbCString <> "" Then
        Try
          Dim dbCStringBuilder As New SqlClient.SqlConnectionStringBuilder(dbCString)
          ' A one-second connect timeout keeps the probe from holding up the first log call for
          ' long when the server cannot be reached.
          dbCStringBuilder.ConnectTimeout = 1
          Dim _sqlConn As New SqlClient.SqlConnection(dbCStringBuilder.ConnectionString)
          _sqlConn.Open()
          If _sqlConn.State = ConnectionState.Open Then
            _sqlConn.Close()

            DBLogTested = True
            DBLogEnabled = True
            Return True
          End If
        Catch ex As Exception

        End Try
      End If

    Else
      'Bereits getestet, zugriffsrechte OK
      Return True
    End If

    'Fail
    DBLogEnabled = False
    Return False
  End Function

#End Region

#Region "Misc"

  ''' <summary>
  ''' Zeigt die Version per msgbox an.
  ''' </summary>
  <ComVisible(True)>
  Public Sub showVersion()
    ' Shows the assembly version and the file location of the loaded DLL in a message box.
    Dim nams As System.Reflection.AssemblyName
    nams = System.Reflection.Assembly.GetExecutingAssembly.GetName

    MsgBox("Version: " & nams.Version.ToString & vbNewLine & "Pfad: " & [GetType]().Assembly.Location)
  End Sub

  ''' <summary>
  ''' Die Version als String holen.
  ''' </summary>
  ''' <returns>String.  Version als String</returns>
  <ComVisible(True)>
  Public Function getVersion() As String
    Dim nams As System.Reflection.AssemblyName
    nams = System.Reflection.Assembly.GetExecutingAssembly.GetName
    Return nams.Version.ToString
  End Function

  <ComVisible(True)>
  Public Sub setLogDirectory(LogPath As String)
    ' Takes the full path of the log file, not a folder; nothing is checked here, and writeLog
    ' simply skips the file when its folder does not exist.
    pfadLog = LogPath
  End Sub

	''' <summary>
	''' A new InteropStart is created for every message; message, header and nurMsgBox are passed on
	''' together with a fixed False.
	''' </summary>
	Private Sub createPushInfo(Message As String, Header As String, nurMsgBox As Boolean)
		objLibrasDLL = New InteropStart
		objLibrasDLL.createPushInfo(Message, Header, False, nurMsgBox)
	End Sub
#Region "Enkodierung"

  ''' <summary>
  ''' Changes how later listings decode file names; any value not listed falls back to UTF-7, the
  ''' initial setting.
  ''' </summary>
  Public Sub setEncoding(eEncoding As enum_Encoding)
    Select Case eEncoding
      Case enum_Encoding.ASCII
        objEncoding = System.Text.Encoding.ASCII
      Case enum_Encoding.UNICODE
        objEncoding = System.Text.Encoding.Unicode
      Case enum_Encoding.BIGENDIANUNICODE
        objEncoding = System.Text.Encoding.BigEndianUnicode
      Case enum_Encoding.UTF32
        objEncoding = System.Text.Encoding.UTF32
      Case enum_Encoding.UTF7
        objEncoding = System.Text.Encoding.UTF7
      Case enum_Encoding.UTF8
        objEncoding = System.Text.Encoding.UTF8
      Case Else
        objEncoding = System.Text.Encoding.UTF7
    End Select
  End Sub

#End Region

#End Region

  ''' <summary>
  ''' Case-insensitive substring test on the whole path, so the extension may appear anywhere, e.g.
  ''' C:\x.zip\a.txt or a.7z.bak return True.
  ''' </summary>
  Private Function checkUploadFileIsArchive(File As String) As Boolean
    If UCase(File).Contains(".7Z") Or UCase(File).Contains(".ZIP") Or UCase(File).Contains(".RAR") Or UCase(File).Contains(".CAB") Then Return True
    Return False
  End Function

End Class
