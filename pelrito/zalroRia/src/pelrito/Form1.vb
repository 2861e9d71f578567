' Runs a sketch pad that draws onto an off-screen bitmap, _bmp, and copies it to picSketch in
' Paint and RefreshDisplay. The constructor picks the target JPEG and arms TimerStart, whose tick
' sizes the window and has CreateNewBitmapBuffer build a white page, reload the target file in
' append mode and stamp fields from the Current.jsn cache. Each mouse press snapshots _bmp for
' Undo, and the release finishes the shape for the mode set by btnArrows. Files in the temp folder
' act as a single-instance lock and as abort and save markers for whoever launched the pad.
Imports System
Imports System.Diagnostics
Imports System.IO
Namespace pelrito
''' <summary>
''' Drawing state lives in the fields below and is shared by the mouse handlers and the Add...
''' helpers, which all write to _bmp.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' The anchor of the current stroke. In freehand mode AddLine moves it to each new mouse
    ''' position, so the next segment starts where the last one ended.
    ''' </summary>
    Dim _pixDown As Point = New Point
    ''' <summary>
    ''' True only between MouseDown and MouseUp; MouseMove draws nothing while it is False.
    ''' </summary>
    Dim _bDown As Boolean = False
    ''' <summary>
    ''' The file written by Save. It defaults to zalroRia.jpg in the temp folder and is replaced by
    ''' the first command-line argument when that file exists.
    ''' </summary>
    Dim _sJPG As String
    ''' <summary>
    ''' Holds a single snapshot that each mouse press overwrites, so Undo goes back only to the
    ''' state before the latest stroke.
    ''' </summary>
    Dim _sUndoJPG As String
    Dim _bmp As Bitmap
    ''' <summary>
    ''' Set when an existing file was passed in. It turns on reloading that file, the save marker
    ''' and the Clear question.
    ''' </summary>
    Dim _bAppend As Boolean = False
    Dim _bLineSketched As Boolean = False
    ''' <summary>
    ''' 1 is freehand, 2 arrow, 3 text, 4 crosshair and 5 straight line; btnArrows_Click cycles
    ''' through them.
    ''' </summary>
    Dim _iPenMode As Integer = 1
    Dim _colDrawColor As Color = Color.DarkOrange
    ''' <summary>
    ''' A Graphics on _bmp that is open only during a stroke. MouseDown creates it, AddLine draws
    ''' with it and MouseUp disposes it.
    ''' </summary>
    Dim _gBuffer As Graphics
    ''' <summary>
    ''' Starts at 3 and becomes 6 on a PC in StartSketchPad.
    ''' </summary>
    Dim _iPenWid As Integer = 3
    ''' <summary>
    ''' Set when another instance holds the lock, so this form's closing leaves that instance's lock
    ''' file in place.
    ''' </summary>
    Dim _bForceQuickClose As Boolean = False
    ''' <summary>
    ''' The Yes answer in Clear sets this False, so later rebuilds, resizes included, start blank
    ''' even in append mode.
    ''' </summary>
    Dim _bOKToReload As Boolean = True


    Private Sub picSketch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picSketch.Click


    End Sub
    Private Sub picSketch_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A stroke starts from a snapshot for Undo; it draws on _bmp from the press point while
        ' TimerMouse repaints the pad, until MouseUp.
        SaveUndo()
        _pixDown = New Point(e.X, e.Y)
        ' Each press opens a fresh Graphics on the current _bmp, which MouseUp disposes.
        _gBuffer = Graphics.FromImage(_bmp)
        _bDown = True
        ' While the button is held, TimerMouse repaints picSketch so freehand segments drawn only
        ' into _bmp show up.
        TimerMouse.Enabled = True
    End Sub
    Private Sub SaveUndo()
        ' Backslashes are swapped for the platform separator so the path built with "\" also works
        ' where the separator differs.
        _bmp.Save(_sUndoJPG.Replace("\"c, Path.DirectorySeparatorChar), System.Drawing.Imaging.ImageFormat.Jpeg)
    End Sub
    ''' <summary>
    ''' Snaps the second point onto the first point's row or column when it lies within a twentieth
    ''' of the bitmap height or width. For example, with a height of 600 the limit is 30, so Y1=100
    ''' and Y2=120 give Y2=100, which makes a near-horizontal drag exactly horizontal.
    ''' </summary>
    Private Sub SquareOff(ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double)
        If Math.Abs(Y1 - Y2) < _bmp.Height / 20 Then
            Y2 = Y1
        End If

        If Math.Abs(X1 - X2) < _bmp.Width / 20 Then
            X2 = X1
        End If

    End Sub
    Private Sub picSketch_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSketch.MouseUp
        ' The timer stops and a final refresh runs before the stroke's Graphics is disposed. The
        ' mode-specific shapes below open their own Graphics.
        TimerMouse.Enabled = False
        picSketch.Refresh()
        _gBuffer.Dispose()

        ' Mode 1 needs nothing more here, because MouseMove already drew the strokes. Modes 2 and
        ' 5 join the release point to the press point, mode 3 centres text on the release point,
        ' and mode 4 centres the crosshair on the press point.
        If _iPenMode = 1 Then
        ElseIf _iPenMode = 2 Then
            ' e.X and e.Y are read-only, so only the press point, _pixDown, can be moved by the
            ' snap.
            SquareOff(e.X, e.Y, _pixDown.X, _pixDown.Y)
            AddArrow(New Point(e.X, e.Y), _pixDown)
            If cboText.Text <> "" Then
                AddPipeText(New Point(e.X, e.Y), _pixDown, cboText.Text)
            End If
        ElseIf _iPenMode = 3 Then
            If cboText.Text <> "" Then
                AddText(New Point(e.X, e.Y), cboText.Text)
            End If
        ElseIf _iPenMode = 4 Then
            AddCrossHair()
        ElseIf _iPenMode = 5 Then
            SquareOff(e.X, e.Y, _pixDown.X, _pixDown.Y)
            AddStraightLine(New Point(e.X, e.Y), _pixDown)
        End If


        _bDown = False
    End Sub
    ''' <summary>
    ''' Draws one segment from the previous point to the current one, then moves the anchor, so a
    ''' drag builds a connected polyline.
    ''' </summary>
    Private Sub AddLine(ByVal eX As Integer, ByVal eY As Integer)
        Using myPen As New Pen(_colDrawColor, _iPenWid)
            _gBuffer.DrawLine(myPen, _pixDown.X, _pixDown.Y, eX, eY)
        End Using
        _pixDown.X = eX
        _pixDown.Y = eY
        _bLineSketched = True
    End Sub


    Private Sub picSketch_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSketch.MouseMove


        If _bDown = False Then Exit Sub

        ' Only freehand mode draws during the drag. The other modes wait for MouseUp.
        If _iPenMode = 1 Then
            AddLine(e.X, e.Y)
        ElseIf _iPenMode = 2 Then

        End If

    End Sub
    ''' <summary>
    ''' Draws a ring of diameter r=50 around the press point and four ticks on the axes, from 55 to
    ''' 27.5 pixels out, which starts them just outside the ring's radius of 25. For example, at
    ''' iX=200 the left tick runs from 145 to CInt(172.5)=172.
    ''' </summary>
    Private Sub AddCrossHair()
        Dim r As Integer = 50
        Dim l As Integer = 55
        Dim iX As Integer = _pixDown.X
        Dim iY As Integer = _pixDown.Y

        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        g.DrawEllipse(New Pen(_colDrawColor, 5), CInt(iX - (r / 2)), CInt(iY - (r / 2)), r, r)
        g.DrawLine(New Pen(_colDrawColor, 2), iX - l, iY, CInt(iX - (l / 2)), iY)
        g.DrawLine(New Pen(_colDrawColor, 2), iX, iY - l, iX, CInt(iY - (l / 2)))
        g.DrawLine(New Pen(_colDrawColor, 2), iX + l, iY, CInt(iX + (l / 2)), iY)
        g.DrawLine(New Pen(_colDrawColor, 2), iX, iY + l, iX, CInt(iY + (l / 2)))
        g.Dispose()
        RefreshDisplay()
    End Sub
    ''' <summary>
    ''' Paints _bmp straight onto the control surface for instant feedback. Nothing here is kept,
    ''' because Paint redraws from _bmp anyway.
    ''' </summary>
    Private Sub RefreshDisplay()
        Dim g As Graphics

        g = picSketch.CreateGraphics()

        g.DrawImage(_bmp, 0, 0)

        g.Dispose()
    End Sub
    ''' <summary>
    ''' Draws an arrow whose head sits on p2, the press point, with its shaft running back to p1,
    ''' the release point. Y values are flipped with _bmp.Height - y into y-up space for
    ''' pelritoMaths and flipped back before drawing.
    ''' </summary>
    Private Sub AddArrow(ByVal p1 As Point, ByVal p2 As Point)

        Dim myP0 As pelritoMaths.dPT = New pelritoMaths.dPT(p1.X, _bmp.Height - p1.Y)
        Dim myP1 As pelritoMaths.dPT = New pelritoMaths.dPT(p2.X, _bmp.Height - p2.Y)
        ' d3 is the bearing from the press point towards the release point.
        Dim d3 As Double = pelritoMaths.GetBearing(myP1.X, myP1.Y, myP0.X, myP0.Y)
        Dim myP2 As pelritoMaths.dPT = New pelritoMaths.dPT(0, 0)
        Dim myP3 As pelritoMaths.dPT = New pelritoMaths.dPT(0, 0)
        Dim myP4 As pelritoMaths.dPT = New pelritoMaths.dPT(0, 0)
        Dim d As Double
        ' Sizes the head from the screen: a 1280-wide working area gives d=12.8, doubled on
        ' high-res mobile. The head is then 1.8*d=23.04 long and d=12.8 to each side.
        d = Screen.PrimaryScreen.WorkingArea.Width / 100
        If pelritoUtils.isHighResMobile Then d *= 2
        ' myP2 is the base of the head on the shaft. myP3 and myP4 lie a distance d either side of
        ' it, at right angles to the bearing.
        pelritoMaths.BrgDistCalc2D(myP1.X, myP1.Y, d3, d * 1.8, myP2.X, myP2.Y)
        pelritoMaths.BrgDistCalc2D(myP2.X, myP2.Y, d3 - (Math.PI / 2), d, myP3.X, myP3.Y)
        pelritoMaths.BrgDistCalc2D(myP2.X, myP2.Y, d3 + (Math.PI / 2), d, myP4.X, myP4.Y)

        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        ' The shaft stops at the head's base, not at the tip, and is one pixel wider than the pen.
        g.DrawLine(New Pen(_colDrawColor, _iPenWid + 1), p1.X, p1.Y, CInt(myP2.X), CInt(_bmp.Height - myP2.Y))
        Dim myLP As List(Of Point) = New List(Of Point)
        myLP.Add(p2)
        myLP.Add(New Point(myP3.X, _bmp.Height - myP3.Y))
        myLP.Add(New Point(myP4.X, _bmp.Height - myP4.Y))

        ' The filled triangle is tip p2 plus the two base corners, converted back to screen y.
        g.FillPolygon(New SolidBrush(_colDrawColor), myLP.ToArray)
        g.Dispose()
        RefreshDisplay()
    End Sub
    Private Sub AddStraightLine(ByVal p1 As Point, ByVal p2 As Point)

        Dim myP0 As pelritoMaths.dPT = New pelritoMaths.dPT(p1.X, _bmp.Height - p1.Y)
        Dim myP1 As pelritoMaths.dPT = New pelritoMaths.dPT(p2.X, _bmp.Height - p2.Y)

        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        g.DrawLine(New Pen(_colDrawColor, _iPenWid + 1), p1.X, p1.Y, p2.X, p2.Y)

        g.Dispose()
        RefreshDisplay()
    End Sub
    ''' <summary>
    ''' Draws the text in a box filled with the draw colour and centred on p1. The text is white, or
    ''' black when the draw colour is white, so it stays readable.
    ''' </summary>
    Private Sub AddText(ByVal p1 As Point, ByVal sText As String)

        Dim g As Graphics
        g = Graphics.FromImage(_bmp)

        ' The Double is rounded into the Integer: 1280/100=12.8 gives a 13-point font.
        Dim fontSize As Integer = Screen.PrimaryScreen.WorkingArea.Width / 100
        If pelritoUtils.isHighResMobile Then fontSize *= 2
        Dim sFont As Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        Dim stringSize As SizeF = g.MeasureString(sText, sFont)
        ' Shifting by half the measured size centres the box on the release point, rather than
        ' putting its corner there.
        p1.X -= stringSize.Width / 2
        p1.Y -= stringSize.Height / 2

        g.FillRectangle(New SolidBrush(_colDrawColor), p1.X, p1.Y, CInt(stringSize.Width), CInt(stringSize.Height))

        Dim cT As Color
        cT = Color.White
        If _colDrawColor = Color.White Then
            cT = Color.Black
        End If

        g.DrawString(sText, sFont, New SolidBrush(cT), p1.X, p1.Y)
        g.Dispose()
        RefreshDisplay()
    End Sub
    ''' <summary>
    ''' Labels an arrow at the midpoint of its two ends. For example, (100,40) and (300,200) give
    ''' (200,120), and the text is then centred there on a white box in the draw colour.
    ''' </summary>
    Private Sub AddPipeText(ByVal p1 As Point, ByVal p2 As Point, ByVal sText As String)

        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        Dim fontSize As Integer = Screen.PrimaryScreen.WorkingArea.Width / 100
        If pelritoUtils.isHighResMobile Then fontSize *= 2
        Dim sFont As Font = New Font("Tahoma", fontSize, FontStyle.Regular)
        Dim stringSize As SizeF = g.MeasureString(sText, sFont)
        Dim tp1 As Point
        tp1 = New Point((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
        tp1.X -= stringSize.Width / 2
        tp1.Y -= stringSize.Height / 2
        g.FillRectangle(New SolidBrush(Color.White), tp1.X, tp1.Y, CInt(stringSize.Width), CInt(stringSize.Height))
        g.DrawString(sText, sFont, New SolidBrush(_colDrawColor), tp1.X, tp1.Y)
        g.Dispose()
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' The names must match the shape list exactly; any other value draws nothing. Sizes come from
    ''' the bitmap width only. For a width of 800, Square is 200x200 and Portrait Rectangle is 200
    ''' wide by 267 tall, since 266.67 is rounded when passed as an Integer.
    ''' </summary>
    Private Sub AddDefaultShape(ByVal sAutoShape As String)


        If sAutoShape = "Circle" Then AddBigCircle()
        If sAutoShape = "Square" Then AddBigSquare(_bmp.Width / 4, _bmp.Width / 4)
        If sAutoShape = "Portrait Rectangle" Then AddBigSquare(_bmp.Width / 4, _bmp.Width / 3)
        If sAutoShape = "Landscape Rectangle" Then AddBigSquare(_bmp.Width / 3, _bmp.Width / 4)

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        ' The abort marker tells the launcher that the pad closed without saving; Form1_Load
        ' deletes any old one at startup.
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\SketchAbortMarker.txt", "Aborted")
        Close()

    End Sub
    Private Sub DropMarker(ByVal sComment As String)
        ' Written only after an append-mode save, and it holds the path of the saved file.
        pelritoUtils.WriteCompleteFile(pelritoUtils.GetTempFolder & "\SketchMarker.txt", sComment)
    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        ' In append mode this overwrites the file that was passed in.
        _bmp.Save(_sJPG.Replace("\"c, Path.DirectorySeparatorChar), System.Drawing.Imaging.ImageFormat.Jpeg)
        If _bAppend Then DropMarker(_sJPG)
        Close()

    End Sub
    ''' <summary>
    ''' Returns the loaded picture through the ByRef bmp, and callers dispose it. On a PC the
    ''' picture is copied from a stream; elsewhere it is loaded straight from the path.
    ''' </summary>
    Private Sub LoadImage(ByRef bmp As Bitmap, ByVal sFile As String)
        If pelritoUtils.isPC Then
            ' The picture is copied, as a bitmap needs its stream for as long as it is used.
            Dim objreader As New System.IO.StreamReader(sFile)
            Using bmpFile As New Bitmap(objreader.BaseStream)
                bmp = New Bitmap(bmpFile)
            End Using
            objreader.Close()
        Else
            bmp = New Bitmap(sFile)
        End If
    End Sub
    ''' <summary>
    ''' Shrinks myRect, assumed to start at the origin, to the reference aspect ratio and centres
    ''' the crop. For example, with an 800x600 reference (ratio 1.333) and a 1000x1000 image,
    ''' 1000*1.333 is not below 1000, so the height becomes 750 and Y becomes 125.
    ''' </summary>
    Private Sub MatchAspectRatio(ByVal myReferenceRect As Rectangle, ByRef myRect As Rectangle)
        Dim fAspectRatio As Single
        fAspectRatio = myReferenceRect.Width / myReferenceRect.Height
        If myRect.Height * fAspectRatio < myRect.Width Then
            Dim iWid As Integer
            iWid = CInt(myRect.Height * fAspectRatio)
            myRect.X = (myRect.Width - iWid) / 2
            myRect.Width = iWid
        Else
            Dim iHgt As Integer
            iHgt = CInt(myRect.Width / fAspectRatio)
            myRect.Y = (myRect.Height - iHgt) / 2
            myRect.Height = iHgt
        End If
    End Sub
    Private Function GetAutomatedField(ByVal sField As String) As String
        Dim sTempFile As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\Current.jsn"
        ' A missing cache file reads as an empty value, which callers treat as "no field".
        If Not File.Exists(sTempFile) Then Return ""
        Dim sJSON As String = pelritoUtils.ReadCompleteFile(sTempFile)
        Dim sVal As String = pelritoUtils.ExtractJSONfield(sField, sJSON)


        Return sVal
    End Function
    ''' <summary>
    ''' Rebuilds the page at the control's current size and throws away everything drawn so far. It
    ''' is called at startup, on Resize and on Clear, so the stamped field text and default shape
    ''' below are added again on each rebuild.
    ''' </summary>
    Private Sub CreateNewBitmapBuffer()
        ' The old bitmap is disposed first; on the first call it is still Nothing.
        If Not _bmp Is Nothing Then _bmp.Dispose()


        _bmp = New Bitmap(picSketch.Width, picSketch.Height)
        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        g.Clear(Color.White)

        If _bAppend And _bOKToReload Then
            Dim bmp As Bitmap = Nothing
            LoadImage(bmp, _sJPG)

            Dim myReferenceRect As Rectangle = New Rectangle(0, 0, picSketch.Width, picSketch.Height)
            Dim myRect As Rectangle = New Rectangle(0, 0, bmp.Width, bmp.Height)
            MatchAspectRatio(myReferenceRect, myRect)

            ' Stretches the centred crop over the whole pad, so a reloaded picture fills it
            ' without distortion.
            g.DrawImage(bmp, myReferenceRect, myRect, GraphicsUnit.Pixel)
            bmp.Dispose()
        End If
        g.Dispose()
        Dim sRevision As String
        Dim sAutoShape As String
        sRevision = GetAutomatedField("MHRef")
        If Not sRevision = "" Then
            Dim R As Rectangle
            Dim p0 As Point
            R = Screen.PrimaryScreen.WorkingArea
            ' The position comes from the screen working area, not from the bitmap: 1280x800 gives
            ' (64,40). AddText then centres the text on that point.
            p0 = New Point(R.Width * 0.05, Screen.PrimaryScreen.WorkingArea.Height * 0.05)
            AddText(p0, sRevision)
        End If
        sAutoShape = GetAutomatedField("Shape")
        If Not sAutoShape = "" Then
            AddDefaultShape(sAutoShape)

        End If


    End Sub
    ''' <summary>
    ''' On a PC the window is inset by a margin of a fiftieth of the screen height: for 800 the
    ''' margin is 16, with 8 on the left and top. Other devices simply maximise the window.
    ''' </summary>
    Private Sub StartSketchPad(ByVal sArg As String)
        picSketch.Dock = DockStyle.Fill
        If pelritoUtils.isPC Then
            Dim myMarginBorder As Integer
            myMarginBorder = Screen.PrimaryScreen.WorkingArea.Height / 50
            Me.Left = myMarginBorder / 2
            Me.Top = myMarginBorder / 2
            Me.Width = Screen.PrimaryScreen.WorkingArea.Width - myMarginBorder
            Me.Height = Screen.PrimaryScreen.WorkingArea.Height - myMarginBorder
            _iPenWid = 6
        Else
            Me.WindowState = FormWindowState.Maximized
        End If
        ' The bitmap is built before picSketch is enabled, because Paint and Resize do nothing
        ' until Enabled is True and would otherwise find _bmp still Nothing.
        CreateNewBitmapBuffer()
        picSketch.Enabled = True
        picSketch.Refresh()
    End Sub

    Private Sub picSketch_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picSketch.Paint
        If Not picSketch.Enabled Then Exit Sub

        ' Copies the bitmap 1:1 from the top-left corner, with no scaling.
        e.Graphics.DrawImage(_bmp, New Rectangle(0, 0, _bmp.Width, _bmp.Height), New Rectangle(0, 0, _bmp.Width, _bmp.Height), GraphicsUnit.Pixel)

    End Sub

    Private Sub picSketch_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picSketch.Resize
        If Not picSketch.Enabled Then Exit Sub
        ' A resize rebuilds the page at the new size, so strokes already drawn are lost. In append
        ' mode the file is reloaded.
        CreateNewBitmapBuffer()
        picSketch.Refresh()
    End Sub

    ''' <summary>
    ''' Lays the options panel out at the right edge, just above picTools, half the screen high and
    ''' a tenth wide. The buttons are stacked as Clear, Arrows, Colour, Save, Undo, Close, and each
    ''' gets one sixth of the height below btnClear.Top: with a 400-high panel and Top=10, that is
    ''' 65.
    ''' </summary>
    Private Sub ExpandMenu()


        panelOptions.Height = Screen.PrimaryScreen.WorkingArea.Height / 2
        panelOptions.BackColor = pelritoUtils.GetHeroColor
        panelOptions.Top = picTools.Top - panelOptions.Height
        panelOptions.Width = Screen.PrimaryScreen.WorkingArea.Width / 10
        panelOptions.Left = Me.Width - panelOptions.Width

        Dim dHgt As Integer
        dHgt = (panelOptions.Height - btnClear.Top) / 6
        btnClear.Height = dHgt
        btnUndo.Height = dHgt
        btnArrows.Top = btnClear.Top + btnClear.Height
        btnArrows.Height = dHgt
        btnColour.Top = btnArrows.Top + btnArrows.Height
        btnColour.Height = dHgt
        btnSave.Top = btnColour.Top + btnColour.Height
        btnSave.Height = dHgt
        btnUndo.Top = btnSave.Top + btnSave.Height
        btnUndo.Height = dHgt
        btnClose.Top = btnUndo.Top + btnUndo.Height
        btnClose.Height = dHgt

    End Sub
    Private Sub btnOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        panelOptions.Visible = Not panelOptions.Visible
        If pelritoUtils.isPC Then ExpandMenu()
    End Sub

    ''' <summary>
    ''' Opens the shape chooser with the first entry selected and its bottom aligned with the
    ''' options panel. The shape itself is drawn later, by btnAcceptShape_Click.
    ''' </summary>
    Private Sub ShowNewTemplateQuestion()
        panelShape.Visible = True
        lstShapes.SelectedIndex = 0
        panelShape.Left = panelOptions.Left
        panelShape.Width = panelOptions.Width

        panelShape.Top = panelOptions.Top + panelOptions.Height - panelShape.Height
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' In append mode, Yes means a blank page and No means reloading the file; Cancel only
        ' hides the menu and keeps the drawing.
        If _bAppend Then
            Dim dlgRes As DialogResult
            dlgRes = MessageBox.Show("Revert to Blank Page?", "Mobile", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dlgRes = Windows.Forms.DialogResult.Cancel Then panelOptions.Visible = False : Exit Sub
            If dlgRes = Windows.Forms.DialogResult.Yes Then _bOKToReload = False
            If dlgRes = Windows.Forms.DialogResult.No Then _bOKToReload = True
        Else
            ShowNewTemplateQuestion()
        End If


        panelOptions.Visible = False
        ' Both branches rebuild the page. In the template branch the chosen shape is drawn on top
        ' when the user accepts it.
        CreateNewBitmapBuffer()
        picSketch.Refresh()
    End Sub

    Public Sub New(ByVal args As String())
        InitializeComponent()
        _sJPG = pelritoUtils.GetTempFolder & "\zalroRia.jpg"
        _sUndoJPG = pelritoUtils.GetTempFolder & "\pelritoUndo.jpg"

        ' Deleting the old snapshot means Undo does nothing until the first stroke of this
        ' session.
        pelritoUtils.DeleteFile(_sUndoJPG)

        If args.Count > 0 Then
            If File.Exists(args(0)) Then
                _sJPG = args(0)
                _bAppend = True
            End If
        End If

        ' The setup that sizes the window and builds the bitmap runs on TimerStart's first tick,
        ' after the constructor has returned.
        TimerStart.Enabled = True

        ' MouseDown is wired here, not with Handles, so strokes can start from construction
        ' onwards.
        AddHandler picSketch.MouseDown, AddressOf picSketch_MouseDown
    End Sub

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        ' Disabling the timer first makes it fire only once.
        TimerStart.Enabled = False
        StartSketchPad(_sJPG)
    End Sub
    ''' <summary>
    ''' Fixed labels for arrows. "&lt;Other&gt;" is always last, because mySIP_eSIPcomplete relies
    ''' on that position.
    ''' </summary>
    Private Sub LoadPipeText()
        cboText.Items.Clear()
        cboText.Items.Add("X")
        cboText.Items.Add("Y")
        cboText.Items.Add("A")
        cboText.Items.Add("B")
        cboText.Items.Add("C")
        cboText.Items.Add("D")
        cboText.Items.Add("N")
        cboText.Items.Add("<Other>")
    End Sub
    ''' <summary>
    ''' Offers the value of each non-empty cache field except _STYLE, followed by "&lt;Other&gt;",
    ''' which is added even when the cache is missing.
    ''' </summary>
    Private Sub LoadStandardText()
        cboText.Items.Clear()

        Dim sTempFile As String = pelritoUtils.GetMyDaldarixFolder & "\Cache\Current.jsn"
        If File.Exists(sTempFile) Then
            Dim sJSON As String = pelritoUtils.ReadCompleteFile(sTempFile)
            Dim myFields As List(Of String)
            myFields = pelritoUtils.ExtractJSONFieldNames(sJSON)
            For Each sField As String In myFields
                If sField = "_STYLE" Then
                Else
                    Dim sVal As String = pelritoUtils.ExtractJSONfield(sField, sJSON)
                    If Not sVal = "" Then
                        cboText.Items.Add(sVal)
                    End If
                End If
            Next
        End If


        cboText.Items.Add("<Other>")
    End Sub
    ''' <summary>
    ''' The next mode is chosen from the button's current caption, so the order is Free, Arrow,
    ''' Text, Xhair, Lines and back to Free. Any caption not matched also returns to freehand. The
    ''' text panel is hidden first and shown again only for arrow and text modes.
    ''' </summary>
    Private Sub btnArrows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnArrows.Click

        PanelText.Visible = False
        If btnArrows.Text.Contains("Free") Then
            _iPenMode = 2
            LoadPipeText()
            PanelText.Visible = True
            btnArrows.Text = "Mode:Arrow"
        ElseIf btnArrows.Text.Contains("Arrow") Then
            _iPenMode = 3
            If pelritoUtils.isPC Then
                PanelText.Width = Me.Width / 3
            End If
            LoadStandardText()
            PanelText.Visible = True
            btnArrows.Text = "Mode:Text"
        ElseIf btnArrows.Text.Contains("Text") Then
            _iPenMode = 4
            btnArrows.Text = "Mode:Xhair"
        ElseIf btnArrows.Text.Contains("Xhair") Then
            _iPenMode = 5
            btnArrows.Text = "Mode:Lines"
        Else
            _iPenMode = 1
            btnArrows.Text = "Mode:Free"
        End If

    End Sub

    Private Sub panelOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelOptions.Click
        panelOptions.Visible = False
    End Sub

    Private Sub panelOptions_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelOptions.GotFocus

    End Sub

    Private Sub btnText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If PanelText.Visible = False Then Exit Sub
        PanelText.Visible = False
    End Sub

    Private Sub cboText_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboText.GotFocus
        panelOptions.Visible = False
    End Sub

    Private Sub cboText_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboText.SelectedIndexChanged

    End Sub



    ''' <summary>
    ''' The Tag records which question was asked, so mySIP_eSIPcomplete knows what the answer is
    ''' for. "PIN" asks for a number and anything else asks for text.
    ''' </summary>
    Private Sub StartSipEntry(ByVal sQuestion As String, ByVal sPrompt As String, ByVal sDefault As String)

        mySIP.Top = 0
        mySIP.Left = 0
        If pelritoUtils.isPC Then
            mySIP.Width = 480
        Else
            mySIP.Width = Me.Width
        End If

        mySIP.Height = picTools.Top + picTools.Height - 2
        mySIP.Visible = True
        mySIP.BringToFront()
        mySIP.Tag = sQuestion
        If sQuestion = "PIN" Then
            mySIP.ShowNumeric(sPrompt, "", "", 4, 0, "", "")

        Else
            mySIP.ShowText(sPrompt, sDefault, "", 32)

        End If

    End Sub

    Private Sub cboText_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboText.SelectedValueChanged
        ' Picking "<Other>" opens entry of free text, which mySIP_eSIPcomplete adds as a new
        ' choice.
        If cboText.Text = "<Other>" Then
            StartSipEntry("FREETEXT", "Free Text", "")
        End If
    End Sub

    Private Sub Form1_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Releases the single-instance lock, unless this instance closed because another one held
        ' it.
        CheckForExistingInstance("CLOSE")
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Up Then
        End If
        If e.KeyCode = Keys.Down Then
        End If
        If e.KeyCode = Keys.Left Then
        End If
        If e.KeyCode = Keys.Right Then
        End If
        If e.KeyCode = Keys.Return Then
        End If
    End Sub

    Private Sub picTools_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTools.Click
        panelOptions.Visible = Not panelOptions.Visible
        If pelritoUtils.isPC Then ExpandMenu()
    End Sub

    Private Sub mySIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mySIP.Click

    End Sub

    ''' <summary>
    ''' An accepted free-text answer replaces the trailing "&lt;Other&gt;", is selected, and then
    ''' "&lt;Other&gt;" is added back, so it stays last. Both accepted and cancelled entries hide
    ''' the panel.
    ''' </summary>
    Private Sub mySIP_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles mySIP.eSIPcomplete
        If bAccepted Then
            If mySIP.Tag = "FREETEXT" Then
                cboText.Items.RemoveAt(cboText.Items.Count - 1)
                cboText.Items.Add(sNewValue)
                cboText.SelectedIndex = cboText.Items.Count - 1
                cboText.Items.Add("<Other>")

            End If
        End If
        mySIP.Visible = False
    End Sub

    ''' <summary>
    ''' The next colour is chosen from the button caption: Orange, Green, Black, White, Red, Blue,
    ''' Yellow, then Orange again. A caption not in this list changes nothing.
    ''' </summary>
    Private Sub CycleColour(ByVal sCurrentCol As String)
        Select Case sCurrentCol
            Case "Orange"
                btnColour.Text = "Green"
                _colDrawColor = Color.FromArgb(0, 180, 92) 'Green

            Case "Green"
                btnColour.Text = "Black"
                _colDrawColor = Color.Black
            Case "Black"
                btnColour.Text = "White"
                _colDrawColor = Color.White
            Case "White"
                btnColour.Text = "Red"

                _colDrawColor = Color.Red
            Case "Red"
                btnColour.Text = "Blue"
                _colDrawColor = Color.Blue
            Case "Blue"
                btnColour.Text = "Yellow"
                _colDrawColor = Color.Yellow
            Case "Yellow"
                btnColour.Text = "Orange"
                _colDrawColor = Color.DarkOrange

        End Select

    End Sub

    Private Sub btnColour_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColour.Click
        CycleColour(btnColour.Text)

    End Sub

    ''' <summary>
    ''' Runs only while a stroke is in progress, so freehand segments drawn into _bmp become
    ''' visible.
    ''' </summary>
    Private Sub TimerMouse_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerMouse.Tick
        picSketch.Refresh()
    End Sub


    ''' <summary>
    ''' Returns True when another live instance holds the lock. For "OPEN", the lock file holds a
    ''' process id; if GetProcessById finds that process, the lock is honoured. If the lookup
    ''' throws, the lock is stale and this process's id overwrites it. For "CLOSE", the lock file is
    ''' deleted unless the quick-close flag is set. Any other argument returns the default False.
    ''' </summary>
    Public Function CheckForExistingInstance(ByVal sFunction As String) As Boolean
        Dim sLockFile As String = pelritoUtils.GetTempFolder & "\SketchProcess.txt"
        If sFunction = "CLOSE" Then
            If Not _bForceQuickClose Then
                pelritoUtils.DeleteFile(sLockFile)
            End If
            Return True
        End If
        If sFunction = "OPEN" Then
            Dim sID As String
            sID = Process.GetCurrentProcess.Id.ToString
            If File.Exists(sLockFile) Then
                Dim sPreviousID As String
                sPreviousID = pelritoUtils.ReadCompleteFile(sLockFile)
                Dim myPreviousProcess As Process
                Try
                    myPreviousProcess = Process.GetProcessById(pelritoUtils.ToInt(sPreviousID))
                    Return True
                Catch ex As Exception

                End Try


            End If

            pelritoUtils.WriteCompleteFile(sLockFile, sID)
            Return False
        End If
    End Function


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A second instance closes at once and leaves the first instance's lock and markers
        ' untouched.
        If CheckForExistingInstance("OPEN") Then
            _bForceQuickClose = True
            Close()

            Exit Sub
        End If

        ' Clears a stale abort marker, so only this session's Close can leave one.
        pelritoUtils.DeleteFile(pelritoUtils.GetTempFolder & "\SketchAbortMarker.txt")
        _colDrawColor = pelritoUtils.GetHeroColor
        If pelritoUtils.isPC Then
            TopMost = True
        End If

    End Sub

    ''' <summary>
    ''' The circle's diameter R is a quarter of the bitmap width, centred on the page. For a width
    ''' of 800, R=200, and the bounding box starts 100 pixels left of the centre at 400, that is at
    ''' x=300.
    ''' </summary>
    Private Sub AddBigCircle()
        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        Dim iX As Integer
        iX = _bmp.Width / 2
        Dim iY As Integer
        iY = (_bmp.Height / 2)
        Dim R As Integer
        R = iX / 2
        g.DrawEllipse(New Pen(_colDrawColor, 5), CInt(iX - (R / 2)), CInt(iY - (R / 2)), R, R)
        g.Dispose()

        RefreshDisplay()

    End Sub
    ''' <summary>
    ''' Draws a rectangle of the given size centred on the bitmap, with a 5-pixel pen in the draw
    ''' colour.
    ''' </summary>
    Private Sub AddBigSquare(ByVal iXSquareSize As Integer, ByVal iYSquareSize As Integer)
        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        Dim iX As Integer
        iX = _bmp.Width / 2
        Dim iY As Integer
        iY = (_bmp.Height / 2)

        g.DrawRectangle(New Pen(_colDrawColor, 5), CInt(iX - (iXSquareSize / 2)), CInt(iY - (iYSquareSize / 2)), iXSquareSize, iYSquareSize)
        g.Dispose()

        RefreshDisplay()

    End Sub


    Private Sub btnAcceptShape_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAcceptShape.Click
        ' Nothing happens when no shape is selected.
        If lstShapes.SelectedIndex < 0 Then Exit Sub
        Dim sAutoShape As String = lstShapes.Items.Item(lstShapes.SelectedIndex)
        panelShape.Visible = False
        AddDefaultShape(sAutoShape)
    End Sub

    ''' <summary>
    ''' Paints the snapshot over the current page at 0,0. The snapshot is kept, so pressing Undo
    ''' again gives the same state, and there is no redo. If the pad was resized after the snapshot,
    ''' the page keeps its new size and the snapshot covers only its own original area.
    ''' </summary>
    Private Sub btnUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUndo.Click
        If Not File.Exists(_sUndoJPG) Then Exit Sub
        Dim g As Graphics
        g = Graphics.FromImage(_bmp)
        Dim bmp As Bitmap = Nothing
        LoadImage(bmp, _sUndoJPG)
        g.DrawImage(bmp, 0, 0)
        bmp.Dispose()
        g.Dispose()


        RefreshDisplay()

    End Sub
End Class
End Namespace
