<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer
    'Do not modify it using the code editor.
    Friend WithEvents lnkSIP As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkClose As System.Windows.Forms.LinkLabel
    Friend WithEvents mySIP As pelritoSIPControl
    Friend WithEvents lnkHide As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerReShow As System.Windows.Forms.Timer
    Friend WithEvents lnkend As System.Windows.Forms.LinkLabel
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lnkSIP = New System.Windows.Forms.LinkLabel
        Me.lnkClose = New System.Windows.Forms.LinkLabel
        Me.lnkHide = New System.Windows.Forms.LinkLabel
        Me.TimerReShow = New System.Windows.Forms.Timer
        Me.mySIP = New pelritoSIPControl
        Me.lnkend = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'lnkSIP
        '
        Me.lnkSIP.Location = New System.Drawing.Point(3, 2)
        Me.lnkSIP.Name = "lnkSIP"
        Me.lnkSIP.Size = New System.Drawing.Size(66, 19)
        Me.lnkSIP.TabIndex = 2
        Me.lnkSIP.Text = "start"
        '
        'lnkClose
        '
        Me.lnkClose.Location = New System.Drawing.Point(174, 2)
        Me.lnkClose.Name = "lnkClose"
        Me.lnkClose.Size = New System.Drawing.Size(66, 19)
        Me.lnkClose.TabIndex = 3
        Me.lnkClose.Text = "close"
        '
        'lnkHide
        '
        Me.lnkHide.Location = New System.Drawing.Point(48, 2)
        Me.lnkHide.Name = "lnkHide"
        Me.lnkHide.Size = New System.Drawing.Size(41, 19)
        Me.lnkHide.TabIndex = 6
        Me.lnkHide.Text = "hide"
        '
        'TimerReShow
        '
        Me.TimerReShow.Interval = 5000
        '
        'mySIP
        '
        Me.mySIP.Location = New System.Drawing.Point(3, 24)
        Me.mySIP.Name = "mySIP"
        Me.mySIP.Size = New System.Drawing.Size(234, 265)
        Me.mySIP.TabIndex = 4
        Me.mySIP.Visible = False
        '
        'lnkend
        '
        Me.lnkend.Location = New System.Drawing.Point(127, 2)
        Me.lnkend.Name = "lnkend"
        Me.lnkend.Size = New System.Drawing.Size(41, 19)
        Me.lnkend.TabIndex = 7
        Me.lnkend.Text = "End"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.lnkend)
        Me.Controls.Add(Me.lnkClose)
        Me.Controls.Add(Me.lnkHide)
        Me.Controls.Add(Me.mySIP)
        Me.Controls.Add(Me.lnkSIP)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "Form1"
        Me.Text = "Device Startup"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
