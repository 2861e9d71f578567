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
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picSplash = New System.Windows.Forms.PictureBox
        Me.lblStarting = New System.Windows.Forms.Label
        Me.TimerExit = New System.Windows.Forms.Timer
        Me.txtFocus = New System.Windows.Forms.TextBox
        Me.TimerStart = New System.Windows.Forms.Timer
        Me.TimerPreventAppStart = New System.Windows.Forms.Timer
        Me.timerResetCheck = New System.Windows.Forms.Timer
        Me.lblMsgCheck = New System.Windows.Forms.Label
        Me.mylnkDevID = New pelrito.myClickableLabel
        Me.mylnkCompany = New pelrito.myClickableLabel
        Me.mylblUser = New pelrito.myClickableLabel
        Me.mySIP = New pelrito.pelritoSIPControl
        Me.SuspendLayout()
        '
        'picSplash
        '
        Me.picSplash.Location = New System.Drawing.Point(12, 28)
        Me.picSplash.Name = "picSplash"
        Me.picSplash.Size = New System.Drawing.Size(197, 221)
        '
        'lblStarting
        '
        Me.lblStarting.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStarting.Location = New System.Drawing.Point(0, 303)
        Me.lblStarting.Name = "lblStarting"
        Me.lblStarting.Size = New System.Drawing.Size(240, 18)
        Me.lblStarting.Text = "Starting K Mobile...."
        Me.lblStarting.Visible = False
        '
        'TimerExit
        '
        Me.TimerExit.Interval = 1000
        '
        'txtFocus
        '
        Me.txtFocus.Location = New System.Drawing.Point(31, 67)
        Me.txtFocus.Name = "txtFocus"
        Me.txtFocus.Size = New System.Drawing.Size(15, 21)
        Me.txtFocus.TabIndex = 0
        '
        'TimerStart
        '
        Me.TimerStart.Interval = 1000
        '
        'TimerPreventAppStart
        '
        Me.TimerPreventAppStart.Interval = 2500
        '
        'timerResetCheck
        '
        Me.timerResetCheck.Interval = 5000
        '
        'lblMsgCheck
        '
        Me.lblMsgCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMsgCheck.Location = New System.Drawing.Point(4, 266)
        Me.lblMsgCheck.Name = "lblMsgCheck"
        Me.lblMsgCheck.Size = New System.Drawing.Size(83, 20)
        Me.lblMsgCheck.Text = "<msgcheck>"
        Me.lblMsgCheck.Visible = False
        '
        'mylnkDevID
        '
        Me.mylnkDevID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mylnkDevID.BackColor = System.Drawing.Color.White
        Me.mylnkDevID.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.mylnkDevID.ForeColor = System.Drawing.Color.Gray
        Me.mylnkDevID.Location = New System.Drawing.Point(4, 6)
        Me.mylnkDevID.Name = "mylnkDevID"
        Me.mylnkDevID.Size = New System.Drawing.Size(134, 33)
        Me.mylnkDevID.TabIndex = 17
        '
        'mylnkCompany
        '
        Me.mylnkCompany.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mylnkCompany.BackColor = System.Drawing.Color.White
        Me.mylnkCompany.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.mylnkCompany.ForeColor = System.Drawing.Color.Gray
        Me.mylnkCompany.Location = New System.Drawing.Point(4, 38)
        Me.mylnkCompany.Name = "mylnkCompany"
        Me.mylnkCompany.Size = New System.Drawing.Size(171, 33)
        Me.mylnkCompany.TabIndex = 14
        '
        'mylblUser
        '
        Me.mylblUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mylblUser.BackColor = System.Drawing.Color.White
        Me.mylblUser.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.mylblUser.ForeColor = System.Drawing.Color.Gray
        Me.mylblUser.Location = New System.Drawing.Point(4, 286)
        Me.mylblUser.Name = "mylblUser"
        Me.mylblUser.Size = New System.Drawing.Size(231, 33)
        Me.mylblUser.TabIndex = 11
        '
        'mySIP
        '
        Me.mySIP.Location = New System.Drawing.Point(44, 111)
        Me.mySIP.Name = "mySIP"
        Me.mySIP.Size = New System.Drawing.Size(114, 101)
        Me.mySIP.TabIndex = 8
        Me.mySIP.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(240, 320)
        Me.Controls.Add(Me.lblMsgCheck)
        Me.Controls.Add(Me.mylnkDevID)
        Me.Controls.Add(Me.mylnkCompany)
        Me.Controls.Add(Me.mylblUser)
        Me.Controls.Add(Me.mySIP)
        Me.Controls.Add(Me.txtFocus)
        Me.Controls.Add(Me.lblStarting)
        Me.Controls.Add(Me.picSplash)
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Name = "Form1"
        Me.Text = "Device Startup"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picSplash As System.Windows.Forms.PictureBox
    Friend WithEvents lblStarting As System.Windows.Forms.Label
    Friend WithEvents TimerExit As System.Windows.Forms.Timer
    Friend WithEvents txtFocus As System.Windows.Forms.TextBox
    Friend WithEvents mySIP As pelrito.pelritoSIPControl
    Friend WithEvents TimerStart As System.Windows.Forms.Timer
    Friend WithEvents TimerPreventAppStart As System.Windows.Forms.Timer
    Friend WithEvents mylblUser As myClickableLabel
    Friend WithEvents mylnkCompany As myClickableLabel
    Friend WithEvents mylnkDevID As myClickableLabel
    Friend WithEvents timerResetCheck As System.Windows.Forms.Timer
    Friend WithEvents lblMsgCheck As System.Windows.Forms.Label

End Class
