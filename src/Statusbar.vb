''' <summary>
''' Shows a progress window for an upload: a worker thread feeds it through MaxValue and
''' CurrentValue, while ShowThreaded runs the dialog on a thread of its own. Each control change is
''' marshalled onto the dialog's thread with Invoke. RefreshUI redraws at most once per 100 ms.
''' Amounts are shown in MB, the progress bar counts KB, and the speed is averaged from when the
''' form loaded. The uploader polls CancelUpload, which is set only by the cancel button.
''' </summary>
Public Class Statusbar
    Private Thread1 As New Threading.Thread(AddressOf Update)
    Private m_MaxValue As Long
    Private m_CurrentValue As Long
    Private m_CancelUpload As Boolean = False
    Private m_StartDate As Date
    Private LastUIUpdate As Date = Now

    Private Sub Statusbar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Positionieren nach oben links
        Location = New Point(200, 200)
        m_CancelUpload = False
        Application.EnableVisualStyles()

        ' Start time for the speed average in RefreshUI, so the average counts from when the
        ' dialog appears rather than from construction.
        m_StartDate = Now

    End Sub

    Private Sub Statusbar_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Each close request raised through FormClosing is cancelled, so the user cannot dismiss
        ' the window with its caption button.
        e.Cancel = True
    End Sub



    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    Private currentThread As Threading.Thread

    Public Sub ShowThreaded()
        If Environment.UserInteractive Then
            ' ShowDialog blocks, so it runs on a new thread; the caller keeps going and reports
            ' progress, and its updates reach the controls through Invoke.
            currentThread = New Threading.Thread(Sub() ShowDialog())
            currentThread.Start()
        End If
    End Sub

    Public Sub New(Dateiname As String)
        ' Dieser Aufruf ist für den Designer erforderlich.
        Me.InitializeComponent()
        lbl_Datei.Text = Dateiname
        ''sehr wichtig
        m_CancelUpload = False
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Public Sub New()
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' Becomes True only after the user answers Yes in cmd_CancelUpload_Click; the constructor
    ''' taking a file name and the Load handler reset it.
    ''' </summary>
    Public ReadOnly Property CancelUpload() As Boolean
        Get
            Return m_CancelUpload
        End Get
    End Property


    Public Property MaxValue() As Long
        Get
            Return m_MaxValue
        End Get
        Set(ByVal value As Long)
            ' A new total clears any earlier cancel request; the same total set again, as RefreshUI
            ' does, keeps it.
            If value <> m_MaxValue Then m_CancelUpload = False
            m_MaxValue = value
            Try
                If (CInt(value / 1024) > Integer.MaxValue) Then
                    ProgressBar1.Invoke(Sub() ProgressBar1.Visible = False)

                Else
                    ' The bar counts KB, so a total of 5,242,880 bytes gives a Maximum of 5120.
                    ProgressBar1.Invoke(Sub() ProgressBar1.Maximum = CInt(value / 1024))
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property CurrentValue() As Long
        Get
            Return m_CurrentValue
        End Get
        Set(ByVal value As Long)
            m_CurrentValue = value
            RefreshUI()
        End Set
    End Property


    Private Sub cmd_CancelUpload_Click(sender As Object, e As EventArgs) Handles cmd_CancelUpload.Click
        If MsgBox("Achtung, wenn Sie den Hochladevorgang abbrechen, ist die Übertragung unvollständig und wird vom Zielserver wieder entfernt." & vbCrLf & "Upload wirklich abbrechen (nicht empfohlen)?", MsgBoxStyle.YesNo, "ACHTUNG - Upload noch aktiv") = MsgBoxResult.Yes Then
            m_CancelUpload = True
            MyBase.Close()
            MyBase.Dispose()
        End If
    End Sub

    Public Shadows Sub Close()
        ' Runs the close on the dialog's thread, so callers on the upload thread can use it.
        Me.Invoke(Sub() MyBase.Close())

    End Sub

    Public Overloads Sub Dispose()
        Me.Invoke(Sub() MyBase.Dispose())
    End Sub


    Private Sub RefreshUI()
        Try
            ' Calls that arrive within 100 ms of the last refresh are dropped, so a tight upload
            ' loop does not flood the UI thread.
            If (Now - LastUIUpdate).TotalMilliseconds > 100 Then
                LastUIUpdate = Now
                ' The timestamp is advanced even when nothing is drawn, which happens before the
                ' window handle exists or while the form is hidden.
                If Me.IsHandleCreated AndAlso Me.Visible Then

                    lblValue.Invoke(Sub()


                                        ' Bytes become MB with two decimals, so 5,242,880 bytes
                                        ' shows 5.00.
                                        lblValue.Text = Math.Round((m_CurrentValue / 1024) / 1024, 2).ToString("0.00")
                                        Refresh()
                                    End Sub)
                    lblValueGesamt.Invoke(Sub()

                                              lblValueGesamt.Text = Math.Round((m_MaxValue / 1024) / 1024, 2).ToString() & " MByte übertragen"
                                              Refresh()
                                          End Sub)

                    'GESCHWINDIGKEIT BERECHNUNG
                    Dim Speed As Double = CurrentValue / Math.Max(1, DateDiff(DateInterval.Second, m_StartDate, Now)) / 1024
                    Dim SpeedText As String
                    ' Speed is KB per elapsed second, with at least one second: 10,485,760 bytes
                    ' after 5 s gives 2048 KB/s, shown as (2 MB/S).
                    If Speed > 1024 Then
                        SpeedText = "(" & Math.Round(Speed / 1024, 1) & " MB/S)"
                    Else

                        SpeedText = "(" & Math.Round(Speed, 1) & " KB/S)"

                    End If

                    lblSpeed.Invoke(Sub()
                                        lblSpeed.Text = SpeedText
                                        Refresh()
                                    End Sub)


                    If (CInt(CurrentValue / 1024) <= Integer.MaxValue) Then

                        If Me.MaxValue > 0 Then
                            ' Running the setter again pushes the total to the bar's Maximum
                            ' before Value is set below.
                            Me.MaxValue = MaxValue
                            ProgressBar1.Invoke(Sub()
                                                    ProgressBar1.Value = CInt(CurrentValue / 1024)
                                                    Refresh()
                                                End Sub)
                        End If

                    End If


                    Me.Invoke(Sub()
                                  Update()
                                  Refresh()
                                  ResumeLayout()
                              End Sub)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
