Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnSendNow As System.Windows.Forms.Button

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPhoneNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents TimerExit As System.Windows.Forms.Timer
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents TimerStart As System.Windows.Forms.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnSendNow = New System.Windows.Forms.Button
        Me.txtPhoneNumber = New System.Windows.Forms.TextBox
        Me.txtMessage = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TimerExit = New System.Windows.Forms.Timer
        Me.TimerStart = New System.Windows.Forms.Timer
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnSendNow
        '
        Me.btnSendNow.BackColor = System.Drawing.Color.Black
        Me.btnSendNow.ForeColor = System.Drawing.Color.White
        Me.btnSendNow.Location = New System.Drawing.Point(19, 172)
        Me.btnSendNow.Name = "btnSendNow"
        Me.btnSendNow.Size = New System.Drawing.Size(204, 28)
        Me.btnSendNow.TabIndex = 4
        Me.btnSendNow.Text = "Send Now"
        '
        'txtPhoneNumber
        '
        Me.txtPhoneNumber.Location = New System.Drawing.Point(19, 31)
        Me.txtPhoneNumber.Name = "txtPhoneNumber"
        Me.txtPhoneNumber.Size = New System.Drawing.Size(204, 21)
        Me.txtPhoneNumber.TabIndex = 3
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(19, 77)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(204, 89)
        Me.txtMessage.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(8, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 15)
        Me.Label1.Text = "phone number:"
        '
        'Label2
        '
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(8, 59)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 15)
        Me.Label2.Text = "message:"
        '
        'TimerExit
        '
        Me.TimerExit.Interval = 4000
        '
        'TimerStart
        '
        Me.TimerStart.Interval = 3000
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.BackColor = System.Drawing.Color.Gray
        Me.btnCancel.ForeColor = System.Drawing.Color.Orange
        Me.btnCancel.Location = New System.Drawing.Point(19, 248)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(204, 36)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel Send"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtMessage)
        Me.Controls.Add(Me.txtPhoneNumber)
        Me.Controls.Add(Me.btnSendNow)
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "K-SMS Alert"
        Me.ResumeLayout(False)

    End Sub

End Class
