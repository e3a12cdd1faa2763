' Stand-in for FtpFileInfo and FtpFileInfoReader of the surrounding application's base library.

Public Class FtpFileInfo
    Public Property FileName As String
    Public Property FileSize As Long
End Class

Public Class FtpFileInfoReader
    ''' <summary>
    ''' Rechte, Links, Besitzer, Gruppe, Größe, Datum (Monat Tag Uhrzeit|Jahr), Name
    ''' </summary>
    Private Shared ReadOnly UnixLine As New Regex("^[-dlbcps][-rwxsStT]{9}\S*\s+\d+\s+\S+\s+\S+\s+(\d+)\s+\S+\s+\d+\s+[\d:]+\s(.+)$")

    ''' <summary>
    ''' Liest ein LIST-Ergebnis im Unix-Format (ls -l), Zeilen durch Zeilenumbrüche getrennt.
    ''' Zeilen, die keinen Eintrag beschreiben (z.B. "total 8"), werden übersprungen.
    ''' </summary>
    Public Shared Function GetFilesListFromFtpListingUnix(listing As String) As List(Of FtpFileInfo)
        Dim files As New List(Of FtpFileInfo)
        For Each line As String In listing.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim m As Match = UnixLine.Match(line)
            If m.Success Then
                files.Add(New FtpFileInfo With {.FileName = m.Groups(2).Value, .FileSize = CLng(m.Groups(1).Value)})
            End If
        Next
        Return files
    End Function
End Class
