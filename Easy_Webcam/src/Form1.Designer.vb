<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblCurrent = New System.Windows.Forms.Label()
        Me.lblInitialCount = New System.Windows.Forms.Label()
        Me.lblNew = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.picLarge = New System.Windows.Forms.PictureBox()
        Me.picMini1 = New System.Windows.Forms.PictureBox()
        Me.picMini2 = New System.Windows.Forms.PictureBox()
        Me.picMini3 = New System.Windows.Forms.PictureBox()
        Me.picMini4 = New System.Windows.Forms.PictureBox()
        Me.picMini5 = New System.Windows.Forms.PictureBox()
        Me.btnFinish = New System.Windows.Forms.Button()
        Me.btnAnother = New System.Windows.Forms.Button()
        Me.btnDiscard = New System.Windows.Forms.Button()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.chkReview = New System.Windows.Forms.CheckBox()
        Me.cboPlotSize = New System.Windows.Forms.ComboBox()
        CType(Me.picLarge, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMini1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMini2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMini3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMini4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picMini5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label1.Location = New System.Drawing.Point(903, 177)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Initial Count"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label2.Location = New System.Drawing.Point(903, 196)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Current Count"
        '
        'lblCurrent
        '
        Me.lblCurrent.AutoSize = True
        Me.lblCurrent.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblCurrent.Location = New System.Drawing.Point(989, 196)
        Me.lblCurrent.Name = "lblCurrent"
        Me.lblCurrent.Size = New System.Drawing.Size(15, 13)
        Me.lblCurrent.TabIndex = 2
        Me.lblCurrent.Text = "--"
        '
        'lblInitialCount
        '
        Me.lblInitialCount.AutoSize = True
        Me.lblInitialCount.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblInitialCount.Location = New System.Drawing.Point(989, 177)
        Me.lblInitialCount.Name = "lblInitialCount"
        Me.lblInitialCount.Size = New System.Drawing.Size(15, 13)
        Me.lblInitialCount.TabIndex = 3
        Me.lblInitialCount.Text = "--"
        '
        'lblNew
        '
        Me.lblNew.AutoSize = True
        Me.lblNew.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblNew.Location = New System.Drawing.Point(989, 215)
        Me.lblNew.Name = "lblNew"
        Me.lblNew.Size = New System.Drawing.Size(15, 13)
        Me.lblNew.TabIndex = 4
        Me.lblNew.Text = "--"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label4.Location = New System.Drawing.Point(903, 215)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(62, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Newest File"
        '
        'picLarge
        '
        Me.picLarge.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picLarge.Location = New System.Drawing.Point(4, 3)
        Me.picLarge.Name = "picLarge"
        Me.picLarge.Size = New System.Drawing.Size(740, 555)
        Me.picLarge.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLarge.TabIndex = 6
        Me.picLarge.TabStop = False
        '
        'picMini1
        '
        Me.picMini1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picMini1.Location = New System.Drawing.Point(789, 3)
        Me.picMini1.Name = "picMini1"
        Me.picMini1.Size = New System.Drawing.Size(100, 75)
        Me.picMini1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMini1.TabIndex = 7
        Me.picMini1.TabStop = False
        '
        'picMini2
        '
        Me.picMini2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picMini2.Location = New System.Drawing.Point(906, 3)
        Me.picMini2.Name = "picMini2"
        Me.picMini2.Size = New System.Drawing.Size(100, 75)
        Me.picMini2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMini2.TabIndex = 8
        Me.picMini2.TabStop = False
        '
        'picMini3
        '
        Me.picMini3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picMini3.Location = New System.Drawing.Point(789, 84)
        Me.picMini3.Name = "picMini3"
        Me.picMini3.Size = New System.Drawing.Size(100, 75)
        Me.picMini3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMini3.TabIndex = 9
        Me.picMini3.TabStop = False
        '
        'picMini4
        '
        Me.picMini4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picMini4.Location = New System.Drawing.Point(906, 84)
        Me.picMini4.Name = "picMini4"
        Me.picMini4.Size = New System.Drawing.Size(100, 75)
        Me.picMini4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMini4.TabIndex = 10
        Me.picMini4.TabStop = False
        '
        'picMini5
        '
        Me.picMini5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picMini5.Location = New System.Drawing.Point(789, 165)
        Me.picMini5.Name = "picMini5"
        Me.picMini5.Size = New System.Drawing.Size(100, 75)
        Me.picMini5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMini5.TabIndex = 11
        Me.picMini5.TabStop = False
        '
        'btnFinish
        '
        Me.btnFinish.BackColor = System.Drawing.Color.DarkOrange
        Me.btnFinish.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFinish.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnFinish.ForeColor = System.Drawing.Color.White
        Me.btnFinish.Location = New System.Drawing.Point(789, 422)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(230, 67)
        Me.btnFinish.TabIndex = 2
        Me.btnFinish.Text = "Finish sequence"
        Me.btnFinish.UseVisualStyleBackColor = False
        '
        'btnAnother
        '
        Me.btnAnother.BackColor = System.Drawing.Color.DarkOrange
        Me.btnAnother.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAnother.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnAnother.ForeColor = System.Drawing.Color.White
        Me.btnAnother.Location = New System.Drawing.Point(789, 256)
        Me.btnAnother.Name = "btnAnother"
        Me.btnAnother.Size = New System.Drawing.Size(230, 67)
        Me.btnAnother.TabIndex = 0
        Me.btnAnother.Text = "Add another photo"
        Me.btnAnother.UseVisualStyleBackColor = False
        '
        'btnDiscard
        '
        Me.btnDiscard.BackColor = System.Drawing.Color.DarkOrange
        Me.btnDiscard.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDiscard.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnDiscard.ForeColor = System.Drawing.Color.White
        Me.btnDiscard.Location = New System.Drawing.Point(789, 340)
        Me.btnDiscard.Name = "btnDiscard"
        Me.btnDiscard.Size = New System.Drawing.Size(230, 67)
        Me.btnDiscard.TabIndex = 1
        Me.btnDiscard.Text = "Discard"
        Me.btnDiscard.UseVisualStyleBackColor = False
        '
        'lblLoading
        '
        Me.lblLoading.AutoSize = True
        Me.lblLoading.Font = New System.Drawing.Font("Tahoma", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblLoading.Location = New System.Drawing.Point(12, 9)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(132, 33)
        Me.lblLoading.TabIndex = 12
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.Visible = False
        '
        'chkReview
        '
        Me.chkReview.AutoSize = True
        Me.chkReview.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.chkReview.ForeColor = System.Drawing.Color.DarkOrange
        Me.chkReview.Location = New System.Drawing.Point(791, 495)
        Me.chkReview.Name = "chkReview"
        Me.chkReview.Size = New System.Drawing.Size(188, 29)
        Me.chkReview.TabIndex = 13
        Me.chkReview.Text = "Review Required"
        Me.chkReview.UseVisualStyleBackColor = True
        '
        'cboPlotSize
        '
        Me.cboPlotSize.BackColor = System.Drawing.Color.DarkOrange
        Me.cboPlotSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlotSize.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboPlotSize.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPlotSize.ForeColor = System.Drawing.Color.White
        Me.cboPlotSize.FormattingEnabled = True
        Me.cboPlotSize.Items.AddRange(New Object() {"Single", "Double", "Triple", "Quad", "x5", "x6", "x7", "x8"})
        Me.cboPlotSize.Location = New System.Drawing.Point(790, 527)
        Me.cboPlotSize.Name = "cboPlotSize"
        Me.cboPlotSize.Size = New System.Drawing.Size(229, 33)
        Me.cboPlotSize.TabIndex = 14
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(1018, 572)
        Me.Controls.Add(Me.cboPlotSize)
        Me.Controls.Add(Me.chkReview)
        Me.Controls.Add(Me.lblLoading)
        Me.Controls.Add(Me.btnDiscard)
        Me.Controls.Add(Me.btnAnother)
        Me.Controls.Add(Me.btnFinish)
        Me.Controls.Add(Me.picMini5)
        Me.Controls.Add(Me.picMini4)
        Me.Controls.Add(Me.picMini3)
        Me.Controls.Add(Me.picMini2)
        Me.Controls.Add(Me.picMini1)
        Me.Controls.Add(Me.picLarge)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblNew)
        Me.Controls.Add(Me.lblInitialCount)
        Me.Controls.Add(Me.lblCurrent)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "K-camera"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.picLarge, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMini1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMini2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMini3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMini4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picMini5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblCurrent As System.Windows.Forms.Label
    Friend WithEvents lblInitialCount As System.Windows.Forms.Label
    Friend WithEvents lblNew As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents picLarge As System.Windows.Forms.PictureBox
    Friend WithEvents picMini1 As System.Windows.Forms.PictureBox
    Friend WithEvents picMini2 As System.Windows.Forms.PictureBox
    Friend WithEvents picMini3 As System.Windows.Forms.PictureBox
    Friend WithEvents picMini4 As System.Windows.Forms.PictureBox
    Friend WithEvents picMini5 As System.Windows.Forms.PictureBox
    Friend WithEvents btnFinish As System.Windows.Forms.Button
    Friend WithEvents btnAnother As System.Windows.Forms.Button
    Friend WithEvents btnDiscard As System.Windows.Forms.Button
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents chkReview As System.Windows.Forms.CheckBox
    Friend WithEvents cboPlotSize As System.Windows.Forms.ComboBox

End Class
