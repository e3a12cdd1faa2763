''' <summary>
''' Allgemeine Ergebnisse als Enumeration zur Rückgabe an den Aufrufer.
''' </summary>
Public Enum BaseResult As Short
    ''' <summary>
    ''' Vorgang erfolgreich abgeschlossen
    ''' </summary>
    OK = -1
    ''' <summary>
    ''' Vorgang NICHT erfolgreich abgeschlossen
    ''' </summary>
    FAIL = 0
End Enum

''' <summary>
''' Allgemeine Ergebnisse als Enumeration zur Rückgabe an den Aufrufer.
''' </summary>
Public Enum UploadResult As Short
    ''' <summary>
    ''' Vorgang erfolgreich abgeschlossen
    ''' </summary>
    OK = -1
    ''' <summary>
    ''' Vorgang NICHT erfolgreich abgeschlossen
    ''' </summary>
    WrongUri = 0
    ''' <summary>
    ''' Connection haut timeout weg (404)
    ''' </summary>
    Timeout = 2
    ''' <summary>
    ''' Alle anderen Netzwerkfehler
    ''' </summary>
    [WebException] = 3
    ''' <summary>
    ''' Fehler beim Zugriff auf eine Datei.
    ''' </summary>
    [IOException] = 4
    ''' <summary>
    ''' The numbers are explicit and 1 is skipped. Callers comparing numeric results depend on these
    ''' exact values, so new members need unused numbers.
    ''' </summary>
    Unknown = 5
    [FileDoesNotExist] = 6
    [Canceled] = 7
    ''' <summary>
    ''' Fehler im Ablauf: Befehl kann nicht ausgeführt werden, weil noch keine Verbindung besteht
    ''' </summary>
    CommandError = 500
End Enum

''' <summary>
''' Verschiedene Arten von Protokollen
''' </summary>
Public Enum ProtokollType
    ''' <summary>
    ''' Code storing or comparing the protocol as a number relies on ftp being 0 and sftp 1.
    ''' </summary>
    ftp = 0
    sftp = 1
End Enum
