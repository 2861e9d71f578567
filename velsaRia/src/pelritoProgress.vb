''' <summary>
''' A progress bar control that shows a value against a maximum, either by widening a panel or by
''' shrinking an "empty" picture stacked over a "full" one. SetImages chooses the mode: an empty
''' first path selects the panel, and any other path loads both bitmaps at the panel's location.
''' SetVal caps the value at the maximum from SetMax and redraws in the current mode. The
''' constructor sets the maximum to 100 and starts in panel mode.
''' </summary>
Public Class pelritoProgress
    Private _dMax As Double
    Private _dVal As Double
    Private _bUseImages As Boolean

    Private Sub pelritoProgress_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click

    End Sub
    Public Sub SetMax(ByVal d As Double)
        ' Non-positive maxima are ignored, so SetVal never divides by zero.
        If d <= 0 Then Exit Sub
        _dMax = d
    End Sub
    Public Sub SetVal(ByVal d As Double)
        ' Only the upper bound is capped, so with a maximum of 100, SetVal(150) draws as 100.
        If d > _dMax Then d = _dMax
        _dVal = d
        If Not _bUseImages Then
            panelProgress.Width = CInt(_dVal / _dMax * Me.Width)
        Else
            ' picEmpty's height falls as the value rises, so at 25 of 100 with a 200-pixel picFull
            ' it becomes 150.
            picEmpty.Height = CInt(picFull.Height - (_dVal / _dMax * picFull.Height))

        End If
    End Sub
    Public Sub SetImages(ByVal sEmpty As String, ByVal sFull As String)



        If sEmpty = "" Then

            panelProgress.Height = Me.Height
            panelProgress.Width = 0
            _bUseImages = False
            panelProgress.Visible = True
            picEmpty.Visible = False
            picFull.Visible = False
        Else
            _bUseImages = True
            panelProgress.Visible = False
            picEmpty.Location = panelProgress.Location
            picFull.Location = panelProgress.Location
            ' The old bitmaps are disposed before being replaced, which releases their resources.
            If picEmpty.Image IsNot Nothing Then picEmpty.Image.Dispose()
            If picFull.Image IsNot Nothing Then picFull.Image.Dispose()
            picEmpty.Image = New System.Drawing.Bitmap(sEmpty)
            picFull.Image = New System.Drawing.Bitmap(sFull)
            picEmpty.Visible = True
            picFull.Visible = True
        End If

    End Sub
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        panelProgress.Top = 0
        panelProgress.Left = 0

        If isPC() Then
            picEmpty.Width = picEmpty.Width * 2
            picEmpty.Height = picEmpty.Height * 2
            picFull.Width = picEmpty.Width
            picFull.Height = picEmpty.Height
        End If
        _dMax = 100
        SetImages("", "")
    End Sub
End Class
