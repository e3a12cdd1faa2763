' Stand-in for Belletra.Basis.InteropStart, the application's entry for messages to the user.
Public Class InteropStart
    ''' <summary>
    ''' Mit nurMsgBox als Meldungsfenster mit Überschrift, sonst als Push-Info.
    ''' </summary>
    Public Sub createPushInfo(Message As String, Header As String, flag As Boolean, nurMsgBox As Boolean)
        If nurMsgBox Then
            MsgBox(Message, , Header)
        Else
            clsPushNotification.showPushInfo(Message, 10)
        End If
    End Sub
End Class
