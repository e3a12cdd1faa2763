' Stand-in for Belletra.Basis.clsPushNotification: a small window with the text that closes itself.
Public Class clsPushNotification
    ''' <summary>
    ''' Zeigt den Text für die angegebenen Sekunden an und kehrt zurück, sobald das Fenster sichtbar ist.
    ''' </summary>
    Public Shared Sub showPushInfo(text As String, seconds As Integer)
        Dim shown As New Threading.ManualResetEvent(False)
        Dim t As New Threading.Thread(
            Sub()
                Dim frm As New Form With {.Text = "Info", .TopMost = True, .ClientSize = New Size(320, 80), .FormBorderStyle = FormBorderStyle.FixedToolWindow}
                frm.Controls.Add(New Label With {.Text = text, .Dock = DockStyle.Fill})
                Dim tmr As New Timer With {.Interval = seconds * 1000}
                AddHandler tmr.Tick, Sub() frm.Close()
                tmr.Start()
                AddHandler frm.Shown, Sub() shown.Set()
                Application.Run(frm)
            End Sub)
        t.IsBackground = True
        t.Start()
        ' Mono aborts when this window's Application.Run and the caller's next message box start together.
        shown.WaitOne()
    End Sub
End Class
