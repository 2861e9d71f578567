''' <summary>
''' A scalable menu tile with a picture, a caption and an extra-text label, placed on a grid whose
''' pitch and gap are set in the constructor. ConfigureButton and ManualConfigure turn a row, column
''' and size into pixel bounds, load an icon named after the caption, and store the command that a
''' click reports through eClicked. Some commands change the layout: job totals, pending message
''' counts, or a feature symbol preview whose image is requested from the host through
''' eRequestSymbolPreview when no symbol file exists. ConfigureButton parks the tile off-screen and
''' exposes TargetLeft and ScrollSpeed for moving it into place.
''' </summary>
Public Class mButton
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Stays True after a click only when gbScrollOut is set; cleared by each ConfigureButton call.
    ''' </summary>
    Private _bClicked As Boolean
    Public gbScrollOut As Boolean

    ''' <summary>
    ''' Reports the stored command, whether the tile scrolls out, and the control's Name.
    ''' </summary>
    Public Event eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String)
    ''' <summary>
    ''' Asks the host to draw a feature preview into the picture box; the string is the command
    ''' minus its first nine characters.
    ''' </summary>
    Public Event eRequestSymbolPreview(ByRef pic As PictureBox, ByVal sFeature As String)

    ''' <summary>
    ''' BX and BY are the column and row pitch and BXG the gap between tiles, all scaled in the
    ''' constructor.
    ''' </summary>
    Private BX As Integer
    Private BY As Integer
    Private BXG As Integer
    ''' <summary>
    ''' Set by ConfigureButton; nothing in this control moves the tile itself.
    ''' </summary>
    Public ScrollSpeed As Integer
    Public TargetLeft As Integer

    Private _sCmd As String

    ''' <summary>
    ''' Set when no symbol file was found, so the host must supply the preview image.
    ''' </summary>
    Private _bRequestSymbolPreview As Boolean = False

    ''' <summary>
    ''' Rows below 50 count down from the top. Higher values anchor to the parent's bottom edge: row
    ''' 99 arrives as 98, becomes -1, and with BY 116 gives Parent.Height - 87 + 1. That case needs
    ''' Parent to be set.
    ''' </summary>
    Public Function GetRowPixel(ByVal iRow As Integer) As Long

        If iRow < 50 Then
            Return iRow * BY
        End If
        iRow = iRow - 99
        Return (Parent.Height + iRow * BY * 3 / 4 + 1)
    End Function
    Public Function GetColPixel(ByVal iCol As Integer) As Long
        ' The leading BXG plus 2 pixels is the left margin before the first column.
        Return BXG + (iCol * BX) + 2
    End Function
    Public Function GetTileWidth(ByVal iCols As Integer) As Long
        ' Subtracting one gap leaves space between neighbouring tiles. For example, 2 columns at
        ' BX 116 and BXG 12 gives 220.
        Return iCols * BX - BXG
    End Function
    Public Function GetTileHeight(ByVal iRows As Integer) As Long
        Return iRows * BY - BXG
    End Function

    Private Function LoadImage(ByVal sMenuItem As String) As Boolean

        ' PNG is tried before BMP. If neither exists, the image is cleared and False is returned.
        Dim sFile As String = pelritoUtils.GetMyMobileResourcesFile(sMenuItem & ".PNG")

        If Not IO.File.Exists(sFile) Then
            sFile = pelritoUtils.GetMyMobileResourcesFile(sMenuItem & ".BMP")
        End If

        If IO.File.Exists(sFile) Then
            Dim bmp As Bitmap = New Bitmap(sFile)
            ' The top-left pixel becomes the tile colour so the bitmap's background blends with
            ' the tile.
            BackColor = bmp.GetPixel(0, 0)
            picBtn.BackColor = BackColor
            picBtn.Image = bmp
        Else
            picBtn.Image = Nothing
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Places the tile at its final position straight away, without the off-screen parking that
    ''' ConfigureButton does, and always uses the three-quarter height.
    ''' </summary>
    Public Sub ManualConfigure(ByVal r As Integer, ByVal c As Integer, ByVal sText As String, ByVal sCmd As String)

        gbScrollOut = False

        ' Column 99 resolves to the last column: 5 in landscape without split view, otherwise 4.
        If c = 99 Then
            If pelritoUtils.isLandscape() AndAlso Not pelritoUtils.isSplitView() Then
                c = 5
            Else
                c = 4
            End If
        End If

        Top = GetRowPixel(r - 1)
        Left = GetColPixel(c - 1)
        Width = GetTileWidth(1)
        ' Height uses the width formula too, so tiles are based on BX on both axes.
        Height = GetTileWidth(1)
        Height = Height * 3 / 4

        lblCaption.ForeColor = Drawing.Color.White
        lblCaption.Text = sText

        LoadImage(sText)
        picBtn.BackColor = BackColor

        lblCaption.Visible = True
        lblExtraText.Visible = False
        picBtn.Visible = True
        _sCmd = sCmd
        Visible = True

    End Sub

    Private Sub LoadSymbologyPreview(ByVal sFeatureName As String)

        ' If the feature has no symbol file, a placeholder is shown and the host is asked for the
        ' real preview later.
        If Not LoadImage("Symbols\" & sFeatureName) Then
            LoadImage("FeaturePreview")
            _bRequestSymbolPreview = True
        End If

    End Sub

    ''' <summary>
    ''' Adds a space before an uppercase letter only when a lowercase letter came earlier, so
    ''' "TreeABC" becomes "Tree ABC" and "GPSPoint" stays unchanged.
    ''' </summary>
    Private Function InsertSpaces(ByVal sText As String) As String

        Dim sNewText As String = ""
        Dim bNeedsSpace As Boolean = False

        For i As Integer = 0 To sText.Length - 1
            If Char.IsUpper(sText, i) Then
                If bNeedsSpace Then sNewText &= " "
                bNeedsSpace = False
            End If
            If Char.IsLower(sText, i) Then bNeedsSpace = True
            sNewText &= sText.Substring(i, 1)
        Next

        Return sNewText

    End Function

    ''' <summary>
    ''' Counts the subfolders of the job data folder by status. Statuses other than Ongoing and New
    ''' are ignored. The result looks like "(3 Ongoing Jobs / 2 New Jobs)", or "(3 Ongoing Jobs)"
    ''' when there are no new jobs.
    ''' </summary>
    Private Function AddJobTotals() As String

        Dim sJobPath As String = pelritoUtils.GetMyJobDataFolder()  'BugID412 18Mar09
        Dim JobFolders() As String = IO.Directory.GetDirectories(sJobPath)

        Dim iNewJobs As Integer = 0
        Dim iOngoingJobs As Integer = 0

        Dim sFullJobPath As String
        Dim sCurrJob As String
        Dim sJobStatus As String

        For Each sCurrJob In JobFolders
            sFullJobPath = pelritoUtils.GetJobPath(IO.Path.GetFileName(sCurrJob)) ' 07Oct11 Redirect
            sJobStatus = pelritoUtils.GetJobStatus(sFullJobPath)
            If sJobStatus = "Ongoing" Then
                iOngoingJobs += 1
            ElseIf sJobStatus = "New" Then
                iNewJobs += 1
            End If
        Next

        AddJobTotals = "(" & iOngoingJobs.ToString & " Ongoing Jobs"

        If iNewJobs > 0 Then
            AddJobTotals &= " / " & iNewJobs.ToString & " New Jobs)"
        Else
            AddJobTotals &= ")"
        End If

    End Function

    Public Sub ConfigureButton(ByVal r As Integer, ByVal c As Integer, ByVal W As Integer, ByVal H As Integer, ByVal sColor As String, ByVal sText As String, ByVal bScrollOut As Boolean, ByVal sCmd As String)
        '2Dec15
        _bRequestSymbolPreview = False

        If c = 99 Then
            If pelritoUtils.isLandscape() AndAlso Not pelritoUtils.isSplitView() Then
                c = 5
            Else
                c = 4
            End If
        End If

        Top = GetRowPixel(r - 1)
        TargetLeft = GetColPixel(c - 1)
        Width = GetTileWidth(W)

        ' The last column in landscape is widened so that it reaches the edge.
        If c = 5 AndAlso pelritoUtils.isLandscape Then
            Width += pelritoUtils.pixels(32)    '2Jan16 1500 Concert menu items from "column 5" to 6 in landscape
        End If

        Height = GetTileWidth(H)

        ' Row 99 is the bottom row, which uses a three-quarter height to match GetRowPixel's
        ' offset for that row.
        If r = 99 Then
            Height = Height * 3 / 4
        End If

        BackColor = pelritoUtils.GetColorFromName(sColor)

        ' The tile starts off-screen to the left; TargetLeft holds where it belongs.
        Left = -GetTileWidth(5)

        lblCaption.ForeColor = Drawing.Color.White
        lblCaption.Text = sText

        LoadImage(sText)
        picBtn.BackColor = BackColor

        lblCaption.Visible = True
        lblExtraText.Visible = False
        _sCmd = sCmd

        '19Mar15 1686
        If lblExtraText.Font.Size <> 11 Then lblExtraText.Font = New Font(lblExtraText.Font.Name, 11, lblExtraText.Font.Style)

        ' For job commands, the caption shows the job totals and the passed text moves to the
        ' extra label.
        If sCmd.StartsWith("JobManager") Then
            lblExtraText.Text = sText
            lblExtraText.Visible = True
            lblExtraText.Left = pelritoUtils.pixels(72)
            lblExtraText.Width = Me.Width
            lblExtraText.Top = GetTileHeight(1) / 6
            lblExtraText.Height = pelritoUtils.pixels(60)
            lblCaption.Text = "Job Manager " & AddJobTotals()
            LoadImage("Job Manager")
            If sCmd.Contains("Farm") Then '26Nov15
                lblCaption.Text = "Task Manager " & AddJobTotals()
                ' The Farm variant is reported as plain "JobManager" when clicked.
                _sCmd = "JobManager"
            End If
        ElseIf sCmd = "GPS" Then
            lblCaption.Text = "GPS" '2Nov15
            lblExtraText.Visible = True
            lblExtraText.Text = sText
            lblExtraText.Left = pelritoUtils.pixels(4)
            lblExtraText.Top = GetTileHeight(1) / 6
            lblExtraText.Width = Me.Width
            lblExtraText.Height = pelritoUtils.pixels(60)
        ElseIf sCmd = "Sync" Then 'BugID1173 18Mar13
            Dim iFiles As Integer = pelritoUtils.GetFileCount(pelritoUtils.GetMyDaldarixFolder & "\Cache", "*.msg") 'BugID1372 10Oct13
            ' The message count is added only when the tile is wider than one column.
            If iFiles > 0 And W > 1 Then lblCaption.Text &= " (" & iFiles & " msgs)"
        ElseIf sCmd.StartsWith("DoRecord") Or sCmd.StartsWith("DoSelect") Then
            ' A two-column record or select tile shows the feature name in a small font beside the
            ' picture and clears the caption. Names longer than 10 characters with no spaces are
            ' split and given the picture's height so they can wrap.
            If W = 2 Then
                lblExtraText.Text = sText
                lblExtraText.Font = New Font(lblExtraText.Font.Name, pelritoUtils.FixedFontSize(8.0F), lblExtraText.Font.Style)
                lblExtraText.Visible = True
                lblExtraText.Left = pelritoUtils.pixels(80)
                lblExtraText.Width = Me.Width - lblExtraText.Left
                lblExtraText.Top = Me.picBtn.Top + pelritoUtils.pixels(30) '8April13 pelrito22 View Survey: to avoid text overlap with image.
                If sText.Length > 10 Then
                    If Not sText.Contains(" ") Then lblExtraText.Text = InsertSpaces(sText) 'BugID667 16Mar10
                    lblExtraText.Top = Me.picBtn.Top + pelritoUtils.pixels(10) '8April13 pelrito22 View Survey: to avoid text overlap with image.
                    lblExtraText.Height = Me.picBtn.Height
                End If
                lblCaption.Text = ""
            End If
            ' This runs for any width. The symbol preview is looked up by the feature name in
            ' sText.
            LoadSymbologyPreview(sText)
        End If

        ' For example, TargetLeft 140 and Width 104 give 244 / 5, which rounds to 49. Small tiles
        ' move at least 5 per step.
        ScrollSpeed = (TargetLeft + Me.Width) / 5
        If ScrollSpeed < 5 Then ScrollSpeed = 5
        Me.Visible = True
        _bClicked = False
        gbScrollOut = bScrollOut

    End Sub

    ''' <summary>
    ''' Handles both single and double clicks. Scroll-out tiles hide their picture, switch to a dark
    ''' red-brown highlight and stay marked as clicked. Other tiles clear the flag at once, but the
    ''' event is raised in both cases.
    ''' </summary>
    Private Sub mButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click, MyBase.DoubleClick

        _bClicked = True
        If gbScrollOut Then
            picBtn.Visible = False
            BackColor = Drawing.Color.FromArgb(128, 40, 0)
        Else
            _bClicked = False
        End If
        RaiseEvent eClicked(_sCmd, gbScrollOut, Me.Name)

    End Sub

    ''' <summary>
    ''' Wired only on PC, in the constructor, so that clicks on the extra label act like clicks on
    ''' the tile.
    ''' </summary>
    Private Sub myLabel_Click(ByVal sender As Object, ByVal e As EventArgs)

        mButton_Click(Me, e)

    End Sub

    Public Function isClicked() As Boolean
        Return _bClicked
    End Function
    Public Sub ShowImage(ByVal bShow As Boolean)

        ' The picture is shown only if an image loaded. While a preview is pending, the request is
        ' raised again after a 0.1 second pause. The flag is not cleared here, so each call
        ' repeats the request.
        If bShow And Not picBtn.Image Is Nothing Then
            picBtn.Visible = True
            If _bRequestSymbolPreview Then
                pelritoUtils.pauseForSecs(0.1)
                ' Substring(9) skips the eight-letter DoRecord or DoSelect prefix plus one
                ' following character.
                RaiseEvent eRequestSymbolPreview(picBtn, _sCmd.Substring(9))
            End If
        Else
            picBtn.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Only changes the text and colours: light grey with centred black text, or dark grey with
    ''' left-aligned white text. The position, size and image stay as they were.
    ''' </summary>
    Public Sub ConfigureOptionButton(ByVal sText As String, ByVal bCentre As Boolean, ByVal sCmd As String)

        lblCaption.Visible = False
        lblExtraText.Visible = True
        lblExtraText.Text = sText
        _sCmd = sCmd

        If bCentre Then
            lblExtraText.Top = pelritoUtils.pixels(16)
            lblExtraText.ForeColor = System.Drawing.Color.Black
            BackColor = System.Drawing.Color.LightGray
            lblExtraText.TextAlign = ContentAlignment.TopCenter
        Else
            lblExtraText.Top = pelritoUtils.pixels(10)
            lblExtraText.ForeColor = System.Drawing.Color.White
            BackColor = System.Drawing.Color.FromArgb(255, 64, 64, 64)
            lblExtraText.TextAlign = ContentAlignment.TopLeft
        End If

    End Sub

    Private Sub picBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBtn.Click, picBtn.DoubleClick
        mButton_Click(sender, e)
    End Sub

    Private Sub picBtn_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picBtn.Paint

        ' The first paint after a placeholder was loaded raises the request once; clearing the
        ' flag stops later repaints from repeating it.
        If _bRequestSymbolPreview Then
            _bRequestSymbolPreview = False
            RaiseEvent eRequestSymbolPreview(picBtn, _sCmd.Substring(9))
        End If

    End Sub
    Private Sub lblExtraText_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblExtraText.ParentChanged

    End Sub
    Private Function NewFontSize(ByVal f As System.Drawing.Font, ByVal iSize As Integer) As System.Drawing.Font

        ' Values below 8 are multipliers of the current size, so size 10 with 2 gives 20. Larger
        ' values are absolute point sizes.
        If iSize < 8 Then iSize = f.Size * iSize

        Dim font1 As New Drawing.Font(f.Name, iSize, f.Style)
        Return font1

    End Function

    Public Sub New()

        MyBase.New()

        ' This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        ' On PC, the extra label gets a larger font and height, and its clicks are forwarded to
        ' the tile.
        If pelritoUtils.isPC() Then
            lblExtraText.Font = New Font("Tahoma", 18, FontStyle.Regular)
            lblExtraText.Height = pelritoUtils.pixels(64)
            AddHandler Me.lblExtraText.Click, AddressOf myLabel_Click
            AddHandler Me.lblExtraText.DoubleClick, AddressOf myLabel_Click
        End If

        ' The grid metrics must be set before any Get*Pixel or tile-size call, so the configure
        ' methods rely on the constructor having run.
        BX = pelritoUtils.pixels(116)
        BY = pelritoUtils.pixels(116)
        BXG = pelritoUtils.pixels(12)

    End Sub

End Class
