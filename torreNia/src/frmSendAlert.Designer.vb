<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSendAlert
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
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TimerRepeatSend = New System.Windows.Forms.Timer()
        Me.PanelAreYouOK = New System.Windows.Forms.Panel()
        Me.lblSMSSent = New System.Windows.Forms.Label()
        Me.lnkAbort = New System.Windows.Forms.LinkLabel()
        Me.lblOrange = New System.Windows.Forms.Label()
        Me.lblWhite = New System.Windows.Forms.Label()
        Me.lblHelp = New System.Windows.Forms.Label()
        Me.lnkAreYouOK = New System.Windows.Forms.LinkLabel()
        Me.TimerOK = New System.Windows.Forms.Timer()
        Me.PanelAreYouOK.SuspendLayout()
        Me.SuspendLayout()
        '
        'TimerRepeatSend
        '
        Me.TimerRepeatSend.Interval = 300
        '
        'PanelAreYouOK
        '
        Me.PanelAreYouOK.Controls.Add(Me.lblHelp)
        Me.PanelAreYouOK.Controls.Add(Me.lblSMSSent)
        Me.PanelAreYouOK.Controls.Add(Me.lnkAbort)
        Me.PanelAreYouOK.Controls.Add(Me.lblOrange)
        Me.PanelAreYouOK.Controls.Add(Me.lblWhite)
        Me.PanelAreYouOK.Controls.Add(Me.lnkAreYouOK)
        Me.PanelAreYouOK.Location = New System.Drawing.Point(-12, 27)
        Me.PanelAreYouOK.Name = "PanelAreYouOK"
        Me.PanelAreYouOK.Size = New System.Drawing.Size(252, 274)
        Me.PanelAreYouOK.Visible = False
        '
        'lblSMSSent
        '
        Me.lblSMSSent.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblSMSSent.ForeColor = System.Drawing.Color.Black
        Me.lblSMSSent.Location = New System.Drawing.Point(16, 52)
        Me.lblSMSSent.Name = "lblSMSSent"
        Me.lblSMSSent.Size = New System.Drawing.Size(179, 20)
        Me.lblSMSSent.Text = "Route 1 Success"
        Me.lblSMSSent.Visible = False
        '
        'lnkAbort
        '
        Me.lnkAbort.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lnkAbort.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnkAbort.Location = New System.Drawing.Point(105, 174)
        Me.lnkAbort.Name = "lnkAbort"
        Me.lnkAbort.Size = New System.Drawing.Size(49, 25)
        Me.lnkAbort.TabIndex = 11
        Me.lnkAbort.Text = "Abort"
        Me.lnkAbort.Visible = False
        '
        'lblOrange
        '
        Me.lblOrange.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblOrange.ForeColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblOrange.Location = New System.Drawing.Point(150, 73)
        Me.lblOrange.Name = "lblOrange"
        Me.lblOrange.Size = New System.Drawing.Size(138, 20)
        Me.lblOrange.Text = "ProcessingRoute2"
        Me.lblOrange.Visible = False
        '
        'lblWhite
        '
        Me.lblWhite.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.lblWhite.ForeColor = System.Drawing.Color.Black
        Me.lblWhite.Location = New System.Drawing.Point(16, 73)
        Me.lblWhite.Name = "lblWhite"
        Me.lblWhite.Size = New System.Drawing.Size(179, 21)
        Me.lblWhite.Text = "ProcessingRoute2"
        Me.lblWhite.Visible = False
        '
        'lblHelp
        '
        Me.lblHelp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblHelp.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblHelp.Location = New System.Drawing.Point(0, 12)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.Size = New System.Drawing.Size(252, 35)
        Me.lblHelp.Text = "Do you require assistance?"
        Me.lblHelp.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lnkAreYouOK
        '
        Me.lnkAreYouOK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkAreYouOK.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lnkAreYouOK.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lnkAreYouOK.Location = New System.Drawing.Point(3, 219)
        Me.lnkAreYouOK.Name = "lnkAreYouOK"
        Me.lnkAreYouOK.Size = New System.Drawing.Size(246, 52)
        Me.lnkAreYouOK.TabIndex = 8
        Me.lnkAreYouOK.Text = "Cancel Alert, I am OK"
        Me.lnkAreYouOK.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'TimerOK
        '
        Me.TimerOK.Interval = 7500
        '
        'frmSendAlert
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.PanelAreYouOK)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "frmSendAlert"
        Me.Text = "Lone Worker"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.PanelAreYouOK.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TimerRepeatSend As System.Windows.Forms.Timer
    Friend WithEvents PanelAreYouOK As System.Windows.Forms.Panel
    Friend WithEvents lblHelp As System.Windows.Forms.Label
    Friend WithEvents lnkAreYouOK As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerOK As System.Windows.Forms.Timer
    Friend WithEvents lnkAbort As System.Windows.Forms.LinkLabel
    Friend WithEvents lblOrange As System.Windows.Forms.Label
    Friend WithEvents lblWhite As System.Windows.Forms.Label
    Friend WithEvents lblSMSSent As System.Windows.Forms.Label
End Class
