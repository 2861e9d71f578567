<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.lblProgress = New System.Windows.Forms.Label
        Me.btnComplete = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.lblFile = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblProgress
        '
        Me.lblProgress.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblProgress.ForeColor = System.Drawing.Color.White
        Me.lblProgress.Location = New System.Drawing.Point(23, 13)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(188, 28)
        Me.lblProgress.Text = "Installing update...."
        '
        'btnComplete
        '
        Me.btnComplete.BackColor = System.Drawing.Color.White
        Me.btnComplete.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnComplete.Location = New System.Drawing.Point(23, 208)
        Me.btnComplete.Name = "btnComplete"
        Me.btnComplete.Size = New System.Drawing.Size(188, 56)
        Me.btnComplete.TabIndex = 1
        Me.btnComplete.Text = "Update Complete"
        Me.btnComplete.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'lblFile
        '
        Me.lblFile.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblFile.ForeColor = System.Drawing.Color.White
        Me.lblFile.Location = New System.Drawing.Point(0, 266)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(240, 28)
        Me.lblFile.Text = "Wait..."
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.btnComplete)
        Me.Controls.Add(Me.lblProgress)
        Me.Name = "frmMain"
        Me.Text = "Auto installer"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents btnComplete As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblFile As System.Windows.Forms.Label
End Class
