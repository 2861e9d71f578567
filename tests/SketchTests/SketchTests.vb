' 008 sketch pad: drawing through its mouse handlers, checked on the saved JPG's pixels.
Imports System.Drawing.Imaging

Public Class SketchTests
    ''' <summary>
    ''' Expected pen colour of a fresh sketch. Near's tolerance of 40 per channel lets JPEG
    ''' compression shift it a little and still match.
    ''' </summary>
    Private Shared ReadOnly Orange As Color = Color.DarkOrange

    ''' <summary>
    ''' Builds the form with the given arguments, shows it, then fires the start-up tick so start-up
    ''' has run before any stroke. Passing a JPG path makes the form open that picture for
    ''' annotation.
    ''' </summary>
    Private Shared Function Open(ParamArray args() As String) As pelrito.Form1
        Dim f As New pelrito.Form1(args)
        f.Show()
        Raise(f, "TimerStart_Tick")
        Return f
    End Function

    ''' <summary>
    ''' A left-button press at the start, moves to the midpoint and then the end, and a release at
    ''' the end. From 20,20 to 220,220 the midpoint is (240\2, 240\2) = 120,120, the pixel most
    ''' checks read. Equal ends make a single tap.
    ''' </summary>
    Private Shared Sub Stroke(f As pelrito.Form1, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Raise(f, "picSketch_MouseDown", New MouseEventArgs(MouseButtons.Left, 1, x1, y1, 0))
        Raise(f, "picSketch_MouseMove", New MouseEventArgs(MouseButtons.Left, 0, (x1 + x2) \ 2, (y1 + y2) \ 2, 0))
        Raise(f, "picSketch_MouseMove", New MouseEventArgs(MouseButtons.Left, 0, x2, y2, 0))
        Raise(f, "picSketch_MouseUp", New MouseEventArgs(MouseButtons.Left, 1, x2, y2, 0))
    End Sub

    ''' <summary>Saves the sketch and reads the JPG back.</summary>
    Private Shared Function Save(f As pelrito.Form1, Optional file As String = Nothing) As Bitmap
        ' Saving is expected to close the form, so the form can't be used after this call.
        Raise(f, "btnSave_Click")
        Assert.True(f.IsDisposed)
        ' Without a file, the sketch is read back from zalroRia.jpg in the temp folder. An
        ' annotated photo is read from its own path.
        Using s As New FileStream(If(file, Path.Combine(Temp, "zalroRia.jpg")), FileMode.Open)
            Return New Bitmap(s)
        End Using
    End Function

    Private Shared Function Near(a As Color, b As Color) As Boolean
        ' CInt widens each subtraction to Integer, because Byte minus Byte stays a Byte and a
        ' negative difference would overflow. DarkOrange 255,140,0 against 230,150,20 gives
        ' differences of 25, 10 and 20, all under 40, so they count as near.
        Return Math.Abs(CInt(a.R) - b.R) < 40 AndAlso Math.Abs(CInt(a.G) - b.G) < 40 AndAlso Math.Abs(CInt(a.B) - b.B) < 40
    End Function

    Private Shared Sub AssertColour(expected As Color, bmp As Bitmap, x As Integer, y As Integer)
        Assert.True(Near(expected, bmp.GetPixel(x, y)), $"pixel {x},{y} is {bmp.GetPixel(x, y)}, not {expected}")
    End Sub

    <Fact>
    Public Sub DrawsANewSketchAndSavesIt()
        FreshConfig()
        Dim f = Open()
        Stroke(f, 20, 20, 220, 220)
        Dim jpg = Save(f)
        ' 120,120 lies on the diagonal stroke, while 300,20 is far from it and stays white. No
        ' SketchMarker.txt is written when no input file was given.
        AssertColour(Orange, jpg, 120, 120)
        AssertColour(Color.White, jpg, 300, 20)
        Assert.False(File.Exists(Path.Combine(Temp, "SketchMarker.txt")))
    End Sub

    <Fact>
    Public Sub AnnotatesTheJpgGivenAndSavesItInPlace()
        FreshConfig()
        ' A plain blue 400 by 300 JPG, so any pixel the stroke misses must still read blue after
        ' the sketch is saved back over it.
        Dim photo = Path.Combine(Temp, "photo.jpg")
        Using b As New Bitmap(400, 300)
            Using g = Graphics.FromImage(b)
                g.Clear(Color.Blue)
            End Using
            b.Save(photo, ImageFormat.Jpeg)
        End Using
        Dim f = Open(photo)
        Stroke(f, 20, 20, 220, 220)
        Dim jpg = Save(f, photo)
        AssertColour(Orange, jpg, 120, 120)
        AssertColour(Color.Blue, jpg, 300, 20)
        ' The marker holds the path of the annotated file.
        Assert.Equal(photo, File.ReadAllText(Path.Combine(Temp, "SketchMarker.txt")))
    End Sub

    <Fact>
    Public Sub CancelLeavesTheAbortMarker()
        FreshConfig()
        Dim f = Open()
        ' Closing without saving writes "Aborted" to the abort marker and produces no JPG.
        Raise(f, "btnClose_Click")
        Assert.True(f.IsDisposed)
        Assert.Equal("Aborted", File.ReadAllText(Path.Combine(Temp, "SketchAbortMarker.txt")))
        Assert.False(File.Exists(Path.Combine(Temp, "zalroRia.jpg")))
    End Sub

    <Fact>
    Public Sub TheModesDrawArrowLabelsTextCrosshairsAndLines()
        FreshConfig()
        ' The NAME in the cached Current.jsn becomes the first label choice in the next mode,
        ' ahead of <Other>, as checked after the second click.
        File.WriteAllText(Path.Combine(Daldarix, "Cache", "Current.jsn"), "{NAME:""Pump 1"",_STYLE:""x"",MHRef:""""}")
        Dim f = Open()
        Raise(f, "btnArrows_Click")
        Assert.Equal("Mode:Arrow", f.btnArrows.Text)
        ' Choosing <Other> opens the keypad. The text typed and confirmed with Next becomes the
        ' combo text used for the arrow's label.
        f.cboText.SelectedItem = "<Other>"     ' typed on the keypad
        Assert.True(f.mySIP.Visible)
        Press(f.mySIP, "MAIN")
        Raise(f.mySIP.mButtonNext, "mButton_Click")
        Assert.Equal("MAIN", f.cboText.Text)
        Stroke(f, 100, 400, 500, 400)            ' the label sits on a white box mid-arrow

        Raise(f, "btnArrows_Click")
        Assert.Equal({"Pump 1", "<Other>"}, f.cboText.Items.Cast(Of String)().ToArray())
        f.cboText.SelectedItem = "Pump 1"
        Stroke(f, 700, 100, 700, 100)            ' a box in the pen colour centred on the tap

        Raise(f, "btnArrows_Click")
        Stroke(f, 300, 600, 300, 600)            ' a 50-pixel ring round the tap

        Raise(f, "btnArrows_Click")
        Stroke(f, 100, 800, 600, 810)            ' squared off level

        Raise(f, "btnArrows_Click")
        ' Five clicks take the mode button from Free through four drawing modes and back to Free.
        Assert.Equal("Mode:Free", f.btnArrows.Text)
        Dim jpg = Save(f)
        AssertColour(Orange, jpg, 200, 400)
        ' Somewhere in column 300, between y 390 and 409, the label's box must be near-white. The
        ' extra test that red is above 240 rules out a pale orange.
        Assert.Contains(Enumerable.Range(390, 20).Select(Function(y) jpg.GetPixel(300, y)), Function(c) Near(Color.White, c) AndAlso c.R > 240)
        ' More than three of the 20 pixels from x 690 to 709 on row 100 must be orange, from the
        ' box drawn in the pen colour round the tap.
        Assert.True(Enumerable.Range(690, 20).Count(Function(x) Near(Orange, jpg.GetPixel(x, 100))) > 3)
        ' The ring is 50 pixels across, so 25 to the right of the tap at 300,600 lies on it while
        ' the centre stays white.
        AssertColour(Orange, jpg, 325, 600)
        AssertColour(Color.White, jpg, 300, 600)
        ' The line runs level at the end point's y of 810, so 350,810 is orange and 350,800 is
        ' not.
        AssertColour(Orange, jpg, 350, 810)
        AssertColour(Color.White, jpg, 350, 800)
    End Sub

    <Fact>
    Public Sub TheColourCyclesAndTheTemplateIsDrawnOnAClearPage()
        FreshConfig()
        Dim f = Open()
        Stroke(f, 20, 20, 220, 220)
        ' One click turns Orange into Green, and six more bring it back to Orange, so the cycle
        ' has seven colours.
        Raise(f, "btnColour_Click")
        Assert.Equal("Green", f.btnColour.Text)
        ' Clear wipes the page and shows the shape panel. Accepting Circle draws it in the colour
        ' current at that moment, Green, so the later colour clicks don't change the rim.
        Raise(f, "btnClear_Click")
        Assert.True(f.panelShape.Visible)
        f.lstShapes.SelectedItem = "Circle"
        Raise(f, "btnAcceptShape_Click")
        Dim width = f.picSketch.Width, height = f.picSketch.Height
        For i = 1 To 6
            Raise(f, "btnColour_Click")
        Next
        Assert.Equal("Orange", f.btnColour.Text)
        Dim jpg = Save(f)
        AssertColour(Color.White, jpg, 120, 120)                                          ' cleared
        ' The centre plus half of a quarter of the width, because \ binds tighter than +. For a
        ' 480-pixel-wide box this is 240 + 120\2 = 300.
        AssertColour(Color.FromArgb(0, 180, 92), jpg, width \ 2 + CInt(width / 4) \ 2, height \ 2)   ' the circle's rim
    End Sub

    <Fact>
    Public Sub UndoTakesBackTheLastStroke()
        FreshConfig()
        Dim f = Open()
        Stroke(f, 20, 20, 220, 220)
        ' Undo removes only the most recent stroke, the horizontal one at y 400, and leaves the
        ' diagonal.
        Stroke(f, 20, 400, 220, 400)
        Raise(f, "btnUndo_Click")
        Dim jpg = Save(f)
        AssertColour(Orange, jpg, 120, 120)
        AssertColour(Color.White, jpg, 120, 400)
    End Sub

    <Fact>
    Public Sub TheCentralNorthingIsThePolygonsCentreOrThePoint()
        ' The ring repeats its first point to close the triangle. The expected northing is
        ' PolyCentre's Y to three decimals, so the field must agree with that function rather than
        ' with a fixed figure.
        Dim polygon = "POLYGON((0 0,6 0,6 3,0 0))"
        Dim pts As New List(Of pelrito.pelritoMaths.dPT3d)
        pelrito.pelritoMaths.WKTtoPTS(polygon, pts)
        Assert.Equal(pelrito.pelritoMaths.PolyCentre(pts).Y.ToString("0.000"), pelrito.pelritoMaths.CalulateGeometryField("CentralNorthing", polygon, ""))
        ' For a point, the field is its Y coordinate, formatted to three decimals.
        Assert.Equal("2.000", pelrito.pelritoMaths.CalulateGeometryField("CentralNorthing", "POINT(1 2 3)", ""))
    End Sub

    <Fact>
    Public Sub ASecondInstanceClosesAndLeavesTheFirstOnesLock()
        FreshConfig()
        Dim lock = Path.Combine(Temp, "SketchProcess.txt")
        Dim first = Open()
        ' The lock file holds the process id of the instance that opened first.
        Assert.Equal(Process.GetCurrentProcess().Id.ToString(), File.ReadAllText(lock))
        Dim second = Open()
        ' The second form closes itself and leaves the first one's lock in place. Only closing the
        ' first form removes the lock.
        Assert.True(second.IsDisposed)
        Assert.True(File.Exists(lock))
        first.Close()
        Assert.False(File.Exists(lock))
        ' 999999 is assumed to match no running process, so CheckForExistingInstance reports that
        ' no instance exists.
        File.WriteAllText(lock, "999999")     ' a lock left by a process that has gone
        Assert.False(New pelrito.Form1({}).CheckForExistingInstance("OPEN"))
    End Sub
End Class
