' Stand-in for Belletra.Basis.Datenbank.SQLConnect: the connection string of the application's SQL
' Server database is Nothing until a caller sets it (the tests point it at stubs/SqlServer).
Namespace Datenbank
    Public Class SQLConnect
        Public Shared Property ConnectionString As String
    End Class
End Namespace
