<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Statusbar
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lbl_Datei = New System.Windows.Forms.Label()
        Me.lblValue = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.cmd_CancelUpload = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblValueGesamt = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblSpeed = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(81, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(264, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Einen Moment, die Daten werden übertragen."
        '
        'lbl_Datei
        '
        Me.lbl_Datei.Location = New System.Drawing.Point(12, 27)
        Me.lbl_Datei.Name = "lbl_Datei"
        Me.lbl_Datei.Size = New System.Drawing.Size(397, 28)
        Me.lbl_Datei.TabIndex = 2
        Me.lbl_Datei.Text = "Datei: "
        Me.lbl_Datei.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblValue
        '
        Me.lblValue.Location = New System.Drawing.Point(17, 84)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(170, 15)
        Me.lblValue.TabIndex = 4
        Me.lblValue.Text = "0"
        Me.lblValue.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(15, 58)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(394, 23)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 5
        '
        'cmd_CancelUpload
        '
        Me.cmd_CancelUpload.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.cmd_CancelUpload.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(190, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.cmd_CancelUpload.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmd_CancelUpload.Location = New System.Drawing.Point(15, 102)
        Me.cmd_CancelUpload.Name = "cmd_CancelUpload"
        Me.cmd_CancelUpload.Size = New System.Drawing.Size(394, 23)
        Me.cmd_CancelUpload.TabIndex = 6
        Me.cmd_CancelUpload.Text = "Upload abbrechen"
        Me.cmd_CancelUpload.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.upload
        Me.PictureBox1.Location = New System.Drawing.Point(425, 9)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(115, 116)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'lblValueGesamt
        '
        Me.lblValueGesamt.Location = New System.Drawing.Point(212, 84)
        Me.lblValueGesamt.Name = "lblValueGesamt"
        Me.lblValueGesamt.Size = New System.Drawing.Size(98, 15)
        Me.lblValueGesamt.TabIndex = 8
        Me.lblValueGesamt.Text = "0"
        Me.lblValueGesamt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(193, 84)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(13, 15)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "/"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSpeed
        '
        Me.lblSpeed.Location = New System.Drawing.Point(325, 84)
        Me.lblSpeed.Name = "lblSpeed"
        Me.lblSpeed.Size = New System.Drawing.Size(83, 15)
        Me.lblSpeed.TabIndex = 10
        Me.lblSpeed.Text = "(0 kb/s)"
        Me.lblSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Statusbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(552, 138)
        Me.Controls.Add(Me.lblSpeed)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblValueGesamt)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.cmd_CancelUpload)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblValue)
        Me.Controls.Add(Me.lbl_Datei)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "Statusbar"
        Me.Text = "Libras FTP Dateiübertragung"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lbl_Datei As System.Windows.Forms.Label
    Friend WithEvents lblValue As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents cmd_CancelUpload As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblValueGesamt As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblSpeed As System.Windows.Forms.Label
End Class
