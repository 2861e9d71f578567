Namespace pelrito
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.picSketch = New System.Windows.Forms.PictureBox
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.panelOptions = New System.Windows.Forms.Panel
        Me.btnColour = New System.Windows.Forms.Button
        Me.lblCloseMenu = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnArrows = New System.Windows.Forms.Button
        Me.btnClear = New System.Windows.Forms.Button
        Me.TimerStart = New System.Windows.Forms.Timer
        Me.PanelText = New System.Windows.Forms.Panel
        Me.cboText = New System.Windows.Forms.ComboBox
        Me.Texlabel1 = New System.Windows.Forms.Label
        Me.picTools = New System.Windows.Forms.PictureBox
        Me.TimerMouse = New System.Windows.Forms.Timer
        Me.panelShape = New System.Windows.Forms.Panel
        Me.lstShapes = New System.Windows.Forms.ListBox
        Me.btnAcceptShape = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.mySIP = New pelrito.pelritoSIPControl
        Me.btnUndo = New System.Windows.Forms.Button
        Me.panelOptions.SuspendLayout()
        Me.PanelText.SuspendLayout()
        Me.panelShape.SuspendLayout()
        Me.SuspendLayout()
        '
        'picSketch
        '
        Me.picSketch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top _
                    Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picSketch.BackColor = System.Drawing.Color.Silver
        Me.picSketch.Enabled = False
        Me.picSketch.Location = New System.Drawing.Point(0, 0)
        Me.picSketch.Name = "picSketch"
        Me.picSketch.Size = New System.Drawing.Size(240, 294)
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnSave.ForeColor = System.Drawing.Color.White
        Me.btnSave.Location = New System.Drawing.Point(-2, 129)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(119, 35)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "Save"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnClose.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnClose.ForeColor = System.Drawing.Color.White
        Me.btnClose.Location = New System.Drawing.Point(-1, 199)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(118, 36)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Cancel"
        '
        'panelOptions
        '
        Me.panelOptions.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelOptions.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.panelOptions.Controls.Add(Me.btnUndo)
        Me.panelOptions.Controls.Add(Me.btnColour)
        Me.panelOptions.Controls.Add(Me.lblCloseMenu)
        Me.panelOptions.Controls.Add(Me.Label1)
        Me.panelOptions.Controls.Add(Me.btnClose)
        Me.panelOptions.Controls.Add(Me.btnSave)
        Me.panelOptions.Controls.Add(Me.btnArrows)
        Me.panelOptions.Controls.Add(Me.btnClear)
        Me.panelOptions.Location = New System.Drawing.Point(125, 31)
        Me.panelOptions.Name = "panelOptions"
        Me.panelOptions.Size = New System.Drawing.Size(116, 235)
        Me.panelOptions.Visible = False
        '
        'btnColour
        '
        Me.btnColour.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnColour.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnColour.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnColour.ForeColor = System.Drawing.Color.White
        Me.btnColour.Location = New System.Drawing.Point(-2, 93)
        Me.btnColour.Name = "btnColour"
        Me.btnColour.Size = New System.Drawing.Size(118, 36)
        Me.btnColour.TabIndex = 6
        Me.btnColour.Text = "Orange"
        '
        'lblCloseMenu
        '
        Me.lblCloseMenu.ForeColor = System.Drawing.Color.White
        Me.lblCloseMenu.Location = New System.Drawing.Point(100, 4)
        Me.lblCloseMenu.Name = "lblCloseMenu"
        Me.lblCloseMenu.Size = New System.Drawing.Size(27, 16)
        Me.lblCloseMenu.Text = "X"
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(0, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 16)
        Me.Label1.Text = "Sketch Options"
        '
        'btnArrows
        '
        Me.btnArrows.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnArrows.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnArrows.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnArrows.ForeColor = System.Drawing.Color.White
        Me.btnArrows.Location = New System.Drawing.Point(-1, 57)
        Me.btnArrows.Name = "btnArrows"
        Me.btnArrows.Size = New System.Drawing.Size(118, 36)
        Me.btnArrows.TabIndex = 5
        Me.btnArrows.Text = "Mode:Free"
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnClear.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnClear.ForeColor = System.Drawing.Color.White
        Me.btnClear.Location = New System.Drawing.Point(-2, 22)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(118, 36)
        Me.btnClear.TabIndex = 3
        Me.btnClear.Text = "Clear"
        '
        'PanelText
        '
        Me.PanelText.BackColor = System.Drawing.Color.White
        Me.PanelText.Controls.Add(Me.cboText)
        Me.PanelText.Controls.Add(Me.Texlabel1)
        Me.PanelText.Location = New System.Drawing.Point(0, 1)
        Me.PanelText.Name = "PanelText"
        Me.PanelText.Size = New System.Drawing.Size(237, 33)
        Me.PanelText.Visible = False
        '
        'cboText
        '
        Me.cboText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboText.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.cboText.Location = New System.Drawing.Point(45, 3)
        Me.cboText.Name = "cboText"
        Me.cboText.Size = New System.Drawing.Size(185, 27)
        Me.cboText.TabIndex = 3
        '
        'Texlabel1
        '
        Me.Texlabel1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Texlabel1.Location = New System.Drawing.Point(3, 6)
        Me.Texlabel1.Name = "Texlabel1"
        Me.Texlabel1.Size = New System.Drawing.Size(38, 20)
        Me.Texlabel1.Text = "Text"
        '
        'picTools
        '
        Me.picTools.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picTools.Image = CType(resources.GetObject("picTools.Image"), System.Drawing.Image)
        Me.picTools.Location = New System.Drawing.Point(199, 252)
        Me.picTools.Name = "picTools"
        Me.picTools.Size = New System.Drawing.Size(42, 42)
        Me.picTools.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'TimerMouse
        '
        Me.TimerMouse.Interval = 200
        '
        'panelShape
        '
        Me.panelShape.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.panelShape.Controls.Add(Me.Label2)
        Me.panelShape.Controls.Add(Me.btnAcceptShape)
        Me.panelShape.Controls.Add(Me.lstShapes)
        Me.panelShape.Location = New System.Drawing.Point(3, 55)
        Me.panelShape.Name = "panelShape"
        Me.panelShape.Size = New System.Drawing.Size(100, 236)
        Me.panelShape.Visible = False
        '
        'lstShapes
        '
        Me.lstShapes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top _
                    Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstShapes.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lstShapes.Items.Add("Blank")
        Me.lstShapes.Items.Add("Circle")
        Me.lstShapes.Items.Add("Square")
        Me.lstShapes.Items.Add("Landscape Rectangle")
        Me.lstShapes.Items.Add("Portrait Rectangle")
        Me.lstShapes.Location = New System.Drawing.Point(3, 23)
        Me.lstShapes.Name = "lstShapes"
        Me.lstShapes.Size = New System.Drawing.Size(92, 173)
        Me.lstShapes.TabIndex = 0
        '
        'btnAcceptShape
        '
        Me.btnAcceptShape.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAcceptShape.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnAcceptShape.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnAcceptShape.ForeColor = System.Drawing.Color.White
        Me.btnAcceptShape.Location = New System.Drawing.Point(-4, 198)
        Me.btnAcceptShape.Name = "btnAcceptShape"
        Me.btnAcceptShape.Size = New System.Drawing.Size(102, 36)
        Me.btnAcceptShape.TabIndex = 3
        Me.btnAcceptShape.Text = "Accept"
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(1, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(99, 18)
        Me.Label2.Text = "New Template"
        '
        'mySIP
        '
        Me.mySIP.Location = New System.Drawing.Point(109, 37)
        Me.mySIP.Name = "mySIP"
        Me.mySIP.Size = New System.Drawing.Size(66, 70)
        Me.mySIP.TabIndex = 4
        Me.mySIP.Visible = False
        '
        'btnUndo
        '
        Me.btnUndo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnUndo.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnUndo.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnUndo.ForeColor = System.Drawing.Color.White
        Me.btnUndo.Location = New System.Drawing.Point(-1, 163)
        Me.btnUndo.Name = "btnUndo"
        Me.btnUndo.Size = New System.Drawing.Size(118, 36)
        Me.btnUndo.TabIndex = 9
        Me.btnUndo.Text = "Undo"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.ControlBox = False
        Me.Controls.Add(Me.mySIP)
        Me.Controls.Add(Me.panelShape)
        Me.Controls.Add(Me.picTools)
        Me.Controls.Add(Me.PanelText)
        Me.Controls.Add(Me.panelOptions)
        Me.Controls.Add(Me.picSketch)
        Me.KeyPreview = True
        Me.Name = "Form1"
        Me.Text = "K-sketch"
        Me.panelOptions.ResumeLayout(False)
        Me.PanelText.ResumeLayout(False)
        Me.panelShape.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picSketch As System.Windows.Forms.PictureBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents panelOptions As System.Windows.Forms.Panel
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TimerStart As System.Windows.Forms.Timer
    Friend WithEvents btnArrows As System.Windows.Forms.Button
    Friend WithEvents lblCloseMenu As System.Windows.Forms.Label
    Friend WithEvents PanelText As System.Windows.Forms.Panel
    Friend WithEvents Texlabel1 As System.Windows.Forms.Label
    Friend WithEvents cboText As System.Windows.Forms.ComboBox
    Friend WithEvents picTools As System.Windows.Forms.PictureBox
    Friend WithEvents mySIP As pelrito.pelritoSIPControl
    Friend WithEvents btnColour As System.Windows.Forms.Button
    Friend WithEvents TimerMouse As System.Windows.Forms.Timer
    Friend WithEvents panelShape As System.Windows.Forms.Panel
    Friend WithEvents lstShapes As System.Windows.Forms.ListBox
    Friend WithEvents btnAcceptShape As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnUndo As System.Windows.Forms.Button

End Class
End Namespace
