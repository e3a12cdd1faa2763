' Stand-in for Belletra.Basis.Datenbank.SQLConnect: the application's SQL Server database is not here,
' so the connection string is Nothing until a caller sets it.
Namespace Datenbank
    Public Class SQLConnect
        Public Shared Property ConnectionString As String
    End Class
End Namespace
