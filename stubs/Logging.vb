' Stand-in for Belletra.Basis.Logging, the surrounding application's database log:
' each entry goes to System.Diagnostics.Trace with its level and module.
Public Class Logging
    Public Enum LibrasModul
        LibrasFTPDLL_Zugriff
    End Enum

    Public Shared Sub Alert(modul As LibrasModul, text As String)
        Trace.WriteLine("Alert " & modul.ToString() & ": " & text)
    End Sub

    Public Shared Sub Info(modul As LibrasModul, text As String)
        Trace.WriteLine("Info " & modul.ToString() & ": " & text)
    End Sub
End Class
