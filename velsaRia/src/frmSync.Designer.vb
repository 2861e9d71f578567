<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSync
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
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.TimerProgress = New System.Windows.Forms.Timer()
        Me.lnkDummy = New System.Windows.Forms.LinkLabel()
        Me.lblSummary = New System.Windows.Forms.Label()
        Me.lnkMapSync = New System.Windows.Forms.LinkLabel()
        Me.lnkResetandRetry = New System.Windows.Forms.LinkLabel()
        Me.TimerTO = New System.Windows.Forms.Timer()
        Me.TimerAutoRetry = New System.Windows.Forms.Timer()
        Me.TimerPhoneReboot = New System.Windows.Forms.Timer()
        Me.lblPhoneStatus = New System.Windows.Forms.Label()
        Me.lblSendSummary = New System.Windows.Forms.Label()
        Me.myLnkMore = New myClickableLabel()
        Me.mylnkAbort = New myClickableLabel()
        Me.pelritoProgressBar = New pelritoProgress()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblStatus.ForeColor = System.Drawing.Color.White
        Me.lblStatus.Location = New System.Drawing.Point(4, 267)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(187, 23)
        Me.lblStatus.Text = "Initialising"
        '
        'TimerProgress
        '
        Me.TimerProgress.Interval = 500
        '
        'lnkDummy
        '
        Me.lnkDummy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lnkDummy.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkDummy.ForeColor = System.Drawing.Color.White
        Me.lnkDummy.Location = New System.Drawing.Point(167, 24)
        Me.lnkDummy.Name = "lnkDummy"
        Me.lnkDummy.Size = New System.Drawing.Size(70, 27)
        Me.lnkDummy.TabIndex = 1
        Me.lnkDummy.Text = "dummy"
        Me.lnkDummy.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblSummary
        '
        Me.lblSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSummary.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblSummary.ForeColor = System.Drawing.Color.White
        Me.lblSummary.Location = New System.Drawing.Point(15, 206)
        Me.lblSummary.Name = "lblSummary"
        Me.lblSummary.Size = New System.Drawing.Size(213, 30)
        Me.lblSummary.Text = "Initialising"
        Me.lblSummary.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lnkMapSync
        '
        Me.lnkMapSync.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkMapSync.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkMapSync.ForeColor = System.Drawing.Color.White
        Me.lnkMapSync.Location = New System.Drawing.Point(125, 0)
        Me.lnkMapSync.Name = "lnkMapSync"
        Me.lnkMapSync.Size = New System.Drawing.Size(112, 24)
        Me.lnkMapSync.TabIndex = 6
        Me.lnkMapSync.Text = "MapSync: Off"
        Me.lnkMapSync.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lnkMapSync.Visible = False
        '
        'lnkResetandRetry
        '
        Me.lnkResetandRetry.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkResetandRetry.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Underline)
        Me.lnkResetandRetry.ForeColor = System.Drawing.Color.White
        Me.lnkResetandRetry.Location = New System.Drawing.Point(71, 241)
        Me.lnkResetandRetry.Name = "lnkResetandRetry"
        Me.lnkResetandRetry.Size = New System.Drawing.Size(167, 27)
        Me.lnkResetandRetry.TabIndex = 9
        Me.lnkResetandRetry.Text = "Retry"
        Me.lnkResetandRetry.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lnkResetandRetry.Visible = False
        '
        'TimerTO
        '
        Me.TimerTO.Interval = 2000
        '
        'TimerAutoRetry
        '
        Me.TimerAutoRetry.Interval = 2000
        '
        'TimerPhoneReboot
        '
        Me.TimerPhoneReboot.Interval = 2000
        '
        'lblPhoneStatus
        '
        Me.lblPhoneStatus.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblPhoneStatus.ForeColor = System.Drawing.Color.White
        Me.lblPhoneStatus.Location = New System.Drawing.Point(3, 0)
        Me.lblPhoneStatus.Name = "lblPhoneStatus"
        Me.lblPhoneStatus.Size = New System.Drawing.Size(129, 23)
        Me.lblPhoneStatus.Text = "Phone"
        Me.lblPhoneStatus.Visible = False
        '
        'lblSendSummary
        '
        Me.lblSendSummary.ForeColor = System.Drawing.Color.White
        Me.lblSendSummary.Location = New System.Drawing.Point(4, 59)
        Me.lblSendSummary.Name = "lblSendSummary"
        Me.lblSendSummary.Size = New System.Drawing.Size(85, 34)
        Me.lblSendSummary.Text = "<Summary>"
        Me.lblSendSummary.Visible = False
        '
        'myLnkMore
        '
        Me.myLnkMore.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.myLnkMore.BackColor = System.Drawing.Color.Black
        Me.myLnkMore.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.myLnkMore.ForeColor = System.Drawing.Color.White
        Me.myLnkMore.Location = New System.Drawing.Point(15, 238)
        Me.myLnkMore.Name = "myLnkMore"
        Me.myLnkMore.Size = New System.Drawing.Size(213, 25)
        Me.myLnkMore.TabIndex = 22
        Me.myLnkMore.Visible = False
        '
        'mylnkAbort
        '
        Me.mylnkAbort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.mylnkAbort.BackColor = System.Drawing.Color.Black
        Me.mylnkAbort.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.mylnkAbort.ForeColor = System.Drawing.Color.White
        Me.mylnkAbort.Location = New System.Drawing.Point(181, 267)
        Me.mylnkAbort.Name = "mylnkAbort"
        Me.mylnkAbort.Size = New System.Drawing.Size(58, 25)
        Me.mylnkAbort.TabIndex = 17
        '
        'pelritoProgressBar
        '
        Me.pelritoProgressBar.BackColor = System.Drawing.Color.Black
        Me.pelritoProgressBar.Location = New System.Drawing.Point(62, 73)
        Me.pelritoProgressBar.Name = "pelritoProgressBar"
        Me.pelritoProgressBar.Size = New System.Drawing.Size(129, 121)
        Me.pelritoProgressBar.TabIndex = 4
        '
        'frmSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.myLnkMore)
        Me.Controls.Add(Me.lblSendSummary)
        Me.Controls.Add(Me.mylnkAbort)
        Me.Controls.Add(Me.lblPhoneStatus)
        Me.Controls.Add(Me.lnkResetandRetry)
        Me.Controls.Add(Me.lnkMapSync)
        Me.Controls.Add(Me.lblSummary)
        Me.Controls.Add(Me.lnkDummy)
        Me.Controls.Add(Me.pelritoProgressBar)
        Me.Controls.Add(Me.lblStatus)
        Me.ForeColor = System.Drawing.Color.White
        Me.Name = "frmSync"
        Me.Text = "K-Sync"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents TimerProgress As System.Windows.Forms.Timer
    Friend WithEvents pelritoProgressBar As pelritoProgress
    Friend WithEvents lnkDummy As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSummary As System.Windows.Forms.Label
    Friend WithEvents lnkMapSync As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkResetandRetry As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerTO As System.Windows.Forms.Timer
    Friend WithEvents TimerAutoRetry As System.Windows.Forms.Timer
    Friend WithEvents TimerPhoneReboot As System.Windows.Forms.Timer
    Friend WithEvents lblPhoneStatus As System.Windows.Forms.Label
    Friend WithEvents mylnkAbort As myClickableLabel
    Friend WithEvents lblSendSummary As System.Windows.Forms.Label
    Friend WithEvents myLnkMore As myClickableLabel

End Class
